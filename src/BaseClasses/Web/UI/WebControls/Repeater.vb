' Renders a templated list of items from a data source and rebuilds the same item controls on
' postback from a count kept in ViewState. OnDataBinding clears the children and calls
' CreateControlHierarchy with the real source, which creates header, item, alternating, separator
' and footer items through CreateItem and stores how many data items were made.
' CreateChildControls later replays that count through DummyDataSource so ViewState can reload
' into matching controls. Items exposes only the data items, through a RepeaterItemCollection
' wrapping the shared ItemsArray, and commands from inside an item surface as ItemCommand.
#Region "Imports statements"

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses
Imports BaseClasses.Web.UI.ViewState

#End Region


Namespace BaseClasses.Web.UI.WebControls


	<ParseChildren(True), DefaultEvent("ItemCommand"), PersistChildren(False), Designer("BaseClasses.Web.UI.Design.WebControls.RepeaterDesigner, BaseClasses"), DefaultProperty("DataSource")> _
	Public Class Repeater
		Inherits System.Web.UI.Control
		Implements INamingContainer

		Public Sub New()
			MyBase.New()
		End Sub 'New


		''' <summary>
		''' Key for the number of data items from the last binding, or -1 when the source was
		''' Nothing; when the key is absent, the control has not been bound.
		''' </summary>
		Friend Const ItemCountViewStateKey As String = "_!ItemCount"


		''' <summary>
		''' Runs when Controls is first used without a binding in this request. With a stored count,
		''' the item tree is recreated without data, so child view state reloads into the same
		''' controls it was saved from.
		''' </summary>
		Protected Overrides Sub CreateChildControls()
			Controls.Clear()

			If ViewState(ItemCountViewStateKey) Is Nothing Then
				ItemsArray = New ArrayList()
			Else
				'
				'  Create Child Controls from ViewState
				'
				CreateControlHierarchy(False)
			End If

			ClearChildViewState()
		End Sub


		''' <summary>
		''' Holds only Item and AlternatingItem entries, never header, footer or separator items;
		''' Items wraps this same list.
		''' </summary>
		Protected Property ItemsArray() As ArrayList
			Get
				Return _itemsArray
			End Get
			Set(ByVal value As ArrayList)
				_itemsArray = value
			End Set
		End Property
		Private _itemsArray As ArrayList


		''' <summary>
		''' When binding, a resolved source that implements ICollection presizes the item list
		''' from its Count.
		''' </summary>
		Protected Overridable Sub CreateControlHierarchy(ByVal useDataSource As Boolean)
			Dim itemSource As IEnumerable = Nothing
			Dim count As Integer = -1

			If ItemsArray IsNot Nothing Then
				ItemsArray.Clear()
			Else
				ItemsArray = New ArrayList()
			End If

			' On a rebuild, a stored count of -1 leaves itemSource Nothing, so not even a header
			' or footer is created, while 0 gives a header and footer with no items.
			If useDataSource = False Then
				count = CType(ViewState(ItemCountViewStateKey), Integer)
				If count <> -1 Then
					itemSource = New DummyDataSource(count)
					ItemsArray.Capacity = count
				End If
			Else
				Dim resolvedDataSource As Object = Web.UI.DataSourceHelper.GetResolvedDataSource(DataSource, DataMember)
				itemSource = CType(resolvedDataSource, IEnumerable)

				If TypeOf itemSource Is ICollection Then
					ItemsArray.Capacity = CType(itemSource, ICollection).Count
				End If
			End If

			If IsNothing(itemSource) = False Then
				Dim index As Integer = 0
				Dim haveSeparator As Boolean = IsNothing(SeparatorTemplate) = False
				count = 0
				If IsNothing(HeaderTemplate) = False Then
					CreateItem(-1, System.Web.UI.WebControls.ListItemType.Header, useDataSource, Nothing)
				End If

				Dim enumerator As IEnumerator = itemSource.GetEnumerator
				Dim CurrentItem As Object
				Try
					While enumerator.MoveNext = True
						CurrentItem = enumerator.Current
						' A separator comes before every item except the first and takes the index
						' of the item before it. With three records and all templates, the order
						' is Header(-1), Item(0), Separator(0), AlternatingItem(1), Separator(1),
						' Item(2), Footer(-1).
						If haveSeparator AndAlso count > 0 Then
							CreateItem(index - 1, System.Web.UI.WebControls.ListItemType.Separator, useDataSource, Nothing)
						End If

						Dim itemType As System.Web.UI.WebControls.ListItemType = System.Web.UI.WebControls.ListItemType.Item
						Dim isAlternatingItem As Boolean
						' Odd positions alternate, so indexes 1 and 3 use the alternating template
						' and 0, 2 and 4 use the item template.
						isAlternatingItem = ((index Mod 2) <> 0)

						If isAlternatingItem Then
							itemType = System.Web.UI.WebControls.ListItemType.AlternatingItem
						End If

						Dim item As RepeaterItem = CreateItem(index, itemType, useDataSource, CurrentItem)
						' Only data items are added here, so Items.Count equals the number of
						' records enumerated.
						ItemsArray.Add(item)

						count += 1
						index += 1
					End While
				Finally
					' An enumerator that implements IDisposable is disposed even when item
					' creation throws partway through.
					If enumerator Is Nothing = False AndAlso TypeOf enumerator Is IDisposable Then
						CType(enumerator, IDisposable).Dispose()
					End If
				End Try

				If IsNothing(FooterTemplate) = False Then
					CreateItem(-1, System.Web.UI.WebControls.ListItemType.Footer, useDataSource, Nothing)
				End If
			End If

			If (useDataSource) Then
				' Only a real binding writes the count, so a rebuild keeps the value it read. An
				' empty source stores 0 and a Nothing source stores -1.
				ViewState(ItemCountViewStateKey) = IIf(itemSource Is Nothing, -1, count)
			End If
		End Sub


		''' <summary>
		''' Builds one item in a fixed order: instantiate the template, attach the data item, raise
		''' ItemCreated, add the item to Controls, then bind it and raise ItemDataBound. Adding it
		''' before DataBind lets the item catch up on the page lifecycle and track view state, so
		''' values set during binding are saved. DataItem is cleared afterwards so the item does not
		''' hold the record. On a rebuild only creation and ItemCreated happen.
		''' </summary>
		Protected Overridable Function CreateItem(ByVal itemIndex As Integer, ByVal itemType As System.Web.UI.WebControls.ListItemType, ByVal dataBind As Boolean, ByVal dataItem As Object) As RepeaterItem
			Dim item As RepeaterItem = CreateItem(itemIndex, itemType)
			Dim e As New RepeaterItemEventArgs(item)

			InitializeItem(item)

			If dataBind = True Then
				item.DataItem = dataItem
			End If

			OnItemCreated(e)
			Controls.Add(item)

			If dataBind = True Then
				item.DataBind()
				OnItemDataBound(e)
				item.DataItem = Nothing
			End If

			Return item
		End Function


		''' <summary>
		''' Overridable factory for the item control, letting a derived repeater supply its own
		''' RepeaterItem type.
		''' </summary>
		Protected Overridable Function CreateItem(ByVal itemIndex As Integer, ByVal itemType As System.Web.UI.WebControls.ListItemType) As RepeaterItem
			Return New RepeaterItem(itemIndex, itemType)
		End Function


		''' <summary>
		''' Calls only OnDataBinding rather than the base DataBind, which would also bind every
		''' child again; each item is already bound inside CreateItem.
		''' </summary>
		Public Overrides Sub DataBind()
			OnDataBinding(EventArgs.Empty)
		End Sub


		''' <summary>
		''' Cached wrapper returned by Items. ClearItemsCollection drops it, so the next Items call
		''' wraps the current ItemsArray, which matters whenever ItemsArray is replaced by a new
		''' list.
		''' </summary>
		Private Property ItemsCollection() As RepeaterItemCollection
			Get
				Return _itemsCollection
			End Get
			Set(ByVal value As RepeaterItemCollection)
				_itemsCollection = value
			End Set
		End Property
		Private _itemsCollection As RepeaterItemCollection

		Protected Sub ClearItemsCollection()
			ItemsCollection = Nothing
		End Sub


		''' <summary>
		''' AlternatingItem falls back to ItemTemplate when no alternating template is set; an item
		''' type with no template stays an empty control.
		''' </summary>
		Protected Overridable Sub InitializeItem(ByVal item As RepeaterItem)
			Dim SelectedTemplate As ITemplate = Nothing

			Select Case item.ItemType
				Case ListItemType.Header
					SelectedTemplate = HeaderTemplate

				Case ListItemType.Footer
					SelectedTemplate = FooterTemplate

				Case ListItemType.Item
					SelectedTemplate = ItemTemplate

				Case ListItemType.AlternatingItem
					SelectedTemplate = AlternatingItemTemplate
					If (SelectedTemplate Is Nothing) Then
						SelectedTemplate = ItemTemplate
					End If

				Case ListItemType.Separator
					SelectedTemplate = SeparatorTemplate
			End Select

			If (SelectedTemplate IsNot Nothing) Then
				SelectedTemplate.InstantiateIn(item)
			End If
		End Sub


		''' <summary>
		''' Only RepeaterCommandEventArgs, as wrapped by RepeaterItem, become ItemCommand and stop
		''' bubbling; any other event returns False and keeps moving up to the parent.
		''' </summary>
		Protected Overrides Function OnBubbleEvent(ByVal sender As Object, ByVal e As EventArgs) As Boolean
			Dim handled As Boolean = False

			If TypeOf e Is RepeaterCommandEventArgs Then
				OnItemCommand(CType(e, RepeaterCommandEventArgs))
				handled = True
			End If

			Return handled
		End Function 'OnBubbleEvent


		''' <summary>
		''' Reading Controls here runs EnsureChildControls, so a tree rebuilt from ViewState may be
		''' created and then thrown away before the data builds a new one. Clearing child view state
		''' keeps state saved for the old items off the new ones. Setting ChildControlsCreated stops
		''' CreateChildControls from rebuilding over the bound items.
		''' </summary>
		Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
			MyBase.OnDataBinding(e)

			Controls.Clear()
			ClearChildViewState()
			CreateControlHierarchy(True)
			ChildControlsCreated = True
		End Sub


		<Description("Repeater_OnItemCommand"), Category("Action")> _
		Public Event ItemCommand As RepeaterCommandEventHandler


		Protected Overridable Sub OnItemCommand(ByVal e As RepeaterCommandEventArgs)
			RaiseEvent ItemCommand(Me, e)
		End Sub


		<Description("Repeater_OnItemCreated"), Category("Behavior")> _
		Public Event ItemCreated As RepeaterItemEventHandler


		Protected Overridable Sub OnItemCreated(ByVal e As RepeaterItemEventArgs)
			RaiseEvent ItemCreated(Me, e)
		End Sub


		<Description("Repeater_OnItemDataBound"), Category("Behavior")> _
		Public Event ItemDataBound As RepeaterItemEventHandler


		Protected Overridable Sub OnItemDataBound(ByVal e As RepeaterItemEventArgs)
			RaiseEvent ItemDataBound(Me, e)
		End Sub


		<Browsable(False)> _
		<PersistenceMode(System.Web.UI.PersistenceMode.InnerProperty)> _
		<TemplateContainer(GetType(RepeaterItem))> _
		<Description("Repeater_AlternatingItemTemplate")> _
		Overridable Property AlternatingItemTemplate() As ITemplate
			Get
				Return _alternatingItemTemplate
			End Get
			Set(ByVal value As ITemplate)
				_alternatingItemTemplate = value
			End Set
		End Property
		Private _alternatingItemTemplate As ITemplate


		''' <summary>
		''' Ensuring child controls on every access means postback events and view state always find
		''' the item controls, rebuilt from the stored count when no binding happened.
		''' </summary>
		Overrides ReadOnly Property Controls() As ControlCollection
			Get
				EnsureChildControls()

				Return MyBase.Controls
			End Get
		End Property


		<DefaultValue(""), Category("Data")> _
		<Description("Repeater_DataMember")> _
		Overridable Property DataMember() As String
			Get
				' Kept in ViewState so it survives postbacks; an unset value reads as an empty
				' string.
				Dim dataMemberValue As Object = ViewState("DataMember")

				If dataMemberValue IsNot Nothing Then
					Return CType(dataMemberValue, String)
				End If

				Return String.Empty
			End Get
			Set(ByVal value As String)
				ViewState("DataMember") = value
			End Set
		End Property


		<Bindable(True), Category("Data"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
		<Description("Repeater_DataSource")> _
		Overridable Property DataSource() As Object
			Get
				Return _dataSource
			End Get
			Set(ByVal value As Object)
				' DataSource lives only in a field, not in ViewState, so it must be set again
				' before each DataBind. Nothing is accepted; any other value must be an
				' IListSource or IEnumerable, or an ArgumentException is thrown.
				If value IsNot Nothing Then
					If Not (TypeOf value Is IListSource OrElse TypeOf value Is IEnumerable) Then
						Throw New ArgumentException(HttpRuntimeUtils.FormatResourceString("Invalid_DataSource_Type", ID))
					End If
				End If

				_dataSource = value
			End Set
		End Property
		Private _dataSource As Object


		<Browsable(False)> _
		<PersistenceMode(System.Web.UI.PersistenceMode.InnerProperty)> _
		<TemplateContainer(GetType(RepeaterItem))> _
		<Description("Repeater_FooterTemplate")> _
		Overridable Property FooterTemplate() As ITemplate
			Get
				Return _footerTemplate
			End Get
			Set(ByVal value As ITemplate)
				_footerTemplate = value
			End Set
		End Property
		Private _footerTemplate As ITemplate


		<Browsable(False)> _
		<PersistenceMode(System.Web.UI.PersistenceMode.InnerProperty)> _
		<TemplateContainer(GetType(RepeaterItem))> _
		<Description("Repeater_HeaderTemplate")> _
		Overridable Property HeaderTemplate() As ITemplate
			Get
				Return _headerTemplate
			End Get
			Set(ByVal value As ITemplate)
				_headerTemplate = value
			End Set
		End Property
		Private _headerTemplate As ITemplate


		<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
		<Description("Repeater_Items")> _
		Overridable ReadOnly Property Items() As RepeaterItemCollection
			Get
				' If ItemsArray is not yet set, this forces child controls into existence first,
				' so Items can be read before any binding.
				If (ItemsCollection Is Nothing) Then
					If (ItemsArray Is Nothing) Then
						EnsureChildControls()
					End If
					ItemsCollection = New RepeaterItemCollection(ItemsArray)
				End If

				Return ItemsCollection
			End Get
		End Property


		<Browsable(False)> _
		<PersistenceMode(System.Web.UI.PersistenceMode.InnerProperty)> _
		<TemplateContainer(GetType(RepeaterItem))> _
		<Description("Repeater_ItemTemplate")> _
		Overridable Property ItemTemplate() As ITemplate
			Get
				Return _itemTemplate
			End Get
			Set(ByVal value As ITemplate)
				_itemTemplate = value
			End Set
		End Property
		Private _itemTemplate As ITemplate

		Protected Shared ReadOnly EventItemCreated As New Object()
		Protected Shared ReadOnly EventItemDataBound As New Object()
		Protected Shared ReadOnly EventItemCommand As New Object()


		<PersistenceMode(System.Web.UI.PersistenceMode.InnerProperty)> _
		<TemplateContainer(GetType(RepeaterItem))> _
		<Browsable(False)> _
		<Description("Repeater_SeparatorTemplate")> _
		Overridable Property SeparatorTemplate() As ITemplate
			Get
				Return _separatorTemplate
			End Get
			Set(ByVal value As ITemplate)
				_separatorTemplate = value
			End Set
		End Property
		Private _separatorTemplate As ITemplate

	End Class


	''' <summary>
	''' Yields a fixed number of Nothing values, so CreateControlHierarchy can recreate as many
	''' items as were last bound without any data.
	''' </summary>
	Friend Class DummyDataSource
		Implements ICollection

		Public Sub New(ByVal dataItemCount As Integer)
			Me.dataItemCount = dataItemCount
		End Sub 'New

		Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return New DummyDataSourceEnumerator(Me.dataItemCount)
		End Function

		Private Class DummyDataSourceEnumerator
			Implements IEnumerator

			Public Sub New(ByVal count As Integer)
				Me.count = count
				Me.index = -1
			End Sub 'New

			''' <summary>
			''' Starting from -1, the first MoveNext moves to 0; with count 3 it returns True for 0,
			''' 1 and 2 and False afterwards.
			''' </summary>
			Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
				Me.index += 1
				Return Me.index < Me.count
			End Function


			Public Sub Reset() Implements System.Collections.IEnumerator.Reset
				Me.index = -1
			End Sub


			Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
				Get
					Return Nothing
				End Get
			End Property

			Private count As Integer
			Private index As Integer
		End Class

		Private dataItemCount As Integer


		''' <summary>
		''' Writes dataItemCount Nothing values into the array from index onward; a count of 2 at
		''' index 5 fills positions 5 and 6.
		''' </summary>
		Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
			Dim enumerator As IEnumerator = Me.GetEnumerator()

			Dim i As Integer = 0
			While (i < dataItemCount)
				enumerator.MoveNext()
				array.SetValue(enumerator.Current, index)
				index += 1
				i += 1
			End While
		End Sub


		Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
			Get
				Return dataItemCount
			End Get
		End Property


		ReadOnly Property IsReadOnly() As Boolean
			Get
				Return False
			End Get
		End Property


		Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
			Get
				Return False
			End Get
		End Property


		Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
			Get
				Return Me
			End Get
		End Property
	End Class	'DummyDataSource

End Namespace
