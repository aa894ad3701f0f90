' Validator for image input: empty or missing values pass, and any other value goes to the shared
' IsValidValue. IsValidValue can also be called on its own, without a validator instance. The
' browser-side check uses the script function named in the constructor.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:ImageValidator runat=server></{0}:ImageValidator>"), DefaultProperty("Text")> _
    Public Class ImageValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_ImageValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value)
        End Function

        Shared Public Function IsValidValue( imageParam As String ) as Boolean
            Return true
        End Function

#End Region
        
    End Class 'ImageValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
