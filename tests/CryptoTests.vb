Imports System.Web
Imports BaseClasses.Utils

''' <summary>
''' Part 3: encryption of serialised values (NetUtils.Encrypt and Decrypt) and URL parameters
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

    <Fact>
    Public Sub TheSameValueEncryptsDifferentlyEachTimeAndACutTextIsRefused()
        If RunHosted(Me, NameOf(TheSameValueEncryptsDifferentlyEachTimeAndACutTextIsRefused)) Then Return
        Dim first As String = NetUtils.Encrypt("42")
        Assert.NotEqual(first, NetUtils.Encrypt("42"))
        Dim bytes As Byte() = Convert.FromBase64String(first)
        Assert.ThrowsAny(Of Exception)(Function() NetUtils.Decrypt(Convert.ToBase64String(bytes, 0, bytes.Length - 1)))
    End Sub

End Class
