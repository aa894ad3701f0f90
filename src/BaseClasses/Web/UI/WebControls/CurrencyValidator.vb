' Checks a currency amount by reusing NumberValidator's rules after dollar signs are removed, and
' sets its own client function name.
Imports BaseClasses.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel

Namespace BaseClasses.Web.UI.WebControls

	<DefaultProperty("Text")> _
	<ToolboxData("<{0}:CurrencyValidator runat=server></{0}:CurrencyValidator>")> _
	Public Class CurrencyValidator
		Inherits BaseClasses.Web.UI.WebControls.NumberValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_CurrencyValidatorEvaluateIsValid"
        End Sub

        ''' <summary>
        ''' Every "$" is removed, not only a leading one, so "$1$2" reaches the base check as "12".
        ''' Nothing is passed through unchanged.
        ''' </summary>
        Protected Overrides Function EvaluateIsValid(ByVal value As String) As Boolean
            If Not IsNothing(value) Then
                value = value.Replace("$", "")
            End If

            Return MyBase.EvaluateIsValid(value)
        End Function

	End Class

End Namespace
