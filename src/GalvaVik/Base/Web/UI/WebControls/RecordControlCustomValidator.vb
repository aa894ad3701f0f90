' Validator that hands validation to the record component that MiscUtils.GetRecordComponent finds
' for it, so that component decides the result. No browser-side function is set.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:RecordControlCustomValidator runat=server></{0}:RecordControlCustomValidator>")> _
    Public Class RecordControlCustomValidator
        Inherits BaseGalvaVikValidator

#Region " Class Methods "

        Public Sub New()
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean

            ' A disabled validator, or one with no record component, reports valid.
            If Enabled Then
                Dim recordControlComponent As IRecordComponent = GalvaVik.Base.Utils.MiscUtils.GetRecordComponent(Me, True)

                If Not IsNothing(recordControlComponent) Then
                    Return recordControlComponent.ValidateData(Me)
                End If
            End If

            Return True
        End Function

#End Region
    End Class 'RecordControlCustomValidator
    
End Namespace 'GalvaVik.Base.Web.UI.WebControls
