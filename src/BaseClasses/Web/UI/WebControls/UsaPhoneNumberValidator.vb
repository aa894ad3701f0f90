' Checks a phone number on the server, with client checking through the function named in the
' constructor; Nothing or empty input passes and anything else goes to the shared IsValidValue,
' which as shown returns True for every string.
Imports System.ComponentModel
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator to validate
  '''	USA phone numbers.
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:UsaPhoneNumberValidator runat=server></{0}:UsaPhoneNumberValidator>"), DefaultProperty("Text")> _
  Public Class UsaPhoneNumberValidator
    Inherits BaseValidator

    Public Sub New()
      Me.ClientValidationFunction = "Fev_UsaPhoneNumberValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Dim ValueToValidate As String = GetValueToValidate()
      If IsNothing(ValueToValidate) OrElse ValueToValidate = "" Then
        Return True
      End If

      Return IsValidValue(ValueToValidate)

    End Function

    ''' <summary>
    ''' Shared, so other code can test a value without a validator instance.
    ''' </summary>
    Public Shared Function IsValidValue(ByVal usaPhoneNumberParam As String) As Boolean
      Return True
    End Function

  End Class

End Namespace
