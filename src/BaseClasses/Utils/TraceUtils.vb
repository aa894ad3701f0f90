' Gates ASP.NET request tracing on configuration flags and writes categorized trace lines. Each
' IsTrace check first needs a current HTTP context with page tracing on, then reads one
' application setting, keeps the raw string in a Static local for later calls, and parses it as a
' Boolean. The Trace_ helpers ask the matching check first, then go through WriteTrace, so the
' trace is only written once a context is known to exist. IsLogDbCommandEnabled reads its setting
' the same way but skips the trace gate.
Imports System.Web

Namespace BaseClasses.Utils
    Public Module TraceUtils

        Public Function IsTraceEnabled() As Boolean
            ' The 0/1 result compared with 0 yields True only when HttpContext.Current exists and
            ' its Trace.IsEnabled is True; with no request context it is False.
            Return If(IsNothing(HttpContext.Current) OrElse Not HttpContext.Current.Trace.IsEnabled, 0, 1) <> 0
        End Function

        Public Function IsTraceDataAccessMethodsEnabled() As Boolean
            Static dataAccessSetting As String
            If Not IsTraceEnabled() Then
                Return False
            End If
            ' Only a non-Nothing result stays cached; if GetAppSetting returns Nothing, the
            ' setting is read again on the next call.
            If (IsNothing(dataAccessSetting)) Then
                dataAccessSetting = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.TraceDataAccessMethods)
            End If

            Dim val As Boolean = False

            ' Len of Nothing is 0, so a missing or empty setting gives False without parsing.
            If (Len(dataAccessSetting) > 0) Then
                Try
                    ' Boolean.Parse accepts "True" or "false" in any case; a value such as "yes"
                    ' throws, the catch swallows it, and the result stays False.
                    val = Boolean.Parse(dataAccessSetting)
                Catch ex As Exception
                End Try
            End If
            Return val
        End Function

        Public Function IsTraceDbCommandEnabled() As Boolean
            Static dbCommandSetting As String
            If Not IsTraceEnabled() Then
                Return False
            End If
            If (IsNothing(dbCommandSetting)) Then
                dbCommandSetting = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.TraceDatabaseCommands)
            End If

            Dim val As Boolean = False

            If (Len(dbCommandSetting) > 0) Then
                Try
                    val = System.Boolean.Parse(dbCommandSetting)
                Catch ex As Exception
                End Try
            End If
            Return val
        End Function

        Public Function IsTraceTransactionCacheEnabled() As Boolean
            Static transactionCacheSetting As String
            If (Not IsTraceEnabled()) Then
                Return False
            End If

            If (IsNothing(transactionCacheSetting)) Then
                transactionCacheSetting = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.TraceTransactionCache)
            End If

            Dim val As Boolean = False

            If (Len(transactionCacheSetting) > 0) Then
                Try
                    val = System.Boolean.Parse(transactionCacheSetting)
                Catch ex As Exception
                End Try
            End If
            Return val
        End Function

        Public Function IsLogDbCommandEnabled() As Boolean
            Static logDbCommandSetting As String
            ' Unlike the trace checks, this does not call IsTraceEnabled, so it can return True
            ' outside any HTTP request.
            If (IsNothing(logDbCommandSetting)) Then
                logDbCommandSetting = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.LogDatabaseCommands)
            End If

            Dim val As Boolean = False

            If (Len(logDbCommandSetting) > 0) Then
                Try
                    val = System.Boolean.Parse(logDbCommandSetting)
                Catch ex As Exception
                End Try
            End If
            Return val
        End Function

        Public Sub WriteTrace(ByVal category As String, ByVal message As String)
            ' Uses HttpContext.Current directly, so calling it with no current request context
            ' throws; the Trace_ helpers reach it only after an IsTrace check has confirmed a
            ' context.
            HttpContext.Current.Trace.Write(category, message)
        End Sub

        Public Sub WriteTrace(ByVal category As String, ByVal message As String, ByVal errorInfo As Exception)
            HttpContext.Current.Trace.Write(category, message, errorInfo)
        End Sub

        Public Sub Trace_DataAccess(ByVal bBegin As Boolean, ByVal methodSignature As String)
            ' The empty Then branch makes a disabled setting a no-op; otherwise bBegin picks the
            ' "Begin" or "End" prefix.
            If (Not IsTraceDataAccessMethodsEnabled()) Then
            ElseIf (bBegin) Then
                WriteTrace("Data Access", "Begin " + methodSignature)
            Else
                WriteTrace("Data Access", "End " + methodSignature)
            End If
        End Sub

        Public Sub Trace_TransactionCacheAccess(ByVal bCacheHit As Boolean, ByVal methodSignature As String)
            If (Not IsTraceTransactionCacheEnabled()) Then
            ElseIf (bCacheHit) Then
                WriteTrace("TxCache Hit", "From " + methodSignature)
            Else
                WriteTrace("TxCache Miss", "From " + methodSignature)
            End If
        End Sub

        Public Sub Trace_DbCommandExecution(ByVal bSuccessful As Boolean, ByVal duration As System.TimeSpan, ByVal details As String, ByVal methodSignature As String)
            If (Not TraceUtils.IsTraceDbCommandEnabled()) Then
            Else
                ' The message is the details text alone; bSuccessful only picks the executed or
                ' error category.
                Dim s As String = details
                If (bSuccessful) Then
                    WriteTrace("IDbCommand executed.", s)
                Else
                    WriteTrace("IDbCommand error.", s)
                End If
            End If
        End Sub

    End Module

End Namespace
