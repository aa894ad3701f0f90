' Validator for US phone numbers: empty or missing values pass, and other values are passed to the
' shared IsValidValue. IsValidValue is static, so other code can call it without an instance. The
' browser check is the script function named in the constructor.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:UsaPhoneNumberValidator runat=server></{0}:UsaPhoneNumberValidator>"), DefaultProperty("Text")> _
    Public Class UsaPhoneNumberValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_UsaPhoneNumberValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value)
        End Function

        Shared Public Function IsValidValue( usaPhoneNumberParam As String ) as Boolean
            Return true
        End Function

#End Region
        
    End Class 'UsaPhoneNumberValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
