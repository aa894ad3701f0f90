' Validator for file input: empty or missing values pass, and any other value is decided by the
' shared IsValidValue. Other code can call IsValidValue without a validator instance. The browser
' side runs the script function set in the constructor.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:FileValidator runat=server></{0}:FileValidator>"), DefaultProperty("Text")> _
    Public Class FileValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_FileValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value)
        End Function

        Shared Public Function IsValidValue( fileParam As String ) as Boolean
            Return True
        End Function

#End Region
        
    End Class 'FileValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
