' Server-side check that text typed into a TextBox is no longer than that TextBox's own MaxLength,
' with the browser-side check done by the script function named in the constructor. Controls that
' are not TextBoxes always pass, and so do TextBoxes with a MaxLength of zero or less.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace BaseClasses.Web.UI.WebControls

    <ToolboxData("<{0}:TextBoxMaxLengthValidator runat=server></{0}:TextBoxMaxLengthValidator>"), DefaultProperty("Text")> _
    Public Class TextBoxMaxLengthValidator
        Inherits BaseValidator

#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_TextBoxMaxLengthValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim targetControl As Control = GetControlToValidate()

            If TypeOf targetControl Is System.Web.UI.WebControls.TextBox Then
                Dim texBox As System.Web.UI.WebControls.TextBox = CType(targetControl, System.Web.UI.WebControls.TextBox)
                Dim value As string = GetValueToValidate()

                ' Example: with MaxLength 5, "abcdef" gives 5 < 6, so it is invalid. Len of
                ' Nothing is 0, so a missing value passes.
                If texBox.MaxLength > 0 AndAlso texBox.MaxLength < Len(value) Then
                    Return False
                End If
            End If

            Return True
        End Function

#End Region

    End Class 'TextBoxMaxLengthValidator
    
End Namespace 'BaseClasses.Web.UI.WebControls
