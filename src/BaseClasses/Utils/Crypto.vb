Namespace BaseClasses.Utils
''' <summary>
''' Encrypts and decrypts the values the library hands out and reads back: URL parameters
''' (BasePage.GetDecryptedURLParameter) and serialised values (NetUtils.Encrypt and Decrypt).
''' AES with a key derived from the EncryptionKey setting (the application name when that is not
''' set); with includeSession the session id is part of the key, so the text is good for one
''' session only. The result is Base64 text.
''' </summary>
Public Class Crypto

	Private Shared ReadOnly Salt As Byte() = System.Text.Encoding.UTF8.GetBytes("BaseClasses.Utils.Crypto")

	Public Sub New()
	End Sub

	Public Function Encrypt(ByVal source As String, ByVal includeSession As Boolean) As String
		If source Is Nothing Then Return Nothing
		Using aes As System.Security.Cryptography.Aes = CreateAlgorithm(includeSession)
			aes.GenerateIV()
			Using enc As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
				Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(source)
				Dim cipher As Byte() = enc.TransformFinalBlock(plain, 0, plain.Length)
				Dim result(aes.IV.Length + cipher.Length - 1) As Byte
				Array.Copy(aes.IV, 0, result, 0, aes.IV.Length)
				Array.Copy(cipher, 0, result, aes.IV.Length, cipher.Length)
				Return Convert.ToBase64String(result)
			End Using
		End Using
	End Function

	Public Function Decrypt(ByVal source As String, ByVal includeSession As Boolean) As String
		If source Is Nothing Then Return Nothing
		Dim data As Byte() = Convert.FromBase64String(source)
		Using aes As System.Security.Cryptography.Aes = CreateAlgorithm(includeSession)
			Dim iv(aes.BlockSize \ 8 - 1) As Byte
			Array.Copy(data, 0, iv, 0, iv.Length)
			aes.IV = iv
			Using dec As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor()
				Dim plain As Byte() = dec.TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
				Return System.Text.Encoding.UTF8.GetString(plain)
			End Using
		End Using
	End Function

	''' <summary>
	''' The decrypted value of a query string parameter; Nothing when the request lacks it.
	''' </summary>
	Public Function GetDecryptedURLParameter(ByVal name As String, ByVal request As System.Web.HttpRequest) As String
		Dim value As String = request.QueryString(name)
		If value Is Nothing Then Return Nothing
		Return Decrypt(value, False)
	End Function

	Private Function CreateAlgorithm(ByVal includeSession As Boolean) As System.Security.Cryptography.Aes
		Dim settings As Configuration.ApplicationSettings = Configuration.ApplicationSettings.Current
		Dim secret As String = settings.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.EncryptionKey)
		If String.IsNullOrEmpty(secret) Then secret = settings.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.ApplicationName)
		If secret Is Nothing Then secret = ""
		If includeSession AndAlso System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Session IsNot Nothing Then
			secret &= "|" & System.Web.HttpContext.Current.Session.SessionID
		End If
		Dim aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
		Using kdf As New System.Security.Cryptography.Rfc2898DeriveBytes(secret, Salt, 1000)
			aes.Key = kdf.GetBytes(32)
		End Using
		Return aes
	End Function

End Class
End Namespace
