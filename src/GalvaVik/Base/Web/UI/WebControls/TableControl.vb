' Binds a web control to a table, loads one page of records through a DataReader, keeps them
' across postbacks, and saves, adds, deletes, filters and exports them in response to GalvaVik
' events. Loading runs DataBind, then OnDataBinding, then LoadData, then OnLoadDataHelper, which
' applies the one-to-many filter and fills Records from the reader. The IsDataCurrent flag is
' cleared whenever the query, page or page size changes, and that makes EnsureDataCurrent rebind
' at PreRender. Saving runs SaveData, then OnSaveDataHelper, which updates child controls and then
' deletes the record indexes queued in _DeletedRecords. Between requests, view state holds the
' settings, the record keys, the queued deletions and the serialized DataReader, and records are
' fetched again from those keys. Most steps raise a GalvaVikEvent that also calls the page's
' RedirectAfterEvent, so the control must sit on a BasePage.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Collections
Imports System.Collections.Generic
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Design

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Web.UI.WebControls

#End Region ' Imports statements

Namespace GalvaVik.Base.Web.UI.WebControls

    ''' <summary>
    ''' Records, paging state and queued deletions all live on this control. RecordRepeaters render
    ''' the items, and the outermost RecordRepeater around a selected record maps that record back
    ''' to an index in Records.
    ''' </summary>
    <DesignerAttribute("System.Web.UI.Design.ReadWriteControlDesigner, System.Design"), _
      ToolboxData("<{0}:TableControl runat=server></{0}:TableControl>"), _
      PersistChildren(True)> _
    Public Class TableControl
        Inherits Label
        Implements Base.ITableComponent, _
        Base.IRecordComponentContainer, _
        Base.IEventProducer, _
        Base.IPageable, _
        INamingContainer, _
        Base.IDataUpdater, _
        Base.ILoadsData, _
        Base.ISavesData

#Region "Events"

        ''' <summary>
        ''' Raised by SetLoadedRecordData, AddRecord and DeleteRecord, each time together with a
        ''' DataChanged GalvaVikEvent.
        ''' </summary>
        Public Event RecordDataChanged(ByVal source As Object, ByVal args As System.EventArgs)
        ''' <summary>
        ''' index is the position of the new record in Records, which is also the repeater item
        ''' index that AddRecord fills or rebinds.
        ''' </summary>
        Public Event RecordAdded(ByVal source As Object, ByVal index As Int32)
        ''' <summary>
        ''' index is the position in Records of a record queued for deletion; the record stays in
        ''' Records until SaveData deletes it from the database.
        ''' </summary>
        Public Event RecordDeleted(ByVal source As Object, ByVal index As Int32)

        ''' <summary>
        ''' Raised by OnDataReaderCreated whenever CreateNewDataReader replaces the reader;
        ''' DataReaderChanged is raised instead when the current reader's query changes.
        ''' </summary>
        Public Event DataReaderCreated(ByVal source As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderCreated
        Public Event DataReaderChanged(ByVal source As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderChanged

#End Region

#Region "GalvaVikEvent"

        Public Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

        ''' <summary>
        ''' Every GalvaVikEvent this control raises passes through here, so each one is followed by
        ''' the page's RedirectAfterEvent. The cast throws InvalidCastException unless Page is a
        ''' BasePage.
        ''' </summary>
        Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
            RaiseEvent GalvaVikEvent(args)
            CType(Page, BasePage).RedirectAfterEvent(args)
        End Sub

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()
            Me.RenderContentsOnly = True
        End Sub

#End Region

#Region "LoadsData"

        Public Event LoadingData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.LoadingData
        Public Event LoadedData(ByVal sender As Object, ByVal e As System.EventArgs) Implements ILoadsData.LoadedData

        ''' <summary>
        ''' When False, LoadData(EventArgs) returns at once, so DataBind and EnsureDataCurrent leave
        ''' Records as they are; the flag is kept in view state.
        ''' </summary>
        <Bindable(True), DefaultValue("True"), Category("Behavior")> _
        Public Property EnableLoadData() As Boolean
            Get
                Return Me._EnableLoadData
            End Get
            Set(ByVal Value As Boolean)
                Me._EnableLoadData = Value
            End Set
        End Property
        Private _EnableLoadData As Boolean = True

        ''' <summary>
        ''' Error boundary for loading: any exception from the load chain becomes a JavaScript alert
        ''' keyed by UniqueID plus "UnableToLoadDataAlert" instead of propagating. OnDataBinding
        ''' calls this overload, so DataBind never throws from a failed load.
        ''' </summary>
        Public Overridable Sub LoadData()
            Try
                Me.LoadData(EventArgs.Empty)
            Catch e As Exception
                MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "UnableToLoadDataAlert", e.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the cancelable sequence LoadingData, OnLoadData, LoadedData; LoadedData is raised
        ''' only when the load was not cancelled.
        ''' </summary>
        Public Overridable Sub LoadData(ByVal e As EventArgs)
            If Not Me.EnableLoadData Then Return

            Dim args As New CancelEventArgs()
            Me.OnLoadingData(args)
            If Not args.Cancel Then
                Me.OnLoadData(e)
                Me.OnLoadedData(EventArgs.Empty)
            ElseIf IsNothing(Me._Records) Then
                Me.ClearLoadedRecordData()
            End If
        End Sub

        Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
            RaiseEvent LoadingData(Me, e)

        End Sub

        ''' <summary>
        ''' Does the actual work through OnLoadDataHelper; an override replaces only this step and
        ''' keeps the LoadingData and LoadedData wrapping from LoadData.
        ''' </summary>
        Protected Overridable Sub OnLoadData(ByVal e As EventArgs)
            Me.OnLoadDataHelper()
        End Sub

        Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
            RaiseEvent LoadedData(Me, e)

        End Sub

#End Region

#Region "SavesData"

        Public Event SavingData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ISavesData.SavingData
        Public Event SavedData(ByVal sender As Object, ByVal e As System.EventArgs) Implements ISavesData.SavedData

        ''' <summary>
        ''' When False, SaveData returns without raising SavingData, so an UpdateData event still
        ''' commits the page transaction with nothing written by this control.
        ''' </summary>
        <Bindable(True), DefaultValue("True"), Category("Behavior")> _
        Public Property EnableSaveData() As Boolean
            Get
                Return Me._EnableSaveData
            End Get
            Set(ByVal Value As Boolean)
                Me._EnableSaveData = Value
            End Set
        End Property
        Private _EnableSaveData As Boolean = True

        Public Sub SaveData()
            Me.SaveData(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' IDataUpdater entry point; the obsolete UpdateData also arrives here, so both end in
        ''' SaveData().
        ''' </summary>
        Private Sub IDataUpdater_UpdateData() Implements Base.IDataUpdater.UpdateData
            SaveData()
        End Sub

        ''' <summary>
        ''' Unlike LoadData, this does not catch exceptions; OnGalvaVikEvent catches them to roll
        ''' back and alert. OnSaveData throws InvalidOperationException when the loaded data is not
        ''' current.
        ''' </summary>
        Public Sub SaveData(ByVal e As System.EventArgs)
            If Not Me.EnableSaveData Then Return

            Dim args As New CancelEventArgs()
            Me.OnSavingData(args)
            If (Not args.Cancel) Then
                Me.OnSaveData(e)
                Me.OnSavedData(EventArgs.Empty)
            End If
        End Sub

        Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
            RaiseEvent SavingData(Me, e)

        End Sub

        Protected Overridable Sub OnSaveData(ByVal e As EventArgs)
            Me.OnSaveDataHelper()
        End Sub

        Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
            RaiseEvent SavedData(Me, e)

        End Sub

#End Region

#Region "EventConsumer"

        ''' <summary>
        ''' Dispatches incoming GalvaVikEvents by type. Types not listed here, including
        ''' DataChanged, DataReaderCreated and Search, fall through the Select and are ignored.
        ''' </summary>
        Public Overridable Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
            Select Case args.EventType
                ' Saves and then commits. A failure inside SaveData triggers a rollback and is
                ' rethrown to the outer handler; rollback errors are swallowed so the original
                ' exception reaches that handler, which clears the redirect and shows the update
                ' alert.
                Case GalvaVikEventArgs.EventTypes.UpdateData
                    Try
                        Try
                            Me.SaveData(args)
                        Catch ex As Exception
                            Try
                                CType(Page, BasePage).SystemUtils.RollBackTransaction()
                            Catch rollbackEx As Exception
                            End Try
                            Throw ex
                        End Try
                        ' Reached only when SaveData finished without an exception.
                        CType(Page, BasePage).SystemUtils.CommitTransaction(True)
                    Catch ex As Exception
                        args.RedirectUrl = Nothing
                        ' display alert popup
                        RecordControl.RegisterUpdateDataExceptionAlert(Me, ex)
                        ' Exit Select skips the rebind below after a failed save.
                        Exit Select
                    End Try
                    ' Rebinds only when no redirect is pending; Len of Nothing is 0, so a
                    ' RedirectUrl that is Nothing also leads to a rebind.
                    If Len(args.RedirectUrl) < 1 Then
                        Me.DataBind()
                    End If
                Case GalvaVikEventArgs.EventTypes.ResetData
                    Me.DataBind()
                ' Swaps in a fresh DataReader built from DataReaderFilter and the sort properties;
                ' CreateNewDataReader marks the data stale, so PreRender reloads.
                Case GalvaVikEventArgs.EventTypes.ResetFilters
                    Me.ResetFilters()
                Case GalvaVikEventArgs.EventTypes.FilterData
                    ' The event source must implement IFilterComponent or the cast throws.
                    ' GetDataReader returns Nothing when no reader exists, for example after
                    ' creation failed with SuppressErrors on, and then no filter is applied.
                    If Me.AllowFiltering AndAlso Not IsNothing(Me.GetDataReader()) Then
                        CType(args.EventSource, IFilterComponent).Filter(Me, args)
                    End If
                Case GalvaVikEventArgs.EventTypes.ExportData
                    ' Exports through the reader's table and current filter rather than through
                    ' the loaded Records.
                    Me.ExportData(Me.GetDataReader.GetTable(), Me.GetDataReader.GetFilter())
                Case GalvaVikEventArgs.EventTypes.AddRecord
                    Me.AddRecord()
                Case GalvaVikEventArgs.EventTypes.DeleteRecord
                    ' Deletion acts on the record whose radio button in this control's
                    ' SelectedRecord group is checked. If none is checked, the redirect is
                    ' cancelled and a warning alert is shown.
                    Dim rc As IRecordComponent = Me.GetSelectedRecordComponent()
                    If IsNothing(rc) Then
                        args.RedirectUrl = Nothing
                        ' display alert popup
                        MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
                        Return
                    End If
                    Dim index As Int32
                    Dim repeater As RecordRepeater
                    Dim theRecord As IRecord
                    Dim recordKey As KeyValue
                    Try
                        ' The item index in the outermost RecordRepeater around the selected
                        ' component is used directly as the index into Records.
                        repeater = GetContainingRepeater(CType(rc, System.Web.UI.Control))
                        index = repeater.GetItemIndex(CType(rc, System.Web.UI.Control))
                        ' With EventArgument "deleteonupdate" (any case) the record is only queued
                        ' in _DeletedRecords, and the next SaveData removes it from the database.
                        ' Any other argument deletes it now and rebinds through a ResetData event.
                        Select Case StringUtils.InvariantLCase(args.EventArgument)
                            Case "deleteonupdate"
                                theRecord = Me.DeleteRecord(index)
                            Case Else
                                theRecord = Me.GetRecord(index, False)
                                ' Immediate deletion needs a primary key. A table without one, an
                                ' index past the end, or a record whose ID is Nothing deletes
                                ' nothing, but the ResetData rebind still runs.
                                If Not theRecord Is Nothing AndAlso theRecord.TableAccess.TableDefinition.IsHasPrimaryKey Then
                                    Dim r As IRecordWithPrimaryKey = CType(theRecord, IRecordWithPrimaryKey)
                                    recordKey = r.GetID()
                                    If Not IsNothing(recordKey) Then r.DeleteRecord()
                                End If
                                Me.OnGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.ResetData, args.EventSource, args))
                        End Select
                        ' recordKey is set only on the immediate path, so only there is "$ID" in
                        ' the redirect replaced with the URL-encoded key of the deleted record; on
                        ' the queued path the placeholder stays as it is.
                        If Not IsNothing(recordKey) AndAlso Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("$ID") >= 0 Then
                            Dim id As String = HttpUtility.UrlEncode(recordKey.ToString())
                            args.RedirectUrl = args.RedirectUrl.Replace("$ID", id)
                        End If
                    Catch ex As Exception
                        ' Any delete failure cancels the redirect, shows an alert with the table
                        ' name and the message, and flags the page's transaction for rollback
                        ' instead of rolling back here.
                        args.RedirectUrl = Nothing

                        ' display alert popup
                        MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "UnableToDeleteAlert", "Cannot delete " & Me.GetTable.TableDefinition.Name & ". " & ex.Message)
                        CType(Page, BasePage).SystemUtils.shouldRollBackTransaction = True
                    End Try
            End Select

        End Sub

        ''' <summary>
        ''' Replaces {expression} placeholders in RedirectUrl with values from this control and its
        ''' selected record, and leaves placeholders addressed to other controls for
        ''' BasePage.ModifyRedirectUrl. Returns at once when args or the URL is Nothing, or when the
        ''' URL has no '{'.
        ''' </summary>
        Public Overridable Overloads Sub ModifyRedirectUrl(ByVal args As GalvaVikEventArgs)
            If IsNothing(args) Then Return
            If IsNothing(args.RedirectUrl) Then Return
            If args.RedirectUrl.IndexOf("{"c) < 0 Then Return

            ' RedirectArgument first renames positional placeholders. With URL
            ' "Edit.aspx?a={0}&b={1}" and argument "ID,PAGE", the URL becomes
            ' "Edit.aspx?a={ID}&b={PAGE}". The argument is then cleared, so a second call does not
            ' apply it again.
            If Len(args.RedirectArgument) > 0 Then
                Dim arguments() As String = Split(args.RedirectArgument, ",")
                Dim i As Integer
                For i = 0 To arguments.Length - 1
                    args.RedirectUrl = args.RedirectUrl.Replace("{" & i.ToString & "}", _
                    "{" & arguments(i) & "}")
                Next
                args.RedirectArgument = ""
            End If
            Dim remainingUrl As String = args.RedirectUrl
            Dim expressionMatch As String
            Dim propertyExpression As String
            Dim AllowedRecordControlNames As String
            Dim expressionStartPosition As Integer
            Dim expressionEndPosition As Integer
            ' Scans from left to right. Each pass takes the text between the first '{' and the
            ' first '}' of remainingUrl, then drops everything up to and including that '}'. The
            ' loop ends when no '{' comes before a '}'. Replacement is done on RedirectUrl itself,
            ' so identical placeholders are replaced together.
            While remainingUrl.IndexOf("{"c) >= 0 And remainingUrl.IndexOf("}"c) > 0 And remainingUrl.IndexOf("{"c) < remainingUrl.IndexOf("}"c)
                expressionStartPosition = remainingUrl.IndexOf("{"c)
                expressionEndPosition = remainingUrl.IndexOf("}"c)
                expressionMatch = remainingUrl.Substring(expressionStartPosition + 1, expressionEndPosition - expressionStartPosition - 1)
                propertyExpression = expressionMatch
                remainingUrl = remainingUrl.Substring(expressionEndPosition + 1)
                Dim isNotOnForm As Boolean
                isNotOnForm = False
                Dim evaluateAsText As Boolean
                evaluateAsText = False

                ' A prefix before ':' names a target control. The prefixes NoUrlEncode, PAGE,
                ' PAGECOUNT, TNAME and TTYPE, and those BaseRecord recognises, are not treated as
                ' control names. A prefix equal to this control's ID is stripped; any other name
                ' sets isNotOnForm, and that placeholder is skipped here.
                If expressionMatch.IndexOf(":") > 0 Then
                    AllowedRecordControlNames = expressionMatch.Substring(0, expressionMatch.IndexOf(":"))
                Else
                    AllowedRecordControlNames = Nothing
                End If
                If Not IsNothing(AllowedRecordControlNames) AndAlso AllowedRecordControlNames.Length > 0 _
                  AndAlso StringUtils.InvariantLCase(AllowedRecordControlNames) <> _
                  StringUtils.InvariantLCase("NoUrlEncode") AndAlso _
                  Not BaseRecord.IsKnownExpressionPrefix(AllowedRecordControlNames) _
                  AndAlso StringUtils.InvariantUCase(AllowedRecordControlNames) <> "PAGE" _
                  AndAlso StringUtils.InvariantUCase(AllowedRecordControlNames) <> "PAGECOUNT" _
                  AndAlso StringUtils.InvariantUCase(AllowedRecordControlNames) <> "TNAME" _
                  AndAlso StringUtils.InvariantUCase(AllowedRecordControlNames) <> "TTYPE" Then
                    If AllowedRecordControlNames = Me.ID Then
                        ' evaluateAsText turns a missing value into an empty string instead of
                        ' stopping the substitution. For example, "{Orders:Name}" on a control
                        ' whose ID is Orders puts "" into the URL when the record yields no Name.
                        evaluateAsText = True
                        expressionMatch = expressionMatch.Substring(expressionMatch.IndexOf(":") + 1)
                    Else
                        isNotOnForm = True
                    End If
                End If
                If Not isNotOnForm Then
                    Dim urlEncode As Boolean = True
                    ' The NoUrlEncode: prefix inserts the value unencoded, so characters such as
                    ' '&' or '/' go into the URL as they are; without the prefix the value is
                    ' URL-encoded.
                    If StringUtils.InvariantLCase(expressionMatch).StartsWith( _
                      StringUtils.InvariantLCase("NoUrlEncode:")) Then
                        urlEncode = False
                        expressionMatch = expressionMatch.Substring("NoUrlEncode:".Length)
                    End If
                    Dim target As Object = Nothing
                    Select Case StringUtils.InvariantUCase(expressionMatch)
                        ' PAGE and PAGECOUNT come from the paging state and TNAME and TTYPE from
                        ' the table; any other expression is evaluated against the selected
                        ' record.
                        Case "PAGE"
                            target = CurrentPageIndex
                        Case "PAGECOUNT"
                            target = PageCount
                        Case "TNAME"
                            target = Me.GetTable.TableDefinition.Name
                        Case "TTYPE"
                            target = Me.GetTable.GetType.ToString()
                        Case Else
                            Dim theRecord As IRecord
                            ' The record comes from the checked SelectedRecord radio button; if
                            ' none is checked, the whole redirect is cancelled with a warning.
                            ' UpdateData events request a read-write record, and all other events
                            ' a read-only one.
                            If IsNothing(theRecord) Then
                                Dim rc As IRecordComponent = Me.GetSelectedRecordComponent
                                If IsNothing(rc) Then
                                    args.RedirectUrl = Nothing
                                    ' display alert popup
                                    MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
                                    Return
                                End If
                                Select Case args.EventType
                                    Case GalvaVikEventArgs.EventTypes.UpdateData
                                        theRecord = rc.GetRecord(True)
                                    Case Else
                                        theRecord = rc.GetRecord(False)
                                End Select
                            End If
                            ' Evaluation errors are swallowed and leave target as Nothing.
                            Try
                                If Not IsNothing(theRecord) Then
                                    target = theRecord.EvaluateExpression(expressionMatch)
                                End If
                            Catch ex As Exception

                            End Try
                    End Select
                    If Not IsNothing(target) Then target = target.ToString
                    ' A Nothing value ends the method for expressions without this control's
                    ' prefix. This placeholder and later ones stay unreplaced, and the page-level
                    ' pass below is skipped.
                    If IsNothing(target) Then
                        If evaluateAsText Then
                            target = String.Empty
                        Else
                            Return
                        End If
                    End If
                    If urlEncode Then
                        target = HttpUtility.UrlEncode(CType(target, String))
                        ' Keeps target a String so the Replace below always gets a replacement
                        ' value.
                        If IsNothing(target) Then target = String.Empty
                    End If
                    ' Replaces propertyExpression, the original text including any prefix, because
                    ' expressionMatch may have had its prefix stripped.
                    args.RedirectUrl = args.RedirectUrl.Replace( _
                      "{" & propertyExpression & "}", CType(target, String))
                End If
            End While

            ' Placeholders still present, such as those aimed at other controls, are handed to
            ' BasePage.ModifyRedirectUrl.
            If Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then
                CType(Me.Page, BasePage).ModifyRedirectUrl(args)
            End If

        End Sub
#End Region ' EventConsumer

#Region "IHasDataReader"

        ' Instance events
        Protected Overridable Sub OnDataReaderCreated(ByVal e As EventArgs)
            ' Raised whenever CreateNewDataReader replaces the reader, whether from
            ' EnsureDataReader, OnLoadDataHelper or ResetFilters.
            RaiseEvent DataReaderCreated(Me, e)
            ' Creating a reader is also announced as a GalvaVikEvent, so it goes through the
            ' page's RedirectAfterEvent as well.
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataReaderCreated, Nothing, Nothing))

        End Sub ' OnDataReaderCreated

        Protected Overridable Sub OnDataReaderChanged(ByVal e As EventArgs)
            ' Raised from DataReader_QueryChanged after the data has been marked stale and the
            ' page index reset.
            RaiseEvent DataReaderChanged(Me, e)
        End Sub ' OnDataReaderChanged

        ' Instance fields
        Protected WithEvents _DataReader As DataReader

        ' Instance methods
        Public Overridable Function GetDataReader() As DataReader Implements IFilterable.GetDataReader
            ' On the first request this creates the reader on demand. On postbacks it returns the
            ' reader that view state or OnLoadDataHelper supplied, which may be Nothing.
            EnsureDataReader()
            Return Me._DataReader
        End Function ' GetDataReader

        Protected Sub EnsureDataReader()
            ' Only the initial non-postback request creates a reader here. On postbacks the reader
            ' comes from view state, and OnLoadDataHelper creates one if view state had none. If
            ' creation fails with SuppressErrors on, the method returns with no reader and skips
            ' ActivateAllFilters.
            If (Not Page.IsPostBack) AndAlso (IsNothing(Me._DataReader)) Then
                Try
                    Me.CreateNewDataReader()
                Catch e As Exception
                    If Not (Me.SuppressErrors) Then
                        Throw e
                    Else
                        Return
                    End If
                End Try

                ' Create a DataReader with all the Filters active.
                Try
                    ' Raises a Search GalvaVikEvent right after creation; a failure is wrapped in
                    ' a new exception unless SuppressErrors is set.
                    Me.ActivateAllFilters()
                Catch e As Exception
                    If Not Me.SuppressErrors Then
                        Throw New Exception("ActivateAllFilters threw an exception while creating the DataReader.", e)
                    End If
                End Try
            End If
        End Sub ' EnsureDataReader

        Protected Overridable Sub CreateNewDataReader()
            ' Assigning the WithEvents field detaches DataReader_QueryChanged from the old reader
            ' and attaches it to the new one. Clearing IsDataCurrent makes EnsureDataCurrent
            ' reload at PreRender.
            Me._DataReader = Me.CreateDataReader
            Me.IsDataCurrent = False
            Me.OnDataReaderCreated(EventArgs.Empty)
        End Sub ' CreateNewDataReader

        Protected Overridable Function CreateDataReader() As DataReader
            ' The reader is built on a table from GetTable, so TableName must be set. Its defaults
            ' then come from DataReaderFilter, DataReaderSortBy and DataReaderAlwaysSortBy, in
            ' that order.
            Dim dr As New DataReader(Me.GetTable)
            Me.InitializeDataReader(dr)
            Return dr
        End Function ' CreateDataReader

        Protected Overridable Sub InitializeDataReader(ByVal dr As DataReader)
            Me.InitializeDataReaderFilter(dr, Me.DataReaderFilter)
            Me.InitializeDataReaderSortBy(dr, Me.DataReaderSortBy)
            Me.InitializeDataReaderAlwaysSortBy(dr, Me.DataReaderAlwaysSortBy)
        End Sub ' InitializeDataReader

        Protected Overridable Sub InitializeDataReaderFilter(ByVal dr As DataReader, ByVal filterString As String)
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If

            ' The default filter is stored under the fixed name "_DefaultFilter", apart from
            ' "_InternalOneToManyFilter", so replacing or removing one leaves the other in place.
            ' An empty or Nothing string removes the default filter.
            If Len(filterString) < 1 Then
                dr.GetFilter.RemoveFilter("_DefaultFilter")
            Else
                Try
                    ' filterString must be filter XML that BaseFilter.DeSerializeFromXml accepts;
                    ' with SuppressErrors on, an unreadable string leaves the reader's filters
                    ' unchanged.
                    Dim filter As BaseFilter = BaseFilter.DeSerializeFromXml(filterString)
                    dr.GetFilter.AddFilter("_DefaultFilter", filter)
                Catch ex As Exception
                    If Not Me.SuppressErrors Then
                        Throw ex
                    End If
                End Try
            End If
        End Sub ' InitializeDataReaderFilter

        Protected Overridable Sub InitializeDataReaderSortBy(ByVal dr As DataReader, ByVal sortByString As String)
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If
            ' Accepts either "Column ASC", "Column DESC", a bare column name, or serialized sort
            ' XML. For "LastName DESC" the suffix sets Desc, "LastName" is looked up with
            ' GetByAnyName, and a match replaces the sort with that single column. Suffixes are
            ' matched case-sensitively with one leading space, and no suffix means Asc. When no
            ' column matches, the whole string is parsed as XML and replaces the reader's sort
            ' order.
            Dim sortBy As SqlBuilderSortOrder = dr.GetSortBy
            If Len(sortByString) < 1 Then
                sortBy.RemoveAllColumns()
            Else
                Dim theColumn As BaseColumn
                Dim columnString As String
                Dim sortDirection As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
                If sortByString.EndsWith(" ASC") Then
                    sortDirection = SqlBuilderSortDirection.OrderDir.Asc
                    columnString = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    sortDirection = SqlBuilderSortDirection.OrderDir.Desc
                    columnString = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    columnString = sortByString
                End If
                theColumn = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(columnString)
                If Not IsNothing(theColumn) Then
                    sortBy.RemoveAllColumns()
                    sortBy.AddColumn(theColumn, sortDirection)
                Else
                    Try
                        sortBy = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetSortBy(sortBy)
                    Catch ex As Exception
                        If Not Me.SuppressErrors Then
                            Throw ex
                        End If
                    End Try
                End If
            End If
        End Sub ' InitializeDataReaderSortBy

        Protected Overridable Sub InitializeDataReaderAlwaysSortBy(ByVal dr As DataReader, ByVal sortByString As String)
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If
            ' Same parsing as InitializeDataReaderSortBy, but for the secondary order read with
            ' GetAlwaysSortBy and replaced with SetAlwaysSortBy; an empty string removes every
            ' column from it.
            Dim sortBy As SqlBuilderSortOrder = dr.GetAlwaysSortBy
            If Len(sortByString) < 1 Then
                sortBy.RemoveAllColumns()
            Else
                Dim theColumn As BaseColumn
                Dim columnString As String
                Dim sortDirection As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
                If sortByString.EndsWith(" ASC") Then
                    sortDirection = SqlBuilderSortDirection.OrderDir.Asc
                    columnString = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    sortDirection = SqlBuilderSortDirection.OrderDir.Desc
                    columnString = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    columnString = sortByString
                End If
                theColumn = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(columnString)
                If Not IsNothing(theColumn) Then
                    sortBy.RemoveAllColumns()
                    sortBy.AddColumn(theColumn, sortDirection)
                Else
                    Try
                        sortBy = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetAlwaysSortBy(sortBy)
                    Catch ex As Exception
                        If Not Me.SuppressErrors Then
                            Throw ex
                        End If
                    End Try
                End If
            End If
        End Sub ' InitializeDataReaderAlwaysSortBy

        Public Sub ActivateAllFilters()
            ' The Search event carries no source control and EventArgs.Empty, and like every event
            ' from RaiseGalvaVikEvent it then passes through the page's RedirectAfterEvent.
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.Search, Nothing, EventArgs.Empty))
        End Sub ' ActivateAllFilters

        Public Overridable Sub ResetFilters()
            ' Filters added to the old reader are lost, and the new reader starts from the default
            ' filter and sort properties. ActivateAllFilters is not raised on this path.
            Me.CreateNewDataReader()
        End Sub ' ResetFilters

#End Region ' IHasDataReader

#Region "Properties"

        ' Instance properties
        <Browsable(False)> Public Property IsDataCurrent() As Boolean
            Get
                Return Me._IsDataCurrent
            End Get
            Set(ByVal Value As Boolean)
                Me._IsDataCurrent = Value
            End Set
        End Property ' IsDataCurrent
        ''' <summary>
        ''' Starts True. CreateNewDataReader, page or page-size changes, QueryChanged and
        ''' ClearLoadedRecordData set it False, and EnsureDataCurrent then rebinds at PreRender. The
        ''' value is kept in view state.
        ''' </summary>
        Protected _IsDataCurrent As Boolean = True

        ''' <summary>
        ''' Checked by the reader setup, loading, one-to-many filter and add and delete paths. When
        ''' True, those paths swallow exceptions instead of throwing, mostly leaving the earlier
        ''' state in place.
        ''' </summary>
        <Category("Behavior"), Description("Allows the control to silently ignore many initialization and binding errors."), DefaultValue(False)> _
        Public Property SuppressErrors() As Boolean
            Get
                Return Me._SuppressErrors
            End Get
            Set(ByVal Value As Boolean)
                Me._SuppressErrors = Value
            End Set
        End Property ' SuppressErrors
        Private _SuppressErrors As Boolean = False

        ''' <summary>
        ''' When False, LoadDataFromDataReader ignores CurrentPageIndex and PageSize and reads page
        ''' MIN_PAGE_NUMBER with MAX_BATCH_SIZE.
        ''' </summary>
        <DefaultValue(True), Category("Behavior"), Description("Specifies whether the control should allow Paging.")> _
        Public Property AllowPaging() As Boolean
            Get
                Return Me._AllowPaging
            End Get
            Set(ByVal Value As Boolean)
                Me._AllowPaging = Value
            End Set
        End Property
        Private _AllowPaging As Boolean = True

        ''' <summary>
        ''' Only FilterData events check this flag; Search and ResetFilters run either way.
        ''' </summary>
        <DefaultValue(True), Category("Behavior"), Description("Specifies whether the control should allow Filtering.")> _
        Public Property AllowFiltering() As Boolean
            Get
                Return Me._AllowFiltering
            End Get
            Set(ByVal Value As Boolean)
                Me._AllowFiltering = Value
            End Set
        End Property
        Private _AllowFiltering As Boolean = True

        <Description("Specifies whether the control should allow Sorting."), DefaultValue(True), Category("Behavior")> _
        Public Property AllowSorting() As Boolean
            Get
                Return Me._AllowSorting
            End Get
            Set(ByVal Value As Boolean)
                Me._AllowSorting = Value
            End Set
        End Property
        Private _AllowSorting As Boolean = True

        ''' <summary>
        ''' Serialized filter XML applied as "_DefaultFilter" when a reader is created. A later
        ''' change affects only readers created afterwards, for example by ResetFilters.
        ''' </summary>
        <Category("Behavior"), Description("Specifies the control's default filtering.")> _
        Public Property DataReaderFilter() As String
            Get
                Return Me._DataReaderFilter
            End Get
            Set(ByVal Value As String)
                Me._DataReaderFilter = Value
            End Set
        End Property ' DataReaderFilter
        Private _DataReaderFilter As String

        ''' <summary>
        ''' Either a column name with an optional " ASC" or " DESC" suffix, or serialized sort XML;
        ''' see InitializeDataReaderSortBy.
        ''' </summary>
        <Description("Specifies the control's default sort order."), Category("Behavior")> _
        Public Property DataReaderSortBy() As String
            Get
                Return Me._DataReaderSortBy
            End Get
            Set(ByVal Value As String)
                Me._DataReaderSortBy = Value
            End Set
        End Property ' DataReaderSortBy
        Private _DataReaderSortBy As String

        <Category("Behavior"), Description("Specifies the control's default secondary sort order.")> _
        Public Property DataReaderAlwaysSortBy() As String
            Get
                Return Me._DataReaderAlwaysSortBy
            End Get
            Set(ByVal Value As String)
                Me._DataReaderAlwaysSortBy = Value
            End Set
        End Property ' DataReaderAlwaysSortBy
        Private _DataReaderAlwaysSortBy As String

        ''' <summary>
        ''' Key name passed to GetForeignKeyByKeyName. When it is Nothing, UpdateOneToManyFilter
        ''' removes the parent filter, and only the other filters limit the rows.
        ''' </summary>
        <Category("Data"), Description("The Name of a ForeignKey in this control's Table that represents this control's Records' common parent Record.")> _
        Public Property ParentIdField() As String
            Get
                Return Me._ParentIdField
            End Get
            Set(ByVal Value As String)
                Me._ParentIdField = Value
            End Set
        End Property
        Private _ParentIdField As String

        ''' <summary>
        ''' Looked up first with Parent.FindControl and then on the Page; if neither finds it,
        ''' BindingHierarchyParent falls back to Parent.
        ''' </summary>
        <Category("Data"), Description("The Name of a parent in this control's Table that represents this control's Records' common parent Record.")> _
        Public Property ParentControlName() As String
            Get
                Return Me._ParentControlName
            End Get
            Set(ByVal Value As String)
                Me._ParentControlName = Value
            End Set
        End Property
        Private _ParentControlName As String

        ''' <summary>
        ''' Passed to TableAccess.CreateInstance by GetTable. An empty value makes GetTable return
        ''' Nothing, and SaveViewState then stores only the base state.
        ''' </summary>
        <Description("The qualified TypeName of the ITable class for " _
        & "all of this control's Records."), _
        Category("Data")> _
        Public Property TableName() As String
            Get
                Return Me._TableName
            End Get
            Set(ByVal Value As String)
                Me._TableName = Value
            End Set
        End Property
        Private _TableName As String

#End Region ' Properties

#Region "IsPageable"

        Public Property CurrentPageIndex() As Int32 Implements IPageable.CurrentPageIndex
            Get
                Return Me._CurrentPageIndex
            End Get
            Set(ByVal Value As Int32)
                ' Values below MIN_PAGE_NUMBER are clamped up to it. An unchanged value raises no
                ' events, and a cancelled PageIndexChanging leaves the index as it was. Otherwise
                ' the data is marked stale, so PreRender loads the new page.
                If Value < Base.Data.TableAccess.MIN_PAGE_NUMBER Then
                    Value = Base.Data.TableAccess.MIN_PAGE_NUMBER
                End If
                If Value = Me.CurrentPageIndex Then
                    Return
                End If
                Dim args As New CancelEventArgs()
                Me.OnPageIndexChanging(args)
                If args.Cancel Then
                    Return
                End If
                Me.IsDataCurrent = False
                Me._CurrentPageIndex = Value
                Me.OnPageIndexChanged(EventArgs.Empty)
            End Set
        End Property
        Private _CurrentPageIndex As Integer = Base.Data.TableAccess.MIN_PAGE_NUMBER

        Public Property PageSize() As Int32 Implements IPageable.PageSize
            Get
                Return Me._PageSize
            End Get
            Set(ByVal Value As Int32)
                ' Any value below MIN_BATCH_SIZE is stored as -1, meaning no page size. After
                ' that, the setter follows the same rules as CurrentPageIndex: no events for an
                ' unchanged value, a cancellable change event, and stale data after a change.
                If Value < Base.Data.TableAccess.MIN_BATCH_SIZE Then
                    Value = -1
                End If
                If Value = Me.PageSize Then
                    Return
                End If
                Dim args As New CancelEventArgs()
                Me.OnPageSizeChanging(args)
                If args.Cancel Then
                    Return
                End If

                Me.IsDataCurrent = False
                Me._PageSize = Value
                Me.OnPageSizeChanged(EventArgs.Empty)
            End Set
        End Property
        ''' <summary>
        ''' -1 means no page size; PageCount then reports a single page.
        ''' </summary>
        Private _PageSize As Integer = -1

        Public ReadOnly Property PageCount() As Int32 Implements IPageable.PageCount
            Get
                ' Computes the ceiling of TotalItemCount divided by PageSize. With 23 items and
                ' PageSize 10 this is 1 + Int(22 / 10) = 3, and 20 items give 1 + Int(19 / 10) =
                ' 2. No items give 0, and no page size gives 1.
                If Me.TotalItemCount < 1 Then
                    Return 0
                ElseIf Me.PageSize < 1 Then
                    Return 1
                End If
                Return 1 + CInt(Int((Me.TotalItemCount - 1) / Me.PageSize))
            End Get
        End Property

        Public Event PageIndexChanging(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IPageable.PageIndexChanging
        Public Event PageIndexChanged(ByVal source As Object, ByVal args As EventArgs) Implements IPageable.PageIndexChanged
        Public Event PageSizeChanging(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IPageable.PageSizeChanging
        Public Event PageSizeChanged(ByVal source As Object, ByVal args As EventArgs) Implements IPageable.PageSizeChanged

        Protected Overridable Sub OnPageIndexChanging(ByVal e As CancelEventArgs)
            RaiseEvent PageIndexChanging(Me, e)

        End Sub

        Protected Overridable Sub OnPageIndexChanged(ByVal e As EventArgs)
            RaiseEvent PageIndexChanged(Me, e)

        End Sub

        Protected Overridable Sub OnPageSizeChanging(ByVal e As CancelEventArgs)
            RaiseEvent PageSizeChanging(Me, e)

        End Sub

        Protected Overridable Sub OnPageSizeChanged(ByVal e As EventArgs)
            RaiseEvent PageSizeChanged(Me, e)

        End Sub

#End Region ' IsPageable

#Region "ITableComponent"

        ' Instance properties
        <Category("Behavior"), Description("The total number of Items that matched this control's last query.")> _
        Public ReadOnly Property TotalItemCount() As Int32 Implements IPageable.TotalItemCount
            Get
                ' Set from the reader's count by SetLoadedRecordData, restored from view state,
                ' and increased by AddRecord; DeleteRecord leaves it unchanged.
                Return Me._TotalRecordCount
            End Get
        End Property
        Private _TotalRecordCount As Int32 = 0

        <Browsable(False)> Public ReadOnly Property Records() As ArrayList
            Get
                Return Me._Records
            End Get
        End Property ' Records
        ''' <summary>
        ''' Nothing until the first load or view-state restore, and GetRecords calls DataBind when
        ''' it finds Nothing here. Entries may be Nothing where a record could not be restored.
        ''' </summary>
        Private _Records As ArrayList

        <Browsable(False)> Public ReadOnly Property Repeaters() As ArrayList
            Get
                Return Me._Repeaters
            End Get
        End Property ' Repeaters
        ''' <summary>
        ''' AddRecord and DeleteRecord update every RecordRepeater listed here so that it matches
        ''' Records.
        ''' </summary>
        Private _Repeaters As New ArrayList(1)

        ' Instance methods
        Public Overridable Function IsRecordDeleted(ByVal recordIndex As Long) As Boolean
            ' Indexes are held as decimal strings, matching how DeleteRecord adds them and how
            ' LoadDataFromViewState restores them with Split.
            Return Me._DeletedRecords.Contains(recordIndex.ToString)
        End Function ' IsRecordDeleted
        Protected _DeletedRecords As ArrayList = New ArrayList(0)

        <Bindable(True), Category("Behavior")> _
        Public Property RecordViewstateLoadingMaxBatchSize() As Int32
            Get
                ' Values below 1 read back as Int32.MaxValue, so all keys are fetched in one
                ' batch; view state keeps the raw value.
                If Me._RecordViewstateLoadingMaxBatchSize < 1 Then
                    Return Int32.MaxValue
                Else
                    Return Me._RecordViewstateLoadingMaxBatchSize
                End If
            End Get
            Set(ByVal Value As Int32)
                Me._RecordViewstateLoadingMaxBatchSize = Value
            End Set
        End Property
        ' Instance fields
        Private _RecordViewstateLoadingMaxBatchSize As Int32 = 50

#End Region ' ITableComponent

#Region "LoadDataFromDataReader"

        ''' <summary>
        ''' Loads one page from the reader into Records and TotalItemCount and marks the data
        ''' current.
        ''' </summary>
        Private Sub LoadDataFromDataReader()
            Dim pageIndex As Integer
            Dim batchSize As Integer
            Dim recordCount As Int32
            Dim recordList As ArrayList

            Try
                pageIndex = CurrentPageIndex
                batchSize = Me.PageSize

                ' Paging turned off or out-of-range settings fall back to the first page and
                ' MAX_BATCH_SIZE; with AllowPaging False, page MIN_PAGE_NUMBER is read no matter
                ' what CurrentPageIndex holds.
                If Not AllowPaging OrElse pageIndex < Base.Data.TableAccess.MIN_PAGE_NUMBER Then pageIndex = Base.Data.TableAccess.MIN_PAGE_NUMBER
                If Not AllowPaging OrElse batchSize < Base.Data.TableAccess.MIN_BATCH_SIZE Then batchSize = Base.Data.TableAccess.MAX_BATCH_SIZE
                ' recordCount receives the total matching count reported by GetList, not the
                ' length of the page, and becomes TotalItemCount.
                recordList = Me.GetDataReader.GetList(pageIndex, batchSize, recordCount)
                Me.SetLoadedRecordData(recordList, recordCount, True)

            Catch ex As Exception
                ' If we couldn't set the data, clear out the invalid data, so we don't keep around some stale data.
                If IsNothing(Me._Records) Then
                    ' Clears only when no records were ever set; Records from an earlier load stay
                    ' after a failure.
                    Me.ClearLoadedRecordData()
                End If

                If Not Me.SuppressErrors Then
                    Throw ex
                End If
            End Try
        End Sub

        ''' <summary>Clears the loaded record data from this control.</summary>
        ''' <remarks>Records will no longer be accessible via the Records property, 
        ''' and the data is marked as not current.
        ''' </remarks>
        Public Overridable Sub ClearLoadedRecordData()
            ' Also raises RecordDataChanged and a DataChanged GalvaVikEvent, and leaves
            ' IsDataCurrent False.
            SetLoadedRecordData(New ArrayList(0), 0, False)
        End Sub

        ''' <summary>Sets the list of Records for this control.</summary>
        ''' <param name="records">An array of <see cref="IRecord"/>s, the current slice 
        ''' of the total data for this control.</param>
        ''' <param name="totalRecordCount">Total number of <see cref="IRecord"/>s for 
        ''' this control.</param>
        ''' <remarks>This method allows callers to directly set the list of Records for 
        ''' this control.  GetRecord, GetRecords and Records will now 
        ''' return the Records which were set.   The 
        ''' <see cref="IPageable.CurrentPageIndex"/> is not modified, but the 
        ''' <paramref name="records"/> array parameter should be a single page of data 
        ''' starting at that index.
        '''
        ''' SetLoadedRecordData will perform the following actions:
        '''  Sets Records to the given <paramref name="records"/>.
        '''  Sets TotalItemCount to the given <paramref name="totalRecordCount"/>.
        '''  Raises a RecordDataChanged event.
        '''  Leaves the current page index unchanged.
        '''  Does not attempt to perform data validation.
        ''' </remarks>
        Public Overridable Sub SetLoadedRecordData(ByVal records() As IRecord, ByVal totalRecordCount As Integer)
            ' The array's elements are copied into a new ArrayList, and the data is marked
            ' current.
            Me.SetLoadedRecordData(New ArrayList(CType(records, ICollection)), totalRecordCount, True)
        End Sub

        Private Sub SetLoadedRecordData(ByVal records As ArrayList, ByVal totalRecordCount As Integer, ByVal bIsDataCurrent As Boolean)
            ' Queued deletions are cleared because their indexes refer to the previous list.
            Me._Records = records
            Me._TotalRecordCount = totalRecordCount
            Me._DeletedRecords.Clear()
            Me.IsDataCurrent = bIsDataCurrent

            ' Fire the data changed event
            RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
            ' Like every GalvaVikEvent from this control, this also reaches the page's
            ' RedirectAfterEvent.
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
        End Sub

#End Region ' LoadDataFromDataReader

#Region "Data binding for One To Many Relationships"

        ''' <summary>
        ''' Keeps "_InternalOneToManyFilter" in line with the parent record. The foreign key named
        ''' foreignKeyName leads to the parent table, a record source for that table is found from
        ''' BindingHierarchyParent, and the key of its current record becomes the filter value.
        ''' </summary>
        Private Sub UpdateOneToManyFilter(ByVal foreignKeyName As String)
            Dim parent As System.Web.UI.Control
            Try
                ' Get the foreign key.
                Dim dr As DataReader = Me.GetDataReader
                If IsNothing(foreignKeyName) Then
                    dr.GetFilter.RemoveFilter("_InternalOneToManyFilter")
                    Return
                End If
                Dim thisTable As TableAccess = Me.GetTable
                Dim fk As ForeignKey = thisTable.TableDefinition.GetForeignKeyByKeyName(foreignKeyName)

                ' Find the IRecordSource.
                parent = Me.BindingHierarchyParent
                Dim parentTable As TableAccess = fk.PrimaryKeyTableDefinition.CreateTableAccess
                Dim parentRS As IRecordSource = MiscUtils.GetRecordSource(parent, True, parentTable)

                ' If we find a record, create a filter.
                If Not parentRS Is Nothing Then
                    Dim key As ForeignKeyValueFilter
                    Dim record As IRecordWithPrimaryKey = CType(parentRS.GetRecord(False), IRecordWithPrimaryKey)
                    Dim value As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(fk, record)

                    ' An existing filter is updated in place with the new key and value instead of
                    ' being added a second time.
                    key = CType(dr.GetFilter.GetFilter("_InternalOneToManyFilter"), ForeignKeyValueFilter)

                    If IsNothing(key) Then
                        key = New ForeignKeyValueFilter(fk, value)
                        dr.GetFilter.AddFilter("_InternalOneToManyFilter", key)
                    Else
                        key.Key = fk
                        key.Value = value
                    End If
                End If
            Catch ex As Exception
                If Not Me.SuppressErrors Then
                    Throw New Exception("Unable to update the OneToMany filter.", ex)
                End If
                ' With SuppressErrors on, a failure installs the always-false filter "(0=1)" so no
                ' records load; if even that fails, the control is hidden.
                Try
                    Dim dr As DataReader = Me.GetDataReader
                    dr.GetFilter.AddFilter("_InternalOneToManyFilter", New SqlFilter("(0=1)"))
                Catch
                    Me.Visible = False
                End Try
            End Try
        End Sub ' UpdateOneToManyFilter

        Private Sub OnLoadDataHelper()
            ' On a postback whose view state carried no reader, a fresh reader is created and its
            ' filters activated before the parent filter is applied and records are read.
            If Me.Page.IsPostBack AndAlso IsNothing(Me._DataReader) Then
                Me.CreateNewDataReader()
                Me.ActivateAllFilters()
            End If
            Me.UpdateOneToManyFilter(Me.ParentIdField)
            Me.LoadDataFromDataReader()
        End Sub ' OnLoadDataHelper

#End Region ' Data binding for One To Many Relationships

#Region "SaveDataToDB"

        <Obsolete("This member will be removed from future versions. Use/override the SaveData/OnSaveData methods instead.", False)> _
        Public Overridable Sub UpdateData()
            ' Goes through IDataUpdater.UpdateData, which calls SaveData().
            Call CType(Me, Base.IDataUpdater).UpdateData()
        End Sub

        Private Sub OnSaveDataHelper()
            ' Throws when IsDataCurrent is False, for example after CurrentPageIndex changed
            ' earlier in the request, before any child control is updated.
            If Not Me.IsDataCurrent Then
                Throw New InvalidOperationException("Cannot update records.  Data is not yet loaded.")
            End If

            ' Update records in the child controls.
            Dim edit As System.Web.UI.Control
            ' Child controls are updated before the queued deletions run.
            For Each edit In Me.Controls
                MiscUtils.UpdateDataHelper(edit)
            Next

            ' remove the records that are to be removed 
            If Me._DeletedRecords.Count > 0 Then
                Dim val As Integer
                ' Each queued index is checked against Records.Count, and indexes out of range are
                ' skipped. The table must allow deletion and have a primary key; otherwise the
                ' save fails at that record, after earlier deletions in the loop have already run.
                For Each val In Me._DeletedRecords
                    If val >= 0 AndAlso val < Me.Records.Count Then
                        Dim theRecord As IRecord = Me.GetRecord(val, True)
                        If Not theRecord.TableAccess.TableDefinition.IsAllowsRecordDeletion() Then
                            Throw New InvalidOperationException( _
                              String.Format("Cannot delete records from table ""{0}"".", _
                              theRecord.TableAccess.TableDefinition.Name))
                        End If
                        If Not theRecord.TableAccess.TableDefinition.IsHasPrimaryKey() Then
                            Throw New InvalidOperationException( _
                              String.Format("Cannot delete records from table ""{0}"".  The table does not have a primary key.", _
                              theRecord.TableAccess.TableDefinition.Name))
                        End If

                        Dim primaryKeyedRecord As IRecordWithPrimaryKey = _
                          CType(theRecord, IRecordWithPrimaryKey)

                        ' Records whose GetID is Nothing are skipped.
                        If Not (primaryKeyedRecord.GetID Is Nothing) Then
                            primaryKeyedRecord.DeleteRecord()
                        End If
                    End If
                Next
            End If
        End Sub

#End Region ' SaveDataToDB

#Region "IRecordComponentContainer"

        Public Overridable Function GetRecord(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord Implements IRecordComponentContainer.GetRecord
            ' Record requests from components that use this control as their container are passed
            ' on to the container that MiscUtils.GetRecordComponentContainer finds from Parent;
            ' without one the result is Nothing.
            Dim rp As IRecordComponentContainer = MiscUtils.GetRecordComponentContainer(Me.Parent, True)
            If Not rp Is Nothing Then
                Return rp.GetRecord(bReadWrite, requester)
            End If
            Return Nothing
        End Function ' GetRecord

        Public Overridable Function GetTable(ByVal requester As IRecordComponent) As TableAccess Implements IRecordComponentContainer.GetTable
            Return Me.GetTable()
        End Function ' GetTable

        Public Overridable Function GetTable() As TableAccess Implements ITableSource.GetTable
            ' Each call goes through TableAccess.CreateInstance with TableName. An empty TableName
            ' gives Nothing, which SaveViewState tests for.
            If Len(Me.TableName) < 1 Then
                Return Nothing
            End If
            Return TableAccess.CreateInstance(Me.TableName)
        End Function ' GetTable

#End Region ' IRecordComponentContainer

#Region "Data binding for Parameterized Reports"

        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
            Get
                ' Parent.FindControl is tried first and Page.FindControl second; an unmatched or
                ' empty ParentControlName falls back to Parent.
                If Len(Me.ParentControlName) > 0 Then
                    Dim theControl As System.Web.UI.Control = Me.Parent.FindControl(Me.ParentControlName)
                    If IsNothing(theControl) Then
                        theControl = Page.FindControl(Me.ParentControlName)
                    End If
                    If Not IsNothing(theControl) Then
                        Return theControl
                    End If
                End If
                Return Me.Parent
            End Get
        End Property ' BindingHierarchyParent

#End Region ' Data binding for Parameterized Reports

#Region "GetDetail"

        Public Overridable Function GetRecord(ByVal recordIndex As Int32, ByVal bReadWrite As Boolean) As IRecord Implements ITableComponent.GetRecord
            ' An index at or past the end returns Nothing. For a read-write request on a read-only
            ' record whose table allows modification, a writable record is fetched again by
            ' primary key; otherwise the stored record is returned. Items must be BaseRecord, or
            ' the cast throws.
            If Me.GetRecords.Count > recordIndex Then
                Dim theRecord As BaseRecord = CType(Me.GetRecords.Item(recordIndex), BaseRecord)
                If bReadWrite AndAlso Not theRecord Is Nothing AndAlso theRecord.IsReadOnly AndAlso theRecord.TableAccess.TableDefinition.IsAllowsRecordModification Then
                    Dim record As IRecordWithPrimaryKey = CType(theRecord, IRecordWithPrimaryKey)
                    Return CType(record.TableAccess, ITableWithPrimaryKey).GetRecord(record.GetID, True)
                Else
                    Return theRecord
                End If
            Else
                Return Nothing
            End If

        End Function ' GetRecord

        Public Overridable Function GetSelectedRecordComponent() As IRecordComponent
            ' Scans every radio button of the group UniqueID & ":SelectedRecord" on the page and
            ' returns the record component of the first checked one, or Nothing.
            Dim selectBoxes As RadioButton() = RadioButton.GetAllButtonsInGroup(Me.Page, Me.UniqueID & ":SelectedRecord")
            Dim selectBox As RadioButton
            For Each selectBox In selectBoxes
                If selectBox.Checked Then
                    Return MiscUtils.GetRecordComponent(selectBox, True)
                End If
            Next
            Return Nothing
        End Function

        Private Function GetContainingRepeater(ByVal c As System.Web.UI.Control) As RecordRepeater
            ' Takes the outermost RecordRepeater between c and this control, whose item index is
            ' used as the Records index.
            Return CType(MiscUtils.GetOuterMostParent(c, GetType(RecordRepeater), Me), RecordRepeater)
        End Function

#End Region ' GetDetail

#Region "GetRecords"

        Public Function GetRecords() As ArrayList
            ' Loads lazily: when Records is Nothing, DataBind runs LoadData through OnDataBinding;
            ' if that load is disabled or cancelled, Records may stay Nothing or become empty.
            If IsNothing(Me.Records) Then
                Me.DataBind()
            End If
            Return Me.Records
        End Function

        Private Function ITableComponent_GetRecords() As ICollection Implements ITableComponent.GetRecords
            Return GetRecords()
        End Function

#End Region ' GetRecords

#Region "CopyMoveDeleteDetail"

        Protected Overridable Function AddRecord() As IRecord
            Try
                Dim r As IRecord

                Dim originalTableAccess As ITable = Me.GetTable
                ' The new record comes from the table's CreateRecord with Nothing as its argument;
                ' with SuppressErrors on, a failure returns Nothing.
                r = originalTableAccess.CreateRecord(Nothing)

                Me.AddRecord(r)
                Return r
            Catch ex As Exception
                If Not Me.SuppressErrors Then
                    Throw New InvalidOperationException("Unable to add a new record.", ex)
                End If
            End Try
        End Function ' AddRecord

        Protected Overridable Sub AddRecord(ByVal r As IRecord)
            Try
                If IsNothing(r) Then
                    Throw New ArgumentNullException("r")
                ElseIf Not r.TableAccess.Equals(Me.GetTable) Then
                    Throw New InvalidOperationException("The Record belongs to a different Table.")
                End If

                ' Add the record
                Dim index As Int32 = Me.Records.Add(r)
                ' TotalItemCount grows by one even though the record is not yet saved.
                Me._TotalRecordCount += 1
                ' Keeping IsDataCurrent True stops EnsureDataCurrent from rebinding at PreRender,
                ' which would reload from the reader and drop the unsaved record.
                Me.IsDataCurrent = True ' Adding a new record doesn't change the data

                Dim rr As RecordRepeater
                ' Each repeater is padded with placeholder items up to index, then either gets a
                ' new item or rebinds the existing one. With index 3 and a repeater holding 1
                ' item, 2 placeholders are added and r becomes item 3; a repeater already holding
                ' 5 items rebinds item 3.
                For Each rr In Me.Repeaters
                    ' Add enough items to the Repeater to accomodate this Record
                    While rr.Items.Count < index
                        rr.AddItem(False, New Object)
                    End While

                    ' Handle the addition of this Record
                    If rr.Items.Count = index Then
                        rr.AddItem(True, r)
                    Else
                        rr.DataBindItemAt(index, r)
                    End If
                Next

                ' Fire the RecordAdded and RecordDataChanged event
                RaiseEvent RecordAdded(Me, index)
                RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
                RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
            Catch ex As Exception
                If Not Me.SuppressErrors Then
                    Throw New InvalidOperationException("Unable to add the record.", ex)
                End If
            End Try
        End Sub ' AddRecord

        Protected Overridable Function DeleteRecord(ByVal recordIndex As Int32) As IRecord
            ' A repeated request for the same index does nothing and returns Nothing. The record
            ' stays in Records, so later indexes do not shift; only its repeater items are
            ' destroyed, and the database delete waits for SaveData.
            If Not Me._DeletedRecords.Contains(recordIndex.ToString) Then
                Try
                    ' An index out of range throws here, before anything is queued; with
                    ' SuppressErrors on, Nothing is returned.
                    Dim r As IRecord = CType(Me.Records(recordIndex), IRecord)
                    Me._DeletedRecords.Add(recordIndex.ToString)
                    ' Keeping IsDataCurrent True prevents a PreRender reload, which would bring
                    ' the record back and clear the deletion queue through SetLoadedRecordData.
                    Me.IsDataCurrent = True ' We have the most recent data except for the record deletion.

                    ' Handle the deletion of this Record
                    Dim rr As RecordRepeater

                    For Each rr In Me.Repeaters
                        If rr.Items.Count > recordIndex Then
                            rr.Items(recordIndex).Destroy()
                        End If
                    Next

                    ' Fire the RecordDeleted and RecordDataChanged event
                    RaiseEvent RecordDeleted(Me, recordIndex)
                    RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
                    RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))

                    Return r
                Catch ex As Exception
                    If Not Me.SuppressErrors Then
                        Throw New InvalidOperationException( _
                          String.Format("Unable to delete record at index {0}.", _
                          recordIndex), _
                          ex)
                    End If
                End Try
            End If
        End Function ' DeleteRecord

#End Region ' CopyMoveDeleteDetail

#Region "Export"
        Protected Overridable Sub ExportData(ByVal tableUtil As TableAccess, ByVal filter As BaseFilter)
            ' The whole export is built as one string and sent as a response attachment named
            ' after the table with a .csv extension.
            Dim content As String = tableUtil.ExportRecordData(filter)

            NetUtils.WriteResponseAttachment( _
              Page.Response, tableUtil.TableDefinition.Name & ".csv", content)
        End Sub ' ExportData
#End Region

#Region "ControlState"

        ''' <summary>
        ''' Restores settings directly into the fields, bypassing the property setters, so no
        ''' PageIndexChanging or PageSizeChanging events fire. Missing entries convert to False, 0
        ''' or Nothing. Any failure is reported through BasePage's view-state alert, and fields not
        ''' yet reached keep their earlier values.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            Try

                Me._EnableLoadData = CBool(Me.ViewState.Item("EnableLoadData"))
                Me._EnableSaveData = CBool(Me.ViewState.Item("EnableSaveData"))
                Me._AllowFiltering = CBool(Me.ViewState.Item("AllowFiltering"))
                Me._AllowPaging = CBool(Me.ViewState.Item("AllowPaging"))
                Me._AllowSorting = CBool(Me.ViewState.Item("AllowSorting"))

                Me._IsDataCurrent = CBool(Me.ViewState.Item("IsDataCurrent"))
                Me._SuppressErrors = CBool(Me.ViewState("SuppressErrors"))

                Me._ParentIdField = CStr(Me.ViewState.Item("ParentIdField"))
                Me._ParentControlName = CStr(Me.ViewState.Item("ParentControlName"))
                Me._TableName = CStr(Me.ViewState.Item("TableName"))

                ' Paging properties
                Me._CurrentPageIndex = CType(Me.ViewState.Item("CurrentPageIndex"), Int32)
                Me._PageSize = CType(Me.ViewState.Item("PageSize"), Int32)

                Me._TotalRecordCount = CType(Me.ViewState.Item("TotalRecordCount"), Int32)

                Me._RecordViewstateLoadingMaxBatchSize = CType(Me.ViewState.Item("RecordViewstateLoadingMaxBatchSize"), Int32)

                Me._DataReaderFilter = CStr(Me.ViewState.Item("DataReaderFilter"))
                Me._DataReaderSortBy = CStr(Me.ViewState.Item("DataReaderSortBy"))
                Me._DataReaderAlwaysSortBy = CStr(Me.ViewState.Item("DataReaderAlwaysSortBy"))

                ' The reader is restored before the records; LoadDataFromViewState needs GetTable,
                ' so TableName must already be restored above.
                Me.LoadDataReaderFromViewState()
                Me.LoadDataFromViewState()
            Catch ex As Exception
                BasePage.RegisterLoadViewStateExceptionAlert(Me, ex)
            End Try
        End Sub ' LoadViewState

        Protected Overrides Function SaveViewState() As Object
            ' Without a table, none of this control's keys are written and only the base state is
            ' returned.
            If IsNothing(Me.GetTable) Then
                Return MyBase.SaveViewState()
            End If

            Me.ViewState.Item("EnableLoadData") = Me._EnableLoadData
            Me.ViewState.Item("EnableSaveData") = Me._EnableSaveData
            Me.ViewState.Item("AllowFiltering") = Me._AllowFiltering
            Me.ViewState.Item("AllowPaging") = Me._AllowPaging
            Me.ViewState.Item("AllowSorting") = Me._AllowSorting

            Me.ViewState.Item("IsDataCurrent") = Me._IsDataCurrent
            Me.ViewState.Item("SuppressErrors") = Me._SuppressErrors

            Me.ViewState.Item("ParentIdField") = Me._ParentIdField
            Me.ViewState.Item("ParentControlName") = Me._ParentControlName
            Me.ViewState.Item("TableName") = Me._TableName

            ' Paging properties
            Me.ViewState.Item("CurrentPageIndex") = Me._CurrentPageIndex
            Me.ViewState.Item("PageSize") = Me._PageSize

            Me.ViewState.Item("TotalRecordCount") = Me._TotalRecordCount

            Me.ViewState.Item("RecordViewstateLoadingMaxBatchSize") = Me._RecordViewstateLoadingMaxBatchSize

            Me.ViewState.Item("DataReaderFilter") = Me._DataReaderFilter
            Me.ViewState.Item("DataReaderSortBy") = Me._DataReaderSortBy
            Me.ViewState.Item("DataReaderAlwaysSortBy") = Me._DataReaderAlwaysSortBy

            ' Record keys, queued deletions and the reader are written into ViewState before
            ' MyBase.SaveViewState collects it.
            Me.SaveDataToViewState()
            Me.SaveDataReaderToViewState()
            Return MyBase.SaveViewState
        End Function ' SaveViewState

#Region "LoadDataFromViewState"

        ''' <summary>
        ''' Rebuilds Records from the serialized keys so that indexes match the previous request.
        ''' Each key becomes a record fetched from the database, and each Nothing key becomes a
        ''' newly created record; a slot is Nothing when the table disallows creation or the fetch
        ''' fails. Tables without a default key get an empty list.
        ''' </summary>
        Private Sub LoadDataFromViewState()
            ' 1) Get record IDs for all records.
            Dim recordIDs As String = CStr(Me.ViewState.Item("RecordIDs"))
            Dim theTableAccess As TableAccess = Me.GetTable()
            If Len(recordIDs) > 0 AndAlso theTableAccess.TableDefinition.IsHasDefaultKey Then
                Dim keys() As KeyValue = KeyValue.DeserializeValues(recordIDs)
                Dim validKeys As ArrayList = ArrayUtils.RemoveNulls(keys)
                Dim keyCount As Integer = validKeys.Count

                ' 2) Fetch the records in batches.
                If keyCount > 0 Then
                    Dim keyBatch As KeyValue()
                    Try
                        ' Batch sizing: 120 keys with a limit of 50 fetch 50, then 50, then a new
                        ' 20-key array at i = 100, because 100 + 50 exceeds 120. With fewer keys
                        ' than the limit, one array of exactly keyCount keys is used. Errors in
                        ' this phase are ignored.
                        If Me.RecordViewstateLoadingMaxBatchSize < keyCount Then
                            keyBatch = CType(System.Array.CreateInstance(GetType(KeyValue), Me.RecordViewstateLoadingMaxBatchSize), KeyValue())
                        End If
                        Dim i, totalRecordCount As Integer
                        Dim batchRecords As ArrayList
                        For i = 0 To keyCount - 1 Step Me.RecordViewstateLoadingMaxBatchSize
                            If IsNothing(keyBatch) OrElse (i + keyBatch.Length > keyCount) Then
                                keyBatch = CType(System.Array.CreateInstance(GetType(KeyValue), keyCount - i), KeyValue())
                            End If

                            validKeys.CopyTo(i, keyBatch, 0, keyBatch.Length)
                            batchRecords = theTableAccess.GetRecordList(keyBatch, _
                              Nothing, Nothing, _
                              0, keyBatch.Length, _
                              totalRecordCount)

                            batchRecords.Clear()
                        Next
                    Catch ex As Exception
                    End Try
                End If

                ' 3) Store records. Temporarily hold in a local variable
                Dim tempRecords As ArrayList = New ArrayList(keys.Length)
                Dim key As KeyValue
                ' Walks the original keys, Nothing entries included, so each slot keeps its
                ' position.
                For Each key In keys
                    Dim record As IRecord
                    If Not IsNothing(key) Then
                        Try
                            If theTableAccess.TableDefinition.IsHasPrimaryKey Then
                                record = CType(theTableAccess, ITableWithPrimaryKey).GetRecord(key, False)
                            Else
                                ' Without a primary key, the first row GetList returns for the key
                                ' is used; an empty result throws and leaves Nothing in that slot.
                                record = CType(theTableAccess.GetList(key, _
                                  Nothing, _
                                  Nothing, _
                                  0, _
                                  1, _
                                  Nothing)(0), IRecord)
                            End If
                        Catch ex As Exception
                            record = Nothing
                        End Try
                    Else
                        Try
                            If Not theTableAccess.TableDefinition.IsAllowsRecordCreation Then
                                Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(theTableAccess.TableDefinition))
                            Else
                                record = theTableAccess.CreateRecord(Nothing)
                            End If
                        Catch ex As Exception
                            record = Nothing
                        End Try
                    End If
                    tempRecords.Add(record)
                Next
                ' Records is replaced only once the whole list has been built.
                Me._Records = tempRecords
            Else
                Me._Records = New ArrayList(0)
            End If

            Dim deletedRecords As String = CStr(Me.ViewState.Item("DeletedRecords"))
            ' DeletedRecords is a comma-separated index list; "2,5" becomes the strings "2" and
            ' "5".
            If Not IsNothing(deletedRecords) AndAlso deletedRecords <> "" Then
                Me._DeletedRecords = New ArrayList(CType(Split(deletedRecords, ","), _
                        ICollection))
            Else
                Me._DeletedRecords = New ArrayList(0)
            End If

        End Sub ' LoadDataFromViewState
#End Region

#Region "SaveDataToViewState"

        ''' <summary>
        ''' Only record keys are stored, not field values; a Nothing record keeps its slot as a
        ''' Nothing key. When _Records is Nothing, nothing is stored.
        ''' </summary>
        Private Sub SaveDataToViewState()
            ' Stores only keys: the primary key when the table has one, otherwise GetDefaultID.
            Dim theTableAccess As TableAccess = Me.GetTable()
            If theTableAccess.TableDefinition.IsHasDefaultKey AndAlso Not IsNothing(Me._Records) Then
                Dim recordIDs As ArrayList = New ArrayList(Me._Records.Count)
                Dim record As IRecord
                For Each record In Me._Records
                    If IsNothing(record) Then
                        recordIDs.Add(Nothing)
                    ElseIf theTableAccess.TableDefinition.IsHasPrimaryKey Then
                        recordIDs.Add(CType(record, IRecordWithPrimaryKey).GetID)
                    Else
                        recordIDs.Add(record.GetDefaultID)
                    End If
                Next
                Dim keys() As KeyValue = CType(recordIDs.ToArray(GetType(KeyValue)), KeyValue())
                Me.ViewState.Item("RecordIDs") = KeyValue.SerializeValues(keys)

                ' An empty queue removes the entry, so a list saved in an earlier request is not
                ' restored.
                If IsNothing(Me._DeletedRecords) OrElse Me._DeletedRecords.Count < 1 Then
                    Me.ViewState.Remove("DeletedRecords")
                Else
                    Me.ViewState.Item("DeletedRecords") = Join(Me._DeletedRecords.ToArray(), ",")
                End If
            End If
        End Sub ' SaveDataToViewState
#End Region

#Region "LoadDataReaderFromViewState"

        Private Sub LoadDataReaderFromViewState()
            If Not IsNothing(Me.ViewState("DataReader")) Then
                ' Assigning the WithEvents field attaches DataReader_QueryChanged to the restored
                ' reader.
                Me._DataReader = DataReader.DeSerializeFromXml(CStr(Me.ViewState("DataReader")))
            End If
        End Sub ' LoadDataReaderFromViewState

#End Region

#Region "SaveDataReaderToViewState"

        Private Sub SaveDataReaderToViewState()
            If Not IsNothing(Me._DataReader) Then
                Dim dr As DataReader = Me._DataReader
                ' Clearing the WithEvents field while serializing detaches
                ' DataReader_QueryChanged, so a QueryChanged raised during SerializeToXml is not
                ' handled; the reader is attached again afterwards.
                Me._DataReader = Nothing
                Me.ViewState("DataReader") = CType(dr.SerializeToXml("DataReader"), System.Xml.XmlNode).OuterXml
                Me._DataReader = dr
            End If
        End Sub ' SaveDataReaderToViewState

#End Region

#End Region ' ControlState

#Region "DataReaderChanged"

        Protected Overridable Sub DataReader_QueryChanged(ByVal source As Object, ByVal args As EventArgs) Handles _DataReader.QueryChanged
            ' Any change to the reader's query marks the data stale and returns to the first page
            ' through the CurrentPageIndex setter. That setter raises the page-change events, can
            ' be cancelled, and clamps 0 if it lies below MIN_PAGE_NUMBER.
            Me.IsDataCurrent = False
            Me.CurrentPageIndex = 0
            Me.OnDataReaderChanged(EventArgs.Empty)
        End Sub

#End Region

#Region "DataReloaded"

        Protected Overridable Sub Page_Load_EnsureDataReader(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Creates the reader during Load of the first request; see EnsureDataReader.
            Me.EnsureDataReader()
        End Sub

        Protected Overridable Sub Page_PreRender_EnsureDataCurrent(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
            Me.EnsureDataCurrent()
        End Sub ' Page_PreRender_EnsureDataCurrent

        Protected Overridable Sub Page_Init_HandlePagePreRenderEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
            ' Hooks the page's PreRender, which the page raises before this control's own
            ' PreRender. The MyBase.PreRender handler then runs EnsureDataCurrent again and does
            ' nothing after a successful load.
            AddHandler Page.PreRender, AddressOf Page_PreRender_EnsureDataCurrent
        End Sub

        Protected Sub EnsureDataCurrent()
            ' DataBind runs LoadData through OnDataBinding, and a successful load sets
            ' IsDataCurrent back to True.
            If Not Me.IsDataCurrent Then  ' This means the loaded data is not up to date
                Me.DataBind()
            End If
        End Sub ' EnsureDataCurrent

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            MyBase.OnDataBinding(e)

            ' Every DataBind of this control reloads records through LoadData(), which turns load
            ' errors into alerts.
            Me.LoadData()
        End Sub

#End Region

    End Class ' TableControl

End Namespace ' GalvaVik.Base.Web.UI.WebControls
