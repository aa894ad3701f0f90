Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Utils

Namespace BaseClasses.Web.UI.WebControls

  ''' <summary>
  ''' Server-side evaluation function calls Page.GetRecordControl to find the 
  ''' record control that contains this validator and calls its ValidateData 
  ''' method to determine if the live values represent a valid state.
  ''' </summary>
  <ToolboxData("<{0}:RecordControlCustomValidator runat=server></{0}:RecordControlCustomValidator>")> _
  Public Class RecordControlCustomValidator
    Inherits BaseValidator

    Protected Overrides Function EvaluateIsValid() As Boolean
      ' A disabled validator, or one with no enclosing record component, always reports valid.
      If Me.Enabled Then
        Dim rc As IRecordComponent = MiscUtils.GetRecordComponent(Me, True)
        If Not IsNothing(rc) Then
          ' The record component decides validity; this validator is passed so it can be told
          ' which validator is asking.
          Return rc.ValidateData(Me)
        End If
      End If
      Return True
    End Function

  End Class

End Namespace
