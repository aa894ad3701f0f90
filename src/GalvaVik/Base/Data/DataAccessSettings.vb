Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' A class to hold all global settings that need to be thread specific.
    ''' Use this class when required to access thread specific settings in
    ''' the server components.
    ''' </summary>
    Public Class DataAccessSettings
        Inherits Hashtable

        ''' <summary>
        ''' ThreadStatic with no initializer, which would run on one thread only; Current creates
        ''' each thread's instance lazily instead.
        ''' </summary>
        <ThreadStatic()> Private Shared ThreadInstance As DataAccessSettings
        Public Shared ReadOnly Property [Current]() As DataAccessSettings
            Get
                If IsNothing(ThreadInstance) Then
                    ThreadInstance = New DataAccessSettings
                End If
                Return ThreadInstance
            End Get
        End Property

        Public Enum Settings
            SignedInUserId
            SignedInUserName
        End Enum

        ''' <summary>
        ''' Protected so that code outside the class goes through Current.
        ''' </summary>
        Protected Sub New()
        End Sub

        Public Property SignedInUserId() As String
            Get
                ' Nothing until set on this thread, since Hashtable returns Nothing for a missing
                ' key.
                Return DirectCast(Me(Settings.SignedInUserId), String)
            End Get
            Set(ByVal Value As String)
                Me(Settings.SignedInUserId) = Value
            End Set
        End Property


        Public Property SignedInUserName() As String
            Get
                Return DirectCast(Me(Settings.SignedInUserName), String)
            End Get
            Set(ByVal Value As String)
                Me(Settings.SignedInUserName) = Value
            End Set
        End Property

    End Class


End Namespace
