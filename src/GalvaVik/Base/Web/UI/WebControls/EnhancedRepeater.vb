Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Web.UI.WebControls

#Region "EnhancedRepeater"
  ''' <summary>
  ''' Repeater subclass that puts body items and separators inside one inner container control,
  ''' while header and footer sit directly among the repeater's own children. Alternation and
  ''' separator placement are set by a frequency and an offset. Items can be appended after the
  ''' first build through AddItem and AddDataItems.
  ''' </summary>
  <ParseChildren(True), PersistChildren(False), DesignerAttribute("GalvaVik.Base.Web.UI.Design.WebControls.RepeaterDesigner, BaseClasses"), DefaultProperty("DataSource"), DefaultEvent("ItemCommand")> Public Class EnhancedRepeater
    Inherits Repeater

    ''' <summary>
    ''' The container gets a fixed ID, so every body item's UniqueID starts with the container's
    ''' UniqueID. GetItemIndex depends on that prefix.
    ''' </summary>
    Sub New()
      _itemContainer = New PlaceHolder
      _itemContainer.ID = "ItemContainer"
    End Sub

#Region "ItemContainer Property"
    ''' <summary>
    ''' The setter can swap in a different container. CreateControlHierarchy, CreateItem, Separators
    ''' and AllItems all use whichever instance is current when they run.
    ''' </summary>
    Private _itemContainer As Control
    Protected Property ItemContainer() As Control
      Get
        Return _itemContainer
      End Get
      Set(ByVal value As Control)
        _itemContainer = value
      End Set
    End Property
#End Region

#Region "AlwaysShowHeaderAndFooter Property"
    ''' <summary>
    ''' When True, header and footer are created even if no data source resolves or no item count
    ''' was stored. When False, they appear only when there is data to enumerate.
    ''' </summary>
    Private _alwaysShowHeaderAndFooter As Boolean = True
    <Category("Appearance"), DefaultValue("True"), Description("Whether to show the Header and Footer when there are no items.")> Public Overridable Property AlwaysShowHeaderAndFooter() As Boolean
      Get
        Return Me._alwaysShowHeaderAndFooter
      End Get
      Set(ByVal value As Boolean)
        Me._alwaysShowHeaderAndFooter = value
      End Set
    End Property
#End Region

#Region "AlternatingItemFrequency Property"
    ''' <summary>
    ''' With frequency 2 and offset 0, the items at indexes 1, 3 and 5 become AlternatingItem,
    ''' because (index + 1) Mod 2 = 0 for them. A value of 0 turns alternation off.
    ''' </summary>
    Private _alternatingItemFrequency As Short = 2
    <Category("Appearance"), DefaultValue("2"), Description("The frequency at which items are alternated.")> Public Overridable Property AlternatingItemFrequency() As Short
      Get
        Return Me._alternatingItemFrequency
      End Get
      Set(ByVal value As Short)
        ' Zero is accepted and disables the feature; only negative values are rejected.
        If value < 0 Then Throw New ArgumentOutOfRangeException("value", RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
        Me._alternatingItemFrequency = value
      End Set
    End Property

#End Region

#Region "AlternatingItemOffset Property"
    ''' <summary>
    ''' Shifts the alternation phase. With frequency 2 and offset 1, index 0 gives (0 + 1 + 1) Mod 2
    ''' = 0, so items 0, 2 and 4 alternate instead.
    ''' </summary>
    Private _alternatingItemOffset As Short = 0
    <Category("Appearance"), DefaultValue("0"), Description("The position at which items are alternated.")> Public Overridable Property AlternatingItemOffset() As Short
      Get
        Return Me._alternatingItemOffset
      End Get
      Set(ByVal value As Short)
        If value < 0 Then Throw New ArgumentOutOfRangeException("value", RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
        Me._alternatingItemOffset = value
      End Set
    End Property
#End Region

#Region "SeparatorFrequency Property"
    ''' <summary>
    ''' A value of 1 puts a separator before every item except the first. A value of 0 produces no
    ''' separators at all.
    ''' </summary>
    Private _separatorFrequency As Short = 1
    <Category("Appearance"), DefaultValue("1"), Description("The frequency at which separators are included.")> Public Overridable Property SeparatorFrequency() As Short
      Get
        Return Me._separatorFrequency
      End Get
      Set(ByVal value As Short)
        If value < 0 Then Throw New ArgumentOutOfRangeException("value", RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
        Me._separatorFrequency = value
      End Set
    End Property
#End Region

#Region "SeparatorOffset Property"
    ''' <summary>
    ''' With frequency 3 and offset 0, separators precede items 3 and 6. With offset 1 they precede
    ''' items 2 and 5, because (2 + 1) Mod 3 = 0.
    ''' </summary>
    Private _separatorOffset As Short = 0
    <Category("Appearance"), DefaultValue("0"), Description("The position at which separators are included.")> Public Overridable Property SeparatorOffset() As Short
      Get
        Return Me._separatorOffset
      End Get
      Set(ByVal value As Short)
        If value < 0 Then Throw New ArgumentOutOfRangeException("value", RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
        Me._separatorOffset = value
      End Set
    End Property
#End Region

#Region "Separator RepeaterItems Property"
    ''' <summary>
    ''' Only the container is scanned, because CreateItem places separators there. Header and footer
    ''' live outside it and are never included. The collection is rebuilt on every read.
    ''' </summary>
    <Description("Separator RepeaterItems"), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Overridable ReadOnly Property Separators() As RepeaterItemCollection
      Get
        Dim c As Control
        ' The container's child count is an upper bound on the number of separators, so the list
        ' never has to grow.
        Dim arr As New ArrayList(ItemContainer.Controls.Count)

        For Each c In ItemContainer.Controls
          If TypeOf c Is RepeaterItem Then
            Dim item As RepeaterItem = CType(c, RepeaterItem)
            If item.ItemType = ListItemType.Separator Then
              arr.Add(item)
            End If
          End If
        Next
        Separators = New RepeaterItemCollection(arr)
      End Get
    End Property
#End Region

#Region "AllItems Property"
    ''' <summary>
    ''' Walks the repeater's own children in order and expands the container in place. The result
    ''' follows creation order: header, then items and separators as they were created, then footer.
    ''' </summary>
    <Description("All RepeaterItems, regardless of ItemType."), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Overridable ReadOnly Property AllItems() As RepeaterItemCollection
      Get
        Dim c As Control
        ' Capacity is sized from the container only; the ArrayList grows as needed for header and
        ' footer.
        Dim arr As New ArrayList(ItemContainer.Controls.Count)

        For Each c In MyBase.Controls
          If TypeOf c Is RepeaterItem Then
            arr.Add(c)
          ElseIf c Is ItemContainer Then
            For Each ci As Control In ItemContainer.Controls
              If TypeOf ci Is RepeaterItem Then
                arr.Add(ci)
              End If
            Next
          End If
        Next

        AllItems = New RepeaterItemCollection(arr)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the item controls in one of two ways. When binding, it enumerates the resolved data
    ''' source. Otherwise it recreates as many items as were bound before, using the count kept in
    ''' ViewState, so that restored view state finds matching item controls.
    ''' </summary>
    Protected Overrides Sub CreateControlHierarchy(ByVal useDataSource As Boolean)
      Dim resolvedSource As Collections.IEnumerable = Nothing
      ' -1 means "no source". That value is written back to ViewState after a bind that resolved
      ' nothing.
      Dim cnt As Integer = -1
      'get data items if available
      If Not IsNothing(ItemsArray) Then
        ' The same list is reused across builds. Clearing it keeps only this build's body items.
        ItemsArray.Clear()
      Else
        ItemsArray = New ArrayList
      End If


      If Not useDataSource Then
        ' An absent key converts to 0, not -1, so the code goes on with an empty source, and
        ' header and footer follow the AlwaysShowHeaderAndFooter rule.
        cnt = CType(ViewState(Me.ItemCountViewStateKey), Integer)
        If cnt <> -1 Then
          ' This source is enumerated below in place of real data. Because useDataSource is False,
          ' no data item is assigned and no binding occurs.
          resolvedSource = New DummyDataSource(cnt)
          ItemsArray.Capacity = cnt
        End If
      Else
        ' Resolves DataSource together with DataMember into an enumerable. The result can be
        ' Nothing, which the later branches treat as "no data".
        resolvedSource = DataSourceHelper.GetResolvedDataSource(DataSource, DataMember)
        ' The capacity can be set ahead only when the source can report its count; other
        ' enumerables just grow the list.
        If TypeOf resolvedSource Is ICollection Then ItemsArray.Capacity = CType(resolvedSource, ICollection).Count
      End If

      ' Ensure header and footer will be displayed if desired
      If Me.AlwaysShowHeaderAndFooter OrElse Not IsNothing(resolvedSource) Then
        ' create header item
        If Not (IsNothing(HeaderTemplate)) Then
          ' The header is created before the container is added, so it comes first among the
          ' repeater's children.
          Me.CreateItem(-1, ListItemType.Header, useDataSource, Nothing)
        End If

        ' The container is added only in this branch. Body items are created only when
        ' resolvedSource is not Nothing, which also satisfies this condition, so items always have
        ' a container in the tree.
        Me.Controls.Add(Me.ItemContainer)
        ' The same container instance survives across builds, so its old items and separators must
        ' be removed before new ones are added.
        Me.ItemContainer.Controls.Clear()
      End If

      If Not IsNothing(resolvedSource) Then
        ' index numbers the body items. cnt counts them for the separator test and ends up as the
        ' count saved to ViewState.
        Dim index As Integer = 0

        ' create items
        Dim hasSeparator As Boolean = (Not IsNothing(SeparatorTemplate))
        cnt = 0
        For Each o As Object In resolvedSource
          'Determine if the item is preceded by a separator
          If hasSeparator Then
            ' The test uses the position of the item about to be created. Position 0 never gets a
            ' separator, so the list never starts with one.
            Dim isSeparatorItem As Boolean = Me.IsPreceededBySeparator(cnt)
            If isSeparatorItem Then
              ' A separator takes the preceding item's index (index - 1), so the separator between
              ' items 2 and 3 reports index 2.
              Me.CreateItem(index - 1, ListItemType.Separator, useDataSource, Nothing)
            End If
          End If
          'Create
          Dim itemType As ListItemType = ListItemType.Item
          ' With default settings, 4 items come out as Item, Alternating, Item, Alternating, each
          ' after the first preceded by a separator.
          Dim isAlternate As Boolean = Me.IsAlternateItem(index)
          If isAlternate Then
            itemType = ListItemType.AlternatingItem
          End If

          Dim new_item As RepeaterItem = Me.CreateItem(index, itemType, useDataSource, o)
          ' Only Item and AlternatingItem entries go into ItemsArray. Separators, header and
          ' footer do not, so Items indexes match ItemIndex.
          Me.ItemsArray.Add(new_item)
          cnt += 1
          index += 1
        Next
      End If

      ' create footer item
      If AlwaysShowHeaderAndFooter OrElse Not IsNothing(resolvedSource) Then
        If Not (IsNothing(FooterTemplate)) Then
          ' Created last, the footer comes after the container among the repeater's children, so
          ' appended items still render before it.
          CreateItem(-1, ListItemType.Footer, useDataSource, Nothing)
        End If
      End If

      If useDataSource Then
        ' The count is recorded only after a real bind. The next non-binding rebuild reads it back
        ' at the top of this method.
        ViewState(ItemCountViewStateKey) = IIf(resolvedSource Is Nothing, -1, cnt)
      End If
    End Sub

    ''' <summary>
    ''' Creates and initializes the item and raises ItemCreated. It then places the item in the
    ''' container (body items and separators) or directly in the repeater (header and footer), and
    ''' only after that binds it. Being in the tree before DataBind gives binding expressions and
    ''' ItemDataBound handlers the item's final naming context.
    ''' </summary>
    Protected Overrides Function CreateItem(ByVal itemIndex As Integer, ByVal itemType As System.Web.UI.WebControls.ListItemType, ByVal dataBind As Boolean, ByVal dataItem As Object) As RepeaterItem
      ' The two-argument overload constructs the RepeaterItem. This overload adds template setup,
      ' placement and binding on top of it.
      Dim item As RepeaterItem = CreateItem(itemIndex, itemType)
      Dim e As RepeaterItemEventArgs = New RepeaterItemEventArgs(item)
      ' InitializeItem instantiates the matching template into the item.
      InitializeItem(item)

      If dataBind Then
        ' DataItem is assigned before ItemCreated, so handlers of that event can already read it
        ' during a bind.
        item.DataItem = dataItem
      End If

      OnItemCreated(e)

      ' add the item to the collection
      Select Case itemType
        ' Separators share the container with items, which Separators, AllItems and GetItemIndex
        ' rely on.
        Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.Separator
          ' Add the item directly to the container
          Me.ItemContainer.Controls.Add(item)
        Case Else
          ' Header and footer are appended to the repeater's own children at the current end, so
          ' the header lands before the container and the footer after it.
          Me.Controls.Add(item)
      End Select

      If dataBind Then
        item.DataBind()
        OnItemDataBound(e)
        ' The data item is cleared after ItemDataBound so the item does not keep a reference to
        ' the data object.
        item.DataItem = Nothing
      End If

      Return item
    End Function

    ''' <summary>
    ''' Appends items for each entry of itemsSource after the existing ones. Numbering, alternation
    ''' and separators continue from where the existing items stop.
    ''' </summary>
    Private Sub AddDataItems(ByVal itemsSource As Collections.IEnumerable, ByVal dataBindImmediately As Boolean)
      ' If the control has no items yet and the Header and Footer are not always shown,
      ' then simply do data-binding
      If Items.Count = 0 AndAlso Not AlwaysShowHeaderAndFooter Then
        ' With no items and header/footer not forced, none of them exist yet. A full build against
        ' itemsSource creates header, items and footer together. This path binds whatever
        ' dataBindImmediately says and also stores the item count in ViewState.
        Dim oldDataSource As Object = DataSource

        ' data-bind this control to user-specified data source
        Me.DataSource = itemsSource
        ' The data source is swapped temporarily so CreateControlHierarchy resolves itemsSource.
        ' The original is restored right after, so later DataBind calls still see the user's
        ' source.
        Me.CreateControlHierarchy(True)
        Me.DataSource = oldDataSource
        ' clear the ItemsArray
        ClearItemsCollection()
      Else
        ' Makes sure the hierarchy, including the container, exists before appending. New items go
        ' into the container and therefore stay ahead of the footer.
        Me.EnsureChildControls()

        ' Starting both counters at the existing count continues the patterns. With 3 items and
        ' default settings, the new item gets index 3, a separator since 3 > 0, and
        ' AlternatingItem since (3 + 1) Mod 2 = 0.
        Dim index As Integer = Me.ItemsArray.Count
        Dim cnt As Integer = 0

        cnt = Me.ItemsArray.Count
        Dim hasSeparator As Boolean = (Not IsNothing(SeparatorTemplate))

        For Each dataItem As Object In itemsSource
          If hasSeparator Then
            Dim isSeparatorItem As Boolean = Me.IsPreceededBySeparator(cnt)
            If isSeparatorItem Then
              ' As in CreateControlHierarchy, the separator takes the index of the item before it.
              Me.CreateItem(index - 1, ListItemType.Separator, dataBindImmediately, Nothing)
            End If
          End If

          'Create
          Dim itemType As ListItemType = ListItemType.Item
          Dim isAlternate As Boolean = Me.IsAlternateItem(index)
          If isAlternate Then
            itemType = ListItemType.AlternatingItem
          End If

          Dim new_item As RepeaterItem = Me.CreateItem(index, itemType, dataBindImmediately, dataItem)
          ' append
          Me.ItemsArray.Add(new_item)
          cnt += 1
          index += 1
        Next

        ClearItemsCollection()

        ' store the item count
        Me.ViewState(ItemCountViewStateKey) = Me.ItemsArray.Count - 0
      End If
    End Sub 'AddDataItems

    ''' <summary>
    ''' Appends one data item and returns the RepeaterItem created for it. Nothing is rejected up
    ''' front.
    ''' </summary>
    Public Function AddItem(ByVal dataBind As Boolean, ByVal dataItem As Object) As RepeaterItem
      If IsNothing(dataItem) Then
        Throw New ArgumentNullException("dataItem")
      End If

      ' The count is captured before appending, so it is the index the new item will have in
      ' Items.
      Dim idx As Integer = Items.Count

      AddDataItems(New Object() {dataItem}, dataBind)

      Return Items(idx)
    End Function 'AddItem

    ''' <summary>
    ''' Rebinds an existing item to a new data object and raises ItemDataBound for it. An index
    ''' outside Items fails in the Items lookup. Unlike CreateItem, DataItem stays assigned after
    ''' the call.
    ''' </summary>
    Public Sub DataBindItemAt(ByVal index As Integer, ByVal dataItem As Object)
      Dim ri As RepeaterItem = Items(index)
      ri.DataItem = dataItem
      ri.DataBind()
      OnItemDataBound(New RepeaterItemEventArgs(ri))
    End Sub

    ''' <summary>
    ''' Maps a control inside an item to that item's ItemIndex by parsing UniqueID. It strips the
    ''' container's (or else the repeater's) UniqueID plus one separator character, takes the next
    ''' segment as the item's ID and looks that ID up. It returns -1 when no RepeaterItem is found.
    ''' </summary>
    Public Function GetItemIndex(ByVal c As Control) As Integer
      ' The container prefix is tested first: it is longer and also starts with the repeater's own
      ' UniqueID, so the reverse order would take the wrong branch for body items.
      If (c.UniqueID.StartsWith(Me.ItemContainer.UniqueID) = True) Then
        Dim childId As String = c.UniqueID.Substring(Me.ItemContainer.UniqueID.Length + 1)
        ' For "rep$ItemContainer$ctl02$btn", the remainder "ctl02$btn" is cut to "ctl02". c must
        ' lie below an item, so a further separator follows the item's ID.
        childId = childId.Substring(0, childId.IndexOf(Me.IdSeparator))
        Dim parentControl As Control = Me.ItemContainer.FindControl(childId)
        If (Not (IsNothing(parentControl)) AndAlso TypeOf parentControl Is RepeaterItem) Then
          Return CType(parentControl, RepeaterItem).ItemIndex
        End If
      ElseIf (c.UniqueID.StartsWith(Me.UniqueID) = True) Then
        ' Header and footer sit directly under the repeater, so their children resolve here. Their
        ' ItemIndex is -1.
        Dim childId As String = c.UniqueID.Substring(Me.UniqueID.Length + 1)
        childId = childId.Substring(0, childId.IndexOf(Me.IdSeparator))
        Dim parentControl As Control = Me.FindControl(childId)
        If (Not (IsNothing(parentControl)) AndAlso TypeOf parentControl Is RepeaterItem) Then
          Return CType(parentControl, RepeaterItem).ItemIndex
        End If
      End If
      Return -1
    End Function 'GetItemIndex

    ''' <summary>
    ''' Frequency 0 short-circuits before Mod, so there is no division by zero. With frequency 3 and
    ''' offset 0, indexes 2, 5 and 8 alternate.
    ''' </summary>
    Private Function IsAlternateItem(ByVal itemIndex As Integer) As Boolean
      Return (Me.AlternatingItemFrequency > 0) AndAlso ((itemIndex + 1 + Me.AlternatingItemOffset) Mod Me.AlternatingItemFrequency) = 0
    End Function

    ''' <summary>
    ''' Takes an item position and returns whether a separator goes before it. Position 0 and
    ''' frequency 0 both return False before Mod is evaluated.
    ''' </summary>
    Private Function IsPreceededBySeparator(ByVal itemIndex As Integer) As Boolean
      Return itemIndex > 0 AndAlso Me.SeparatorFrequency > 0 AndAlso ((itemIndex + Me.SeparatorOffset) Mod Me.SeparatorFrequency) = 0
    End Function

    ''' <summary>
    ''' The base class restores ViewState first, and then the five settings are copied out of it.
    ''' Missing keys would convert to 0 and False, but SaveViewState below writes all five.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
      MyBase.LoadViewState(savedState)

      Me._alternatingItemFrequency = CType(ViewState("_alternatingItemFrequency"), Short)
      Me._alternatingItemOffset = CType(ViewState("_alternatingItemOffset"), Short)
      Me._separatorFrequency = CType(ViewState("_separatorFrequency"), Short)
      Me._separatorOffset = CType(ViewState("_separatorOffset"), Short)

      Me._alwaysShowHeaderAndFooter = CType(ViewState("_alwaysShowHeaderAndFooter"), Boolean)
    End Sub

    ''' <summary>
    ''' The fields are copied into ViewState before the base class serializes it, so they travel
    ''' with the rest of the state.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
      ViewState("_alternatingItemFrequency") = Me._alternatingItemFrequency
      ViewState("_alternatingItemOffset") = Me._alternatingItemOffset
      ViewState("_separatorFrequency") = Me._separatorFrequency
      ViewState("_separatorOffset") = Me._separatorOffset

      ViewState("_alwaysShowHeaderAndFooter") = Me._alwaysShowHeaderAndFooter

      Return MyBase.SaveViewState()
    End Function

  End Class

#End Region

#Region "DropDownList Class"

  ' This control enhances the API of the Microsoft DropDownList control.
  <System.Web.UI.ToolboxData("<{0}:DropDownList runat=server></{0}:DropDownList>"), DefaultProperty("Text")> _
  Public Class DropDownList
    Inherits System.Web.UI.WebControls.DropDownList
    Implements ITracksInitialValue

    ''' <summary>
    ''' Orders ListItems by Text. Nothing sorts before any item. Case sensitivity comes from the
    ''' constructor flag.
    ''' </summary>
    Public Class ListItemTextComparer
      Implements IComparer

      ''' <summary>
      ''' The default of True is always overwritten, because the only constructor assigns the flag.
      ''' </summary>
      Public Property IsCaseSensitive() As Boolean = True

      Public Sub New(ByVal bIsCaseSensitive As Boolean)
        MyBase.New()
        Me.IsCaseSensitive = bIsCaseSensitive
      End Sub

      ''' <summary>Compares two ListItems by their Text property.</summary>
      ''' <remarks>
      ''' Null is sorted before all non-null values. If both x and y are null, 
      ''' then this method returns zero.
      ''' </remarks>
      Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        If IsNothing(x) AndAlso IsNothing(y) Then
          Return 0
        End If

        If IsNothing(x) Then
          Return -1
        ElseIf IsNothing(y) Then
          Return 1
        End If

        ' Non-null arguments must be ListItems; anything else fails this cast.
        Dim item0 As ListItem = CType(x, ListItem)
        Dim item1 As ListItem = CType(y, ListItem)

        ' The third argument is ignoreCase, hence the negation. The comparison uses the current
        ' culture.
        Return String.Compare(item0.Text, item1.Text, Not Me.IsCaseSensitive)

      End Function

    End Class

    ''' <summary>
    ''' Same as ListItemTextComparer, but keyed on Value instead of Text.
    ''' </summary>
    Public Class ListItemValueComparer
      Implements IComparer

      Public Property IsCaseSensitive() As Boolean = True

      Public Sub New(ByVal bIsCaseSensitive As Boolean)
        MyBase.New()
        Me.IsCaseSensitive = bIsCaseSensitive
      End Sub

      ''' <summary>Compares two ListItems by their Value property.</summary>
      ''' <remarks>
      ''' Null is sorted before all non-null values. If both x and y are null, 
      ''' then this method returns zero.
      ''' </remarks>
      Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        If IsNothing(x) AndAlso IsNothing(y) Then
          Return 0
        End If

        If IsNothing(x) Then
          Return -1
        ElseIf IsNothing(y) Then
          Return 1
        End If

        Dim item0 As ListItem = CType(x, ListItem)
        Dim item1 As ListItem = CType(y, ListItem)

        ' Values compare with current-culture rules, not ordinal order.
        Return String.Compare(item0.Value, item1.Value, Not Me.IsCaseSensitive)

      End Function

    End Class

#Region "Initial Value support"

    ''' <summary>
    ''' Holds the snapshot taken by ResetInitialValue. It is persisted through ViewState by
    ''' SaveViewState and LoadViewState.
    ''' </summary>
    Private _InitialValue As String

    Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
      ' This is String equality through Object.Equals. Before any reset the snapshot is Nothing,
      ' which does not equal the empty string SelectedValue returns when nothing is selected.
      Return Equals(InitialValue, MyBase.SelectedValue)
    End Function

    Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
      ' Records the current selection so later changes can be detected against it.
      InitialValue = MyBase.SelectedValue
    End Sub

    Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
      Get
        Return Me._InitialValue
      End Get
      Set(ByVal Value As Object)
        ' Any value assigned is converted to String before it is stored.
        Me._InitialValue = CType(Value, String)
      End Set
    End Property

    Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
      Get
        Return MyBase.SelectedValue
      End Get
      Set(ByVal Value As Object)
        MyBase.SelectedValue = CType(Value, String)
      End Set
    End Property

#End Region

    ''' <summary>
    ''' The wrapper is created on first access and cached, so every call returns the same instance
    ''' over this control's Attributes.
    ''' </summary>
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
      Get
        If IsNothing(_HtmlAttributes) Then
          _HtmlAttributes = New AttributeCollectionWrapper(Me.Attributes)
        End If
        Return _HtmlAttributes
      End Get
    End Property
    Private _HtmlAttributes As AttributeCollectionWrapper

    ''' <summary>
    ''' Sorts length items starting at index, in place in this control's list, by Text or by Value
    ''' depending on the flag.
    ''' </summary>
    Public Sub SortItems(ByVal bSortByItemText As Boolean, _
                         ByVal bSortCaseSensitive As Boolean, _
                         ByVal index As Integer, _
                         ByVal length As Integer)

      If bSortByItemText Then
        SortItems(Me, index, length, New ListItemTextComparer(bSortCaseSensitive))
      Else
        SortItems(Me, index, length, New ListItemValueComparer(bSortCaseSensitive))
      End If

    End Sub

    ''' <summary>
    ''' Sorts the whole list by Text or by Value.
    ''' </summary>
    Public Sub SortItems(ByVal bSortByItemText As Boolean, ByVal bSortCaseSensitive As Boolean)

      If bSortByItemText Then
        SortItems(Me, New ListItemTextComparer(bSortCaseSensitive))
      Else
        SortItems(Me, New ListItemValueComparer(bSortCaseSensitive))
      End If

    End Sub

    ''' <summary>
    ''' Appends spaces until no existing item has the value. If "A" and "A " exist, preferring "A"
    ''' yields "A  ". An empty preferred value is padded the same way.
    ''' </summary>
    Public Shared Function GenerateUniqueListItemValue(ByVal preferredValue As String, _
                                                       ByVal existingItems As System.Web.UI.WebControls.ListItemCollection) As String

      If IsNothing(preferredValue) Then
        Throw New ArgumentNullException("preferredValue")
      End If

      Dim strResult As String

      strResult = preferredValue

      Do While Not IsNothing(existingItems.FindByValue(strResult))
        strResult &= " " 'add a space
      Loop

      Return strResult

    End Function

    ''' <summary>
    ''' Array variant. An empty preferred value becomes a single space if an empty value exists;
    ''' otherwise it stays empty. Non-empty candidates are padded until Array.IndexOf finds no exact
    ''' match, so "B" with {"B", "B "} yields "B  ".
    ''' </summary>
    Public Shared Function GenerateUniqueListItemValue(ByVal preferredValue As String, _
                                                       ByVal existingValues() As String) As String

      If IsNothing(preferredValue) Then
        Throw New ArgumentNullException("preferredValue")
      End If

      Dim strResult As String, strCandidate As String

      strResult = preferredValue

      If strResult.Length = 0 Then
        'We must ensure that the new empty-valued list item is unique
        For Each strCandidate In existingValues
          If strResult = strCandidate Then
            strResult = " " 'add a space
            Exit For
          End If
        Next
      End If

      If strResult.Length <> 0 Then
        Do While Array.IndexOf(existingValues, strResult) >= 0
          strResult &= " " 'add a space
        Loop
      End If

      Return strResult

    End Function

    ''' <summary>
    ''' Copies references to the same ListItem objects into a new array sized to the collection's
    ''' count.
    ''' </summary>
    Public Shared Function ToArray(ByVal items As System.Web.UI.WebControls.ListItemCollection) As System.Web.UI.WebControls.ListItem()

      If IsNothing(items) Then
        Throw New ArgumentNullException("items")
      End If

      Dim itemArray() As ListItem
      'allocate an array for the specified number of items
      itemArray = CType(Array.CreateInstance(GetType(ListItem), items.Count), ListItem())
      'copy the items into the array
      items.CopyTo(itemArray, 0)

      Return itemArray

    End Function

    ''' <summary>
    ''' Applies the range overload to the whole list. The text is only deduplicated where equal
    ''' texts are adjacent.
    ''' </summary>
    Public Shared Sub EnsureItemTextIsUnique(ByRef dropdown As System.Web.UI.WebControls.DropDownList)

      If IsNothing(dropdown) Then
        Throw New ArgumentNullException("dropdown")
      End If

      EnsureItemTextIsUnique(dropdown, 0, dropdown.Items.Count)

    End Sub

    ''' <summary>
    ''' Works on an array copy of the items, then clears the list and re-adds the array. The
    ''' ListItem objects are the same ones, edited in place.
    ''' </summary>
    Public Shared Sub EnsureItemTextIsUnique(ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
                                             ByVal index As Integer, _
                                             ByVal length As Integer)

      If IsNothing(dropdown) Then
        Throw New ArgumentNullException("dropdown")
      End If

      Dim arrItems() As ListItem

      ' With fewer than 2 items, or a range shorter than 2, no pair can be compared, so the list
      ' is left untouched.
      If dropdown.Items.Count < 2 Then
        'there are too few items to have dupes,
        ' so simply return
        Exit Sub
      ElseIf length < 2 Then
        'we need at least to compare 2 items to identify dupes among them
        Exit Sub
      End If

      'copy the items from the dropdown to our array
      arrItems = ToArray(dropdown.Items)

      EnsureItemTextIsUnique(arrItems, index, length)

      dropdown.Items.Clear()
      dropdown.Items.AddRange(arrItems)

    End Sub

    ''' <summary>
    ''' Expects the range sorted by text, so that equal texts are adjacent. Every item whose text
    ''' equals its neighbor's, before or after, gets its value appended. Texts "A", "A", "B" with
    ''' values "1", "2", "3" become "A (1)", "A (2)", "B".
    ''' </summary>
    Public Shared Sub EnsureItemTextIsUnique(ByRef items() As ListItem, _
                                             ByVal index As Integer, _
                                             ByVal length As Integer)

      If IsNothing(items) Then
        Throw New ArgumentNullException("items")
      End If

      If length < 2 Then
        'we need at least to compare 2 items to identify dupes among them
        Exit Sub
      End If

      ' For index 2 and length 4 this is 5, the last position checked.
      Dim iNextIndex As Integer = index + length - 1 'the index of the last item
      Dim bFoundDupes As Boolean
      Dim bDupeDetected As Boolean
      Dim bPrevDupeDetected As Boolean
      Dim strCurText As String
      Dim strNextText As String

      bFoundDupes = False
      strCurText = items(index).Text
      bDupeDetected = False
      bPrevDupeDetected = False

      'NOTE: here we assume the items array is already sorted 
      'ascending on item texts

      For i As Integer = index To iNextIndex
        ' bPrevDupeDetected holds whether item i matched item i - 1, carried over from the
        ' previous pass.
        bPrevDupeDetected = bDupeDetected
        strNextText = strCurText

        If i < iNextIndex Then
          strCurText = items(i + 1).Text
          ' Compares item i with item i + 1. The comparison is ordinal and case-sensitive, so "a"
          ' and "A" are not treated as duplicates.
          bDupeDetected = String.Equals(strNextText, strCurText)
        Else
          'last item to check...
          strCurText = Nothing
          ' The last item has no successor, so only its match with the item before it counts.
          bDupeDetected = False
        End If

        If bPrevDupeDetected OrElse bDupeDetected Then
          bFoundDupes = True
          ' Texts are changed only after they have been read for comparison, so earlier edits do
          ' not affect later comparisons.
          AppendValueToText(items(i))
        End If
      Next

    End Sub

    ''' <summary>
    ''' An empty value would add nothing useful, so those items keep their text. Duplicates with
    ''' empty values therefore remain identical.
    ''' </summary>
    Private Shared Sub AppendValueToText(ByVal item As ListItem)

      If Len(item.Value) > 0 Then
        'the value is not empty, so it is worth displaying
        item.Text = String.Format("{0} ({1})", item.Text, item.Value)
      End If

    End Sub

    ''' <summary>
    ''' Sorts the entire list with the given comparer.
    ''' </summary>
    Public Shared Sub SortItems(ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
                                ByVal comparer As System.Collections.IComparer)

      If IsNothing(dropdown) Then
        Throw New ArgumentNullException("dropdown")
      End If

      SortItems(dropdown, 0, dropdown.Items.Count, comparer)

    End Sub

    ''' <summary>
    ''' Copies the items into an array, sorts the requested range and rebuilds the list in the new
    ''' order. An empty list returns before the copy.
    ''' </summary>
    Public Shared Sub SortItems(ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
                                ByVal index As Integer, _
                                ByVal length As Integer, _
                                ByVal comparer As System.Collections.IComparer)

      If IsNothing(dropdown) Then
        Throw New ArgumentNullException("dropdown")
      End If
      If IsNothing(comparer) Then
        Throw New ArgumentNullException("comparer")
      End If

      Dim arrItems() As ListItem

      If dropdown.Items.Count < 1 Then
        Exit Sub
      End If

      'copy the items from the dropdown to our array
      arrItems = ToArray(dropdown.Items)
      'sort the requested range of the array
      SortItems(arrItems, index, length, comparer)
      'copy the sorted items back into the dropdown
      dropdown.Items.Clear()
      dropdown.Items.AddRange(arrItems)

    End Sub

    ''' <summary>
    ''' Sorts a range of the array in place. Array.Sort is not stable, so items that compare equal
    ''' may change their relative order. A range beyond the array's bounds makes Array.Sort throw.
    ''' </summary>
    Public Shared Sub SortItems(ByRef items() As ListItem, _
                                ByVal index As Integer, _
                                ByVal length As Integer, _
                                ByVal comparer As System.Collections.IComparer)

      If IsNothing(items) Then
        Throw New ArgumentNullException("items")
      End If
      If IsNothing(comparer) Then
        Throw New ArgumentNullException("comparer")
      End If

      If items.Length < 1 Then
        Exit Sub
      End If

      Array.Sort(items, index, length, comparer)

    End Sub


    ''' <summary>
    ''' The base restore runs first so the restored items exist before the posted value is checked
    ''' against them.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
      MyBase.LoadViewState(savedState)
      Me._InitialValue = CType(MyBase.ViewState("InitialValue"), String)
      Call EnsureListItemExistsForSelectedValue()
    End Sub

    ''' <summary>
    ''' Stores the snapshot in ViewState just before the base class serializes it.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
      MyBase.ViewState("InitialValue") = Me._InitialValue
      Return MyBase.SaveViewState()
    End Function

    ''' <summary>
    ''' Returns True only when it added an item. It does so only on postback, when exactly one value
    ''' was posted under this control's UniqueID and no item has that value.
    ''' </summary>
    Private Function EnsureListItemExistsForSelectedValue() As Boolean

      ' The DropDownList control selects its items by matching the posted value
      ' against its ListItems. When the posted value has no matching ListItem
      ' (for example because the options were changed on the client side),
      ' the selection would be lost. Here we add a new ListItem that contains
      ' the posted value, so that it will be matched successfully when the
      ' DropDownList next looks for a match.

      If Not Me.Page.IsPostBack Then
        'nothing was selected
        Return False
      End If

      Dim formData As System.Collections.Specialized.NameValueCollection
      ' Reads the raw posted form, since the selection has not yet been applied when view state is
      ' loaded.
      formData = Me.Page.Request.Form

      Dim values() As String
      ' GetValues returns Nothing when the field was not posted.
      values = formData.GetValues(MyBase.UniqueID)

      If IsNothing(values) Then
        'couldn't retrieve a value
        Return False
      ElseIf values.Length <> 1 Then
        ' More than one posted value is not a single selection, so nothing is added.
        Return False
      End If

      Dim strSelectedVal As String = values(0)
      Dim listItem As ListItem = MyBase.Items.FindByValue(strSelectedVal)

      If Not IsNothing(listItem) Then
        'a ListItem exists for this value
        Return False
      End If

      'dynamically add a new ListItem to enforce that the ListItem with the matching value is added to this control
      Dim strText As String = String.Format("{0} (added client-side)", strSelectedVal)
      ' The posted value becomes the item's value and also appears in its text, next to a marker
      ' phrase.
      listItem = New ListItem(strText, strSelectedVal)
      Me.Items.Add(listItem)

      Return True

    End Function


  End Class

#End Region

#Region "CheckBoxList Class"

  ' This control enhances the API of the Microsoft CheckBoxList control.
  <System.Web.UI.ToolboxData("<{0}:CheckBoxList runat=server></{0}:CheckBoxList>")> _
  Public Class CheckBoxList
    Inherits System.Web.UI.WebControls.CheckBoxList

    ''' <summary>
    ''' Same lazy, cached wrapper as in DropDownList, here over the CheckBoxList's Attributes.
    ''' </summary>
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
      Get
        If IsNothing(_HtmlAttributes) Then
          _HtmlAttributes = New AttributeCollectionWrapper(Me.Attributes)
        End If
        Return _HtmlAttributes
      End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until HtmlAttributes is first read.
    ''' </summary>
    Private _HtmlAttributes As AttributeCollectionWrapper

  End Class

#End Region

End Namespace
