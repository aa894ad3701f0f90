' Checks a card number on the server and names the matching browser function. Blank input passes,
' and anything else must satisfy CreditCardNumberColumn.IsValidCardNumber.
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Data

Namespace BaseClasses.Web.UI.WebControls

	<DefaultProperty("Text")> _
	<ToolboxData("<{0}:CreditCardNumberValidator runat=server></{0}:CreditCardNumberValidator>")> _
	Public Class CreditCardNumberValidator
		Inherits BaseValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_CreditCardNumberValidatorEvaluateIsValid"
        End Sub

		Protected Overrides Function EvaluateIsValid() As Boolean
			Dim value As String = MyBase.GetValueToValidate()
			If value Is Nothing OrElse value = "" Then
				Return True
            End If

            ' Only a failed card-number check makes the validator invalid; blank input never
            ' reaches this check.
            If Not CreditCardNumberColumn.IsValidCardNumber(value) Then
                Return False
            End If

            Return True
        End Function

    End Class

End Namespace
