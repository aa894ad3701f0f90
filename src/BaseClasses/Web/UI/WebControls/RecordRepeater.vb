' Binds a repeater to the records of the nearest enclosing table component and answers record
' lookups from controls inside its items. The container is found once through GetContainer, cached
' in Container, and registered with it when it is a TableControl. OnLoad resolves the container
' early, and OnDataBinding sets the container's records as the DataSource before the base binding
' runs. GetRecordData turns a requester on the same table into a row index and asks the container
' for that record, while other requesters are passed to the container unchanged.
#Region "Imports statements"

Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Utils

Imports Microsoft.VisualBasic

#End Region

Namespace BaseClasses.Web.UI.WebControls


	<DefaultProperty("DataSource"), ToolboxData("<{0}:RecordRepeater runat=server><ItemTemplate></ItemTemplate></{0}:RecordRepeater>"), ParseChildren(True), Designer("BaseClasses.Web.UI.Design.WebControls.RepeaterDesigner, BaseClasses"), DefaultEvent("ItemCommand"), PersistChildren(False)> _
	Partial Public Class RecordRepeater
		Inherits BaseClasses.Web.UI.WebControls.EnhancedRepeater

		Implements BaseClasses.IRecordComponentContainer, BaseClasses.ITableSource, BaseClasses.IDataBoundComponent


		''' <summary>
		''' Resolves the record for a control inside this repeater. A RecordControl with a non-empty
		''' RecordIndex uses that index directly; otherwise the requester's item position is looked
		''' up. Read-write requests against a destroyed item return Nothing. Requesters that are not
		''' table sources, belong to another table or sit in no item fall through to the container.
		''' </summary>
		Public Function GetRecordData(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As BaseClasses.IRecord Implements BaseClasses.IRecordComponentContainer.GetRecordData
			If TypeOf requester Is BaseClasses.ITableSource Then
				Dim tableSource As BaseClasses.ITableSource = CType(requester, BaseClasses.ITableSource)
				If BaseTable.Equals(Me.GetTable(), tableSource.GetTable()) Then
					If TypeOf requester Is BaseClasses.Web.UI.WebControls.RecordControl Then
						Dim recCtl As RecordControl = CType(requester, RecordControl)
						If recCtl.RecordIndex <> "" Then
							' RecordIndex is a string, so it is converted and used both as the
							' position in Items and as the record index; "2" checks Items(2) and
							' then fetches record 2.
							If bReadWrite AndAlso Me.Items(CType(recCtl.RecordIndex, Integer)).IsDestroyed Then
								Return Nothing
							End If
							Return GetRecordData(CType(recCtl.RecordIndex, Integer), bReadWrite)
						End If
					End If
					Dim i As Integer = Me.GetItemIndex(requester)
					If i >= 0 Then
						If bReadWrite AndAlso Me.Items(i).IsDestroyed Then
							Return Nothing
						End If
						Return GetRecordData(i, bReadWrite)
					End If
				End If
			End If

			' The container is cast to IRecordComponentContainer, so it must implement that
			' interface as well as ITableComponent.
			Dim cont As BaseClasses.ITableComponent = Me.GetContainer()
			If IsNothing(cont) = True Then
				Return Nothing
			Else
				Return CType(cont, BaseClasses.IRecordComponentContainer).GetRecordData(bReadWrite, requester)
			End If
		End Function

		''' <summary>
		''' Index-based lookup is left entirely to the container; without a container the result is
		''' Nothing.
		''' </summary>
		Private Function GetRecordData(ByVal recordIndex As Integer, ByVal bReadWrite As Boolean) As BaseClasses.IRecord
			Dim cont As BaseClasses.ITableComponent = Me.GetContainer()
			If IsNothing(cont) = True Then
				Return Nothing
			Else
				Return cont.GetRecordData(recordIndex, bReadWrite)
			End If
		End Function


		Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements BaseClasses.IDataBoundComponent.BindingHierarchyParent
			Get
				Return Me.GetContainer()
			End Get
		End Property


		Public Function GetTable(ByVal requester As IRecordComponent) As BaseTable Implements BaseClasses.IRecordComponentContainer.GetTable
			Return Me.GetTable()
		End Function


		''' <summary>
		''' The table is fetched from the container once and cached; while no container exists,
		''' Nothing is returned and the lookup is tried again on the next call.
		''' </summary>
		Overridable Function GetTable() As BaseTable Implements BaseClasses.ITableSource.GetTable
			If IsNothing(Me.Table) = True Then
				Dim cont As BaseClasses.ITableComponent = Me.GetContainer()
				If IsNothing(cont) = False Then
					Me.Table = CType(cont, ITableSource).GetTable()
				End If
			End If

			Return Me.Table
		End Function


		Protected Property Container() As BaseClasses.ITableComponent
			Get
				Return _Container
			End Get
			Set(ByVal Value As BaseClasses.ITableComponent)
				_Container = Value
			End Set
		End Property
		Private _Container As BaseClasses.ITableComponent

		Protected Property Table() As BaseTable
			Get
				Return _Table
			End Get
			Set(ByVal Value As BaseTable)
				_Table = Value
			End Set
		End Property
		Private _Table As BaseTable


		''' <summary>
		''' When no table component is found, Container stays Nothing, so the parent chain is
		''' searched again on each call.
		''' </summary>
		Function GetContainer() As BaseClasses.ITableComponent
			If IsNothing(Container) = True Then
				Container = MiscUtils.GetTableComponent(Me.Parent, True)
				RegisterWithContainer(Container)
			End If
			Return Container
		End Function


		''' <summary>
		''' Only a TableControl keeps a Repeaters list; the Contains check stops the same repeater
		''' being added twice. Returns True only when the container is a TableControl.
		''' </summary>
		Private Function RegisterWithContainer(ByVal c As BaseClasses.ITableComponent) As Boolean
			If IsNothing(c) = True Then
				Return False
			ElseIf TypeOf c Is BaseClasses.Web.UI.WebControls.TableControl Then
				With CType(c, BaseClasses.Web.UI.WebControls.TableControl)
					If Not .Repeaters.Contains(Me) Then
						.Repeaters.Add(Me)
					End If
				End With
				Return True
			End If
			Return False
		End Function 'RegisterWithContainer


		''' <summary>
		''' Resolving the container during load also registers this repeater with a TableControl
		''' before any data binding happens.
		''' </summary>
		Protected Overrides Sub OnLoad(ByVal e As EventArgs)
			MyBase.OnLoad(e)

			'
			'   Get a reference to our container.
			'
			Dim cont As BaseClasses.ITableComponent = Me.GetContainer()
		End Sub


		Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)

			'
			'   Get a reference to our container.
			'
			Dim cont As BaseClasses.ITableComponent = Me.GetContainer()

			' The records are swapped in before the base call so the base binding works on the
			' container's data; without a container the existing DataSource is kept.
			If IsNothing(cont) = False Then
				'
				'  Change the datasource to the container's datasource. This will perform
				'  the lookup and databind the repeater.
				'
				Me.DataSource = cont.GetRecords()
			End If

			MyBase.OnDataBinding(e)
		End Sub


	End Class	   'RecordRepeater

End Namespace
