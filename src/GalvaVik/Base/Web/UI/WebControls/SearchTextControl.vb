' Builds a text search filter for a data reader from a TextBox or CheckBoxList in the same parent.
' Load reads the operator, field list and case flag from markup attributes and resolves the input
' control. A Search event makes it raise FilterData, and Filter then reads the entered values and
' adds, updates or removes a SearchFilter stored under a name unique to this instance. Operator,
' columns and case flag are applied only when that filter is first created; later calls replace
' just its search strings.
Option Strict Off

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace GalvaVik.Base.Web.UI.WebControls

<DefaultProperty("Text"),  _
ToolboxData("<{0}:SearchTextControl runat=server></{0}:SearchTextControl>")>  _
Public Class SearchTextControl
    Inherits WebControl
    Implements IEventConsumer, IEventProducer, IFilterComponent

#Region "SearchTextControl declarations and methods"

    Public Const EVENT_SEARCH As String = "Search"
    Public Const EVENT_FILTER_DATA As String = "FilterData"

    Public Const FILTER_NAME As String = "SearchTextFilter"

    ''' <summary>
    ''' Filter maps these onto the filter's anchoring: Equals anchors both ends, StartsWith and
    ''' EndsWith one end each, and Contains neither.
    ''' </summary>
    Public Enum [Operator]
        Equals = 1
        Contains = 2
        StartsWith = 3
        EndsWith = 4
    End Enum

    ''' <summary>
    ''' Member names match the strings CBool accepts for the CaseSensitive attribute.
    ''' </summary>
    Public Enum CaseSensitiveValue
        [True] = 1
        [False] = 2
    End Enum

    ''' <summary>
    ''' Member names, through ToString, are the markup attribute keys read in Control_Load and
    ''' SetupControl.
    ''' </summary>
    Public Enum SearchTextControlAttribute
        TextControl = 1
        Table = 2
        Fields = 3
        [Operator] = 4
        CaseSensitive = 5
    End Enum

#End Region

#Region "Set attributes and call Setup method"

    ''' <summary>
    ''' Used when the Fields attribute is empty or missing; a configured list is comma separated.
    ''' </summary>
    Private Const DEFAULT_FIELDS As String = "id"
    Private Const DEFAULT_CASE_SENSITIVE As Boolean = False

    Private tableParam As String
    Private operatorParam As [Operator]
    Private fieldsParam As String = DEFAULT_FIELDS
    Private caseSensitiveParam As Boolean = DEFAULT_CASE_SENSITIVE

    ''' <summary>
    ''' The Operator attribute is required: Enum.Parse throws on a missing value or an unknown name,
    ''' and this handler has no Try. Parsing is case sensitive and also takes a numeric string, so
    ''' "2" selects Contains.
    ''' </summary>
    Private Sub Control_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        tableParam = Attributes(SearchTextControlAttribute.Table.ToString)
        operatorParam = CType(System.Enum.Parse(GetType ([Operator]), Attributes (SearchTextControlAttribute.Operator.ToString)), [Operator])

        Dim value As String
        value = Attributes(SearchTextControlAttribute.Fields.ToString)
        If value <> "" Then
            fieldsParam = value
        End If

        value = Attributes(SearchTextControlAttribute.CaseSensitive.ToString)
        If value <> "" Then
            ' CBool accepts "True" or "False" in any letter case, and numeric text where 0 is
            ' False; other text throws.
            caseSensitiveParam = CBool(value)
        End If

        SetupControl()
    End Sub

#End Region

#Region "HTML Attributes and Values"

    Private _HtmlAttributes As Base.Web.UI.AttributeCollectionWrapper
    Public ReadOnly Property HtmlAttributes() As Base.Web.UI.AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = new Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property

    Private Shared _attributeList As SearchTextControlAttribute() = {SearchTextControlAttribute.TextControl, SearchTextControlAttribute.Table, SearchTextControlAttribute.Fields, SearchTextControlAttribute.Operator, SearchTextControlAttribute.CaseSensitive}
    Public Shared ReadOnly Property SearchTextControlAttributes as SearchTextControlAttribute ()
        Get
            Return _attributeList
        End Get
    End Property

    Private Shared _operatorList As [operator]() = {SearchTextControl.Operator.Equals, SearchTextControl.Operator.Contains, SearchTextControl.Operator.StartsWith, SearchTextControl.Operator.EndsWith}
    Public Shared ReadOnly Property SearchTextControlOperators() As [operator] ()
        Get
            Return _operatorList
        End Get
    End Property

    Private Shared _caseSensitiveValueList As CaseSensitiveValue() = {SearchTextControl.CaseSensitiveValue.True, SearchTextControl.CaseSensitiveValue.False}
    Public Shared ReadOnly Property SearchTextControlCaseSensitiveValues() As CaseSensitiveValue ()
        Get
            Return _caseSensitiveValueList
        End Get
    End Property

#End Region

#Region "ControlID settings"

    Protected WithEvents textControl As TextBox
    Protected WithEvents checkBoxListControl As CheckBoxList

    ''' <summary>
    ''' Whichever of the two types the TextControl ID resolves to fills its field; other types and
    ''' unknown IDs leave both fields as they were.
    ''' </summary>
    Private Sub SetupControl()
        ' Get textControl and checkBoxListControl controls referenced in Attributes 
        Dim controlIDValue As String = Attributes(SearchTextControlAttribute.TextControl.ToString)

        If controlIDValue <> "" Then
            Dim ctrl As Control = Parent.FindControl(controlIDValue)
            If Not (ctrl Is Nothing) Then
                If TypeOf ctrl Is TextBox Then
                    textControl = DirectCast (ctrl, TextBox)
                ElseIf TypeOf ctrl Is CheckBoxList Then
                    checkBoxListControl = DirectCast (ctrl, CheckBoxList)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Event handling methods"

    Protected Function GetValueFromControl() As String()
        ' Get value from textControl or checkBoxListControl control
        ' return null if no value found

        If Not textControl Is Nothing Then
            Dim value As String = Trim(textControl.Text)
            If Len(value) > 0 Then
                Dim valueList(0) As String
                valueList(0) = value
                Return valueList
            End If
        ElseIf Not checkBoxListControl Is Nothing Then
            Dim items As ListItemCollection = checkBoxListControl.Items
            If Not items Is Nothing AndAlso items.Count > 0 Then
                Dim valueList() As String
                ' The array has one slot per list item, not per selected item; selected values
                ' fill the front and the rest stay Nothing, so items a, b, c, d with b and d
                ' checked give {b, d, Nothing, Nothing}, and no selection gives all Nothing, which
                ' Filter treats as clearing.
                valueList = CType (Array.CreateInstance (GetType (String), items.Count), String ())

                ' set value list
                Dim currentIndex As Integer = 0
                Dim index As Integer
                For index = 0 To items.Count-1
                    Dim listItem As ListItem = items(index)
                    If listItem.Selected Then
                        valueList (currentIndex) = listItem.Value
                        currentIndex += 1
                    End If
                Next
                Return valueList
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A text box takes only the first value; a list is cleared first, so values not in the list
    ''' are dropped and a Nothing list leaves everything unchecked.
    ''' </summary>
    Protected Sub SetValueInControl(ByVal valueList() As String)
        ' Update the textControl or checkBoxListControl control with the specified value

        ' don't update control when clearing search criteria (to clear the filter) 
        If Not textControl Is Nothing AndAlso Not valueList Is Nothing AndAlso valueList.Length > 0 Then
            textControl.Text = valueList (0)
        ElseIf Not checkBoxListControl Is Nothing Then
            checkBoxListControl.ClearSelection()
            ' select the items with the values specified
            For Each value As String In If(valueList, New String() {})
                Dim ctrl As ListItem = checkBoxListControl.Items.FindByValue(value)
                If Not ctrl Is Nothing Then
                    ctrl.Selected = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called from OnGalvaVikEvent on a Search event; the FilterData event carries this control as
    ''' its source.
    ''' </summary>
    Protected Sub Search()
        ' Raise the FilterData event to the IronTable
        RaiseGalvaVikEvent(new GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.FilterData, Nothing, Nothing))
    End Sub

#End Region

#Region "IEventProducer declaration and implementation"

    Public Event GalvaVikEvent As IEventProducer.GalvaVikEventEventHandler Implements IEventProducer.GalvaVikEvent

    ''' <summary>
    ''' Listeners run first; the page must be a BasePage or the DirectCast throws.
    ''' </summary>
    Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
        ' raise the GalvaVikEvent to notify any contained controls
        RaiseEvent GalvaVikEvent(args)
        ' redirect if the new page is not the same as the current page
        DirectCast (Page, BasePage).RedirectAfterEvent(args)
    End Sub

#End Region

#Region "IEventConsumer implementation"

    ''' <summary>
    ''' Only Search is acted on; exceptions other than ArgumentNullException are logged as warnings
    ''' with the page path and URL.
    ''' </summary>
    Public Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
        Try
            Select Case args.EventType
                Case GalvaVikEventArgs.EventTypes.Search
                    ' handle Search event
                    Search()
                Case Else
            End Select
        Catch npe As ArgumentNullException
            ' causes redirect, swallow this exception
        Catch ex As Exception
            ' log unexpected exceptions
            Dim eventDesc As String = "Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}"
            Dim logMessage As String = String.Format(eventDesc, vbCrLf, _
                                                         "SearchTextControl.OnGalvaVikEvent", Page.Request.CurrentExecutionFilePath, Page.Request.Url, args, ex.ToString())
            Utils.MiscUtils.LogGalvaVikEvent(logMessage, EventLogEntryType.Warning)
        End Try
    End Sub

#End Region

#Region "IFilterComponent implementation"

    ''' <summary>
    ''' Each lookup step returns quietly when the filterable, its reader or its table is Nothing.
    ''' </summary>
    Public Sub Filter(ByVal fvc As IFilterable, ByVal args As GalvaVikEventArgs) Implements IFilterComponent.Filter

        Try
            If fvc Is Nothing Then Return

            Dim rowsReader As Base.Data.DataReader = fvc.GetDataReader()
            If rowsReader Is Nothing Then Return

            Dim tableAccess As Base.Data.TableAccess = rowsReader.GetTable()
            If tableAccess Is Nothing Then Return

            ' Appending UniqueID keeps the filters of several search controls on one page apart; a
            ' control with UniqueID "Search1" stores its filter as "SearchTextFilterSearch1".
            Dim filterName As String = FILTER_NAME + UniqueID

            ' A filter of another type already stored under this name makes CType throw, which the
            ' Catch below logs.
            Dim searchFilter As Base.Data.SearchFilter = CType(rowsReader.GetFilter().GetFilter(filterName), Base.Data.SearchFilter)

            Dim searchClause As String() = Me.GetValueFromControl()

            ' The filter is cleared when there is no list, the list is empty, or all its entries are
            ' empty. In VB a Nothing entry compares equal to "", so {Nothing} also clears.
            Dim clearFilter As Boolean = Not (Not IsNothing(searchClause) AndAlso Array.Exists(searchClause, Function(s As String) s <> ""))

            ' An existing filter keeps the anchoring, case flag and columns it was created with;
            ' only its search strings are replaced, or the whole filter is removed when the input
            ' is cleared.
            If Not searchFilter Is Nothing Then
                If clearFilter Then
                    rowsReader.GetFilter().RemoveFilter(filterName)
                Else
                    searchFilter.RemoveAllSearchStrings()
                    SetSearchStrings(searchFilter, searchClause)
                End If
            Else
                ' A new filter is made only when there is something to search for, so clearing
                ' while no filter exists changes nothing.
                If Not clearFilter Then
                    searchFilter = New Base.Data.SearchFilter()
                    ' Equals sets both flags, so "abc" must match a whole value, while Contains
                    ' sets neither.
                    searchFilter.IsMustStartWith = (operatorParam = [operator].Equals Or operatorParam = [operator].StartsWith)
                    searchFilter.IsMustEndWith = (operatorParam = [operator].Equals Or operatorParam = [operator].EndsWith)
                    searchFilter.IsCaseSensitive = caseSensitiveParam
                    SetSearchStrings(searchFilter, searchClause)
                    ' Field names are split on commas without trimming, so "name, city" passes "
                    ' city" with its leading space to GetByAnyName.
                    SetSearchFields(searchFilter, fieldsParam.Split(","c), tableAccess)
                    rowsReader.GetFilter().AddFilter(filterName, searchFilter)
                End If
            End If
        Catch ex As Exception
            ' log unexpected exceptions
            Dim logMessage As String = String.Format("Unexpected exception in {1}.{0}Details:{0}{2}", vbCrLf, _
                                                     "SearchTextControl.Filter", ex.ToString())
            Utils.MiscUtils.LogGalvaVikEvent(logMessage, EventLogEntryType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Skips empty and Nothing entries, which the checkbox array holds in its unselected slots.
    ''' </summary>
    Private Sub SetSearchStrings(ByVal filter As Base.Data.SearchFilter, ByVal valueList() As String)
        If IsNothing(valueList) Then
            Exit Sub
        End If
        For Each value As String In valueList
            If value <> "" Then
                filter.AddSearchStr(value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each column found by any of its names is added to the filter in the order the fields are
    ''' listed.
    ''' </summary>
    Private Sub SetSearchFields(ByVal filter As Base.Data.SearchFilter, ByVal fieldList() As String, ByVal t As Base.Data.TableAccess)
        For Each field As String In fieldList
            Dim tableColumn As Base.Data.BaseColumn = t.TableDefinition.ColumnList.GetByAnyName(field)
            filter.AddColumn(tableColumn)
       Next
    End Sub

#End Region

End Class
End Namespace
