Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Web.UI.ViewState


Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Extends the standard drop-down list with initial-value tracking, item sorting and helpers
    ''' that keep item values and texts distinct. The instance SortItems overloads pick a text or
    ''' value comparer and hand off to the shared overloads. Those copy the items to an array, sort
    ''' a range with Array.Sort, then clear the list and add the array back, and
    ''' EnsureItemTextIsUnique follows the same copy-and-replace path. View state stores the initial
    ''' selected value. On post back, LoadViewState adds an item for a posted value the list lacks,
    ''' so that value can still be selected.
    ''' </summary>
    <DefaultProperty("Text"), ToolboxData("<{0}:DropDownList runat=server></{0}:DropDownList>")> _
    Public Class DropDownList
        Inherits System.Web.UI.WebControls.DropDownList
        Implements BaseClasses.ITracksInitialValue

#Region "Initial Value Support"

        ''' <summary>
        ''' Object.Equals on strings means an initial value of Nothing never matches, not even an
        ''' empty SelectedValue.
        ''' </summary>
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements BaseClasses.ITracksInitialValue.IsInitialValueCurrentValue
            Return Object.Equals(InitialValue, SelectedValue)
        End Function 'IsInitialValueCurrentValue

        Public Overridable Sub ResetInitialValue() Implements BaseClasses.ITracksInitialValue.ResetInitialValue
            InitialValue = SelectedValue
        End Sub 'ResetInitialValue

        Private _InitialValue As String
        Public Overridable Property InitialValue() As Object Implements BaseClasses.ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal Value As Object)
                _InitialValue = CType(Value, String)
            End Set
        End Property

        Public Overridable Property CurrentValue() As Object Implements BaseClasses.ITracksInitialValue.CurrentValue
            Get
                Return SelectedValue
            End Get
            Set(ByVal Value As Object)
                SelectedValue = CType(Value, String)
            End Set
        End Property

#End Region

#Region "Html Attributes Collection"

        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
        ''' <summary>
        ''' Created on first access and reused afterwards, so every call returns the same wrapper
        ''' over Attributes.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

        Public Sub New()
        End Sub 'New

#Region "SortItems"

        ''' <summary>
        ''' index and length pick the range of items to sort, and items outside it keep their
        ''' positions. For example, index 1 with length 3 sorts items 1 to 3 and leaves item 0
        ''' first.
        ''' </summary>
        Public Sub SortItems( _
          ByVal bSortByItemText As Boolean, _
          ByVal bSortCaseSensitive As Boolean, _
          ByVal index As Integer, _
          ByVal length As Integer _
          )
            If bSortByItemText Then
                SortItems( _
                  Me, _
                  index, _
                  length, _
                  New ListItemTextComparer(bSortCaseSensitive) _
                  )
            Else
                SortItems( _
                  Me, _
                  index, _
                  length, _
                  New ListItemValueComparer(bSortCaseSensitive) _
                  )
            End If
        End Sub

        Public Sub SortItems(ByVal bSortByItemText As Boolean, ByVal bSortCaseSensitive As Boolean)
            If bSortByItemText Then
                SortItems(Me, New ListItemTextComparer(bSortCaseSensitive))
            Else
                SortItems(Me, New ListItemValueComparer(bSortCaseSensitive))
            End If
        End Sub

        ''' <summary>
        ''' Orders ListItems by Text using culture-sensitive String.Compare, ignoring case when
        ''' IsCaseSensitive is False. Nothing sorts before any item, and two Nothings compare equal.
        ''' </summary>
        Public Class ListItemTextComparer
            Implements IComparer

            Private _IsCaseSensitive As Boolean = True
            Public Property IsCaseSensitive() As Boolean
                Get
                    Return _IsCaseSensitive
                End Get
                Set(ByVal value As Boolean)
                    _IsCaseSensitive = value
                End Set
            End Property

            Public Sub New(ByVal bIsCaseSensitive As Boolean)
                Me.IsCaseSensitive = bIsCaseSensitive
            End Sub 'New

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                If IsNothing(x) AndAlso IsNothing(y) Then Return 0

                If IsNothing(x) Then Return -1
                If IsNothing(y) Then Return 1

                Dim lix As System.Web.UI.WebControls.ListItem = CType(x, System.Web.UI.WebControls.ListItem)
                Dim liy As System.Web.UI.WebControls.ListItem = CType(y, System.Web.UI.WebControls.ListItem)

                ' The third argument is ignoreCase, hence the negation. In case-insensitive mode,
                ' "apple" and "APPLE" compare as 0.
                Return String.Compare(lix.Text, liy.Text, Not IsCaseSensitive)
            End Function 'Compare
        End Class 'ListItemTextComparer

        ''' <summary>
        ''' Same ordering rules as ListItemTextComparer, but applied to Value instead of Text.
        ''' </summary>
        Public Class ListItemValueComparer
            Implements IComparer

            Private _IsCaseSensitive As Boolean = True
            Public Property IsCaseSensitive() As Boolean
                Get
                    Return _IsCaseSensitive
                End Get
                Set(ByVal value As Boolean)
                    _IsCaseSensitive = value
                End Set
            End Property

            Public Sub New(ByVal bIsCaseSensitive As Boolean)
                Me.IsCaseSensitive = bIsCaseSensitive
            End Sub 'New

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                If IsNothing(x) AndAlso IsNothing(y) Then Return 0

                If IsNothing(x) Then Return -1
                If IsNothing(y) Then Return 1

                Dim lix As System.Web.UI.WebControls.ListItem = CType(x, System.Web.UI.WebControls.ListItem)
                Dim liy As System.Web.UI.WebControls.ListItem = CType(y, System.Web.UI.WebControls.ListItem)

                Return String.Compare(lix.Value, liy.Value, Not IsCaseSensitive)
            End Function 'Compare
        End Class 'ListItemValueComparer

#End Region

#Region "GenerateUniqueListItemValue"

        ''' <summary>
        ''' Appends one space at a time until no item in existingItems has the value. For example,
        ''' with values "A" and "A " present, "A" becomes "A  " after two passes.
        ''' </summary>
        Public Shared Function GenerateUniqueListItemValue( _
          ByVal preferredValue As String, _
          ByVal existingItems As System.Web.UI.WebControls.ListItemCollection _
          ) As String

            If IsNothing(preferredValue) Then
                Throw New ArgumentNullException("preferredValue")
            End If

            Dim newValue As String = preferredValue

            Do While Not IsNothing(existingItems.FindByValue(newValue))
                newValue = DirectCast(newValue + " ", String)
            Loop

            Return newValue

        End Function 'GenerateUniqueListItemValue

        ''' <summary>
        ''' Array version, with an empty preferred value handled first. If any existing value is
        ''' empty, it becomes a single space and then goes through the padding loop; otherwise the
        ''' empty string is returned as is. For example, "" with {"", " "} yields "  ", and "A" with
        ''' {"A"} yields "A ".
        ''' </summary>
        Public Shared Function GenerateUniqueListItemValue( _
          ByVal preferredValue As String, _
          ByVal existingValues As String() _
          ) As String

            If IsNothing(preferredValue) Then
                Throw New ArgumentNullException("preferredValue")
            End If

            Dim newValue As String = preferredValue

            If newValue.Length = 0 Then
                Dim str As String
                For Each str In existingValues
                    If newValue = str Then
                        newValue = " "
                        Exit For
                    End If
                Next
            End If

            If newValue.Length <> 0 Then
                Do While Array.IndexOf(Of String)(existingValues, newValue) >= 0
                    newValue = DirectCast(newValue + " ", String)
                Loop
            End If

            Return newValue
        End Function 'GenerateUniqueListItemValue

#End Region

#Region "EnsureItemTextIsUnique"

        ''' <summary>
        ''' Copies the collection into a new ListItem array of the same length that holds the same
        ''' ListItem objects.
        ''' </summary>
        Public Shared Function ToArray( _
            ByVal items As System.Web.UI.WebControls.ListItemCollection _
            ) As System.Web.UI.WebControls.ListItem()
            If IsNothing(items) Then
                Throw New ArgumentNullException("items")
            End If

            Dim itemsarray As System.Web.UI.WebControls.ListItem()
            itemsarray = CType( _
              Array.CreateInstance( _
                GetType(System.Web.UI.WebControls.ListItem), _
                items.Count _
              ), _
              System.Web.UI.WebControls.ListItem() _
            )
            items.CopyTo(itemsarray, 0)
            Return itemsarray
        End Function 'ToArray

        Public Shared Sub EnsureItemTextIsUnique(ByRef dropdown As System.Web.UI.WebControls.DropDownList)
            If IsNothing(dropdown) Then
                Throw New ArgumentNullException("dropdown")
            End If

            EnsureItemTextIsUnique(dropdown, 0, dropdown.Items.Count)
        End Sub

        ''' <summary>
        ''' Works on an array copy, then clears the list and adds the array back in order. Lists
        ''' with fewer than two items, and ranges shorter than two, are left untouched.
        ''' </summary>
        Public Shared Sub EnsureItemTextIsUnique( _
            ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
            ByVal index As Integer, _
            ByVal length As Integer _
            )
            If IsNothing(dropdown) Then
                Throw New ArgumentNullException("dropdown")
            End If

            If dropdown.Items.Count < 2 Then Return

            If length < 2 Then Return

            Dim ary As System.Web.UI.WebControls.ListItem() = ToArray(dropdown.Items)
            EnsureItemTextIsUnique(ary, index, length)
            dropdown.Items.Clear()
            dropdown.Items.AddRange(ary)
        End Sub 'EnsureItemTextIsUnique

        ''' <summary>
        ''' Only neighbouring items are compared, so equal texts are caught only when adjacent, as
        ''' after sorting by text. Every item in a run of equal texts gets its value appended. For
        ''' example, texts "A","A","B" with values "1","2","3" become "A (1)","A (2)","B".
        ''' </summary>
        Public Shared Sub EnsureItemTextIsUnique( _
            ByRef items As System.Web.UI.WebControls.ListItem(), _
            ByVal index As Integer, _
            ByVal length As Integer _
            )
            If IsNothing(items) Then
                Throw New ArgumentNullException("items")
            End If

            If length < 2 Then Return

            Dim lastIndex As Integer = index + length - 1
            Dim changesMade As Boolean = False

            ' The text of the next item is always read before that item can be changed, so
            ' appended suffixes never affect later comparisons. The first item of the range must
            ' exist.
            Dim curText As String = items(index).Text
            Dim dupCase As Boolean = False
            Dim lastDupCase As Boolean = False

            Dim i As Integer
            For i = index To lastIndex
                ' lastDupCase means the item matches the one before it, and dupCase that it
                ' matches the one after. Either one makes it part of a duplicate run.
                lastDupCase = dupCase
                Dim lastText As String
                lastText = curText
                If i < lastIndex Then
                    curText = items(i + 1).Text
                    dupCase = String.Equals(lastText, curText)
                Else
                    curText = Nothing
                    dupCase = False
                End If
                If (lastDupCase OrElse dupCase) Then
                    changesMade = True
                    AppendValueToText(items(i))
                End If
            Next i
        End Sub

        ' AppendValueToText
        Private Shared Sub AppendValueToText(ByVal item As System.Web.UI.WebControls.ListItem)
            ' An item with an empty value keeps its text unchanged, so equal texts with empty
            ' values stay equal.
            If Len(item.Value) > 0 Then
                item.Text = String.Format("{0} ({1})", item.Text, item.Value)
            End If
        End Sub

        Public Shared Sub SortItems( _
            ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
            ByVal comparer As IComparer _
            )
            If IsNothing(dropdown) Then
                Throw New ArgumentNullException("dropdown")
            End If

            SortItems(dropdown, 0, dropdown.Items.Count, comparer)

        End Sub 'SortItems

        ''' <summary>
        ''' Sorting happens on an array copy, and then the list is rebuilt in the new order. An
        ''' empty list returns before the copy.
        ''' </summary>
        Public Shared Sub SortItems( _
                  ByRef dropdown As System.Web.UI.WebControls.DropDownList, _
                  ByVal index As Integer, _
                  ByVal length As Integer, _
                  ByVal comparer As IComparer _
                  )
            If IsNothing(dropdown) Then
                Throw New ArgumentNullException("dropdown")
            End If

            If IsNothing(comparer) Then
                Throw New ArgumentNullException("comparer")
            End If

            If dropdown.Items.Count < 1 Then Return

            Dim ary As System.Web.UI.WebControls.ListItem() = ToArray(dropdown.Items)
            SortItems(ary, index, length, comparer)
            dropdown.Items.Clear()
            dropdown.Items.AddRange(ary)
        End Sub 'SortItems

        Public Shared Sub SortItems( _
            ByRef items As System.Web.UI.WebControls.ListItem(), _
            ByVal index As Integer, _
            ByVal length As Integer, _
            ByVal comparer As IComparer _
            )
            If IsNothing(items) Then
                Throw New ArgumentNullException("items")
            End If

            If IsNothing(comparer) Then
                Throw New ArgumentNullException("comparer")
            End If

            If items.Length < 1 Then Return

            ' Sorts only the given range and throws if the range runs past the end of the array.
            ' Array.Sort is not stable, so items that compare equal may swap places.
            Array.Sort( _
              items, _
              index, _
              length, _
              comparer _
              )
        End Sub 'SortItems

#End Region

#Region "Base ViewState override"

        ''' <summary>
        ''' Base state is restored first, so items kept in view state are present before the posted
        ''' value is checked against them.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)
            _InitialValue = ViewStateUtils.GetString(ViewState, "InitialValue", Nothing)

            'Ensure that we can restore the state of EnableViewState = False
            'NOTE: This is only needed for static lists - DYNAMIC lists are 
            '   handled appropriately by the page/pagerowdisplay
            Dim itemAdded As Boolean = EnsureListItemExistsForSelectedValue()
        End Sub 'LoadViewState

        Protected Overrides Function SaveViewState() As Object
            ' Written into the bag before the base call, so it becomes part of the saved state.
            ViewStateUtils.SaveItem(ViewState, "InitialValue", _InitialValue, CType(Nothing, String))
            Return MyBase.SaveViewState()
        End Function 'SaveViewState

        ''' <summary>
        ''' Looks at the raw form values posted under this control's UniqueID. Only when exactly one
        ''' value is posted and no item has that value does it add an item and return True. For a
        ''' posted "42", the new item has text "42 (added client-side)" and value "42". On a first
        ''' request, with no posted value, with several values or with a value already listed, it
        ''' returns False.
        ''' </summary>
        Private Function EnsureListItemExistsForSelectedValue() As Boolean
            If Not Page.IsPostBack Then
                Return False
            End If

            Dim nvc As System.Collections.Specialized.NameValueCollection = Page.Request.Form
            Dim s As String, s2 As String
            Dim li As System.Web.UI.WebControls.ListItem = Nothing
            Dim sa As String() = nvc.GetValues(Me.UniqueID)

            If IsNothing(sa) Then Return False
            If sa.Length <> 1 Then Return False
            s2 = sa(0)

            li = Items.FindByValue(s2)
            If Not IsNothing(li) Then Return False

            s = String.Format("{0} (added client-side)", s2)
            li = New System.Web.UI.WebControls.ListItem(s, s2)
            Items.Add(li)

            Return True
        End Function 'EnsureListItemExistsForSelectedValue

#End Region

    End Class 'DropDownList

End Namespace 'BaseClasses.Web.UI.WebControls
