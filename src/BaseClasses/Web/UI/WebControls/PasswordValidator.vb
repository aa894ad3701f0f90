' Checks a password on the server and hands MinLength and MaxLength to the client function set in
' the constructor. Empty or Nothing input passes; any other value goes to the shared IsValidValue,
' whose result alone decides the server check and which, as shown, returns True for every string.
Imports System.ComponentModel
Imports BaseClasses.Resources.RU
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator.
  '''	Validates that the password meets complexity constraints.
  ''' <seealso cref="StandardDateValidator">
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:PasswordValidator runat=server></{0}:PasswordValidator>"), DefaultProperty("Text")> _
  Public Class PasswordValidator
    Inherits BaseValidator

    Public Sub New()
      Me.ClientValidationFunction = "Fev_PasswordValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Dim ValueToValidate As String = GetValueToValidate()
      If IsNothing(ValueToValidate) OrElse ValueToValidate = "" Then
        Return True
      End If

      Return IsValidValue(ValueToValidate)

    End Function

    ''' <summary>
    ''' Shared, so it can be called without a validator instance; the length properties are not
    ''' consulted here.
    ''' </summary>
    Public Shared Function IsValidValue(ByVal passwordParam As String) As Boolean
      Return True
    End Function

    <DefaultValue("6"), _
    Bindable(True), _
    Category("Behavior")> _
    Public Property MinLength() As String
      Get
        Return Me._MinLength
      End Get
      Set(ByVal Value As String)

        ' Nothing is stored as an empty string, which is accepted; any other value must satisfy
        ' IsNumeric or the setter throws before the field changes.
        If IsNothing(Value) Then
          Value = ""
        End If

        If Value <> "" AndAlso Not IsNumeric(Value) Then
          Throw New ArgumentOutOfRangeException("value", Value, GetErrMsg(MustBeNumeric))
        Else
          Me._MinLength = Value
        End If
      End Set
    End Property
    Dim _MinLength As String = "6"

    ' The maximun length of the password.
    <DefaultValue(""), _
    Category("Behavior"), _
    Bindable(True)> _
    Public Property MaxLength() As String
      Get
        Return Me._MaxLength
      End Get
      Set(ByVal Value As String)

        ' Same rule as MinLength, but the field starts as Nothing, so until it is set MaxLength
        ' returns Nothing rather than an empty string.
        If IsNothing(Value) Then
          Value = ""
        End If

        If Value <> "" AndAlso Not (IsNumeric(Value)) Then
          Throw New ArgumentOutOfRangeException("value", Value, GetErrMsg(MustBeNumeric))
        Else
          Me._MaxLength = Value
        End If
      End Set
    End Property
    Dim _MaxLength As String

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
      MyBase.AddAttributesToRender(writer)

      ' Both are written exactly as stored strings, so the rendered MinLength is 6 unless changed.
      writer.AddAttribute("MinLength", Me.MinLength)
      writer.AddAttribute("MaxLength", Me.MaxLength)

    End Sub

  End Class

End Namespace
