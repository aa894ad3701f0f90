Imports BaseClasses.Utils

''' <summary>Part 3: encryption of serialised values and URL parameters (BaseClasses.Utils.Crypto).</summary>
Public Class CryptoTests

    <Fact>
    Public Sub AnEncryptedValueComesBackFromItsText()
        If RunHosted(Me, NameOf(AnEncryptedValueComesBackFromItsText)) Then Return
        Dim c As New Crypto()
        Dim text As String = c.Encrypt("<rootnode><Column>ProductName</Column></rootnode>", False)
        Assert.DoesNotContain("ProductName", text)
        Assert.Equal("<rootnode><Column>ProductName</Column></rootnode>", c.Decrypt(text, False))
    End Sub

    <Fact>
    Public Sub TheSameValueEncryptsDifferentlyEachTimeAndACutTextIsRefused()
        If RunHosted(Me, NameOf(TheSameValueEncryptsDifferentlyEachTimeAndACutTextIsRefused)) Then Return
        Dim c As New Crypto()
        Dim first As String = c.Encrypt("42", False)
        Assert.NotEqual(first, c.Encrypt("42", False))
        Dim bytes As Byte() = Convert.FromBase64String(first)
        Assert.ThrowsAny(Of Exception)(Function() c.Decrypt(Convert.ToBase64String(bytes, 0, bytes.Length - 1), False))
    End Sub

End Class
