' Links a LinkButton to the sort order of filterable data. On Load it finds the LinkButton named
' by FieldSortControlName in the parent, copies Table and Field into their parameter properties,
' and parses SortOrder into SortOrderParam. A click on the button, or an incoming Search event,
' calls Sort. Sort raises a FilterData application event and then asks the BasePage to redirect.
' Filter, called with an IFilterable, uses FieldParam and SortOrderParam to either replace the
' reader's sort with this field or flip this field's direction.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Data
Imports BaseClasses.Data.BaseColumn
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

  <DefaultProperty("Text"), ToolboxData("<{0}:FieldSortControl runat=server></{0}:FieldSortControl>")> Public Class FieldSortControl
      Inherits WebControl
      Implements IEventConsumer
      Implements IFilterComponent
      Implements IEventProducer

  ''' <summary>
  ''' The numeric values identify configurable attributes; _attributeList exposes only Table, Field
  ''' and SortOrder, not the control name.
  ''' </summary>
  Public Enum FieldSortControlAttribute
    FieldSortControlName = 1
    Table = 2
    Field = 3
    SortOrder = 4
  End Enum


    Public Const EVENT_SEARCH As String = "Search" 
  Public Const EVENT_FILTER_DATA As String = "FilterData" 
  Public Const EVENT_DATA_CHANGED As String = "DataChanged" 

    Protected WithEvents _fieldSortControl As LinkButton
    Private _fieldSortControlName As String

    <Category("Behavior"), Bindable(True), DefaultValue("")> _
    Public Property FieldSortControlName() As String
        Get
            Return _fieldSortControlName
        End Get
        Set(ByVal value As String)
            _fieldSortControlName = value
        End Set
    End Property
    Private _tableParam As String
    Public Property TableParam() As String
        Get
            Return _tableParam
        End Get
        Set(ByVal value As String)
            _tableParam = value
        End Set
    End Property
    Private _table As String

    <Bindable(True), DefaultValue(""), Category("Behavior")> _
    Public Property Table() As String
        Get
            Return _table
        End Get
        Set(ByVal value As String)
            _table = value
        End Set
    End Property
    Private _fieldParam As String
    Public Property FieldParam() As String
        Get
            Return _fieldParam
        End Get
        Set(ByVal value As String)
            _fieldParam = value
        End Set
    End Property
    Private _field As String

    <Bindable(True), DefaultValue(""), Category("Behavior")> _
    Public Property Field() As String
        Get
            Return _field
        End Get
        Set(ByVal value As String)
            _field = value
        End Set
    End Property

    Public Enum SortOrderValue
            Ascending = 1
            Descending = 2
        End Enum

    ''' <summary>
    ''' Stays Ascending unless Load parses a non-empty SortOrder, so the default first sort is
    ''' ascending.
    ''' </summary>
    Private _sortOrderParam As SortOrderValue = SortOrderValue.Ascending
    Public Property SortOrderParam() As SortOrderValue
        Get
            Return _sortOrderParam
        End Get
        Set(ByVal value As SortOrderValue)
            _sortOrderParam = value
        End Set
    End Property
    Private _sortOrder As String

    <Category("Behavior"), DefaultValue(""), Bindable(True)> _
    Public Property SortOrder() As String
        Get
            Return _sortOrder
        End Get
        Set(ByVal value As String)
            _sortOrder = value
        End Set
    End Property
        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
        Public ReadOnly Property HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                ' The wrapper is created on first access and reused afterwards, so every caller
                ' shares one wrapper over Attributes.
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property
    Public Shared ReadOnly Property FieldSortControlAttributes() As FieldSortControlAttribute()
      Get
        Return _attributeList
      End Get
    End Property

    Private Shared _attributeList As FieldSortControlAttribute() = New FieldSortControlAttribute() {FieldSortControlAttribute.Table, _
                                                                                    FieldSortControlAttribute.Field, _
                                                                                    FieldSortControlAttribute.SortOrder}


  Private Sub FieldSortControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

      Dim sFieldSortControlName As String = FieldSortControlName
      ' With an empty name, _fieldSortControl stays Nothing and no Click handler is attached. If
      ' the found control is not a LinkButton, the CType throws.
      If sFieldSortControlName <> "" Then
          Me._fieldSortControl = CType(Parent.FindControl(sFieldSortControlName), LinkButton)
      End If

    Dim sTable As String = Table
    TableParam = sTable
    Dim sField As String = Field
    FieldParam = sField

    Dim sSortOrder As String = SortOrder
    If sSortOrder <> "" Then
      ' Enum.Parse is case-sensitive and accepts a member name such as "Descending" or a numeric
      ' string; any other text throws ArgumentException.
      SortOrderParam = CType([Enum].Parse(GetType(SortOrderValue), sSortOrder), SortOrderValue)
    End If

  End Sub ' Me_Load

  Private Sub Sort()
    ' FilterData carries no extra payload; consumers react by calling Filter on this control as an
    ' IFilterComponent.
    Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, ApplicationEventArgs.EventTypes.FilterData, Nothing, Nothing))
  End Sub

    Public Event ApplicationEvent As IEventProducer.ApplicationEventEventHandler Implements IEventProducer.ApplicationEvent

  Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)
    RaiseEvent ApplicationEvent(args)
    ' Subscribers see this control as the source. Only the redirect below sees the enclosing
    ' UserControl, when the control sits directly inside one.
    If TypeOf CType(args.EventSource, System.Web.UI.Control).Parent Is System.Web.UI.UserControl Then
      args.EventSource = CType(args.EventSource, System.Web.UI.Control).Parent
    End If
    ' The page must derive from BasePage, or this cast throws.
    CType(Me.Page,BasePage).RedirectAfterEvent(args)
  End Sub

  Protected Sub RegisterEventConsumers() Implements IEventProducer.RegisterEventConsumers

    ' The Consumers string, persisted in view state below, decides which controls receive this
    ' producer's events.
    MiscUtils.RegisterEventConsumers(Me, Consumers, false)
  End Sub ' RegisterEventConsumers
    Private _Consumers  As System.String

                <DefaultValue(""), Bindable(True), Category("Behavior")> _
        Public Property Consumers() As System.String Implements IEventProducer.Consumers
            Get
                Return Me._Consumers
            End Get
            Set(ByVal value As System.String)
                Me._Consumers = value
            End Set
        End Property
  Sub OnApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventConsumer.OnApplicationEvent
    Dim msg As String
    Dim fmt As String
    Try
      ' Only Search leads to a sort. DataChanged and all other event types do nothing.
      Select Case args.EventType
        Case ApplicationEventArgs.EventTypes.Search
          Sort
        Case ApplicationEventArgs.EventTypes.DataChanged
      End Select
    Catch ex As Exception
      ' In the format string, {0} is a line break, followed by the location, file path, URL, event
      ' arguments and exception text. The error is logged as a warning and not rethrown.
      fmt = "Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}"
      msg = String.Format(fmt, vbCrLf, "FieldSortControl.OnApplicationEvent", Page.Request.CurrentExecutionFilePath, Page.Request.Url, args, ex.ToString())
      Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning)
    End Try
  End Sub

  Sub Filter(ByVal fvc As IFilterable, ByVal args As ApplicationEventArgs) Implements IFilterComponent.Filter
    Try
      Dim ds As BaseClasses.Data.BaseTable
      ds = fvc.GetDataReader().GetTable()
      ' A missing table, or a FieldParam matching no column, leaves the current sort untouched.
      ' Any exception in this method is swallowed.
      If ds Is Nothing Then
        Return
      End If

      Dim fld As BaseClasses.Data.BaseColumn = ds.TableDefinition.ColumnList.GetByAnyName(FieldParam)
      If IsNothing(fld) Then
        Return
      End If

      Dim sb As BaseClasses.Data.SqlBuilderSortOrder = fvc.GetDataReader().GetSortBy()
      ' GetColumn returns Nothing when the field is not part of the current sort, which selects
      ' the replace branch below.
      Dim cso As BaseClasses.Data.SqlBuilderSortDirection = sb.GetColumn(fld)
      ' If the field is not in the current sort, the sort is replaced by that field alone, in the
      ' configured sort order. Otherwise only that column's direction flips, and the other sort columns are kept.
      If cso Is Nothing Then
        ' The reader's existing builder is emptied first, and sb is then pointed at a fresh
        ' builder that SetSortBy installs.
        sb.RemoveAllColumns()
        sb = New BaseClasses.Data.SqlBuilderSortOrder(True, False)
        ' For example, with SortOrder "Descending", the first filter on a new field sorts it
        ' descending; a later filter on the same field flips it to ascending.
        If SortOrderParam = SortOrderValue.Descending Then
          sb.AddColumn(fld, Data.SqlBuilderSortDirection.OrderDir.Desc)
        Else
          sb.AddColumn(fld, Data.SqlBuilderSortDirection.OrderDir.Asc)
        End If
      Else
        ' This branch mutates the builder already held by the reader, so the other sort columns
        ' keep their order and direction.
        sb.ExpandForeignKeyColums = True
        sb.IsCaseInSensitive = False
        If cso.OrderDirection = Data.SqlBuilderSortDirection.OrderDir.Asc Then
          cso.OrderDirection = Data.SqlBuilderSortDirection.OrderDir.Desc
        Else
          cso.OrderDirection = Data.SqlBuilderSortDirection.OrderDir.Asc
        End If
      End If
      ' Writing sb back installs the new builder in the replace case; in the flip case it sets the
      ' same object the reader already holds.
      fvc.GetDataReader().SetSortBy(sb)

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Attached only when Load found the LinkButton, since Handles binds through the WithEvents
  ''' field.
  ''' </summary>
  Private Sub FieldSortControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fieldSortControl.Click
    Sort()
  End Sub
    ''' <summary>
    ''' Only Consumers is persisted here; Table, Field and SortOrder come from the properties on
    ''' each Load.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState as Object)
      MyBase.LoadViewState(savedState)
      ' Restore control level ViewState variables here 
      Me._Consumers = ViewStateUtils.GetString(ViewState, "Consumers", Nothing)
    End Sub

    ''' <summary>
    ''' Consumers is written into the bag before the base call serializes it, so
    ''' RegisterEventConsumers sees it again after a postback.
    ''' </summary>
    Protected Overrides Function SaveViewState() as Object
      ' Save control level ViewState variables here
      ViewStateUtils.SaveItem(ViewState, "Consumers", Me._Consumers, CType(Nothing, String))
      Return MyBase.SaveViewState()
    End Function

  End Class ' End FieldSortControl class definition
End Namespace
