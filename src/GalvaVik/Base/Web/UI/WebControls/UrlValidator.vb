#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:UrlValidator runat=server></{0}:UrlValidator>"), DefaultProperty("Text")> _
    Public Class UrlValidator
        Inherits BaseGalvaVikValidator

        ''' <summary>
        ''' The longest matching prefix wins, so "https" is found even where "http" also matches.
        ''' </summary>
        Public Shared ReadOnly ALL_PROTOCOLS As String = "http,https,ftp,mailto,news"

#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_UrlValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value, ALL_PROTOCOLS) Or IsValidValue("http://" & value, ALL_PROTOCOLS)
        End Function

        Shared Public Function IsValidValue( ByVal urlParam As String, ByVal acceptedProtocols As String ) As Boolean
            If IsNothing(urlParam) OrElse urlParam.Trim.Length < 1 Then
                Return False
            End If

            ' A missing or blank protocol list falls back to all supported protocols.
            If IsNothing(acceptedProtocols) OrElse acceptedProtocols.Trim.Length < 1 Then
                acceptedProtocols = ALL_PROTOCOLS
            End If

            Try
                urlParam = urlParam.ToLower(CultureInfo.InvariantCulture)
                acceptedProtocols = acceptedProtocols.ToLower(CultureInfo.InvariantCulture)

                Dim protocol As String
                Dim protocols() As String = acceptedProtocols.Split(New [Char]() {","c})
                Dim protocolFoud As String = Nothing

                For Each protocol In protocols
                    ' Blank entries, such as those from doubled commas, are skipped.
                    If Not IsNothing(protocol) AndAlso protocol.Trim.Length > 0 Then
                        If urlParam.StartsWith(protocol) AndAlso (IsNothing(protocolFoud) OrElse protocol.Length > protocolFoud.Length) Then
                            protocolFoud = protocol
                        End If
                    End If
                Next protocol

                If IsNothing(protocolFoud) Then
                    Return False
                End If

                ' Relative or malformed text makes the Uri constructor throw, and the Catch turns
                ' that into False.
                Dim uriObject As Uri = New Uri(urlParam)
                Dim uriScheme As String
                Select Case protocolFoud
                    Case "http"
                        uriScheme = System.Uri.UriSchemeHttp
                    Case "https"
                        uriScheme = System.Uri.UriSchemeHttps
                    Case "ftp"
                        uriScheme = System.Uri.UriSchemeFtp
                    Case "mailto"
                        uriScheme = System.Uri.UriSchemeMailto
                    Case "news"
                        uriScheme = System.Uri.UriSchemeNews
                    ' A protocol from the list with no case here is rejected even though it
                    ' matched the prefix.
                    Case Else
                        Return False
                End Select

                If uriObject.Scheme <> uriScheme Then
                    Return False
                End If

            Catch
                Return False
            End Try

            Return True
        End Function

#End Region

    End Class 'UrlValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
