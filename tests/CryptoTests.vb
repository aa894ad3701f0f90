Imports System.Web
Imports BaseClasses.Utils

''' <summary>
''' Encryption of serialised values (NetUtils.Encrypt and Decrypt) and URL parameters
''' (Crypto.GetDecryptedURLParameter, as BasePage asks it) through Crypto.
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub AnEncryptedValueComesBackFromItsText()
        If RunHosted(Me, NameOf(AnEncryptedValueComesBackFromItsText)) Then Return
        Dim text As String = NetUtils.Encrypt("<rootnode><Column>ProductName</Column></rootnode>")
        Assert.DoesNotContain("ProductName", text)
        Assert.Equal("<rootnode><Column>ProductName</Column></rootnode>", NetUtils.Decrypt(text))
    End Sub

    <Fact>
    Public Sub AnEncryptedUrlParameterIsReadBackAndAMissingOneIsNothing()
        If RunHosted(Me, NameOf(AnEncryptedUrlParameterIsReadBackAndAMissingOneIsNothing)) Then Return
        Dim query As String = "ProductID=" & HttpUtility.UrlEncode(NetUtils.Encrypt("3"))
        ' What BasePage.GetDecryptedURLParameter asks of its request.
        Dim request As New HttpRequest("", "http://localhost/EditProducts.aspx", query)
        Assert.Equal("3", New Crypto().GetDecryptedURLParameter("ProductID", request))
        Assert.Null(New Crypto().GetDecryptedURLParameter("Other", request))
    End Sub

End Class
