#Region "Imports statements"

Imports BaseClasses.Resources

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions

#End Region

Namespace BaseClasses.Resources
''' <summary>
''' This class defines application-level utility functions. 
''' </summary>
''' <remarks></remarks>
Public Class AppResources

#Region "Methods and Functions"

	''' <summary>
	''' Returns the localized resource string if exists. 
	''' </summary>
	''' <param name="keyval">The resource string to lookup.</param>
	''' <param name="appName">The application resource file to read.</param>
	''' <returns>The localized resource or the resource key if missing.</returns>
	''' <remarks></remarks>
    Public Shared Function GetResourceValue(ByVal keyval As String, _
    ByVal appName As String) As String

        ' A Nothing key gives "". Any exception from the lookup is swallowed, and the key itself
        ' is returned as the text.
        If IsNothing(keyval) Then Return String.Empty
        Try
            ' An appName of Nothing also equals "" here, so both fall back to the configured
            ' ApplicationName.
            If appName = "" Then
                appName = Configuration.ApplicationSettings. _
                    Current.GetAppSetting(Configuration. _
                    ApplicationSettings.ConfigurationKey.ApplicationName)
            End If

            Dim obj As Object = HttpContext.GetGlobalResourceObject( _
                                appName, keyval)
            If Not obj Is Nothing Then
                Return obj.ToString
            End If
        Catch

        End Try

        Return keyval

    End Function

    ''' <summary>
    ''' Returns a text string with all Html embeded locale-dependent resource keys
    ''' in the keyval string with their resource value if exists. 
    ''' </summary>
    ''' <param name="keyval">The resource string to lookup embedded in Html.</param>
    ''' <returns>The localized resources embedded in the string.</returns>
    ''' <remarks>This function could be used to translate the embedded resources in the string or text blob to a paragraph of Html.</remarks>
    Public Shared Function ExpandResourceValue(ByVal keyval As String) As String

        If keyval Is Nothing Then Return ""

        Dim AppName As String = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.ApplicationName)

        Dim RetVal As String = keyval

        ' Matches each "{...}" placeholder lazily, so "{a} and {b}" yields two matches, not one
        ' spanning both.
        Dim oregex As New Regex("\{([\s\S]*?)\}")
        Dim omatches As MatchCollection = oregex.Matches(keyval)

        For Each Match As Match In omatches
            Try
                ' The key is the match with braces trimmed from both ends. For example, "{Save}"
                ' looks up "Save".
                Dim obj As Object = HttpContext.GetGlobalResourceObject(AppName, Match.Value.ToString.Trim(New Char() {"{"c, "}"c}))

                If Not (obj Is Nothing OrElse Match.Value Is Nothing) Then
                    ' Replace swaps every copy of this placeholder at once. Placeholders with no
                    ' resource stay in the text as "{key}".
                    RetVal = RetVal.Replace(Match.Value.ToString, obj.ToString)
                End If
            Catch ex As Exception
            End Try
        Next

        Return RetVal

    End Function

#End Region

End Class
End Namespace
