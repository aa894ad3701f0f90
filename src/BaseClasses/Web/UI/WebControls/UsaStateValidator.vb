' Checks a state value on the server and names a client function in the constructor; Nothing or
' empty input passes, and any other value is judged by the shared IsValidValue, which as shown
' accepts every string.
Imports System.ComponentModel
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator to validate
  '''	USA states.
  ''' <seealso cref="StandardClientDateValidator">
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:UsaStateValidator runat=server></{0}:UsaStateValidator>"), DefaultProperty("Text")> _
  Public Class UsaStateValidator
    Inherits BaseValidator

    Public Sub New()
      Me.ClientValidationFunction = "Fev_UsaStateValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Dim ValueToValidate As String = GetValueToValidate()
      If IsNothing(ValueToValidate) OrElse ValueToValidate = "" Then
        Return True
      End If

      Return IsValidValue(ValueToValidate)

    End Function

    ''' <summary>
    ''' Shared, so it can be used without creating a validator instance.
    ''' </summary>
    Public Shared Function IsValidValue(ByVal usaStateParam As String) As Boolean
      Return True
    End Function

  End Class

End Namespace
