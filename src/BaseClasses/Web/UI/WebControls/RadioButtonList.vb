' Tracks the selection value a radio button list started with, so callers can tell whether the
' user changed it. The baseline is kept in a string field that is carried across postbacks in view
' state. ResetInitialValue makes the current selection the new baseline.
Imports System.Web.UI.WebControls
Imports BaseClasses.Web.UI
Imports System.Web.UI
Imports System.ComponentModel

Namespace BaseClasses.Web.UI.WebControls

  <ToolboxData("<{0}:RadioButtonList runat=server></{0}:RadioButtonList>")> _
  Public Class RadioButtonList
    Inherits System.Web.UI.WebControls.RadioButtonList
    Implements BaseClasses.ITracksInitialValue

#Region "Current/Initial Value properties"

    Private _InitialValue As String


    Public Overridable Function IsInitialValueCurrentValue() As Boolean _
    Implements BaseClasses.ITracksInitialValue.IsInitialValueCurrentValue
      ' Object.Equals compares the two strings by value and treats two Nothing values as equal.
      If System.Object.Equals(Me.InitialValue, Me.SelectedValue) Then
        Return True
      Else
        Return False
      End If
    End Function

    Public Overridable Sub ResetInitialValue() _
    Implements BaseClasses.ITracksInitialValue.ResetInitialValue
      Me.InitialValue = Me.SelectedValue
    End Sub

    Public Overridable Property InitialValue() As Object _
    Implements BaseClasses.ITracksInitialValue.InitialValue

      Get
        Return _InitialValue
      End Get
      Set(ByVal value As Object)
        _InitialValue = CType(value, String)
      End Set

    End Property

    Public Overridable Property CurrentValue() As Object _
    Implements BaseClasses.ITracksInitialValue.CurrentValue

      Get
        Return Me.SelectedValue
      End Get
      Set(ByVal value As Object)
        Me.SelectedValue = CType(value, String)
      End Set

    End Property

#End Region

    Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
    Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
      Get
        ' The wrapper is created once, on first access, and reused after that.
        If IsNothing(_HtmlAttributes) Then
          _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Me.Attributes)
        End If
        Return _HtmlAttributes
      End Get
    End Property

    Public Sub New()
      MyBase.New()
    End Sub

    Protected Overloads Overrides Sub LoadViewState(ByVal savedState As Object)
      MyBase.LoadViewState(savedState)
      ' This runs after the base load so that the ViewState bag is already restored. The value
      ' falls back to Nothing when it was never saved.
      _InitialValue = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "InitialValue", Nothing)
    End Sub

    Protected Overloads Overrides Function SaveViewState() As Object
      ' The value must be stored before MyBase.SaveViewState serializes the bag, or it would not
      ' persist.
      BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "InitialValue", _InitialValue, Nothing)
      Return MyBase.SaveViewState()
    End Function
  End Class

End Namespace
