' Renders a repeater whose data items and separators sit inside one child container placed between
' the header and the footer, so that items can be appended after the first binding.
' CreateControlHierarchy builds the full tree, either from the resolved data source or, on
' postback, from the item count kept in ViewState. AddDataItems and AddItem extend that tree by
' continuing the same index count. IsAlternateItem and IsPreceededBySeparator decide, from the
' frequency and offset properties, which items alternate and where separators go. The item count
' and the four layout settings are kept in ViewState, so a postback rebuilds the same layout.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace BaseClasses.Web.UI.WebControls

    <DefaultEvent("ItemCommand"), Designer("BaseClasses.Web.UI.Design.WebControls.RepeaterDesigner, BaseClasses")> _
    <DefaultProperty("DataSource")> _
    <System.Web.UI.PersistChildren(False)> _
    <System.Web.UI.ParseChildren(True)> _
    Public Class EnhancedRepeater
        Inherits Repeater

        ' ---------------------------------------------------------
        '
        '   Class:  BaseClasses.Web.UI.WebControls.EnhancedRepeater
        '
        '   Extended repeater control that
        '           * allows for the use of separator templates
        '           * allows for alternating items
        '           * allows for changing the number of items at runtime
        '             (the user or an extension can add or remove items from the collection)
        '
        ' ---------------------------------------------------------

        Private _itemContainer As System.Web.UI.Control

        ' this is a control that holds the RepeaterItems and separators.
        Protected Property ItemContainer() As System.Web.UI.Control
            Get
                ' The getter and setter just pass the field through. Separators, AllItems and
                ' GetItemIndex all read their items from whatever control this returns.
                Return Me._itemContainer
            End Get
            Set(ByVal value As System.Web.UI.Control)
                Me._itemContainer = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
            ' A single PlaceHolder is created per control instance, and its ID is fixed. Because
            ' of that, its UniqueID keeps the same prefix on every request, and GetItemIndex
            ' matches against that prefix.
            Me._itemContainer = New System.Web.UI.WebControls.PlaceHolder()
            Me._itemContainer.ID = "ItemContainer"
        End Sub

        ' --------------------------------------------------------------
        ' ================ PROPERTIES ==================================
        ' --------------------------------------------------------------

        <Category("Appearance"), Description("Whether to show the Header and Footer when there are no items.")> _
        <DefaultValue("True")> Public Overridable Property [AlwaysShowHeaderAndFooter]() As Boolean
            Get
                ' When this is True, the header, the container and the footer are built even when
                ' no data is resolved. When it is False, they are built only when data exists.
                Return Me._alwaysShowHeaderAndFooter
            End Get
            Set(ByVal value As Boolean)
                Me._alwaysShowHeaderAndFooter = value
            End Set
        End Property
        Private _alwaysShowHeaderAndFooter As Boolean = True

        ''' <summary>
        ''' Zero is allowed and turns alternation off. IsAlternateItem checks for a value greater
        ''' than zero before it uses Mod, so a zero never reaches the division.
        ''' </summary>
        <Category("Appearance"), Description("The frequency at which items are alternated."), _
            DefaultValue("2")> Public Overridable Property [AlternatingItemFrequency]() As Short
            Get
                Return _alternatingItemFrequency
            End Get
            Set(ByVal Value As Short)
                ' Negative values are rejected because they would make the Mod test in
                ' IsAlternateItem meaningless. Zero and positive values are kept as given.
                If Value < 0 Then
                    Throw New ArgumentOutOfRangeException("value", BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeNonNegative))
                End If
                Me._alternatingItemFrequency = Value
            End Set
        End Property
        Private Const DEFAULT_alternatingItemFrequency As Short = 2
        Private _alternatingItemFrequency As Short = DEFAULT_alternatingItemFrequency

        ''' <summary>
        ''' The offset shifts which items alternate. With frequency 2 and offset 1, the item at
        ''' index 0 alternates, because (0+1+1) Mod 2 = 0.
        ''' </summary>
        <Category("Appearance"), Description("The position at which items are alternated."), _
            DefaultValue("0")> Public Overridable Property [AlternatingItemOffset]() As Short
            Get
                Return _alternatingItemOffset
            End Get
            Set(ByVal Value As Short)
                If Value < 0 Then
                    Throw New ArgumentOutOfRangeException("value", BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeNonNegative))
                End If
                Me._alternatingItemOffset = Value
            End Set
        End Property
        Private Const DEFAULT_alternatingItemOffset As Short = 0
        Private _alternatingItemOffset As Short = DEFAULT_alternatingItemOffset

        ''' <summary>
        ''' The default frequency of 1 with offset 0 puts a separator before every item except the
        ''' first. A frequency of 0 turns separators off.
        ''' </summary>
        <Category("Appearance"), Description("The frequency at which separators are included."), _
            DefaultValue("1")> Public Overridable Property [SeparatorFrequency]() As Short
            Get
                Return _separatorFrequency
            End Get
            Set(ByVal Value As Short)
                If Value < 0 Then
                    Throw New ArgumentOutOfRangeException("value", BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeNonNegative))
                End If
                Me._separatorFrequency = Value
            End Set
        End Property
        Private Const DEFAULT_separatorFrequency As Short = 1
        Private _separatorFrequency As Short = DEFAULT_separatorFrequency

        ''' <summary>
        ''' The offset shifts where separators fall. With frequency 3 and offset 1, a separator goes
        ''' before the items at index 2 and 5, because 2+1 and 5+1 are multiples of 3.
        ''' </summary>
        <Category("Appearance"), Description("The position at which separators are included."), _
            DefaultValue("0")> Public Overridable Property [SeparatorOffset]() As Short
            Get
                Return _separatorOffset
            End Get
            Set(ByVal Value As Short)
                If Value < 0 Then
                    Throw New ArgumentOutOfRangeException("value", BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeNonNegative))
                End If
                Me._separatorOffset = Value
            End Set
        End Property
        Private Const DEFAULT_separatorOffset As Short = 0
        Private _separatorOffset As Short = DEFAULT_separatorOffset

        ''' <summary>
        ''' The collection is rebuilt on each read from the RepeaterItems directly inside
        ''' ItemContainer whose ItemType is Separator. They come back in control order, and controls
        ''' nested deeper are not seen.
        ''' </summary>
        <Browsable(False), Description("Separator RepeaterItems"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Overridable ReadOnly Property Separators() As RepeaterItemCollection
            Get
                Dim ctl As System.Web.UI.Control

                Dim arr As ArrayList = New ArrayList(Me.ItemContainer.Controls.Count)
                Dim rptrItem As RepeaterItem
                For Each ctl In Me.ItemContainer.Controls
                    If TypeOf ctl Is RepeaterItem Then
                        rptrItem = CType(ctl, RepeaterItem)
                        If rptrItem.ItemType = System.Web.UI.WebControls.ListItemType.Separator Then
                            arr.Add(rptrItem)
                        End If
                    End If
                Next

                Dim coll As RepeaterItemCollection = New RepeaterItemCollection(arr)
                Return coll
            End Get
        End Property

        ''' <summary>
        ''' Me.Controls is walked in order. RepeaterItems found directly in it are added where they
        ''' stand, and the contents of ItemContainer are spliced in at the container's position, so
        ''' the result follows rendering order. Controls nested deeper than the container are not
        ''' searched.
        ''' </summary>
        <Browsable(False), Description("All RepeaterItems, regardless of ItemType."), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Overridable ReadOnly Property AllItems() As RepeaterItemCollection
            Get
                Dim ctl As System.Web.UI.Control
                Dim childCtl As System.Web.UI.Control

                ' assume that all Items are directly in the control or in the ItemContainer.
                Dim arr As ArrayList = New ArrayList(Me.ItemContainer.Controls.Count)
                For Each ctl In Me.Controls
                    If TypeOf ctl Is RepeaterItem Then
                        arr.Add(ctl)
                    ElseIf ctl Is Me.ItemContainer Then
                        ' find RepeaterItems
                        For Each childCtl In Me.ItemContainer.Controls
                            If TypeOf childCtl Is RepeaterItem Then
                                arr.Add(childCtl)
                            End If
                        Next
                    End If
                Next

                Dim coll As RepeaterItemCollection = New RepeaterItemCollection(arr)
                Return coll
            End Get
        End Property


        ' --------------------------------------------------------------
        '========= METHODS
        ' --------------------------------------------------------------

        Protected Overrides Sub CreateControlHierarchy(ByVal useDataSource As Boolean)

            ' Count starts at -1, which stands for "no data". It stays -1 only on the postback
            ' path when ViewState also holds -1.
            Dim data As System.Collections.IEnumerable = Nothing
            Dim count As Integer = -1
            ' ItemsArray is emptied or created so that a rebuild does not keep items from an
            ' earlier hierarchy.
            If Not IsNothing(Me.ItemsArray) Then
                Me.ItemsArray.Clear()
            Else
                Me.ItemsArray = New System.Collections.ArrayList()
            End If
            If (Not useDataSource) Then
                ' On postback, the count saved at the end of the last data-bound build is read
                ' back. For example, a saved 4 makes the loop below create 4 items without the
                ' original data.
                count = CInt(Me.ViewState(ItemCountViewStateKey))
                If (count <> -1) Then
                    data = New DummyDataSource(count)
                    Me.ItemsArray.Capacity = count
                End If
            Else
                ' The resolved data is used as the item source. Nothing leaves the data Nothing,
                ' which skips the item loop and stores -1 in ViewState.
                data = BaseClasses.Web.UI.DataSourceHelper.GetResolvedDataSource(Me.DataSource, Me.DataMember)

                If TypeOf data Is System.Collections.ICollection Then
                    ' Capacity is preset only when the resolved data source implements
                    ' ICollection. A source that is only IEnumerable is simply enumerated.
                    Me.ItemsArray.Capacity = CType(data, System.Collections.ICollection).Count
                End If
            End If
            ' The header is created first. The container is added to Me.Controls after the header
            ' is created and before the footer, so items and separators end up between them.
            If (Me.AlwaysShowHeaderAndFooter Or Not IsNothing(data)) Then
                If Not IsNothing(Me.HeaderTemplate) Then
                    Me.CreateItem(-1, System.Web.UI.WebControls.ListItemType.Header, useDataSource, Nothing)
                End If
                Me.Controls.Add(Me.ItemContainer)

                ' clear the item container - not strictly necessary
                Me.ItemContainer.Controls.Clear()
            End If
            ' The item loop is shared by both paths. On the postback path, dataItem values come
            ' from the count-based source rather than real data.
            If (Not IsNothing(data)) Then
                Dim itemIndex As Integer = 0
                Dim useSeparatorTemplate As Boolean = Not IsNothing(Me.SeparatorTemplate)
                ' Count is reset because on the postback path it still holds the ViewState value.
                ' From here it counts the items actually created.
                count = 0
                For Each dataItem As System.Object In data

                    Dim insertSeparator As Boolean
                    If useSeparatorTemplate Then
                        ' Count here equals the number of items created so far. With frequency 1,
                        ' the first item gets no separator and each later item gets one before it.
                        insertSeparator = Me.IsPreceededBySeparator(count)
                        If insertSeparator Then
                            ' insert separator BEFORE the item. Required for alternating backgrounds with header.
                            Me.CreateItem(itemIndex - 1, System.Web.UI.WebControls.ListItemType.Separator, _
                                useDataSource, Nothing)
                        End If
                    End If

                    Dim itemType As System.Web.UI.WebControls.ListItemType = System.Web.UI.WebControls.ListItemType.Item
                    ' With the defaults (frequency 2, offset 0), items 1, 3, 5 and so on become
                    ' AlternatingItem, and items 0, 2, 4 and so on stay Item.
                    If Me.IsAlternateItem(itemIndex) Then
                        itemType = System.Web.UI.WebControls.ListItemType.AlternatingItem
                    End If

                    ' create the RepeaterItem
                    Dim item As RepeaterItem = Me.CreateItem(itemIndex, itemType, useDataSource, dataItem)
                    Me.ItemsArray.Add(item)
                    count += 1
                    itemIndex += 1
                Next
            End If
            ' The footer uses the same condition as the header, so the two always appear together
            ' or not at all.
            If (Me.AlwaysShowHeaderAndFooter Or Not IsNothing(data)) Then
                If Not IsNothing(Me.FooterTemplate) Then
                    Me.CreateItem(-1, System.Web.UI.WebControls.ListItemType.Footer, useDataSource, Nothing)
                End If
            End If
            If useDataSource Then
                ' Only a data-bound build writes the count, so a postback rebuild keeps the value
                ' it read. Storing -1 for no data makes the next postback build no items.
                Me.ViewState(ItemCountViewStateKey) = IIf(data Is Nothing, -1, count)
            End If

        End Sub ' CreateControlHierarchy


        ''' <summary>
        ''' This appends the items from dataSource to the existing hierarchy. dataBindImmediately is
        ''' passed to CreateItem as its data-binding flag.
        ''' </summary>
        Private Sub AddDataItems(ByVal dataSource As System.Collections.IEnumerable, ByVal dataBindImmediately As Boolean)
            ' When there are no items and the header and footer are optional, the whole hierarchy
            ' is built by swapping dataSource in as DataSource. The original DataSource is
            ' restored right after, so the caller's binding is left as it was.
            If (Me.Items.Count = 0 And Not Me.AlwaysShowHeaderAndFooter) Then
                Dim dataSourceValue As Object = Me.DataSource
                Me.DataSource = dataSource
                Me.CreateControlHierarchy(True)
                Me.DataSource = dataSourceValue
                Me.ClearItemsCollection()
            Else
                ' The existing hierarchy must be built before anything is appended. Otherwise
                ' ItemsArray would not reflect the items that are already rendered.
                Me.EnsureChildControls()

                Dim itemCount As Integer = 0
                ' Numbering continues from the current item count, so alternation and separators
                ' match what a single binding of all the items would produce.
                itemCount = Me.ItemsArray.Count

                ' find separator template - used to check if an extra RepeaterItem needs to be added
                Dim useSeparatorTemplate As Boolean = Not IsNothing(Me.SeparatorTemplate)


                For Each dataItem As Object In dataSource

                    Dim insertSeparator As Boolean
                    If useSeparatorTemplate Then
                        ' For example, when appending to 3 existing items with separator frequency
                        ' 1, a separator with index 2 is inserted before the new item at index 3.
                        insertSeparator = IsPreceededBySeparator(itemCount)
                        If insertSeparator Then
                            ' insert separator BEFORE the item. Required for alternating backgrounds with header.
                            Me.CreateItem(itemCount - 1, System.Web.UI.WebControls.ListItemType.Separator, _
                                dataBindImmediately, Nothing)
                        End If
                    End If


                    Dim itemType As System.Web.UI.WebControls.ListItemType = System.Web.UI.WebControls.ListItemType.Item

                    If Me.IsAlternateItem(itemCount) Then
                        itemType = System.Web.UI.WebControls.ListItemType.AlternatingItem
                    End If

                    ' create the RepeaterItem
                    Dim item As RepeaterItem = Me.CreateItem(itemCount, itemType, dataBindImmediately, dataItem)
                    Me.ItemsArray.Add(item)
                    itemCount += 1

                Next

                Me.ClearItemsCollection()
                ' The saved count is updated to the new total so that the next postback rebuilds
                ' the appended items as well.
                Me.ViewState(ItemCountViewStateKey) = Me.ItemsArray.Count - 0
            End If
        End Sub

        ' insert new item into Items collection
        Public Function AddItem(ByVal dataBind As Boolean, ByVal dataItem As System.Object) As RepeaterItem
            ' The data item must not be Nothing. After the append, the new item is read back
            ' through Items.
            If IsNothing(dataItem) Then
                Throw New ArgumentNullException("dataItem")
            End If

            ' The current count is the index the new item will get. For example, with 3 items the
            ' new one is Items(3).
            Dim index As Integer = Me.Items.Count
            Me.AddDataItems(New System.Object() {dataItem}, dataBind)
            Return Me.Items(index)
        End Function


        ''' <summary>
        ''' This rebinds one existing item in place, then raises ItemDataBound the way a regular
        ''' binding would. An index outside Items fails in the Items lookup.
        ''' </summary>
        Public Sub DataBindItemAt(ByVal index As Integer, ByVal dataItem As System.Object)
            Dim rptrItem As RepeaterItem = Me.Items(index)
            rptrItem.DataItem = dataItem
            rptrItem.DataBind()
            OnItemDataBound(New RepeaterItemEventArgs(rptrItem))
        End Sub


        ''' <summary>
        ''' This returns the ItemIndex of the RepeaterItem that holds c, or -1. The container branch
        ''' is tested first because the container's UniqueID also starts with the repeater's own
        ''' UniqueID.
        ''' </summary>
        Public Function GetItemIndex(ByVal c As System.Web.UI.Control) As Integer

            Dim ver As String = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()

            ' search for a RepeaterItem (using UniqueID) in the ItemContainer and Me (user may wish
            ' to search for a RepeaterItem in other repeater-specific controls such as separators, etc.)

            ' the separate search is necessary because ItemContainer.Controls is opaque to FindControl
            ' this logic is not perfect, but it does not seem that UniqueID, nor FindControl, nor ClientID 
            ' can get the job done
            If c.UniqueID.StartsWith(Me.ItemContainer.UniqueID) Then
                ' Dropping the container's UniqueID plus one separator character leaves the path
                ' below the container. The text up to the next separator is the ID of the item
                ' directly under it. c must sit at least two levels below the container, or
                ' IndexOf returns -1 and Substring throws.
                Dim uniqueIdNext As String = c.UniqueID.Substring(Me.ItemContainer.UniqueID.Length + 1)
                ' get containing RepeaterItem
                uniqueIdNext = uniqueIdNext.Substring(0, uniqueIdNext.IndexOf(BaseClasses.Utils.MiscUtils.GetControlNameSeparator))

                ' find the RepeaterItem
                Dim parent As System.Web.UI.Control = Me.ItemContainer.FindControl(uniqueIdNext)

                ' The match is accepted only when the resolved child really is a RepeaterItem.
                ' That excludes other children such as the header's own controls.
                If Not IsNothing(parent) AndAlso TypeOf parent Is RepeaterItem Then
                    Return CType(parent, RepeaterItem).ItemIndex
                End If
            ElseIf c.UniqueID.StartsWith(Me.UniqueID) Then
                ' The same parsing is done relative to the repeater itself, which covers items
                ' held directly in Me.Controls, such as the header or the footer.
                Dim uniqueIdNext As String = c.UniqueID.Substring(Me.UniqueID.Length + 1)
                ' get containing RepeaterItem
                uniqueIdNext = uniqueIdNext.Substring(0, uniqueIdNext.IndexOf(BaseClasses.Utils.MiscUtils.GetControlNameSeparator))

                ' find the RepeaterItem
                Dim parent As System.Web.UI.Control = Me.FindControl(uniqueIdNext)

                If Not IsNothing(parent) AndAlso TypeOf parent Is RepeaterItem Then
                    Return CType(parent, RepeaterItem).ItemIndex
                End If
            End If

            ' This is reached when c lies outside the repeater or its containing control is not a
            ' RepeaterItem.
            Return -1

        End Function

        ''' <summary>
        ''' The +1 makes offset 0 alternate every second item starting at index 1. For example, with
        ''' frequency 3, items 2, 5 and 8 alternate.
        ''' </summary>
        Private Function IsAlternateItem(ByVal itemIndex As Integer) As Boolean
            Return (Me.AlternatingItemFrequency > 0 AndAlso _
                    (itemIndex + 1 + Me.AlternatingItemOffset) Mod Me.AlternatingItemFrequency = 0)
        End Function

        ''' <summary>
        ''' Index 0 never gets a separator, so a list never starts with one. The frequency test
        ''' comes before Mod, which keeps a zero from being used as a divisor.
        ''' </summary>
        Private Function IsPreceededBySeparator(ByVal itemIndex As Integer) As Boolean
            Return (itemIndex > 0 AndAlso Me.SeparatorFrequency > 0 AndAlso _
               (itemIndex + Me.SeparatorOffset) Mod Me.SeparatorFrequency = 0)
        End Function

        ' ------------------------------------------------------------------------------------------
        ' ================ SERIALIZATION =========================================================
        ' ------------------------------------------------------------------------------------------
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base call must come first, because it restores the ViewState these values are
            ' read from. Any missing key falls back to the same default the field starts with.
            MyBase.LoadViewState(savedState)

            Me._alternatingItemFrequency = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetInt16(Me.ViewState, "_alternatingItemFrequency", DEFAULT_alternatingItemFrequency)
            Me._alternatingItemOffset = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetInt16(Me.ViewState, "_alternatingItemOffset", DEFAULT_alternatingItemOffset)
            Me._separatorFrequency = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetInt16(Me.ViewState, "_separatorFrequency", DEFAULT_separatorFrequency)
            Me._separatorOffset = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetInt16(Me.ViewState, "_separatorOffset", DEFAULT_separatorOffset)
            Me._alwaysShowHeaderAndFooter = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "_alwaysShowHeaderAndFooter", True)
        End Sub ' LoadViewState

        ''' <summary>
        ''' The values are written into ViewState before the base call, so that they are part of the
        ''' state the base method returns. The keys must match the ones read in LoadViewState.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            ' Properties
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_alternatingItemFrequency", Me._alternatingItemFrequency, DEFAULT_alternatingItemFrequency)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_alternatingItemOffset", Me._alternatingItemOffset, DEFAULT_alternatingItemOffset)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_separatorFrequency", Me._separatorFrequency, DEFAULT_separatorFrequency)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_separatorOffset", Me._separatorOffset, DEFAULT_separatorOffset)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_alwaysShowHeaderAndFooter", Me._alwaysShowHeaderAndFooter, True)

            Return MyBase.SaveViewState()
        End Function ' SaveState

    End Class ' EnhancedRepeater

End Namespace
