' Validator for US state entries: empty or missing values pass, and other values are handed to the
' shared IsValidValue. IsValidValue is usable without an instance. Browser-side checking goes
' through the script function set in the constructor.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:UsaStateValidator runat=server></{0}:UsaStateValidator>"), DefaultProperty("Text")> _
    Public Class UsaStateValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_UsaStateValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value)
        End Function

        Shared Public Function IsValidValue( usaStateParam As String ) as Boolean
            Return true
        End Function

#End Region
        
    End Class 'UsaStateValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
