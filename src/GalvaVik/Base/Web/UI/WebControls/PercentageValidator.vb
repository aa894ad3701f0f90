' Number validator that also accepts a trailing percent sign. The sign is cut off, and the
' remaining text is checked by NumberValidator's decimal rules.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:PercentageValidator runat=server></{0}:PercentageValidator>"), DefaultProperty("Text")> _
    Public Class PercentageValidator
        Inherits NumberValidator

        ''' <summary>
        ''' Read once, when the type is first used, from the culture current on that thread.
        ''' </summary>
        Public Shared ReadOnly PercentSymbol As String

        Shared Sub New()
            PercentSymbol = NumberFormatInfo.CurrentInfo.PercentSymbol
        End Sub

        Public Sub New()
            Me.ClientValidationFunction = "Fev_PercentageValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid(ByVal value As String) As Boolean

            ' Example: "12.5 %" ends with the sign once trimmed and becomes "12.5 ", which the
            ' base trims again and accepts.
            If Not IsNothing(value) AndAlso value.Trim.EndsWith(PercentSymbol) Then
                value = value.Substring(0, value.LastIndexOf(PercentSymbol))
            End If

            Return MyBase.EvaluateIsValid(value)
        End Function
        
    End Class 'PercentageValidator    
    
End Namespace 'GalvaVik.Base.Web.UI.WebControls
