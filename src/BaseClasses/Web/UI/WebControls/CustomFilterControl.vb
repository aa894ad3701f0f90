' Supplies a filter control, derived from BaseFilterControl, that holds a field name and an
' operator string as bindable properties and keeps them across postbacks in view state. Nothing
' else in the class reads the two values.
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

  <ToolboxData("<{0}:CustomFilterControl runat=server></{0}:CustomFilterControl>")> _
  Public Class CustomFilterControl
      Inherits BaseFilterControl

    Private _Field As String

    <Bindable(true), Category("Behavior")> _
    Public Property Field() As String
        Get
          Return _Field
        End Get
        Set(ByVal value As String)
            _Field = value
        End Set
     End Property
    Private _Operator As String

    <Bindable(true), Category("Behavior")> _
    Public Property FilterOperator() As String    
        Get
          Return _Operator
        End Get
        Set(ByVal value As String)
            _Operator = value
        End Set
     End Property
    Protected Overrides Sub LoadViewState(ByVal savedState as Object)
      MyBase.LoadViewState(savedState)
      ' Restore control level ViewState variables here 
      Me._Field = ViewStateUtils.GetString(ViewState, "Field", Nothing)
      Me._Operator = ViewStateUtils.GetString(ViewState, "Operator", Nothing)
    End Sub

    Protected Overrides Function SaveViewState() as Object
      ' Save control level ViewState variables here
      ViewStateUtils.SaveItem(ViewState, "Field", Me._Field, CType(Nothing, String))
      ' Both values must be in the bag before the base call serializes it, or they would be lost
      ' on the next postback.
      ViewStateUtils.SaveItem(ViewState, "Operator", Me._Operator, CType(Nothing, String))
      Return MyBase.SaveViewState()
    End Function

  End Class ' End CustomFilterControl class definition
End Namespace
