Option Strict On

#Region "Imports statements"

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Configuration


#End Region


Namespace GalvaVik.Base.Web.UI.WebControls
	''' <summary>
	'''     This class adds io script support to the {Repeater}
	''' </summary>
	<DefaultPropertyAttribute("DataSource"), DefaultEventAttribute("ItemCommand"), DesignerAttribute("GalvaVik.Base.Web.UI.Design.WebControls.RepeaterDesigner, BaseClasses"), ParseChildren(true), PersistChildren(false), ToolboxData("<{0}:RecordRepeater runat=server><ItemTemplate></ItemTemplate></{0}:RecordRepeater>")> _
	Public Class RecordRepeater
		Inherits EnhancedRepeater
		Implements IRecordComponentContainer, ITableSource, IDataBoundComponent

#Region "Variables"
		Private _Container As ITableComponent
		Private _Table As TableAccess

		Protected Property Container() As ITableComponent
			Get
				Return _Container
			End Get
			Set(ByVal value As ITableComponent)
				_Container = value
			End Set
		End Property

		Protected Property Table() As TableAccess
			Get
				Return _Table
			End Get
			Set(ByVal value As TableAccess)
				_Table = value
			End Set
		End Property

#End Region


#Region "Record Retrieval Methods"
		''' <summary>
		''' Retrieves the requested IRecord object connected to the content area. This implementation will return the
		''' containing TableControl's record. If bReadWrite is requested, a live record is returned. Otherwise a snapshot is returned.
		''' </summary>
		''' <param name="bReadWrite">Specifies whether the caller wants to make changes or not. Using this parameter,
		''' the caller can signal the likelihood of changing the contents of the record. The value of this argument
		''' can determine whether the record is cached or not, as well as whether the changes will be disallowed.</param>
		''' <param name="requester">The control requesting the record.</param>
		''' <returns>The IRecord object corresponding to the content area (ItemTemplate, EditItemTemplate, FooterTemplate, or
		''' HeaderTemplate) within which the requester control belongs.</returns>
		''' <remarks></remarks>
		Public Function GetRecord(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord Implements IRecordComponentContainer.GetRecord
			If TypeOf requester Is ITableSource Then
				Dim requesterTable As ITableSource = CType(requester, ITableSource)

				'This call will serve two purposes
				'1. Ensure that we have a reference to the table component
				'2. Will throw an exception if control tree is invalid.
				If TableAccess.Equals(Me.GetTable, requesterTable.GetTable) Then
					If TypeOf requester Is RecordControl Then
						Dim rc As RecordControl = CType(requester, RecordControl)
						If rc.RecordIndex <> "" Then
							' An empty RecordIndex means the control carries no index, so its item
							' is found from its position in the control tree below. A destroyed
							' item gives Nothing only when the caller asks to write; readers still
							' get the record.
							If bReadWrite AndAlso Items(CInt(rc.RecordIndex)).IsDestroyed Then
								Return Nothing
							End If
							' Item i is taken to be record i, which relies on DataSource being the
							' table control's own record list as set in OnDataBinding.
							Return GetRecord(CInt(rc.RecordIndex), bReadWrite)
						End If
					End If

					'Locate the index of the record who owns the requester distinctly from a table cousin
					'(e.g: detail record within two repeaters).
					Dim itemIndex As Integer = Me.GetItemIndex(CType(requester, Control))
					' A negative index means no item holds the requester, so the request is passed
					' on to the table control.
					If itemIndex >= 0 Then
						If bReadWrite AndAlso Items(itemIndex).IsDestroyed Then
							Return Nothing
						End If
						Return GetRecord(itemIndex, bReadWrite)
					End If
				End If
			End If

			' Requesters bound to another table, or found in no item, are answered by the table
			' control.
			Dim c As ITableComponent = GetContainer()
			If IsNothing(c) Then
				Return Nothing
			Else
				Return CType(c, IRecordComponentContainer).GetRecord(bReadWrite, requester)
			End If
		End Function

		Private Function GetRecord(ByVal recordIndex As Integer, ByVal bReadWrite As Boolean) As IRecord

			Dim c As ITableComponent = GetContainer()
			If IsNothing(c) Then
				Return Nothing
			Else
				Return c.GetRecord(recordIndex, bReadWrite)
			End If
		End Function

		''' <summary>
		''' Retrieves the requested Table object connected to the content area. This implementation will return the
		''' containing TableControl's Table object.
		''' </summary>
		''' <param name="requester">The control requesting the Table object.</param>
		''' <returns>The Table object corresponding to the content area (ItemTemplate, EditItemTemplate, FooterTemplate, or
		''' HeaderTemplate) within which the requester control belongs.</returns>
		''' <remarks></remarks>
		Public Function GetTable(ByVal requester As IRecordComponent) As TableAccess Implements IRecordComponentContainer.GetTable
			Return GetTable()
		End Function
		' For IDataBoundComponent implementation

		Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
			Get
				Return CType(GetContainer(), Control)
			End Get
		End Property

#End Region

#Region "Table Retrieval"

		Public Overridable Function GetTable() As TableAccess Implements ITableSource.GetTable
			' The table is cached after the first lookup that finds a container. With no container
			' it stays Nothing, and the lookup runs again on the next call.
			If IsNothing(Table) Then
				Dim c As ITableComponent = Me.GetContainer()
				If Not IsNothing(c) Then
					Table = CType(c, ITableSource).GetTable()
				End If
			End If
			Return Table
		End Function

#End Region

#Region "Container Determination"
		''' <summary>
		'''     Returns a ITableComponent container for this control.
		''' </summary>
		''' <remarks>
		'''     Returns the closest ITableComponent container that contains this control.
		'''     This is a control that can contain a collection of records, for example,
		'''     datagrids, repeaters, etc. If no ITableComponent container control can be
		'''     determined, Nothing is returned.
		''' </remarks>
		Public Function GetContainer() As ITableComponent

			'First, assume that this repeater is contained inside a table control.
			'We already know the table control in this case.
			If IsNothing(Container) Then
				Container = MiscUtils.GetTableComponent(Parent, True)

				RegisterWithContainer(Container)

				'Repeater within repeater case is handled by RecordRepeaterDesigner. 
			End If
			Return Container
		End Function
		Private Function RegisterWithContainer(ByVal c As ITableComponent) As Boolean
			' Only a TableControl keeps a Repeaters list. Other table components are used for
			' records but are not registered, and False is returned.
			If Not IsNothing(c) AndAlso TypeOf c Is TableControl Then
				Dim tc As TableControl = CType(c, TableControl)
				' The Contains check keeps this repeater listed once, even if registration runs
				' again.
				If Not tc.Repeaters.Contains(Me) Then
					tc.Repeaters.Add(Me)
				End If
				Return True
			End If
			Return False

		End Function


#End Region


		Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
			MyBase.OnLoad(e)
			' The call makes the repeater find and register with its table control by load time,
			' before data binding.
			Dim tc As ITableComponent = Me.GetContainer()
		End Sub

		' Summary:
		'     This method opepulates a {ICollection} type object with the DataSource which
		'     is the collections of records contained in the Table Component which this repeater
		'     belongs to. This method  is called when the control's **Databind()** method
		'     is called.
		Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
			Dim tc As ITableComponent = Me.GetContainer()
			' With no container, DataSource is left as it was before binding.
			If Not IsNothing(tc) Then
				Me.DataSource = tc.GetRecords()
			End If

			MyBase.OnDataBinding(e)
		End Sub
	End Class
End Namespace
