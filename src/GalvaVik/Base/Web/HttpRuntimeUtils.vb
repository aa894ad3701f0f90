' Looks up message strings in System.Web's own resource table and fills in their placeholders, so
' errors raised with them read like the framework's own. One shared instance holds a
' ResourceManager created on first lookup; every FormatResourceString overload goes through
' GetResourceString and returns Nothing when the key is not found, without calling String.Format.
Option Strict On

Imports System.Resources
Imports System.Web

Namespace GalvaVik.Base.Web
Friend NotInheritable Class HttpRuntimeUtils

    Private _resourceManager As ResourceManager
    Private Shared Instance As New HttpRuntimeUtils()

    Private Sub New()
    End Sub

    Private Function GetResourceStringFromResourceManager(ByVal key As String) As String
        ' Double-checked: the outer test skips the lock once the manager exists, and the inner
        ' test stops two threads that both waited from creating it twice.
        If _resourceManager Is Nothing Then
            SyncLock Me
                If _resourceManager Is Nothing Then
                    _resourceManager = New ResourceManager("System.Web", GetType(HttpRuntime).Module.Assembly)
                End If
            End SyncLock
        End If
        ' A Nothing culture means the current UI culture is used.
        Return _resourceManager.GetString(key, Nothing)
    End Function

    Private Shared Function GetResourceString(ByVal key As String) As String
        Dim s As String = Instance.GetResourceStringFromResourceManager(key)
        Return s
    End Function

    Friend Shared Function FormatResourceString(ByVal key As String) As String
        Return GetResourceString(key)
    End Function

    Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String) As String
        Dim format As String = GetResourceString(key)
        If format Is Nothing Then
            Return Nothing
        End If
        Return String.Format(format, arg0)
    End Function

    Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String, ByVal arg1 As String) As String
        Dim format As String = GetResourceString(key)
        If format Is Nothing Then
            Return Nothing
        End If
        Return String.Format(format, arg0, arg1)
    End Function

    Friend Shared Function FormatResourceString(ByVal key As String, ByVal arg0 As String, ByVal arg1 As String, ByVal arg2 As String) As String
        Dim format As String = GetResourceString(key)
        If format Is Nothing Then
            Return Nothing
        End If
        Return String.Format(format, arg0, arg1, arg2)
    End Function

    Friend Shared Function FormatResourceString(ByVal key As String, ByVal args As String()) As String
        Dim format As String = GetResourceString(key)
        If format Is Nothing Then
            Return Nothing
        End If
        ' The cast passes the array as the argument list, so args(0) fills {0}, args(1) fills {1},
        ' and so on.
        Return String.Format(format, CType(args, Object()))
    End Function

End Class ' HttpRuntimeUtils
End Namespace
