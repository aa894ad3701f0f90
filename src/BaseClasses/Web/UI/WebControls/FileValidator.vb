' Validates a control's value on the server and names a browser-side function for client checks.
' Blank values pass, and all other text is handed to the shared IsValidValue.
Imports System.ComponentModel
Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls

	<DefaultProperty("Text")> _
	<ToolboxData("<{0}:FileValidator runat=server></{0}:FileValidator>")> _
	Public Class FileValidator
		Inherits BaseValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_FileValidatorEvaluateIsValid"
        End Sub

        ''' <summary>
        ''' Nothing or empty text counts as valid, so an unfilled optional field never fails. Any
        ''' other text passes too, because IsValidValue returns True whatever it is given, including
        ''' Nothing.
        ''' </summary>
        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = MyBase.GetValueToValidate()
            If value Is Nothing OrElse value = "" Then
                Return True
            End If

            Return IsValidValue(value)
        End Function

        Public Overloads Shared Function IsValidValue(ByVal fileParam As String) As Boolean
            ' Leave this up to developer.
            Return True
        End Function

    End Class

End Namespace
