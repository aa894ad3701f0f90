Option Strict On

#Region "Imports statements"

Imports System.ComponentModel
Imports System.Drawing.Design

Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports BaseClasses.Web
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Utils
Imports BaseClasses.Utils.StringUtils

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' This control allows the user to filter data
    ''' by whether one or more fields match the value entered in a display control.
    ''' </summary>
    ''' <remarks>
    ''' Synopsis:
    ''' <para>
    ''' This is a KEY-BASED FILTER CONTROL, which is used to filter a BaseTableControl
    ''' by user-entered values.  These values are obtained from a TextBox, DropDownList or Label.
    ''' The FilterControl queries the Filterable (generally a Table Control) and obtains the BaseTableReader.  
    ''' The FilterControl adds a SearchFilter to the BaseTableReader's filter.
    ''' </para>
    ''' Attributes:
    ''' <para>
    ''' <b>Behavior:</b>
    ''' </para><para>
    ''' <b>Fields</b> a comma-separated list of the fields that contain the data against which to filter.
    ''' </para><para>
    ''' <b>FilterOperator</b> the operator to use to compare data values in the fields against the user input.
    ''' An operator that cannot be recognized falls back to "Equals".
    ''' </para>
    ''' </remarks>
    <DefaultProperty("Field"), _
    ToolboxData("<{0}:SearchFilterControl runat=server></{0}:SearchFilterControl>")> _
    Partial Public Class SearchFilterControl
        Inherits BaseFieldFilterControl


        ''' <summary>
        ''' <em>Behavior</em>.  Determines the column or list of columns that will be inspected for data matching the value entered
        ''' in the display control.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        <System.ComponentModel.Category("Behavior"), _
        System.ComponentModel.Bindable(True)> _
        Public Property Fields() As String
            Get
                Return Me._Fields
            End Get
            Set(ByVal value As String)
                Me._Fields = value
            End Set
        End Property
        Private _Fields As String

        ''' <summary>
        ''' <em>Behavior</em>.  Determines the operator used to compare the columns with the value entered
        ''' in the display control.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        <System.ComponentModel.Category("Behavior"), _
        System.ComponentModel.Bindable(True)> _
        Public Property FilterOperator() As String
            Get
                Return Me._Operator
            End Get
            Set(ByVal value As String)
                Me._Operator = value
            End Set
        End Property

        Private _Operator As String


        ''' <summary>
        ''' Falls back to the standard message only when nothing is stored. Setting Nothing, empty
        ''' or whitespace stores "Any" instead.
        ''' </summary>
        <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Bindable(True)> _
        Public Property NoSelectionText() As String
            Get
                If IsNothing(Me._NoSelectionText) Then
                    Me._NoSelectionText = RU.GetStdMsg(RU.StdMsg.FieldValueFilterNoSelectionText)
                End If
                Return Me._NoSelectionText
            End Get
            Set(ByVal value As String)
                ' blank text is replaced by the default
                If Len(Trim(value)) < 1 Then
                    value = "Any"
                End If
                Me._NoSelectionText = value
            End Set
        End Property

        Private _NoSelectionText As String

        ''' <summary>
        ''' <em>Behavior</em>.  Determine if the comparison is case-sensitive. 
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        <System.ComponentModel.Category("Behavior"), _
        System.ComponentModel.Bindable(True), _
        System.ComponentModel.DefaultValue("False")> _
        Public Property CaseSensitive() As Boolean
            Get
                Return Me._CaseSensitive
            End Get
            Set(ByVal value As Boolean)
                Me._CaseSensitive = value
            End Set
        End Property

        Private _CaseSensitive As Boolean = False

        ''' <summary>
        ''' The base runs first. Each call adds another handler to the control, and a Label gets no
        ''' handler.
        ''' </summary>
        Protected Overrides Sub SetDisplayControl(ByVal c As Control)
            MyBase.SetDisplayControl(c)

            If IsNothing(c) Then
                Return
            ElseIf TypeOf c Is DropDownList Then
                AddHandler CType(c, DropDownList).SelectedIndexChanged, AddressOf Me.DisplayControlDropDownList_SelectedIndexChanged
            ElseIf TypeOf c Is TextBox Then
                AddHandler CType(c, TextBox).TextChanged, AddressOf Me.DisplayControlTextBox_TextChanged

            End If

        End Sub

        ''' <summary>
        ''' Dispatches on the display control's type. Other types, and no control, are left
        ''' untouched.
        ''' </summary>
        Protected Overrides Sub UpdateDisplayControl()
            Dim c As Control = Me.GetDisplayControl(True)
            If IsNothing(c) Then
                Return
            ElseIf TypeOf c Is DropDownList Then
                Me.UpdateDisplayControl(CType(c, DropDownList))
            ElseIf TypeOf c Is TextBox Then
                Me.UpdateDisplayControl(CType(c, TextBox))
            ElseIf TypeOf c Is Label Then
                Me.UpdateDisplayControl(CType(c, Label))
            End If
        End Sub


        ''' <summary>
        ''' Builds a SearchFilter over the columns in Fields and adds it to the reader's filter
        ''' under CreateFilterKey. Any failure, including a Nothing Fields, is swallowed and no
        ''' filter is added.
        ''' </summary>
        Protected Overrides Sub CreateFilter()
            Try

                If Not IsNothing(Me.CurrentFilterable) Then
                    Dim t As BaseTable = Me.CurrentFilterable.GetDataReader.GetTable

                    Dim c As BaseColumn = t.TableDefinition.ColumnList.GetByAnyName(Me.Fields)
                    Dim valueList As String() = Me.GetFieldValuesFromDisplayControl()
                    Dim displayControl As Control = Me.GetDisplayControl(True)
                    Dim f As New SearchFilter(Me.CaseSensitive, False, False)

                    SetSearchFields(f, Me.Fields, t)
                    SetSearchStrings(f, valueList)
                    ' An empty display control yields Nothing, which leaves the filter disabled.
                    f.Enabled = Not IsNothing(valueList)
                    Try
                        ' An operator that cannot be converted falls back to Equals.
                        f.FilterOperator = BaseFilter.ToComparisonOperator(Me.FilterOperator)
                    Catch ex As Exception
                        f.FilterOperator = BaseFilter.ComparisonOperator.EqualsTo   ' this is a default
                    End Try

                    Me.CurrentFilterable.GetDataReader.GetFilter.AddFilter(Me.CreateFilterKey, f)

                End If
            Catch ex As System.Exception
                ' there could be an error, but we don't need to propagate it here.
                BaseClasses.Utils.MiscUtils.LogApplicationEvent(String.Format("Unexpected exception in {1}.{0}Details:{0}{2}", _
                   vbCrLf, "SearchFilterControl.CreateFilter", ex.ToString), EventLogEntryType.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Only the search strings and the Enabled flag are replaced. Columns and operator keep the
        ''' values set in CreateFilter.
        ''' </summary>
        Protected Overrides Sub UpdateFilter()
            Dim f As SearchFilter = CType(Me.GetFilter(True), SearchFilter)
            Dim valueList As String() = Me.GetFieldValuesFromDisplayControl()
            f.Enabled = Not IsNothing(valueList)
            Me.SetSearchStrings(f, valueList)
        End Sub

        ''' <summary>
        ''' A <see cref="DropDownList"/> display control is not supported here.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As DropDownList)
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' No filter means a disabled, empty box. An enabled filter must hold exactly one search
        ''' string, and more than one throws. A disabled filter gives an enabled, empty box.
        ''' </summary>
        Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As TextBox)
            Dim f As SearchFilter = CType(Me.GetFilter(True), SearchFilter)
            If IsNothing(f) Then
                c.Enabled = False
                c.Text = ""
            ElseIf f.Enabled Then
                If f.GetSearchStringsCount = 1 Then
                    Dim Value As String = CType(f.GetSearchStrings()(0), String)
                    c.Enabled = True
                    c.Text = Value
                Else
                    Throw New NotImplementedException
                End If
            Else
                c.Enabled = True
                c.Text = ""
            End If
        End Sub

        ''' <summary>
        ''' Same rules as the TextBox overload, but only Text is set.
        ''' </summary>
        Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As Label)
            Dim f As SearchFilter = CType(Me.GetFilter(True), SearchFilter)
            If IsNothing(f) Then
                c.Text = ""
            ElseIf f.Enabled Then
                If f.GetSearchStringsCount = 1 Then
                    Dim Value As String = CType(f.GetSearchStrings()(0), String)
                    c.Text = Value
                Else
                    Throw New NotImplementedException
                End If
            Else
                c.Text = ""
            End If
        End Sub


        ''' <summary>
        ''' Returns a one-element array, or Nothing when there is no value. Empty text counts as no
        ''' value.
        ''' </summary>
        Protected Overridable Function GetFieldValuesFromDisplayControl() As String()
            Dim DisplayControl As Control = Me.GetDisplayControl(True)
            Dim Value As String = Nothing
            If Not IsNothing(DisplayControl) Then
                If TypeOf DisplayControl Is DropDownList Then
                    ' Index 0 is treated as the no-selection entry, so it never yields a value.
                    If (CType(DisplayControl, DropDownList).SelectedIndex > 0) Then
                        Dim li As ListItem = CType(DisplayControl, DropDownList).SelectedItem
                        If Not IsNothing(li) Then
                            Value = li.Value
                        End If
                    End If
                ElseIf TypeOf DisplayControl Is TextBox Then
                    Value = CType(DisplayControl, TextBox).Text
                    If Len(Value) = 0 Then
                        Value = Nothing
                    End If
                ElseIf TypeOf DisplayControl Is Label Then
                    Value = CType(DisplayControl, Label).Text
                    If Len(Value) = 0 Then
                        Value = Nothing
                    End If
                End If
            End If
            If IsNothing(Value) Then
                Return Nothing
            Else
                Dim sa(0) As String
                sa(0) = Value
                Return sa
            End If
        End Function

        ''' <summary>
        ''' Sets the value(s) to search for in the filter.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private Sub SetSearchStrings(ByVal filter As SearchFilter, ByVal valueList As String())
            ' Clears first so earlier values do not build up across updates. Blank entries are
            ' skipped, so a filter can end with no search strings.
            If Not IsNothing(filter) Then
                ' remove the old search strings
                filter.RemoveAllSearchStrings()

                ' skip blank strings
                If Not IsNothing(valueList) Then
                    For Each value As String In valueList
                        If value <> "" Then
                            filter.AddSearchStr(value)
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each name is resolved through GetByAnyName with no trimming. "Name, City" passes " City"
        ''' with its leading space.
        ''' </summary>
        Private Sub SetSearchFields(ByVal filter As SearchFilter, ByVal fieldList As String(), ByVal t As BaseTable)
            If Not IsNothing(filter) Then
                Dim fieldName As String
                For Each fieldName In fieldList
                    Dim c As BaseColumn = t.TableDefinition.ColumnList.GetByAnyName(fieldName)
                    filter.AddColumn(c)
                Next
            End If
        End Sub

        Private Sub SetSearchFields(ByVal filter As SearchFilter, ByVal fieldList As String, ByVal t As BaseTable)
            ' Splits on commas only, so "Name,City" gives two columns.
            SetSearchFields(filter, fieldList.Split(","c), t)
        End Sub

        Private Sub SearchFilterControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Me.Page.IsPostBack Then
                Dim c As Control = Me.GetDisplayControl(True)
            End If
        End Sub

        ''' <summary>
        ''' Persists the view state for this object across round trips to the server.
        ''' </summary>
        ''' <param name="savedState">The saved state to be loaded.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base must load first. FilterOperator is stored under the key "Operator".
            MyBase.LoadViewState(savedState)
            _Fields = UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Fields", Nothing)
            _Operator = UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Operator", Nothing)
            _NoSelectionText = UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "NoSelectionText", Nothing)
            _CaseSensitive = UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "CaseSensitive", False)
        End Sub

        ''' <summary>
        ''' Persists the view state for this object across round trips to the server.
        ''' </summary>
        ''' <returns>The saved state of this object.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function SaveViewState() As Object
            ' Items are written before the base saves so they are part of the returned state. The
            ' keys must match LoadViewState.
            UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Fields", _Fields, Nothing)
            UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Operator", _Operator, Nothing)
            UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "NoSelectionText", _NoSelectionText, Nothing)
            UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "CaseSensitive", _CaseSensitive, False)
            Return MyBase.SaveViewState()
        End Function


    End Class

    <ToolboxData("<{0}:SearchTextControl runat=server></{0}:SearchTextControl>")> _
    Public Class SearchTextControl
        Inherits SearchFilterControl

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Including UniqueID gives each search control on a page its own filter key.
        ''' </summary>
        Protected Overrides Function CreateFilterKey() As String
            Dim key As String = "SearchTextFilter" + Me.UniqueID
            Return key
        End Function

        ''' <summary>
        ''' <em>Behavior</em>.  The id of the <see cref="TextBox" /> that contains the data that the user has entered.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Property TextControl() As String
            Get
                ' Alias for DisplayControl. Setting either one changes both.
                Return Me.DisplayControl
            End Get
            Set(ByVal Value As String)
                Me.DisplayControl = Value
            End Set
        End Property

    End Class

End Namespace
