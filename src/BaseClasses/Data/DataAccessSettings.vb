' Keeps signed-in user details in a per-thread Hashtable. Each thread lazily gets its own instance
' from Current, and the typed properties read and write entries keyed by the boxed Settings
' values.
Namespace BaseClasses.Data

''' <summary>
''' Class that returns Thread specific settings for this Application 
''' </summary>
	Public Class DataAccessSettings
		Inherits Hashtable

#Region "Constructors/Destructors"

		Public Enum Settings
			SignedInUserId = 0
			SignedInUserName = 1
		End Enum

		Public Shared ReadOnly Property Current() As DataAccessSettings
			Get
				' The instance is created here rather than in an initializer, because a
				' ThreadStatic field starts as Nothing on every thread.
				If (IsNothing(ThreadInstance)) Then
					ThreadInstance = New DataAccessSettings()
				End If

				Return ThreadInstance

			End Get
		End Property


		Protected Sub New()

		End Sub

#End Region

#Region "Properties"


		Public Property SignedInUserId() As String
			Get
				' A key that was never set on this thread yields Nothing.
				Return DirectCast(Me.Item(Settings.SignedInUserId), String)
			End Get
			Set(ByVal Value As String)
				Me.Item(Settings.SignedInUserId) = Value
			End Set
		End Property


		Public Property SignedInUserName() As String
			Get
				Return DirectCast(Me.Item(Settings.SignedInUserName), String)
			End Get
			Set(ByVal Value As String)
				Me.Item(Settings.SignedInUserName) = Value
			End Set
		End Property

#End Region


#Region "Privates"

		''' <summary>
		''' Each thread sees its own copy of this field.
		''' </summary>
		<ThreadStatic()> _
	  Private Shared ThreadInstance As DataAccessSettings

#End Region

	End Class

End Namespace
