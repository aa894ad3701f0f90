' Radio button list that records an initial SelectedValue so callers can test whether the
' selection changed, and adds a lazily created HtmlAttributes wrapper. The snapshot is kept in a
' field and copied into ViewState on save, so it survives postbacks while the selection itself
' stays in the base list's state.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:RadioButtonList runat=server></{0}:RadioButtonList>")> _
Public Class RadioButtonList
    Inherits System.Web.UI.WebControls.RadioButtonList
    Implements ITracksInitialValue

    ''' <summary>
    ''' Calling this after setting the selection makes IsInitialValueCurrentValue return True until
    ''' the user picks another item.
    ''' </summary>
    Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
        Me.InitialValue = Me.SelectedValue
    End Sub
    Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
        ' Object.Equals treats Nothing and "" as different, so before any reset an unset snapshot
        ' does not match an empty selection.
        Return System.Object.Equals(Me.InitialValue, Me.SelectedValue)
    End Function

	Private _InitialValue As String
	Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
		Get
			Return _InitialValue
		End Get
		Set(ByVal Value As Object)
			' CType uses VB string conversion, so a non-string value is stored as its string form.
			_InitialValue = CType(Value, String)
		End Set
	End Property

    Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
        Get
            Return Me.SelectedValue
        End Get
        Set(ByVal Value As Object)
            Me.SelectedValue = CType(Value, String)
        End Set
    End Property

	Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
	Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
		Get
			If IsNothing(_HtmlAttributes) Then
				_HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        ' Only the snapshot is persisted here; items and selection are restored by the base list.
        _InitialValue = CType(ViewState("InitialValue"), String)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ViewState("InitialValue") = _InitialValue
        Return MyBase.SaveViewState
    End Function

End Class

End Namespace
