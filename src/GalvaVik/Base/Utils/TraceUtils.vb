Imports System
Imports System.Web
Imports GalvaVik.Base.Configuration

Namespace GalvaVik.Base.Utils

Public Module TraceUtils

    ' Checks whether the trace is enabled or disabled.
    Public Function IsTraceEnabled() As Boolean
        ' HttpContext.Current is Nothing outside a request, for example on a background thread;
        ' this then reports tracing as off.
        Return Not IsNothing(HttpContext.Current) AndAlso HttpContext.Current.Trace.IsEnabled
    End Function

    Private _TraceDataAccessMethods As String
    ''' <summary>
    ''' The setting is cached at module level, so every request shares it. Once read, later config
    ''' changes are not seen while the application runs.
    ''' </summary>
    Public Function IsTraceDataAccessMethodsEnabled() As Boolean
        ' Only generate trace information if tracing is enabled.
        If Not IsTraceEnabled() Then Return False

        ' Extract the configuration parameter. 
        If IsNothing(_TraceDataAccessMethods) Then _
            _TraceDataAccessMethods = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.TraceDataAccessMethods)

        Dim bTraceEnabled As Boolean = False
        ' Boolean.Parse accepts only "True" or "False", ignoring case and surrounding spaces.
        ' Values such as "1" or "yes" throw and leave the switch off.
        If Len(_TraceDataAccessMethods) > 0 Then
            Try
                bTraceEnabled = Boolean.Parse(_TraceDataAccessMethods)
            Catch e As Exception
                ' Parse exceptions can occur if the parameter is malformed.
                ' This exception will not be raised as a application error,
                ' it will be quietly ignored and logging disabled.
            End Try
        End If

        Return bTraceEnabled
    End Function

    Private _TraceDbCommand As String
    Public Function IsTraceDbCommandEnabled() As Boolean
        ' Only generate trace information if tracing is enabled.
        If Not IsTraceEnabled() Then Return False

        ' Extract the configuration parameter. 
        If IsNothing(_TraceDbCommand) Then _
            _TraceDbCommand = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.TraceDatabaseCommands)

        Dim bTraceEnabled As Boolean = False
        If Len(_TraceDbCommand) > 0 Then
            Try
                bTraceEnabled = Boolean.Parse(_TraceDbCommand)
            Catch e As Exception
                ' Parse exceptions can occur if the parameter is malformed.
                ' This exception will not be raised as a application error,
                ' it will be quietly ignored and logging disabled.
            End Try
        End If

        Return bTraceEnabled
    End Function

    Private _TraceTxCache As String
    Public Function IsTraceTransactionCacheEnabled() As Boolean
        ' Only generate trace information if tracing is enabled.
        If Not IsTraceEnabled() Then Return False

        ' Extract the configuration parameter. 
        If IsNothing(_TraceTxCache) Then _
            _TraceTxCache = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.TraceTransactionCache)

        Dim bTraceEnabled As Boolean = False
        If Len(_TraceTxCache) > 0 Then
            Try
                bTraceEnabled = Boolean.Parse(_TraceTxCache)
            Catch e As Exception
                ' Parse exceptions can occur if the parameter is malformed.
                ' This exception will not be raised as a application error,
                ' it will be quietly ignored and logging disabled.
            End Try
        End If

        Return bTraceEnabled
    End Function

    Private _LogDbCommand As String
    ''' <summary>
    ''' This switch does not depend on page tracing or on an HttpContext.
    ''' </summary>
    Public Function IsLogDbCommandEnabled() As Boolean
        ' Extract the configuration parameter. 
        If IsNothing(_LogDbCommand) Then _
            _LogDbCommand = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.LogDatabaseCommands)

        Dim bLogEnabled As Boolean = False
        If Len(_LogDbCommand) > 0 Then
            Try
                bLogEnabled = Boolean.Parse(_LogDbCommand)
            Catch e As Exception
                ' Parse exceptions can occur if the parameter is malformed.
                ' This exception will not be raised as a application error,
                ' it will be quietly ignored and logging disabled.
            End Try
        End If

        Return bLogEnabled
    End Function

    Public Sub WriteTrace( _
            ByVal category As String, _
            ByVal message As String)
        ' This needs a current HttpContext and fails without one. The Trace_ helpers below reach
        ' it only after their Is*Enabled check has returned True.
        HttpContext.Current.Trace.Write(category, message)
    End Sub

    Public Sub WriteTrace( _
            ByVal category As String, _
            ByVal message As String, _
            ByVal errorInfo As Exception)
        HttpContext.Current.Trace.Write(category, message, errorInfo)
    End Sub

    Public Sub Trace_DataAccess( _
        ByVal bBegin As Boolean, _
        ByVal methodSignature As String)

        If Not IsTraceDataAccessMethodsEnabled() Then Return

        If bBegin Then
            WriteTrace("Data Access", "Begin " & methodSignature)
        Else
            WriteTrace("Data Access", "End " & methodSignature)
        End If
    End Sub

    Public Sub Trace_TransactionCacheAccess( _
        ByVal bCacheHit As Boolean, _
        ByVal methodSignature As String)

        If Not IsTraceTransactionCacheEnabled() Then Return

        If bCacheHit Then
            WriteTrace("TxCache Hit", "From " & methodSignature)
        Else
            WriteTrace("TxCache Miss", "From " & methodSignature)
        End If
    End Sub

    Public Sub Trace_DbCommandExecution( _
        ByVal bSuccessful As Boolean, _
        ByVal duration As TimeSpan, _
        ByVal details As String, _
        ByVal methodSignature As String)

        If Not IsTraceDbCommandEnabled() Then Return

        Dim message As String = details

        ' The outcome is carried by the category; the message is the details text only.
        If bSuccessful Then
            WriteTrace("IDbCommand executed.", message)
        Else
            WriteTrace("IDbCommand error.", message)
        End If
    End Sub

End Module

End Namespace
