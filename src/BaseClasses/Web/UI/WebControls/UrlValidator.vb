Imports System.ComponentModel
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator.
  '''	Validates that field contains a URL with an accepted protocol.
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:UrlValidator runat=server></{0}:UrlValidator>"), DefaultProperty("Text")> _
  Public Class UrlValidator
    Inherits BaseValidator

    Public Shared ReadOnly ALL_PROTOCOLS As String = "http,https,ftp,mailto,news"

    Public Sub New()
      Me.ClientValidationFunction = "Fev_UrlValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean

      Dim ValueToValidate As String = GetValueToValidate()
      ' Empty input passes; whether a value is required is not checked here.
      If IsNothing(ValueToValidate) OrElse ValueToValidate = "" Then
        Return True
      End If

      ' Valid either as entered or with the http protocol prepended.
      Return IsValidValue(ValueToValidate, ALL_PROTOCOLS) Or IsValidValue("http://" + ValueToValidate, ALL_PROTOCOLS)

    End Function

    Public Shared Function IsValidValue(ByVal urlParam As String, ByVal acceptedProtocols As String) As Boolean
      ' A blank URL fails here, even though EvaluateIsValid lets empty input through.
      If IsNothing(urlParam) OrElse urlParam.Trim.Length < 1 Then
        Return False
      End If

      ' A blank protocol list falls back to all five supported protocols.
      If IsNothing(acceptedProtocols) OrElse acceptedProtocols.Trim.Length < 1 Then
        acceptedProtocols = ALL_PROTOCOLS
      End If

      Try
        ' We want to use a case-insensitive compare for the scheme and also ..
        '   ... Uri.Scheme always returns with a lower case string, so we'll convert the url to all lower case
        ' Currently in our ToString() methods, we convert EnumerationValue's to
        ' lower case as well so we're good from the start.
        urlParam = urlParam.ToLower(CultureInfo.InvariantCulture)
        Dim currentProtocol As String
        Dim currentProtocolStr As String

        ' Create an array of lower-case strings of the accepted protocols
        Dim s() As String = acceptedProtocols.ToLower(CultureInfo.InvariantCulture).Split(","c)

        Dim u As Uri

        ' We'll check each accepted protocol to see if the url starts with
        ' its URI representation.  We can't simply create a URI and check
        ' the scheme becuase we don't set a base and it will throw an exception
        ' even when the url is a valid relative url.
        For Each currentProtocol In s
          If Not IsNothing(currentProtocol) AndAlso currentProtocol.Trim.Length > 0 AndAlso urlParam.StartsWith(currentProtocol) AndAlso (IsNothing(currentProtocolStr) OrElse currentProtocol.Length > currentProtocolStr.Length) Then
            currentProtocolStr = currentProtocol
          End If
        Next

        If IsNothing(currentProtocolStr) Then
          Return False
        End If

        ' If we found one, then create a url and check if it is a valid url with
        ' the correct protocol.
        u = New Uri(urlParam)

        Dim schemeString As String
        ' Only these five names map to a scheme; any other matched protocol fails.
        Select Case currentProtocolStr
          Case "http"
            schemeString = Uri.UriSchemeHttp
          Case "https"
            schemeString = Uri.UriSchemeHttps
          Case "ftp"
            schemeString = Uri.UriSchemeFtp
          Case "mailto"
            schemeString = Uri.UriSchemeMailto
          Case "news"
            schemeString = Uri.UriSchemeNews
          Case Else
            Return False
        End Select
        If u.Scheme <> schemeString Then
          Return False
        End If

      Catch
        ' If the URI(string) constructor throws an exception, then it is not a valid
        ' URL and the url is not valid.
        Return False
      End Try

      Return True

    End Function

  End Class

End Namespace
