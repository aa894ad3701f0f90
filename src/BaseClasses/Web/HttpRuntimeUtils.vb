' Looks up strings in the System.Web resource table of the assembly that holds HttpRuntime, and
' can format them with arguments. One private instance owns the ResourceManager and creates it on
' the first lookup. Every FormatResourceString overload goes through that instance. Each overload
' returns Nothing instead of formatting when the key yields no string.
Option Strict On
Namespace BaseClasses.Web
Friend NotInheritable Class HttpRuntimeUtils

	Private Shared Instance As New HttpRuntimeUtils()
	Private _resourceManager As System.Resources.ResourceManager

	' Force usage of Instance
	Private Sub New()
	End Sub

	Private Function GetResourceStringFromResourceManager(ByVal key As String) As String
		If (_resourceManager Is Nothing) Then
			' Locking on the single instance and testing again inside the lock stops two first
			' callers from both creating the ResourceManager.
			SyncLock Me
				If (_resourceManager Is Nothing) Then
					_resourceManager = New System.Resources.ResourceManager("System.Web", GetType(System.Web.HttpRuntime).Module.Assembly)
				End If
			End SyncLock
		End If

		' A Nothing culture means the current UI culture. An unknown key gives Nothing, and so does
		' a runtime without that resource table (Mono's System.Web has none).
		Try
			Return _resourceManager.GetString(key, Nothing)
		Catch ex As System.Resources.MissingManifestResourceException
			Return Nothing
		End Try

	End Function
	
	Private Shared Function GetResourceString(ByVal key As String) As String
		Return Instance.GetResourceStringFromResourceManager(key)
	End Function
	
	Friend Shared Function FormatResourceString(ByVal key As String) As String
		Return GetResourceString(key)
	End Function
	
	Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String) As String
		Dim resourceFormat As String = GetResourceString(key)
		' Without this check, String.Format would throw ArgumentNullException on a missing
		' resource. Callers must handle Nothing instead.
		If (resourceFormat Is Nothing) Then
			Return Nothing
		End If
		Return String.Format(resourceFormat, arg0)
	End Function
	
	Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String, ByVal arg1 As String) As String
		Dim resourceFormat As String = GetResourceString(key)
		If (resourceFormat Is Nothing) Then
			Return Nothing
		End If
		Return String.Format(resourceFormat, arg0, arg1)
	End Function
	
	Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String, ByVal arg1 As String, ByVal arg2 As String) As String
		Dim resourceFormat As String = GetResourceString(key)
		If (resourceFormat Is Nothing) Then
			Return Nothing
		End If
		Return String.Format(resourceFormat, arg0, arg1, arg2)
	End Function
	
	''' <summary>
	''' The args fill {0}, {1} and so on in order. A format that needs more arguments than are given
	''' throws FormatException.
	''' </summary>
	Friend Shared Function FormatResourceString(ByVal key As String, ByVal args() As String) As String
		Dim resourceFormat As String = GetResourceString(key)
		If (resourceFormat Is Nothing) Then
			Return Nothing
		End If
		Return String.Format(resourceFormat, args)
	End Function
	
End Class
End Namespace
