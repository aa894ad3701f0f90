' A sortable column header: it reads its settings from its own HTML attributes on load, and when a
' linked LinkButton is clicked or a Search event arrives, it raises a FilterData event and asks
' the page to redirect. Filter is then called with the data source and changes that source's SQL
' sort order. A column that is not yet sorted replaces the whole sort, and a column that is
' already sorted flips direction. The settings read in Load (field name, default direction,
' button) are shared state that Filter and the click handler rely on.
Option Strict On
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.SearchEngine
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls

    <DefaultProperty("Text"), _
     ToolboxData("<{0}:FieldSortControl runat=server></{0}:FieldSortControl>")> _
    Public Class FieldSortControl
        Inherits System.Web.UI.WebControls.WebControl
        Implements IEventConsumer, IEventProducer, IFilterComponent

        Public Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

#Region "Constants"
        Public Const EVENT_SEARCH As String = "Search"
        Public Const EVENT_FILTER_DATA As String = "FilterData"
        Public Const EVENT_DATA_CHANGED As String = "DataChanged"
#End Region

#Region "Variables"
        Private tableParam As String
        Private fieldParam As String
        Private sortOrderParam As SortOrder = SortOrder.Ascending
        Private _HtmlAttributes As AttributeCollectionWrapper

#End Region

#Region "Component Designer generated code"

        ''' <summary>
        ''' Each member's name, through ToString, is also the key of the HTML attribute that Load
        ''' reads.
        ''' </summary>
        Public Enum FieldSortControlAttribute
            FieldSortControl = 1
            Table
            Field
            SortOrder
        End Enum

        ''' <summary>
        ''' Numeric values let the SortOrder attribute be written as either "Descending" or "2",
        ''' since Enum.Parse accepts both.
        ''' </summary>
        Public Enum SortOrder
            Ascending = 1
            Descending = 2
        End Enum
        'Control Attributes
        Private Shared _attributeList As FieldSortControlAttribute() = _
            New FieldSortControlAttribute() {FieldSortControlAttribute.Table, _
                                             FieldSortControlAttribute.Field, _
                                             FieldSortControlAttribute.SortOrder}
#End Region


        ''' <summary>
        ''' Being WithEvents, assigning this field in Load is what connects FieldSortControl_Click
        ''' to the button's Click event.
        ''' </summary>
        Protected WithEvents fieldSortControl As System.Web.UI.WebControls.LinkButton

        Private Sub FieldSortControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' A missing attribute yields Nothing, which VB's <> treats as equal to "", so an
            ' absent ID skips the lookup.
            Dim strFieldSortControlID As String = Me.Attributes(FieldSortControlAttribute.FieldSortControl.ToString())
            If strFieldSortControlID <> "" Then
                ' The button must be a sibling under the same Parent. If FindControl finds
                ' nothing, the field stays Nothing and no click handler is attached.
                Me.fieldSortControl = CType(MyBase.Parent.FindControl(strFieldSortControlID), LinkButton)
            End If

            tableParam = Me.Attributes(FieldSortControlAttribute.Table.ToString())
            fieldParam = Me.Attributes(FieldSortControlAttribute.Field.ToString())
            Dim strSortOrder As String = Me.Attributes(FieldSortControlAttribute.SortOrder.ToString())
            If strSortOrder <> "" Then
                ' A value that is neither an enum name nor a defined number makes Enum.Parse throw
                ' here, during Load. An empty value keeps the Ascending default.
                sortOrderParam = CType([Enum].Parse(GetType(SortOrder), strSortOrder), SortOrder)
            End If
        End Sub

        Private Sub Sort()
            ' The event carries no extra data. Consumers react only to the FilterData type and the
            ' sender.
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.FilterData, Nothing, Nothing))
        End Sub


        Private Sub RaiseGalvaVikEvent( _
            ByVal args As GalvaVikEventArgs)

            ' Listeners run before the redirect, so the sort change they make is already applied
            ' when the page decides whether to navigate. The page must derive from BasePage, or
            ' the cast below throws.
            RaiseEvent GalvaVikEvent(args)

            'Redirect the page if necessary
            'Controls whose events will result in redirects must call this
            CType(Page, BasePage).RedirectAfterEvent(args)

        End Sub
        ''' <summary>
        ''' Only Search triggers a sort. DataChanged and any other event type do nothing. Exceptions
        ''' are logged rather than rethrown, so one failing consumer does not stop event handling on
        ''' the page.
        ''' </summary>
        Public Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent

            Try
                Select Case args.EventType

                    Case GalvaVikEventArgs.EventTypes.Search
                        Sort()

                    Case GalvaVikEventArgs.EventTypes.DataChanged

                End Select

            Catch ex As Exception

                'Log the error
                Dim sMessage As String = String.Format("Unexpected exception in {1}.{0}" & _
                                                       "Page: {2}.{0}" & _
                                                       "URL: {3}.{0}" & _
                                                       "Event: {4}.{0}" & _
                                                       "Details:{0}{5}", _
                                                       Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10), _
                                                       "FieldSortControl.OnGalvaVikEvent", _
                                                       Page.Request.CurrentExecutionFilePath, _
                                                       Page.Request.Url, _
                                                       args, _
                                                       ex.ToString())
                ' In the message, {0} is the CRLF pair, so each labelled item sits on its own line
                ' of the log entry.
                MiscUtils.LogGalvaVikEvent(sMessage, System.Diagnostics.EventLogEntryType.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Filters the data.
        ''' </summary>
        Public Sub Filter(ByVal fvc As IFilterable, _
                                    ByVal args As GalvaVikEventArgs) Implements IFilterComponent.Filter
            ' Returns quietly when the source has no table or the configured field is not among
            ' its columns. The empty Catch swallows any other failure, and SetSortBy is then
            ' skipped.
            Try
                Dim ta As TableAccess = fvc.GetDataReader.GetTable()

                If ta Is Nothing Then
                    Return
                End If

                Dim field As BaseColumn = ta.TableDefinition.ColumnList.GetByAnyName(fieldParam)

                If IsNothing(field) Then
                    Return
                End If
                Dim sSortBy As SqlBuilderSortOrder = fvc.GetDataReader().GetSortBy()
                '2008/09/03 If there is no sql sort order aready
                'then set the configured sort order.
                Dim sqlOrder As SqlBuilderSortDirection = sSortBy.GetColumn(field)

                ' A column not yet in the sort replaces the whole sort with this column in the
                ' configured sort order.
                ' A column already sorted flips direction in place and keeps the other sort
                ' columns. For example, Asc becomes Desc and Desc becomes Asc.
                If sqlOrder Is Nothing Then
                    ' The reader's current sort object is cleared before being replaced, so no
                    ' earlier column survives even if that object is shared.
                    sSortBy.RemoveAllColumns()

                    sSortBy = New SqlBuilderSortOrder(True, False)
                    If sortOrderParam = SortOrder.Descending Then
                        sSortBy.AddColumn(field, SqlBuilderSortDirection.OrderDir.Desc)
                    Else
                        sSortBy.AddColumn(field, SqlBuilderSortDirection.OrderDir.Asc)
                    End If
                Else
                    ' In this branch the reader's own sort object is edited in place, which keeps
                    ' its other columns and their order.
                    sSortBy.ExpandForeignKeyColums = True
                    sSortBy.IsCaseInSensitive = False

                    If sqlOrder.OrderDirection = SqlBuilderSortDirection.OrderDir.Asc Then
                        sqlOrder.OrderDirection = SqlBuilderSortDirection.OrderDir.Desc
                    Else
                        sqlOrder.OrderDirection = SqlBuilderSortDirection.OrderDir.Asc
                    End If
                End If


                ' Written back in both cases, which is required in the first case because sSortBy
                ' there is a new object the reader does not yet hold.
                fvc.GetDataReader().SetSortBy(sSortBy)
            Catch
            End Try
        End Sub

        Private Sub FieldSortControl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fieldSortControl.Click
            Sort()
        End Sub
#Region "Properties"

        ''' <summary>
        ''' Created lazily on first access and then reused, wrapping the same Attributes collection
        ''' that Load reads.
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
        ''' Lists Table, Field and SortOrder but not FieldSortControl, the button-ID attribute that
        ''' Load also reads.
        ''' </summary>
        Public Shared ReadOnly Property FieldSortControlAttributes() As FieldSortControlAttribute()
            Get
                Return _attributeList
            End Get
        End Property

#End Region
    End Class

End Namespace
