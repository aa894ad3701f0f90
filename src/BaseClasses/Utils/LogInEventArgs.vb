' Carries one sign-in or sign-out step from a security mode to its listener: the kind of step, the
' user's ID and name, whether that user counts as signed in, and a Cancel flag. Every value can be
' read and written, so a listener can change the object and the caller reads it back after the
' call.
Namespace BaseClasses.Utils
''' <summary>
''' The sign-in and sign-out steps a security mode reports through LogInEventArgs.
''' </summary>
Public Enum Events
	LoggingIn
	LoggedIn
	LoggingOut
	LoggedOut
	''' <summary>
	''' SettingIn and SetIn bracket setting a user without a password; LoggingIn and LoggedIn
	''' bracket a password check.
	''' </summary>
	SettingIn
	SetIn
End Enum

Public Class LogInEventArgs
    Inherits EventArgs
	
	Private _eventType as Events
	Private _loggedInUserID as String
	Private _loggedInUserName as String
	Private _loggedIn as Boolean = False
	''' <summary>
	''' Cancel starts False. When a listener sets it during SettingIn or LoggingOut,
	''' RoleBasedSecurity's SetUser or Logout returns False.
	''' </summary>
	Private _cancel as Boolean = False
	
	Public Property Cancel() as Boolean
		Get
			Return _cancel
		End Get
		
		Set(ByVal newValue as Boolean)
			_cancel = newValue
		End Set
	End Property
	
	Public Property LoggedInUserID() As String 
		Get
			Return _loggedInUserID
		End Get
		
		Set(ByVal newValue As String)
			_loggedInUserID = newValue
		End Set
	End Property
	
	Public Property LoggedInUserName() As String
		Get
			Return _loggedInUserName
		End Get
		
		Set(ByVal newValue as String)
			_loggedInUserName = newValue
		End Set
	End Property
	
	Public Property LoggedIn() As Boolean
		Get
			Return _loggedIn
		End Get
		
		Set(ByVal newValue as Boolean)
			_loggedIn = newValue
		End Set
	End Property
	
	Public Property EventType() as Events
		Get
			Return _eventType
		End Get
		
		Set(ByVal newValue As Events)
			_eventType = newValue
		End Set
	End Property
	
	Public Sub New(ByVal eventType as Events, ByVal userID As String, ByVal userName As String, ByVal loggedIn As Boolean)
		MyBase.New()
		
		_loggedInUserID = userID
		_loggedInUserName = userName
		_loggedIn = loggedIn
		_eventType = eventType
	End Sub
	
	Public Sub New(ByVal eventType as Events)
		' Leaves the ID and name empty and LoggedIn False, for steps where no user name is known.
		Me.New(eventType, "", "", False)
	End Sub	
	
End Class
End Namespace
