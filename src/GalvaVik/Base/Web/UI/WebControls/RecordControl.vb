#Region "Imports statements"

Option Strict On
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Collections
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Web.UI
Imports System.ComponentModel
Imports GalvaVik.Base.Resources

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:RecordControl runat=server></{0}:RecordControl>")> _
         <PersistChildren(True)> _
         <Designer("System.Web.UI.Design.ReadWriteControlDesigner, System.Design")> _
         Public Class RecordControl
   Inherits Label
   Implements IRecordComponent
   Implements IRecordComponentContainer
   Implements ITableSource, INamingContainer
   Implements IDataUpdater
   Implements ILoadsData
   Implements ISavesData

   ''' <summary>
   ''' Indicates whether data is loaded into the control.  The data will
   ''' not be loaded if EnableLoadData is false.
   ''' </summary>
   <Category("Behavior")> _
   <Bindable(True)> _
   <DefaultValue("True")> _
   Public Property EnableLoadData() As Boolean
      Get
         Return _EnableLoadData
      End Get
      Set(ByVal Value As Boolean)
         _EnableLoadData = Value
      End Set
   End Property
   Private _EnableLoadData As Boolean = True

   ''' <summary>
   ''' Render LoadData event.
   ''' </summary>
   Public Overridable Sub LoadData()
      LoadData(EventArgs.Empty)
   End Sub

   ''' <summary>
   ''' Render LoadData event.
   ''' This overload is obsolete.
   ''' </summary>
   ''' <param name="e"></param>
   Public Overridable Sub LoadData(ByVal e As EventArgs)
      ' When loading is disabled, the LoadingData and LoadedData events are skipped too.
      If (Not Me.EnableLoadData) Then
         Return
      End If
      Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()
      OnLoadingData(cancelEventArgs)
      ' Canceling in LoadingData skips both the load and LoadedData.
      If (Not cancelEventArgs.Cancel) Then
         OnLoadData(e)
         OnLoadedData(EventArgs.Empty)
      End If
   End Sub

   ''' <summary>
   ''' Overridable protected event to allow any further processing before
   ''' loading data.
   ''' </summary>
   ''' <param name="e"></param>
   ''' <remarks>Derivations can set Cancel property of e to True to cancel
   ''' loading of data.</remarks>
   ''' <seealso cref="ILoadsData.LoadingData"></seealso>
   Protected Overridable Sub OnLoadingData(ByVal e As System.ComponentModel.CancelEventArgs)
      RaiseEvent LoadingData(Me, e)
   End Sub

   ''' <summary>
   ''' Overridable protected event to perform the field controls loading
   ''' </summary>
   ''' <param name="e"></param>
   Protected Overridable Sub OnLoadData(ByVal e As EventArgs)
      OnLoadDataHelper()
   End Sub

   ''' <summary>
   ''' Overridable protected event to allow any further processing after
   ''' loading data.
   ''' </summary>
   ''' <param name="e"></param>
   ''' <seealso cref="ILoadsData.LoadedData"></seealso>
   Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
      RaiseEvent LoadedData(Me, e)
   End Sub

   ''' <summary>
   ''' Indicates whether data is saved to the record from the control.
   ''' The data will not be saved if EnableSaveData is false.
   ''' </summary>
   <Category("Behavior")> _
   <Bindable(True)> _
   <DefaultValue("True")> _
   Public Property EnableSaveData() As Boolean
      Get
         Return _EnableSaveData
      End Get
      Set(ByVal Value As Boolean)
         _EnableSaveData = Value
      End Set
   End Property
   Private _EnableSaveData As Boolean = True

   ''' <summary>
   ''' Render SaveData event.
   ''' </summary>
   Public Sub SaveData()
      SaveData(EventArgs.Empty)
   End Sub

   ''' <summary>
   ''' This runs the full SaveData sequence, including its events and the EnableSaveData check.
   ''' </summary>
   Private Sub IDataUpdater_UpdateData() Implements IDataUpdater.UpdateData
      Me.SaveData()
   End Sub

   ''' <summary>
   ''' Render SaveData event.
   ''' This overload is obsolete.
   ''' </summary>
   ''' <param name="e"></param>
   Public Sub SaveData(ByVal e As EventArgs)
      ' When saving is disabled, the SavingData and SavedData events are skipped too.
      If (Not Me.EnableSaveData) Then
         Return
      End If
      Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()
      OnSavingData(cancelEventArgs)
      ' Canceling in SavingData skips both the save and SavedData.
      If (Not cancelEventArgs.Cancel) Then
         OnSaveData(e)
         OnSavedData(EventArgs.Empty)
      End If
   End Sub

   ''' <summary>
   ''' Overridable protected event to allow any further processing before
   ''' saving data.
   ''' </summary>
   ''' <param name="e"></param>
   ''' <remarks>Derivations can set Cancel property of e to True to cancel
   ''' saving of data.</remarks>
   ''' <seealso cref="ISavesData.SavingData"></seealso>
   Protected Overridable Sub OnSavingData(ByVal e As System.ComponentModel.CancelEventArgs)
      RaiseEvent SavingData(Me, e)
   End Sub

   ''' <summary>
   ''' Overridable protected event to prepare record and control data
   ''' for other events (e.g. dataSource postback).
   ''' </summary>
   ''' <param name="e"></param>
   Protected Overridable Sub OnSaveData(ByVal e As EventArgs)
      ' Only GalvaVikEventArgs carry an EventArgument, so other callers never trigger the workflow
      ' actions in UpdateData.
      If TypeOf e Is GalvaVikEventArgs Then
         UpdateData(DirectCast(e, GalvaVikEventArgs))
      Else
         UpdateData(DirectCast(Nothing, GalvaVikEventArgs))
      End If
   End Sub

   ''' <summary>
   ''' Overridable protected event to allow any further processing after
   ''' saving data.
   ''' </summary>
   ''' <param name="e"></param>
   ''' <seealso cref="ISavesData.SavedData"></seealso>
   Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
      RaiseEvent SavedData(Me, e)
   End Sub

   Public Event SavingData As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData
   Public Event SavedData As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData
   Public Event LoadingData As ILoadsData.LoadingDataEventHandler Implements ILoadsData.LoadingData
   Public Event LoadedData As ILoadsData.LoadedDataEventHandler Implements ILoadsData.LoadedData

   Public Sub New()
      Me.RenderContentsOnly = True
   End Sub

   ''' <summary>
   ''' The virtual OnGalvaVikEvent method.  This is for processing of events
   ''' triggered by the data source control when the Render event is canceled.
   ''' </summary>
   ''' <param name="args">The event arguments.</param>
   Public Overridable Sub OnGalvaVikEvent( _
         ByVal args As GalvaVikEventArgs) _
         Implements IEventConsumer.OnGalvaVikEvent
      Select Case args.EventType
         Case GalvaVikEventArgs.EventTypes.UpdateData
            ' Save and commit form one unit, so a failure in either lands in the outer handler.
            Try
               Try
                  SaveData(args)
               Catch ex As Exception
                  ' Rollback errors are swallowed so that the original save error is the one
                  ' rethrown.
                  Try
                     DirectCast(Me.Page, BasePage).SystemUtils.RollBackTransaction()
                  Catch ex2 As Exception
                     ' No op, we want to throw the original error
                  End Try
                  Throw ex
               End Try
               DirectCast(Me.Page, BasePage).SystemUtils.CommitTransaction(True)
            Catch ex As Exception
               ' Clearing RedirectUrl keeps the user on the page to see the alert, instead of
               ' redirecting past the error.
               args.RedirectUrl = Nothing
               RegisterUpdateDataExceptionAlert(Me, ex)
               Exit Select
            End Try
            ' Rebinding is needed only when staying on the page, since a redirect leaves it
            ' anyway.
            If Len(args.RedirectUrl) < 1 Then Me.DataBind()
         Case GalvaVikEventArgs.EventTypes.ResetData
            Me.DataBind()
         Case GalvaVikEventArgs.EventTypes.ExportData
            Dim field As String = args.EventArgument
            ExportFieldValue(field)
         Case GalvaVikEventArgs.EventTypes.DeleteRecord
            Dim thisRecord As IRecord = GetRecord(False)
            If IsNothing(thisRecord) OrElse _
                  Not thisRecord.TableAccess.TableDefinition.IsHasPrimaryKey Then
               ' Only delete a record that exists and has a primary key
               Exit Select
            End If
            DirectCast(thisRecord, IRecordWithPrimaryKey).DeleteRecord()
            ' Errors while rebinding after a delete are ignored.
            If Len(args.RedirectUrl) < 1 Then
               Try
                  DirectCast(Me.Page, BasePage).ReDataBind()
               Catch ex As Exception
               End Try
            End If
         Case Else
      End Select
   End Sub

   ''' <summary>
   ''' Modify the redirect url argument if appropriate. 
   ''' </summary>
   ''' <param name="args">The event arguments containing the RedirectUrl</param>
   ''' <remarks>If the Redirect Url has a parameter format like "{Column Name}"
   ''' the parameter will be substituted with the column value of the binding
   ''' the record control.</remarks>
   Public Overridable Sub ModifyRedirectUrl(ByVal args As GalvaVikEventArgs)

      If Not IsNothing(args) AndAlso _
            Not IsNothing(args.RedirectUrl) AndAlso _
            args.RedirectUrl.IndexOf("{"C) >= 0 Then
         ' RedirectArgument maps positional placeholders to column names. For example, the
         ' argument "OrderID,Name" turns "{0}" into "{OrderID}" and "{1}" into "{Name}" before
         ' those are resolved. It is then cleared so the mapping is applied only once.
         If Len(args.RedirectArgument) > 0 Then
            Dim splitArr() As String = Split(args.RedirectArgument, ",")
            Dim i As Integer
            For i = 0 To splitArr.Length - 1
               args.RedirectUrl = args.RedirectUrl.Replace( _
                  "{" & i.ToString & "}", _
                  "{" & splitArr(i) & "}")
            Next
            args.RedirectArgument = ""
         End If

         Dim sRedirectUrl As String

         Dim thisRecord As IRecord
         ' An update reads the writable record so that values just saved appear in the URL. Other
         ' events read the read-only record.
         Select Case args.EventType
            Case GalvaVikEventArgs.EventTypes.UpdateData
               thisRecord = GetRecord(True)
            Case Else
               thisRecord = GetRecord(False)
         End Select

         ' sRedirectUrl is only a scanning cursor. It is cut after each "}" so the loop moves
         ' forward, while the replacements are made in args.RedirectUrl.
         sRedirectUrl = args.RedirectUrl
         While sRedirectUrl.IndexOf("{"c) >= 0 _
               And sRedirectUrl.IndexOf("}"c) > 0 _
               And sRedirectUrl.IndexOf("{"c) < sRedirectUrl.IndexOf("}"c)
            Dim i As Integer = sRedirectUrl.IndexOf("{"c)
            Dim j As Integer = sRedirectUrl.IndexOf("}"c)
            Dim s As String = sRedirectUrl.Substring(i + 1, j - i - 1)
            Dim sTmp As String = s
            sRedirectUrl = sRedirectUrl.Substring(j + 1)

            Dim bDoNotTry As Boolean = False
            Dim bProcessed As Boolean = False
            Dim colPrefix As String = Nothing
            ' A prefix before ":" names the control that should resolve the placeholder.
            ' "{Ctl1:Name}" is resolved here only when this control's ID is "Ctl1"; other prefixes
            ' are left for other controls or the page.
            If s.IndexOf(":") > 0 Then
               colPrefix = s.Substring(0, s.IndexOf(":"))
            End If
            If Not IsNothing(colPrefix) AndAlso colPrefix.Length > 0 _
                  AndAlso StringUtils.InvariantLCase(colPrefix) _
                     <> StringUtils.InvariantLCase("NoUrlEncode") _
                  AndAlso Not BaseRecord.IsKnownExpressionPrefix(colPrefix) Then
               If colPrefix = Me.ID Then
                  ' Avoid column name with the same name as the control ID that is used to specify the prefix
                  bProcessed = True
                  s = s.Substring(s.IndexOf(":") + 1)
               Else
                  bDoNotTry = True
               End If
            End If

            If Not bDoNotTry Then
               Dim urlEncodeOK As Boolean = True
               ' The NoUrlEncode: marker inserts the value as is. Otherwise the value is URL
               ' encoded, so "A&B" becomes "A%26B".
               If StringUtils.InvariantLCase(s).StartsWith( _
                     StringUtils.InvariantLCase("NoUrlEncode:")) Then
                  urlEncodeOK = False
                  s = s.Substring("NoUrlEncode:".Length)
               End If

               Dim colValue As Object = Nothing
               ' Evaluation errors are ignored and treated as no value.
               Try
                  If Not IsNothing(thisRecord) Then
                     colValue = thisRecord.EvaluateExpression(s)
                  End If
               Catch ex As Exception
               End Try

               If Not IsNothing(colValue) Then
                  colValue = colValue.ToString()
               End If

               ' An unresolved placeholder without a prefix ends the method at once. That
               ' placeholder and all later ones stay in place, and the page hand-off below is
               ' skipped. A placeholder addressed to this control by prefix becomes an empty
               ' string instead.
               If IsNothing(colValue) Then
                  If Not bProcessed Then
                     Exit Sub
                  Else
                     colValue = String.Empty
                  End If
               End If

               If urlEncodeOK Then
                  colValue = HttpUtility.UrlEncode(CType(colValue, String))
                  If IsNothing(colValue) Then colValue = String.Empty
               End If

               ' Replace substitutes every occurrence of the same placeholder at once, matching
               ' the original text including any prefix.
               args.RedirectUrl = args.RedirectUrl.Replace("{" & sTmp & "}", CType(colValue, String))

            End If
         End While
      End If

      ' Placeholders still left in the URL are passed to the page's own ModifyRedirectUrl.
      If Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then
         DirectCast(Me.Page, BasePage).ModifyRedirectUrl(args)
      End If
   End Sub

   ''' <summary>
   ''' Indicates whether the control holds valid record data.
   ''' </summary>
   <Browsable(False)> _
   Public Property IsRecordDataValid() As Boolean
      Get
         Return _IsRecordDataValid
      End Get
      Set(ByVal Value As Boolean)
         _IsRecordDataValid = Value
      End Set
   End Property
   Private _IsRecordDataValid As Boolean = False

   ''' <summary>
   ''' Allows the control to silently ignore many initialization and binding errors.
   ''' </summary>
   <DefaultValue(True)> _
   <Description("Allows the control to silently ignore many initialization and binding errors.")> _
   <Category("Behavior")> _
   Public Property SuppressErrors() As Boolean
      Get
         Return _SuppressErrors
      End Get
      Set(ByVal Value As Boolean)
         _SuppressErrors = Value
      End Set
   End Property
   Private _SuppressErrors As Boolean = True

   ''' <summary>
   ''' Specifies whether the control gets the Record directly or from a container.
   ''' </summary>
   <Category("Data")> _
   <DefaultValue(False)> _
   <Description("Specifies whether the control gets the Record directly or from a container.")> _
   Public Property StandAlone() As Boolean
      Get
         Return _StandAlone
      End Get
      Set(ByVal Value As Boolean)
         ' Switching between direct and container lookup invalidates loaded data.
         Me.IsRecordDataValid = False
         _StandAlone = Value
      End Set
   End Property
   Private _StandAlone As Boolean = False

#Region "IRecordComponent Implementation"

#Region "Private and protected variables"

   Private RecordSource As IRecordComponentContainer
   Private TableSource As ITableSource
   Private RecordComponentContainer As IRecordComponentContainer

   Private _Table As TableAccess

   Protected ReadOnly Property DataBoundRecordTable() As ITable
      Get
         Return _DataBoundRecordTable
      End Get
   End Property
   Private _DataBoundRecordTable As ITable

   Protected ReadOnly Property DataBoundRecordId() As KeyValue
      Get
         Return _DataBoundRecordId
      End Get
   End Property
   Private _DataBoundRecordId As KeyValue

   Protected ReadOnly Property DataBoundRecordCheckSum() As CheckSumValue
      Get
         Return _DataBoundRecordCheckSum
      End Get
   End Property
   Private _DataBoundRecordCheckSum As CheckSumValue

   Protected Property ReadOnlyRecord() As IRecord
      Get
         Return _ReadOnlyRecord
      End Get
      Set(ByVal Value As IRecord)
         _ReadOnlyRecord = Value
      End Set
   End Property
   Private _ReadOnlyRecord As IRecord
   Protected Property MutableRecord() As IRecord
      Get
         Return _MutableRecord
      End Get
      Set(ByVal Value As IRecord)
         _MutableRecord = Value
      End Set
   End Property
   Private _MutableRecord As IRecord

   ''' <summary>
   ''' Captures what the control was bound to: table, key and checksum. These travel through
   ''' ViewState, and the checksum is what ValidateCheckSum compares on postback. All three are
   ''' reset first, so passing Nothing clears them.
   ''' </summary>
   Protected Overridable Sub SetDataBoundRecordInfo(ByVal r As IRecord)
      _DataBoundRecordTable = Nothing
      _DataBoundRecordId = Nothing
      _DataBoundRecordCheckSum = Nothing

      If IsNothing(r) Then Return

      _DataBoundRecordTable = r.TableAccess

      ' The primary key is preferred. A table without one uses its default key if it has one;
      ' otherwise the ID stays Nothing.
      If TypeOf r Is IRecordWithPrimaryKey Then
         Dim rwpk As IRecordWithPrimaryKey = DirectCast(r, IRecordWithPrimaryKey)
         _DataBoundRecordId = rwpk.GetID()
      ElseIf r.TableAccess.TableDefinition.IsHasDefaultKey Then
         _DataBoundRecordId = r.GetDefaultID()
      End If
      If TypeOf r Is IRecordWithCheckSum Then
         Dim rwcs As IRecordWithCheckSum = DirectCast(r, IRecordWithCheckSum)
         _DataBoundRecordCheckSum = rwcs.GetCheckSumValue()
      End If
   End Sub

#End Region

   ''' <summary>
   ''' The ID of a Record to bind to (aka "the current Record").
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The ID of a Record to bind to.")> _
   Public Property RecordId() As String
      Get
         Return _RecordId
      End Get
      Set(ByVal Value As String)
         ' Changing the ID invalidates loaded data. A non-empty ID switches to StandAlone, so the
         ' record is looked up directly instead of through a container.
         Me.IsRecordDataValid = False
         If Not IsNothing(Value) AndAlso Value <> "" Then
            Me.StandAlone = True
         End If
         _RecordId = Value
      End Set
   End Property
   Private _RecordId As String

   ''' <summary>
   ''' The temporary ID used to identify a new Record until it is saved/committed.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The temporary ID used to identify a new Record until it is saved/committed.")> _
   Public Property VirtualId() As String
      Get
         Return _VirtualId
      End Get
      Set(ByVal Value As String)
         Me.IsRecordDataValid = False
         If Len(Value) > 0 Then
            Me.StandAlone = True
         End If
         _VirtualId = Value
      End Set
   End Property
   Private _VirtualId As String

   ''' <summary>
   ''' The Index of a Record to bind to in the DataBoundRecords collection
   ''' of a TableControl.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The Index of a Record to bind to in a TableControl.")> _
   Public Property RecordIndex() As String
      Get
         Return _RecordIndex
      End Get
      Set(ByVal Value As String)
         Me.IsRecordDataValid = False
         _RecordIndex = Value
      End Set
   End Property
   Private _RecordIndex As String

   ''' <summary>
   ''' The URL parameter that specifies the ID of a Record to bind to.  UrlParam
   ''' refers to the key in either the Request.QueryString or Request.Form collections.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The URL parameter that specifies the ID of a Record to bind to.")> _
   Public Property UrlParam() As String
      Get
         Return _UrlParam
      End Get
      Set(ByVal Value As String)
         Me.IsRecordDataValid = False
         If Len(Value) > 0 Then
            ' A URL parameter makes the control stand alone and drops ParentIdFieldOfContainer.
            ' The parent properties clear UrlParam in turn, so whichever is set last wins.
            _StandAlone = True
            _ParentIdFieldOfContainer = Nothing
         End If
         _UrlParam = Value
      End Set
   End Property
   Private _UrlParam As String

#Region "Hierarchical Binding Properties"
   ''' <summary>
   ''' The Name of a ForeignKey in this control's Table that represents this control's
   ''' Record's parent Record.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The Name of a ForeignKey in this control's Table that represents this control's Record's parent Record.")> _
   Public Property ParentIdField() As String
      Get
         Return _ParentIdField
      End Get
      Set(ByVal Value As String)
         ' A parent foreign key takes the record from a container, clearing StandAlone and
         ' UrlParam. Unlike the other data properties, this does not reset IsRecordDataValid.
         If Len(Value) > 0 Then
            _StandAlone = False
            _UrlParam = Nothing
         End If
         _ParentIdField = Value
      End Set
   End Property
   Private _ParentIdField As String

   ''' <summary>
   ''' In a RecordRepeater, If ParentControlName is the same as the RecordRepeater then it should be Nothing
   ''' rather than the ParentControlName (i.e. RecordRepeater's name)
   ''' </summary>
   Private ReadOnly Property IsShouldIgnoreParentControlName() As Boolean
      Get
         If Not IsNothing(Me.NamingContainer) AndAlso _
               TypeOf Me.NamingContainer Is RepeaterItem AndAlso _
               Not IsNothing(Me.NamingContainer.NamingContainer) AndAlso _
               TypeOf Me.NamingContainer.NamingContainer Is RecordRepeater Then
            Return True
         End If
         Return False
      End Get
   End Property

   ''' <summary>
   ''' The Name of a ForeignKey in this control's container's Table that represents the
   ''' container's Record's parent Record.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The Name of a ForeignKey in this control's container's Table that represents the container's Record's parent Record.")> _
   Public Property ParentIdFieldOfContainer() As String
      Get
         Return Me._ParentIdFieldOfContainer
      End Get
      Set(ByVal Value As String)
         ' As with ParentIdField, setting this clears StandAlone and UrlParam.
         If Len(Value) > 0 Then
            Me._StandAlone = False
            Me._UrlParam = Nothing
         End If
         Me._ParentIdFieldOfContainer = Value
      End Set
   End Property
   Private _ParentIdFieldOfContainer As String

   ''' <summary>
   ''' The Name of a parent in this control's Table that represents this control's
   ''' Records' common parent Record.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The Name of a parent in this control's Table that represents this control's Records' common parent Record.")> _
   Public Property ParentControlName() As String
      Get
         ' Inside a RecordRepeater item the stored name is hidden, so binding falls back to the
         ' direct parent. The stored value is kept and still saved to ViewState.
         If Len(_ParentControlName) > 0 AndAlso IsShouldIgnoreParentControlName Then
            Return Nothing
         End If
         Return _ParentControlName
      End Get
      Set(ByVal Value As String)
         ' A parent control name likewise clears StandAlone and UrlParam.
         If Len(Value) > 0 Then
            _StandAlone = False
            _UrlParam = Nothing
         End If
         _ParentControlName = Value
      End Set
   End Property
   Private _ParentControlName As String
#End Region

   ''' <summary>
   ''' The qualified TypeName of the ITable class for this control's Record.
   ''' *** When storing values to ViewState, remember to update LoadViewState and SaveViewState. ***
   ''' </summary>
   <Category("Data")> _
   <Description("The qualified TypeName of the ITable class for this control's Record.")> _
   Public Property TableName() As String
      Get
         Return _TableName
      End Get
      Set(ByVal Value As String)
         Me.IsRecordDataValid = False
         _TableName = Value
      End Set
   End Property
   Private _TableName As String

#End Region

   ''' <summary>
   ''' Loads the record and remembers the bound record information.
   ''' </summary>
   Private Sub OnLoadDataHelper()
      Dim thisRecord As IRecord
      ' Cached table, sources and records are dropped so the load reads the record afresh.
      InitializeDataSources()

      ' Any failure while getting the record, including a missing record source, marks the data
      ' invalid instead of propagating.
      Try
         thisRecord = GetRecord(False)

         Me.IsRecordDataValid = Not IsNothing(thisRecord)

      Catch ex As Exception
         Me.IsRecordDataValid = False
      End Try

      If Me.IsRecordDataValid Then
         SetDataBoundRecordInfo(thisRecord)
      Else
         SetDataBoundRecordInfo(Nothing)
      End If
   End Sub

   ''' <summary>
   ''' Drops every cached lookup so the next GetTable or GetRecord resolves it again.
   ''' </summary>
   Private Sub InitializeDataSources()
      Me.RecordComponentContainer = Nothing
      Me.RecordSource = Nothing
      Me.TableSource = Nothing
      Me._Table = Nothing

      Me.ReadOnlyRecord = Nothing
      Me.MutableRecord = Nothing
   End Sub

   ''' <summary>
   ''' Updates the data in this control.
   ''' Calls OnSaveData, which calls UpdateData(GalvaVikEventArgs) event.
   ''' </summary>
   ''' <remarks></remarks>
   <Obsolete("This member will be removed from future versions. Use/override the SaveData/OnSaveData methods instead.", False)> _
   Public Overridable Sub UpdateData()
      ' This routes through IDataUpdater, so it ends in SaveData and its events.
      DirectCast(Me, IDataUpdater).UpdateData()
   End Sub

   ''' <summary>
   ''' Updates the data in this control. 
   ''' </summary>
   ''' <param name="eventArguments">The event arguments containing extra arguments</param>
   ''' <remarks>This overloaded method takes an argument, if it is specified that needs to be saved to DB, it will also be saved</remarks>
   Protected Overridable Sub UpdateData(ByVal eventArguments As GalvaVikEventArgs)
      ' Fetching the writable record also fills MutableRecord, which ValidateCheckSum and
      ' IsCreateMode below rely on.
      Dim myrec As IRecord = GetRecord(True)
      If IsNothing(myrec) Then
         Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.UiConcurrency_RecordDeleted))
      End If

      ' The checksum is compared before any field is written, so a record changed elsewhere since
      ' rendering throws without applying any edits.
      If Not ValidateCheckSum() Then
         Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.UiConcurrency))
      End If

      Dim c As Control
      ' With SuppressErrors on, this runs even for invalid record data; the per-field UpdateData
      ' then skips each field instead.
      If SuppressErrors OrElse Me.IsRecordDataValid Then
         For Each c In Me.Controls
            MiscUtils.UpdateDataHelper(c)
         Next

         ' ParentIdField links this record to a parent through a foreign key in this table. The
         ' key value is copied from the parent once the parent has one.
         If Len(Me.ParentIdField) > 0 Then
            Dim recct As IRecord = Me.GetRecord(True)
            If Not IsNothing(recct) AndAlso Not recct.IsReadOnly Then
               Dim rs As IRecordSource = Me.GetParentRecordSource
               Dim parentRec As IRecordWithPrimaryKey = DirectCast(rs.GetRecord(True), IRecordWithPrimaryKey)
               Dim fk As ForeignKey = recct.TableAccess.TableDefinition().GetForeignKeyByKeyName( _
                     Me.ParentIdField)
               If Not IsNothing(parentRec.GetID) Then
                  Dim keyVal As KeyValue = KeyValue.CreateParentKeyValueFromChildKey( _
                        fk, parentRec)
                  recct.SetValue(keyVal, fk)
               Else
                  ' The parent has no key yet. With cacheable records, both are auto-saved under
                  ' dependencies that save the parent first and then copy its key into this
                  ' record's foreign key. Otherwise the parent is created now so its key can be
                  ' copied immediately.
                  If TypeOf myrec Is ICacheableRecord AndAlso TypeOf parentRec Is ICacheableRecord Then
                     DirectCast(parentRec, ICacheableRecord).IsAutoSaveEnabled = True
                     DirectCast(myrec, ICacheableRecord).IsAutoSaveEnabled = True

                     Dim sqlt As SqlTransaction = SqlTransaction.GetExistingTransaction
                     Dim rdm As RecordDependencyManager = sqlt.GetRecordDependencyManager()

                     rdm.CreateSaveOtherRecordFirstDependency(parentRec, myrec, True)
                     rdm.CreateUpdateForeignKeyValueDependency(myrec, fk, parentRec, False)
                  Else
                     parentRec.Create()
                     Dim keyVal As KeyValue = KeyValue.CreateParentKeyValueFromChildKey( _
                           fk, parentRec)
                     recct.SetValue(keyVal, fk)
                  End If
               End If
            End If
         End If

         If Not IsNothing(eventArguments) AndAlso _
               Not IsNothing(eventArguments.EventArgument) Then
            ' Workflow arguments are matched case-insensitively. "prev" and "previous" are
            ' synonyms, as are "error" and "exception".
            Select Case StringUtils.InvariantLCase(eventArguments.EventArgument)
               Case "gotoworkflowstate:next"
                  Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_NEXT)
               Case "gotoworkflowstate:prev", "gotoworkflowstate:previous"
                  Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_PREVIOUS)
               Case "gotoworkflowstate:error", "gotoworkflowstate:exception"
                  Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_EXCEPTION)
               Case Else
            End Select
         End If

         ' A new cacheable record is auto-saved later; any other new record is inserted
         ' immediately.
         If Me.IsCreateMode() Then
            If TypeOf myrec Is ICacheableRecord Then
               DirectCast(myrec, ICacheableRecord).IsAutoSaveEnabled = True
            Else
               myrec.Create()
            End If
         End If

         ' ParentIdFieldOfContainer is the reverse link: the container's record holds the foreign
         ' key to this record. This record is therefore saved first, and its key is then written
         ' into the container's record.
         If Len(Me.ParentIdFieldOfContainer) > 0 Then
            Dim rs As IRecordSource = MiscUtils.GetRecordSource( _
                  Me.BindingHierarchyParent, True, CType(Nothing, TableAccess))
            Dim recct As IRecord = rs.GetRecord(True)
            If Not IsNothing(recct) AndAlso Not recct.IsReadOnly Then
               Dim fk As ForeignKey = recct.TableAccess.TableDefinition().GetForeignKeyByKeyName( _
                     Me.ParentIdFieldOfContainer)
               If Not IsNothing(fk) Then
                  Dim t As SqlTransaction = SqlTransaction.GetExistingTransaction()
                  Dim rdm As RecordDependencyManager = t.GetRecordDependencyManager()
                  rdm.CreateSaveOtherRecordFirstDependency(myrec, recct, True)
                  rdm.CreateUpdateForeignKeyValueDependency(recct, _
                        fk, myrec, False)
               Else
                  ' A key name missing from the container's table is ignored under SuppressErrors.
                  If Not SuppressErrors Then
                     Throw New Exception( _
                           RU.GetErrMsg(RU.ErrRes.UiUpdate_ContainerFK))
                  End If
               End If
            End If
         End If
      Else
         ' Reached only when SuppressErrors is off and the record data is invalid.
         Throw New Exception( _
               RU.GetErrMsg(RU.ErrRes.UiUpdate_InvalidRecordData))
      End If
   End Sub

   ''' <summary>
   ''' Returns a boolean that indicates that if the control is in the create mode or not
   ''' </summary>
   Protected Overridable Function IsCreateMode() As Boolean

      ' A record shared with the container is the container's to create, so this control does not
      ' report create mode for it.
      If Not Me.StandAlone Then
         If IsNothing(Me.RecordSource) Then
            Me.RecordSource = GetRecordSource()
         End If
         If Not IsNothing(Me.RecordSource) AndAlso Not Me.RecordSource Is Me AndAlso _
               TypeOf Me.RecordSource Is IRecordComponent Then
            Dim ds As IRecordComponent = DirectCast(Me.RecordSource, IRecordComponent)
            If ds.GetRecord(True) Is MutableRecord Then Return False
         End If
      End If

      ' Create mode means the table allows inserts and the writable record has not been created
      ' yet.
      If Not IsNothing(MutableRecord) AndAlso _
            MutableRecord.TableAccess.TableDefinition().IsAllowsRecordCreation AndAlso _
            Not MutableRecord.IsCreated Then
         Return True
      End If

      Return False
   End Function

   ''' <summary>
   ''' Handles Loading of field control.
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Cancel properly can be used to cancel the loading of the field control</param>
   ''' <remarks>To be overridden by parent control.  Calls the method for FieldControlLoadingData</remarks>
   Protected Overridable Sub FieldControlLoadingDataEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
         Implements IFieldValueComponentContainer.LoadingDataEventHandler
      Dim f As IFieldValueComponent = CType(sender, IFieldValueComponent)
      FieldControlLoadingData(f, e)
   End Sub

   ''' <summary>
   ''' Handles Loading of field control.
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Cancel properly can be used to cancel the loading of the field control</param>
   ''' <remarks>To be overridden by parent control.</remarks>
   Protected Overridable Sub FieldControlLoadingData(ByVal sender As IFieldValueComponent, ByVal e As System.ComponentModel.CancelEventArgs)
   End Sub

   ''' <summary>
   ''' Handles Loaded data for a field control.
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Event Argument</param>
   ''' <remarks>To be overrridden by parent control</remarks>
   Protected Overridable Sub FieldControlLoadedDataEventHandler(ByVal sender As Object, ByVal e As EventArgs) _
         Implements IFieldValueComponentContainer.LoadedDataEventHandler
      Dim f As IFieldValueComponent = CType(sender, IFieldValueComponent)
      FieldControlLoadedData(f, e)
   End Sub

   ''' <summary>
   ''' Handles Loaded data for a field control.
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Event Argument</param>
   ''' <remarks>To be overrridden by parent control</remarks>
   Protected Overridable Sub FieldControlLoadedData(ByVal sender As IFieldValueComponent, ByVal e As EventArgs)
   End Sub

   ''' <summary>
   ''' Handles saving field control
   ''' </summary>
   ''' <param name="sender">Sender of event</param>
   ''' <param name="e">Cancel property can be used to cancel saving of field.</param>
   ''' <remarks>To be overridden by parent control</remarks>
   Protected Overridable Sub FieldControlSavingDataEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
         Implements IFieldValueComponentContainer.SavingDataEventHandler
      Dim f As IFieldValueComponent = CType(sender, IFieldValueComponent)
      FieldControlSavingData(f, e)
   End Sub

   ''' <summary>
   ''' Handles saving field control
   ''' </summary>
   ''' <param name="sender">Sender of event</param>
   ''' <param name="e">Cancel property can be used to cancel saving of field.</param>
   ''' <remarks>To be overridden by parent control</remarks>
   Protected Overridable Sub FieldControlSavingData(ByVal sender As IFieldValueComponent, ByVal e As System.ComponentModel.CancelEventArgs)
   End Sub

   ''' <summary>
   ''' Handles Saving field control
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Event Argument</param>
   ''' <remarks></remarks>
   Protected Overridable Sub FieldControlSavedDataEventHandler(ByVal sender As Object, ByVal e As EventArgs) _
         Implements IFieldValueComponentContainer.SavedDataEventHandler
      Dim f As IFieldValueComponent = CType(sender, IFieldValueComponent)
      FieldControlSavedData(f, e)
   End Sub

   ''' <summary>
   ''' Handles Saving field control
   ''' </summary>
   ''' <param name="sender">Sender of the event.</param>
   ''' <param name="e">Event Argument</param>
   ''' <remarks></remarks>
   Protected Overridable Sub FieldControlSavedData(ByVal sender As IFieldValueComponent, ByVal e As EventArgs)
   End Sub

   ''' <summary>
   ''' Initializes a field control.
   ''' </summary>
   ''' <param name="fvc">An IFieldValueComponent</param>
   ''' <remarks></remarks>
   Protected Overridable Sub InitializeFieldControl(ByVal fvc As IFieldValueComponent) _
         Implements IFieldValueComponentContainer.InitializeFieldControl
      Try
         ' Without a table there is nothing to fill, so under SuppressErrors the field is left as
         ' it is.
         If SuppressErrors AndAlso IsNothing(Me.GetTable()) Then Return

         ' Choice lists are filled before the record-validity check, so they appear even when no
         ' record is bound.
         If TypeOf fvc Is IFieldValueListComponent Then
            Dim lc As IFieldValueListComponent = DirectCast(fvc, IFieldValueListComponent)
            If lc.AutoGenerateItems Then
               Dim items() As ListItem = Me.GetFieldListItems(fvc.Field, fvc)
               ' A Nothing result leaves the existing items in place.
               If Not IsNothing(items) Then
                  lc.Items.Clear()
                  lc.Items.AddRange(items)
               End If
            End If
         End If

         If SuppressErrors AndAlso Not Me.IsRecordDataValid Then Return

         fvc.SetFieldValue(Me.GetFieldValue(fvc.Field, fvc))

      Catch ex As Exception
         ' Under SuppressErrors, a field that fails to initialize is hidden rather than showing a
         ' wrong value.
         If Me.SuppressErrors Then
            If TypeOf fvc Is Control Then DirectCast(fvc, Control).Visible = False
         Else
            Throw New Exception("Can't initialize field value control.", ex)
         End If
      End Try
   End Sub

   ''' <summary>
   ''' Initializes a validator control. 
   ''' </summary>
   ''' <param name="v">IValidatorComponent v</param>
   ''' <remarks>To be used by the inheriting class</remarks>
   Friend Shared Sub InitValidator(ByVal v As IValidatorComponent)
      ' Hands the validator to the nearest record component, so a derived control can configure it
      ' in ValidatorInitialized.
      Dim rc As IRecordComponent = MiscUtils.GetRecordComponent(DirectCast(v, Control), True)
      If Not IsNothing(rc) Then rc.ValidatorInitialized(v)
   End Sub

   ''' <summary>
   ''' A method that is triggered when a Validator gets initialized. 
   ''' </summary>
   ''' <param name="v">IValidatorComponent v</param>
   ''' <remarks>To be overridden by the inheriting class</remarks>
   Protected Overridable Sub ValidatorInitialized(ByVal v As IValidatorComponent) Implements IRecordComponent.ValidatorInitialized
   End Sub

   ''' <summary>
   ''' Updates the data in this control.
   ''' </summary>
   ''' <param name="fvc">A field value component.</param>
   ''' <remarks>To be overridden by parent control</remarks>
   Protected Overridable Sub UpdateData(ByVal fvc As IFieldValueComponent) _
         Implements IFieldValueComponentContainer.UpdateData
      ' With invalid record data and SuppressErrors on, edits are dropped field by field.
      If SuppressErrors AndAlso Not Me.IsRecordDataValid Then Return
      SetFieldValue(fvc.Field, fvc.GetFieldValue(), DirectCast(fvc, Control))
   End Sub

   ''' <summary>
   ''' Validates this control's data.
   ''' </summary>
   ''' <param name="v">The validator.</param>
   Protected Overridable Function ValidateData(ByVal v As RecordControlCustomValidator) As Boolean Implements IRecordComponent.ValidateData
      Return True
   End Function

   ''' <summary>
   ''' Returns False only when a bound checksum and a current one both exist and differ; any missing
   ''' piece counts as valid. Example: the page renders with checksum A kept in ViewState, and
   ''' another user then saves so the stored record yields B. The postback reloads the record, A
   ''' differs from B, and UpdateData throws the concurrency error.
   ''' </summary>
   Protected Friend Overridable Function ValidateCheckSum() As Boolean
      Dim boundRecordCheckSum As CheckSumValue = DataBoundRecordCheckSum
      If IsNothing(boundRecordCheckSum) Then
         ' The record was not initially loaded, so don't check checksum 
         Return True
      End If

      Dim recct As IRecord = Me.MutableRecord
      If IsNothing(recct) Then
         ' No record to compare against
         Return True
      End If

      If Not TypeOf recct Is IRecordWithCheckSum Then
         Return True
      End If

      Dim rwcs As IRecordWithCheckSum = DirectCast(recct, IRecordWithCheckSum)
      Dim mutableRecordCheckSum As CheckSumValue = rwcs.GetCheckSumValue()
      If IsNothing(mutableRecordCheckSum) Then
         Return True
      End If

      ' This record was modified by another thread since we bound the data!
      If Not boundRecordCheckSum.Equals(mutableRecordCheckSum) Then Return False

      Return True
   End Function

   ''' <summary>
   ''' Gets a field's value as expressed by the underlying table.
   ''' </summary>
   ''' <param name="field">The field's alias.</param>
   ''' <param name="requester">Who requested this field's value.</param>
   Public Overridable Function GetFieldValue(ByVal field As String, ByVal requester As Object) As ColumnValue
      Dim f As BaseColumn
      ' This reads the read-only record. With no bound record it fails, and InitializeFieldControl
      ' catches the failure.
      Dim rec As IRecord = GetRecord(False)
      f = GetField(field)
      Return rec.GetValue(f)
   End Function

   ''' <summary>
   ''' Gets a field's value as expressed by the underlying table as a String.
   ''' </summary>
   ''' <param name="field">The field's alias.</param>
   ''' <param name="requester">Who requested this field's value.</param>
   <Obsolete("This method will be removed from future versions.", False)> _
   Public Overridable Function GetFieldValueString(ByVal field As String, _
                                                   ByVal requester As Object) As String
      Dim c As BaseColumn
      Dim cv As ColumnValue
      c = GetField(field)
      cv = Me.GetFieldValue(field, requester)
      Return c.FormatValue(cv)
   End Function

   ''' <summary>
   ''' Gets a field's display value as a String.
   ''' </summary>
   ''' <param name="field">The field's alias.</param>
   ''' <param name="requester">Who requested this field's value.</param>
   <Obsolete("This method will be removed from future versions.", False)> _
   Public Overridable Function GetFieldValueDisplayString(ByVal field As String, _
                                                          ByVal requester As Object) As String
      Dim c As BaseColumn
      Dim cv As ColumnValue
      c = GetField(field)
      cv = Me.GetFieldValue(field, requester)
      Return c.ToDisplayString(cv)
   End Function

   ''' <summary>
   ''' Export data in binary fields or text fields (Clobs) in binary fields 
   ''' </summary>
   ''' <param name="field">Name of the field or column</param>
   ''' <remarks>Used when binding hyperlinks to binary fields or text fields (Clobs) for File Download</remarks>
   Public Overridable Sub ExportFieldValue(ByVal field As String)
      ExportFieldValue(field, 0)
   End Sub

   ''' <summary>
   ''' Export data in binary fields or text fields (Clobs) in binary fields 
   ''' </summary>
   ''' <param name="field">Name of the field or column</param>
   ''' <param name="offset">Offset to start reading the data in binary fields.  This is used when the data in the field is broken down into chunks</param>
   ''' <remarks>Used when binding hyperlinks to binary fields or text fields (Clobs) for File Download</remarks>
   Public Overridable Sub ExportFieldValue(ByVal field As String, ByVal offset As Integer)
      ' No file name is given here, so the overload below derives one.
      Dim record As IRecord = Me.GetRecord(False)
      Dim fieldAccess As BaseColumn = Me.GetField(field)
      Dim filename As String = Nothing

      Me.ExportFieldValue(record, fieldAccess, filename, offset)
   End Sub

   ''' <summary>
   ''' Sends a field's data to the browser as a file.
   ''' </summary>
   ''' <param name="r">The record containing the field.</param>
   ''' <param name="f">The field to export.</param>
   ''' <param name="fileName">The file name of the file to be sent back to the browser or nothing.</param>
   ''' <param name="offset"></param>
   Public Overridable Sub ExportFieldValue(ByVal r As IRecord, ByVal f As BaseColumn, ByVal fileName As String, ByVal offset As Integer)
      Dim isBinary As Boolean = f.IsColumnValueTypeBinary()
      ' The value is read through GetFieldValue, that is, from this control's bound record.
      Dim cv As ColumnValue = Me.GetFieldValue(f.UniqueName, Me)
      Dim buff As Byte()

      If isBinary Then
         buff = f.ConvertToBinary(cv)
      End If

      Dim fileExtension As String
      ' The name is derived in steps. The extension is sniffed from the bytes, then taken from the
      ' column's default, then set to ".bin" or ".txt". A dot is added if missing and the column
      ' name goes in front, so column "Photo" with ".jpg" gives "Photo.jpg".
      If Len(Trim(fileName)) < 1 Then
         If isBinary AndAlso Not IsNothing(buff) Then
            fileExtension = FileUtils.GetFileExtension(buff)
         End If
         If IsNothing(fileExtension) Then
            If TypeOf f Is BinaryColumn Then
               fileExtension = DirectCast(f, BinaryColumn).GetDefaultFileExtension()
            ElseIf TypeOf f Is ClobColumn Then
               fileExtension = DirectCast(f, ClobColumn).GetDefaultFileExtension()
            End If
         End If
         If IsNothing(fileExtension) Then
            fileExtension = MiscUtils.IIff(isBinary, ".bin", ".txt")
         End If
         If Len(fileExtension) > 0 AndAlso Not fileExtension.StartsWith(".") Then fileExtension = "." & fileExtension
         fileName = f.Name
         If Len(fileExtension) > 0 Then fileName = fileName & fileExtension
      End If

      If isBinary Then
         Dim isDownload As Boolean
         ' The comparison is case-sensitive, so ".JPG" is treated as a download. A caller-supplied
         ' file name leaves fileExtension as Nothing, which also falls through to a download. The
         ' listed types are sent with isDownload False.
         Select Case fileExtension
            Case ".jpg"
               isDownload = False
            Case ".gif"
               isDownload = False
            Case ".bmp"
               isDownload = False
            Case ".doc"
               isDownload = False
            Case ".xls"
               isDownload = False
            Case ".pdf"
               isDownload = False
            Case Else
               isDownload = True
         End Select

         NetUtils.WriteResponseBinaryAttachment( _
               Page.Response, fileName, buff, offset, isDownload)
      Else
         ' Text columns are sent as their formatted string.
         Dim s As String = f.FormatValue(cv)
         NetUtils.WriteResponseAttachment(Page.Response, fileName, s)
      End If
   End Sub

   ''' <summary>
   ''' Get the list of items for a field
   ''' </summary>
   ''' <param name="field"></param>
   ''' <remarks></remarks>
   Protected Overridable Function GetFieldListItems( _
         ByVal field As String, ByVal requester As Object) As ListItem()
      Dim tbl As TableAccess = GetTable()
      Dim f As BaseColumn = GetField(field)
      ' Generated items are capped at 10000 unless the list component sets MaxGeneratedItems.
      Dim limit As Integer = 10000
      If TypeOf requester Is IFieldValueListComponent Then
         limit = DirectCast(requester, IFieldValueListComponent).MaxGeneratedItems
      End If
      Dim linkFormat As String = Nothing
      If TypeOf requester Is IFieldValueComponent Then
         Dim fvc As IFieldValueComponent = DirectCast(requester, IFieldValueComponent)
         If Len(fvc.DataFormat) > 0 Then
            linkFormat = fvc.DataFormat
         End If
      End If
      ' A column with a fixed value list uses that list, cut to the limit. For example, 12 values
      ' with a limit of 10 keep the first 10, giving 11 items with the empty entry.
      If Not IsNothing(f.GetConstraintValues()) Then
         Dim alc As ArrayList = f.GetConstraintValues()
         If alc.Count > limit Then alc.RemoveRange(limit, alc.Count - limit)
         ' The first item is always a "no selection" entry with an empty value; radio button lists
         ' get their own text for it.
         Dim rvalusts As New ArrayList(alc.Count + 1)
         If TypeOf requester Is FieldValueRadioButtonList Then
            rvalusts.Add(New ListItem(RU.GetStdMsg( _
               RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
         Else
            rvalusts.Add(New ListItem(RU.GetStdMsg( _
               RU.StdMsg.ListItemNoSelectionText), ""))
         End If
         For Each cv As ColumnValue In alc
            rvalusts.Add(New ListItem(f.ToDisplayString(cv, linkFormat), f.FormatValue(cv)))
         Next
         Return DirectCast(rvalusts.ToArray(GetType(ListItem)), ListItem())
      ElseIf f.IsNonCompositeForeignKeyElement Then
         ' For a single-column foreign key, the expandable key is preferred. Parent records are
         ' sorted by their display columns and read up to the limit.
         Dim fktouse As ForeignKey = f.TableDefinition.GetExpandableNonCompositeForeignKey(f)
         If IsNothing(fktouse) Then fktouse = f.TableDefinition.GetNonCompositeForeignKey(f)
         Dim t2 As ITableWithPrimaryKey = _
               DirectCast(fktouse.PrimaryKeyTableDefinition().CreateTableAccess(),  _
                  ITableWithPrimaryKey)
         Dim sort As SqlBuilderSortOrder = New SqlBuilderSortOrder(True, True)
         Dim orderCols As BaseColumn() = fktouse.GetPrimaryKeyDisplayColumns()
         If Not IsNothing(orderCols) AndAlso orderCols.Length > 0 Then
            Dim col As BaseColumn
            For Each col In orderCols
               sort.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
            Next
         End If
         Dim recs As ArrayList = _
               DirectCast(t2, ITable).GetRecordList(Nothing, sort, TableAccess.MIN_PAGE_NUMBER, limit)
         Return CreateForeignKeyValueListItems( _
               DirectCast(recs.ToArray(GetType(BaseRecord)), BaseRecord()), fktouse, requester)
      ElseIf f.IsCompositeForeignKeyElement Then
         ' A column in several composite keys uses the key with the fewest columns; on a tie the
         ' first one found is kept.
         Dim fktouse As ForeignKey = Nothing
         Dim fks As ForeignKey() = f.TableDefinition.GetForeignKeys(f)
         Dim t2 As ITable
         Dim fi As Integer
         For fi = 0 To fks.Length - 1
            Dim fk As ForeignKey = fks(fi)
            If IsNothing(fktouse) Then
               fktouse = fk
            ElseIf Not IsNothing(fk) Then
               If fktouse.Columns.Count > fk.Columns.Count Then
                  fktouse = fk
               End If
            End If
         Next
         Dim col2 As BaseColumn = fktouse.GetParentColumn(f)
         t2 = col2.TableDefinition().CreateTableAccess()
         Dim cs As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, True)
         cs.AddColumn(col2)
         Dim cvals() As String = t2.GetColumnValues(cs, Nothing, Nothing, TableAccess.MIN_PAGE_NUMBER, limit)
         Dim alcol As ArrayList = New ArrayList(cvals.Length)
         For Each s As String In cvals
            Dim cv As ColumnValue
            ' Values that fail to parse or convert are dropped silently.
            Try
               cv = f.ConvertToNativeFormat(col2.ParseValue(s))
               If Not IsNothing(cv) Then
                  alcol.Add(cv)
               End If
            Catch ex As Exception
            End Try
         Next
         Dim lis() As ListItem = Me.CreateFieldValueListItems( _
               DirectCast(alcol.ToArray(GetType(ColumnValue)), ColumnValue()), f, requester)
         Return lis
      Else
         ' A plain column lists its own values, sorted ascending, up to the limit.
         Dim cs As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, True)
         cs.AddColumn(f, SqlBuilderColumnOperation.OperationType.None)
         Dim F1 As ColumnValueFilter = New ColumnValueFilter(f, Nothing, BaseFilter.ComparisonOperator.Not_Equals, False)
         Dim sortOrder As SqlBuilderSortOrder = New SqlBuilderSortOrder(True, False)
         sortOrder.AddColumn(f, SqlBuilderSortDirection.OrderDir.Asc)
         Dim totalCount As Integer = 0
         Dim vals() As String = tbl.GetColumnValues(cs, F1, sortOrder, 0, limit, totalCount)
         Dim alcol As ArrayList = New ArrayList(vals.Length)
         If TypeOf requester Is FieldValueRadioButtonList Then
            alcol.Add(New ListItem(RU.GetStdMsg( _
               RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
         Else
            alcol.Add(New ListItem(RU.GetStdMsg( _
                  RU.StdMsg.ListItemNoSelectionText), ""))
         End If
         Dim s As String
         For Each s In vals
            Dim cv As ColumnValue = f.ParseValue(s)
            alcol.Add(New ListItem(f.ToDisplayString(cv, linkFormat), f.FormatValue(cv)))
         Next
         Return DirectCast(alcol.ToArray(GetType(ListItem)), ListItem())
      End If
   End Function

   <Obsolete("This method will be removed from future versions. Use the overloaded version that supports the requester param.", False)> _
Protected Overridable Function CreateForeignKeyValueListItems( _
            ByVal records() As BaseRecord, ByVal fk As ForeignKey) As ListItem()
      Return CreateForeignKeyValueListItems(records, fk, Nothing)
   End Function
   ''' <summary>
   ''' Each item shows the key's display text and takes the parent's key value as its value.
   ''' </summary>
   Protected Overridable Function CreateForeignKeyValueListItems( _
         ByVal records() As BaseRecord, ByVal fk As ForeignKey, ByVal requester As Object) As ListItem()
      If IsNothing(fk) Then Throw New ArgumentNullException("fk")
      If fk.IsCompositeKey Then
         Throw New ArgumentException("fk.IsCompositeKey must be False.", "fk")
      End If
      Dim rvlua As ArrayList = New ArrayList(records.Length + 1)
      If TypeOf requester Is FieldValueRadioButtonList Then
         rvlua.Add(New ListItem(RU.GetStdMsg( _
            RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
      Else
         rvlua.Add(New ListItem(RU.GetStdMsg( _
            RU.StdMsg.ListItemNoSelectionText), ""))
      End If
      If records.Length > 0 Then
         ' Only the first record's table is checked against the key's primary-key table.
         If Not TableDefinition.Equals(fk.PrimaryKeyTableDefinition, _
               records(0).TableAccess.TableDefinition) Then
            Throw New ArgumentException( _
               "Records do not belong to the correct table.")
         End If

         Dim r As IRecordWithPrimaryKey
         Dim val As KeyValue
         Dim text As String, value As String
         For Each r In records
            val = KeyValue.CreateParentKeyValueFromChildKey(fk, r)
            If fk.IsCompositeKey Then
               value = val.ToString()
            Else
               value = val.ColumnValue(0)
            End If
            text = fk.ToDisplayString(r)
            rvlua.Add(New ListItem(text, value))
         Next
      End If
      Return DirectCast(rvlua.ToArray(GetType(ListItem)), ListItem())
   End Function

   Protected Overridable Function CreateFieldValueListItems( _
         ByVal values() As ColumnValue, _
         ByVal f As BaseColumn, ByVal requester As Object) As ListItem()

      If IsNothing(f) Then Throw New ArgumentNullException("f")
      If IsNothing(values) Then Throw New ArgumentNullException("values")
      Dim rvlua As ArrayList = New ArrayList(values.Length + 1)
      If TypeOf requester Is FieldValueRadioButtonList Then
         rvlua.Add(New ListItem(RU.GetStdMsg( _
            RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
      Else
         rvlua.Add(New ListItem(RU.GetStdMsg( _
            RU.StdMsg.ListItemNoSelectionText), ""))
      End If
      Dim cv As ColumnValue
      Dim linkFormat As String = Nothing
      If TypeOf requester Is IFieldValueComponent Then
         Dim fvc As IFieldValueComponent = DirectCast(requester, IFieldValueComponent)
         If Len(fvc.DataFormat) > 0 Then
            linkFormat = fvc.DataFormat
         End If
      End If
      Dim text As String, value As String
      For Each cv In values
         value = f.FormatValue(cv)
         text = f.ToDisplayString(cv, linkFormat)
         rvlua.Add(New ListItem(text, value))
      Next
      Return DirectCast(rvlua.ToArray(GetType(ListItem)), ListItem())
   End Function

   ''' <summary>
   ''' Sets the value of field as a string.
   ''' </summary>
   ''' <param name="field">The field name.</param>
   ''' <param name="fieldValue">The value as a string.</param>
   ''' <param name="initiator">Initiator of the set.</param>
   ''' <remarks>Derivations can override this method to specify how field 
   '''values get set.</remarks>
   <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)> _
   Public Overridable Function SetFieldValueString(ByVal field As String, ByVal fieldValue As String, ByVal initiator As Control) As String
      Dim f As BaseColumn
      Dim rec As IRecord = GetRecord(True)
      f = GetField(field)
      If Not rec.IsReadOnly AndAlso Not f.IsValuesReadOnly Then
         rec.SetString(fieldValue, f)
      Else
         If Not SuppressErrors Then
            If rec.IsReadOnly Then
               Throw New Exception("Record is ReadOnly and cannot be updated.")
            ElseIf f.IsValuesReadOnly Then
               Throw New Exception("Field " & f.Name & " is a ReadOnly column and cannot be updated.")
            Else
               Throw New Exception("Field " & f.Name & " cannot be updated.")
            End If
         End If
      End If
   End Function

   ''' <summary>
   ''' Sets the value of field.
   ''' </summary>
   ''' <param name="field">The field name.</param>
   ''' <param name="fieldValue">The value.</param>
   ''' <param name="initiator">Initiator of the set.</param>
   ''' <remarks>Derivations can override this method to specify how field 
   '''values get set.</remarks>
   Public Overridable Sub SetFieldValue(ByVal field As String, ByVal fieldValue As ColumnValue, ByVal initiator As Control)
      Dim f As BaseColumn
      Dim rec As IRecord = GetRecord(True)
      f = GetField(field)
      ' Writes to a read-only record or column are silently skipped under SuppressErrors and throw
      ' otherwise.
      If Not rec.IsReadOnly AndAlso Not f.IsValuesReadOnly Then
         rec.SetValue(fieldValue, f)
      Else
         If Not SuppressErrors Then
            If rec.IsReadOnly Then
               Throw New Exception("Record is ReadOnly and cannot be updated.")
            ElseIf f.IsValuesReadOnly Then
               Throw New Exception("Field " & f.Name & " is a ReadOnly column and cannot be updated.")
            Else
               Throw New Exception("Field " & f.Name & " cannot be updated.")
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Changes the workflow state of the record.
   ''' </summary>
   ''' <param name="state">Specifies the state to change to.</param>
   Public Overridable Sub SetRecordWorkflowState(ByVal state As BaseWorkflow.WorkflowState)
      ' WorkflowState enum has three: STATE_NEXT, STATE_PREVIOUS, STATE_EXCEPTION 
      Dim r As IRecord = GetRecord(True)
      If IsNothing(r) OrElse Not r.TableAccess.TableDefinition.IsHasWorkflow OrElse _
            r.IsReadOnly Then
         If Not SuppressErrors Then
            Throw New InvalidOperationException( _
                  "Cannot change workflow state.")
         End If
      End If
   End Sub

#Region "IRecordComponentContainer Implementation"
   ''' <returns>A Record if successful, otherwise Nothing.</returns>
   ''' <summary>
   ''' Get a Record from this control or one of it's containers.
   ''' </summary>
   ''' <param name="bReadWrite">Indicates whether to get the Record for read or write access.</param>
   ''' <param name="requester">Indicates with which component this method was invoked.</param>
   Public Overridable Function GetRecord( _
            ByVal bReadWrite As Boolean, _
            ByVal requester As IRecordComponent) _
         As IRecord Implements IRecordComponentContainer.GetRecord
      Dim bRequesterIsChildNonStandalone As Boolean = False

      ' A child RecordControl with ParentIdFieldOfContainer is asking this container for its
      ' record. This table holds a foreign key pointing at the child's table, so the child's
      ' record is the one this record references.
      If Not IsNothing(requester) AndAlso TypeOf requester Is RecordControl Then
         Dim requestingRC As RecordControl = DirectCast(requester, RecordControl)
         If Len(requestingRC.ParentIdFieldOfContainer) > 0 Then
            Dim fkc As ForeignKey = Me.GetTable().TableDefinition.GetForeignKeyByKeyName( _
                  requestingRC.ParentIdFieldOfContainer)
            If Not IsNothing(fkc) AndAlso _
                  TableDefinition.Equals(fkc.PrimaryKeyTableDefinition, requestingRC.GetTable().TableDefinition) Then
               Dim r As IRecord = GetRecord(bReadWrite)
               Dim kv As KeyValue = r.GetValue(fkc)
               Dim otd As TableDefinition = fkc.PrimaryKeyTableDefinition()
               Dim ota As TableAccess = otd.CreateTableAccess()
               ' A null foreign key value yields a new unsaved record of the child's table. The
               ' child's UpdateData later saves it first and writes its key back into this record.
               If IsNothing(kv) Then
                  Return ota.CreateRecord(Nothing)
               Else
                  Dim thisRecord As IRecord = _
                        DirectCast(ota, ITableWithPrimaryKey).GetRecord(kv, bReadWrite)
                  Return thisRecord
               End If
            Else
               ' A key that does not point at the child's table means the request is not for this
               ' record. The same-table shortcut below is then skipped and the request goes up to
               ' the container.
               bRequesterIsChildNonStandalone = True
            End If
         End If
      End If

      ' A requester on the same table shares this control's record rather than reading its own.
      If Not bRequesterIsChildNonStandalone AndAlso TypeOf requester Is ITableSource Then
         Dim ts As ITableSource = DirectCast(requester, ITableSource)
         If TableAccess.Equals(Me.GetTable(), ts.GetTable()) Then
            Return GetRecord(bReadWrite)
         End If
      End If
      ' Any other request is forwarded up the container chain, giving Nothing at the top.
      Dim rcc As IRecordComponentContainer = GetContainer()
      If Not IsNothing(rcc) Then
         Return rcc.GetRecord(bReadWrite, requester)
      End If
      Return Nothing
   End Function

   ''' <returns>A TableAccess if successful, otherwise Nothing.</returns>
   ''' <summary>
   ''' Gets the table from this control or it's container.
   ''' </summary>
   ''' <param name="requester">Indicates with which component this method was invoked.</param>
   Public Overridable Function GetTable( _
         ByVal requester As IRecordComponent) As TableAccess _
         Implements IRecordComponentContainer.GetTable
      Return GetTable()
   End Function

#End Region

#Region "ITableSource Implementation"

#Region "private and protected methods supporting ITableSource"
   ''' <summary>
   ''' Read-only and writable records are cached separately, so a read and a write in the same
   ''' request can return different objects. InitializeDataSources clears both.
   ''' </summary>
   Public Overridable Function GetRecord(ByVal bReadWrite As Boolean) As IRecord _
         Implements IRecordSource.GetRecord
      If bReadWrite AndAlso Not IsNothing(MutableRecord) Then Return MutableRecord
      If Not bReadWrite AndAlso Not IsNothing(ReadOnlyRecord) Then Return ReadOnlyRecord

      If IsNothing(RecordSource) Then
         RecordSource = GetRecordSource()
      End If

      Dim rs As IRecordComponentContainer = Me.RecordSource
      Dim strRecId As String

      ' When this control is its own record source, the record is chosen in this order: VirtualId
      ' (a new record), RecordId, the UrlParam value, then the parent record's key for
      ' ParentIdField.
      If Not IsNothing(rs) Then
         If rs Is Me Then
            If Len(VirtualId) > 0 Then
               If bReadWrite Then
                  MutableRecord = CreateRecord(Me.VirtualId)
                  Return MutableRecord
               Else
                  ReadOnlyRecord = CreateRecord(Me.VirtualId)
                  Return ReadOnlyRecord
               End If
            Else
               If Not IsNothing(RecordId) AndAlso RecordId <> "" Then
                  strRecId = Me.RecordId
               ElseIf Not IsNothing(UrlParam) AndAlso UrlParam <> "" Then
                  strRecId = NetUtils.GetUrlParam(Me, UrlParam, True)
               ElseIf Len(ParentIdField) > 0 Then
                  Dim keyVal As KeyValue
                  Dim thisRecord As IRecord
                  Dim recSource As IRecordSource = Me.GetParentRecordSource()
                  thisRecord = recSource.GetRecord(bReadWrite)
                  ' The parent record's primary key value is used directly as this record's ID.
                  keyVal = DirectCast(thisRecord, IRecordWithPrimaryKey).GetID()
                  If Not IsNothing(keyVal) Then
                     strRecId = keyVal.ToString()
                  End If
               Else
                  If SuppressErrors Then
                     Return Nothing
                  Else
                     Throw New Exception("Unable to get Record. RecordID or UrlParam must be specified.")
                  End If
               End If

               ' An empty ID, such as a missing URL parameter, returns Nothing under
               ' SuppressErrors and throws otherwise.
               If Not IsNothing(strRecId) AndAlso strRecId <> "" Then
                  If bReadWrite Then
                     MutableRecord = GetRecord(strRecId, bReadWrite)
                     Return MutableRecord
                  Else
                     ReadOnlyRecord = GetRecord(strRecId, bReadWrite)
                     Return ReadOnlyRecord
                  End If
               Else
                  If SuppressErrors Then
                     Return Nothing
                  Else
                     Throw New Exception(RU.GetErrMsg_InvalidRecordId(strRecId))
                  End If
               End If
            End If
         ElseIf TypeOf rs Is IRecordComponentContainer Then
            If (bReadWrite) Then
               MutableRecord = rs.GetRecord(bReadWrite, Me)
               Return MutableRecord
            Else
               ReadOnlyRecord = rs.GetRecord(bReadWrite, Me)
               Return ReadOnlyRecord
            End If
         End If
      End If
      ' Reached when no record source is found. This throws even with SuppressErrors;
      ' OnLoadDataHelper turns it into invalid record data.
      Throw New Exception("RecordSource is nothing")
   End Function

   ''' <summary>
   ''' Lookup failures, including a table without a primary key or a malformed ID, return Nothing
   ''' under SuppressErrors. Otherwise they are rethrown with the ID in the message.
   ''' </summary>
   Private Function GetRecord(ByVal strRecordId As String, ByVal bReadWrite As Boolean) As IRecord
      Try
         Dim t As ITableWithPrimaryKey = _
               DirectCast(Me.GetTable(), ITableWithPrimaryKey)
         Return t.GetRecord(strRecordId, bReadWrite)
      Catch ex As Exception
         If Me.SuppressErrors Then
            Return Nothing
         End If
         Throw New Exception( _
               RU.GetErrMsg_InvalidRecordId(strRecordId))
      End Try
   End Function
   ''' <summary>
   ''' An empty virtual ID creates a record with no virtual ID.
   ''' </summary>
   Private Function CreateRecord(ByVal virtualRecordId As String) As IRecord
      Try
         Dim t As ITable = GetTable()
         If Len(virtualRecordId) > 0 Then
            Return t.CreateRecord(virtualRecordId)
         Else
            Return t.CreateRecord(Nothing)
         End If
      Catch ex As Exception
         If Me.SuppressErrors Then
            Return Nothing
         End If
         Throw New Exception("Unable to create Record '" & _
                  virtualRecordId & "'.", ex)
      End Try
   End Function
#End Region

   Protected Overridable Function GetField(ByVal fvc As IFieldValueComponent) As BaseColumn Implements IFieldValueComponentContainer.GetField
      Return GetField(fvc.Field)
   End Function

   Protected Overridable Function GetField(ByVal fieldname As String) As BaseColumn
      Return Me.GetTable.TableDefinition.ColumnList.GetByAnyName(fieldname)
   End Function

   ''' <returns>A TableAccess if successful, otherwise Nothing.</returns>
   ''' <summary>
   ''' Get the Table used by this control.
   ''' ITableSource Implementation.
   ''' </summary>
   Public Overridable Function GetTable() As TableAccess _
         Implements ITableSource.GetTable
      ' The table is cached until InitializeDataSources clears it.
      If Not IsNothing(_Table) Then Return _Table
      Try
         Dim ts As ITableSource
         If IsNothing(TableSource) Then TableSource = GetTableSource()
         ts = TableSource

         If Not IsNothing(ts) Then
            ' A control with TableName creates its table from that type name; otherwise it shares
            ' the table of the source found up the hierarchy.
            If ts Is Me Then
               ' Create this table instance using the reflected information.
               _Table = TableAccess.CreateInstance(Me.TableName)
            Else
               _Table = ts.GetTable()
            End If
            Return _Table

         Else
            Throw New Exception("TableSource is nothing")
         End If
      Catch ex As Exception
         ' Any failure returns Nothing under SuppressErrors, so callers may receive Nothing here.
         If Me.SuppressErrors Then
            Return Nothing
         End If
         Throw New Exception("Unable to get Table.", ex)
      End Try
   End Function

   ''' <returns>An ITableSource if successful, otherwise Nothing.</returns>
   ''' <summary>
   ''' Get the ITableSource to determine where this control will get its Table.
   ''' </summary>
   Private Function GetTableSource() As ITableSource
      ' Any TableName that is not Nothing makes this control its own table source.
      If Not IsNothing(TableName) Then
         Return Me
      End If

      Return MiscUtils.GetTableSource(Me.BindingHierarchyParent, True)
   End Function

   Private Function GetRecordSource() As IRecordComponentContainer
      ' A stand-alone control is always its own record source.
      If StandAlone Then Return Me
      ' A new record identified by VirtualId under a named parent control is also created by this
      ' control itself.
      If Not IsNothing(ParentControlName) AndAlso ParentControlName.Trim <> "" AndAlso _
            Not IsNothing(VirtualId) AndAlso VirtualId.Trim <> "" Then
         Dim requester As IRecordSource = Me
         If TypeOf requester Is TableControl Then Return DirectCast(requester, TableControl)
         If TypeOf requester Is RecordControl Then Return DirectCast(requester, RecordControl)
      End If

      Dim rcc As IRecordComponentContainer = _
            GetContainer()
      ' Walks up the containers until one matches. With ParentIdFieldOfContainer, the match is a
      ' container whose table has that key pointing to this table. With ParentControlName, the
      ' first container matches. Otherwise, a container on the same table matches.
      Do Until IsNothing(rcc)
         If Len(ParentIdFieldOfContainer) > 0 Then
            Dim t As TableAccess = rcc.GetTable(Me)
            Dim fk As ForeignKey = t.TableDefinition.GetForeignKeyByKeyName(ParentIdFieldOfContainer)
            If Not IsNothing(fk) AndAlso TableDefinition.Equals(fk.PrimaryKeyTableDefinition, GetTable().TableDefinition) Then
               Return rcc
            End If
         ElseIf Len(ParentControlName) > 0 Then
            Return rcc
         ElseIf TableAccess.Equals(GetTable(), rcc.GetTable(Me)) Then
            Return rcc
         End If
         ' Data-bound containers are climbed through their BindingHierarchyParent, other controls
         ' through Parent.
         If TypeOf rcc Is IDataBoundComponent Then
            rcc = MiscUtils.GetRecordComponentContainer( _
               DirectCast(rcc, IDataBoundComponent).BindingHierarchyParent, True)
         ElseIf TypeOf rcc Is Control Then
            rcc = MiscUtils.GetRecordComponentContainer( _
               DirectCast(rcc, Control).Parent, True)
         Else
            rcc = Nothing
         End If
      Loop
      ' Returning Nothing here makes GetRecord throw.
      Return Nothing
   End Function

   Private Function GetParentRecordSource() As IRecordSource
      Dim parent As Control = Me.BindingHierarchyParent
      ' With ParentIdField, the search looks for a source on the key's primary-key table. Without
      ' it, the nearest record source is taken.
      If Len(ParentIdField) > 0 Then
         Dim fk As ForeignKey
         Dim t As TableAccess, t2 As TableAccess
         t = GetTable()
         fk = t.TableDefinition.GetForeignKeyByKeyName(ParentIdField)
         t2 = fk.PrimaryKeyTableDefinition.CreateTableAccess
         GetParentRecordSource = MiscUtils.GetRecordSource(parent, True, t2)
      Else
         GetParentRecordSource = MiscUtils.GetRecordSource( _
               parent, True, CType(Nothing, TableAccess))
      End If
   End Function

   Public Overridable Function GetContainer() As IRecordComponentContainer Implements IRecordComponent.GetContainer
      ' The container is cached until InitializeDataSources clears it.
      If IsNothing(RecordComponentContainer) Then RecordComponentContainer = MiscUtils.GetRecordComponentContainer(Me.BindingHierarchyParent, True)
      Return RecordComponentContainer
   End Function

#End Region

   ''' <summary>
   ''' The BindingHierarchyParent is the control somewhere in DataBindingHierarchy that this
   ''' control should use as its parent when getting its Table and Record.
   ''' </summary>
   Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
      Get
         Dim p1 As Control
         ' The named control is searched among this control's siblings first, then at page level.
         ' A name that is not found falls back to the direct parent.
         If Len(Me.ParentControlName) > 0 Then
            p1 = Me.Parent.FindControl(Me.ParentControlName)
            If IsNothing(p1) Then
               p1 = Me.Page.FindControl(Me.ParentControlName)
            End If
            If Not IsNothing(p1) Then
               Return p1
            End If
         End If
         Return Me.Parent
      End Get
   End Property

   ''' <summary>
   ''' Overridden protected method to bind the child controls within the RecordControl
   ''' </summary>
   ''' <param name="e"></param>
   ''' <remarks></remarks>
   Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
      MyBase.OnDataBinding(e)
      ' Base binding runs first and the record is then loaded, so a DataBind on the page reloads
      ' this control's data.
      LoadData()
   End Sub

#Region "State Management Handling - View State Operations."

   ' *** When modifying the ViewState, also modify LoadViewState and SaveViewState. ***

   Private Function GetTableFromViewState(ByVal tableVarName As String) As ITable
      Dim tName As String = CType(ViewState(tableVarName & ".Name"), String)
      If Not IsNothing(tName) Then
         Return TableAccess.DeserializeFromXml(tName)
      Else
         Return Nothing
      End If
   End Function

   Private Sub SaveTableToViewState(ByVal t As ITable, ByVal tableVarName As String)
      If Not IsNothing(t) Then
         Me.ViewState(tableVarName & ".Name") = _
               TableAccess.SerializeToXml(DirectCast(t, TableAccess))
      Else
         Me.ViewState.Remove(tableVarName & ".Name")
      End If
   End Sub

   Protected Overrides Sub LoadViewState(ByVal savedState As Object)
      MyBase.LoadViewState(savedState)
      Try
         ' Converting a missing ViewState entry gives False or Nothing. Every entry read here must
         ' therefore be written by SaveViewState under the same key.
         _EnableLoadData = CType(ViewState("EnableLoadData"), Boolean)
         _EnableSaveData = CType(ViewState("EnableSaveData"), Boolean)
         _RecordId = CType(ViewState("RecordId"), String)
         _VirtualId = CType(ViewState("VirtualId"), String)
         _RecordIndex = CType(ViewState("RecordIndex"), String)
         _TableName = CType(ViewState("TableName"), String)
         _IsRecordDataValid = CType(ViewState("IsRecordDataValid"), Boolean)
         _UrlParam = CType(ViewState("UrlParam"), String)
         _StandAlone = CType(ViewState("StandAlone"), Boolean)

         _ParentIdField = CType(ViewState("ParentIdField"), String)

         _ParentControlName = CType(ViewState("ParentControlName"), String)
         _ParentIdFieldOfContainer = CType(ViewState("ParentIdFieldOfContainer"), String)

         ' Cached sources and records are cleared so they are resolved again with the settings
         ' just restored.
         If Me.IsRecordDataValid Then
            Me.InitializeDataSources()
         End If

         ' The bound table, key and checksum restored here are the ones captured at render time,
         ' and ValidateCheckSum compares against them.
         _DataBoundRecordTable = GetTableFromViewState("_DataBoundRecordTable")
         If IsNothing(Me.ViewState("_DataBoundRecordId")) Then
            _DataBoundRecordId = Nothing
         Else
            _DataBoundRecordId = KeyValue.XmlToKey( _
                  CType(Me.ViewState("_DataBoundRecordId"), String))
         End If

         If IsNothing(Me.ViewState("_DataBoundRecordCheckSum")) Then
            _DataBoundRecordCheckSum = Nothing
         Else
            _DataBoundRecordCheckSum = CheckSumValue.ParseXMLString( _
                  CType(Me.ViewState("_DataBoundRecordCheckSum"), String))
         End If
      Catch ex As Exception
         ' A restore failure is reported to the user as an alert rather than thrown.
         BasePage.RegisterLoadViewStateExceptionAlert(Me, ex)
      End Try
   End Sub

   ''' <summary>
   ''' Each key written here must match one read in LoadViewState.
   ''' </summary>
   Protected Overrides Function SaveViewState() As Object

      ' *** When modifying the ViewState, also modify LoadViewState and SaveViewState. ***

      ViewState("EnableLoadData") = Me._EnableLoadData
      ViewState("EnableSaveData") = Me._EnableSaveData
      ViewState("RecordId") = Me._RecordId
      ViewState("VirtualId") = Me._VirtualId
      ViewState("RecordIndex") = Me._RecordIndex
      ViewState("TableName") = Me._TableName
      ViewState("IsRecordDataValid") = Me._IsRecordDataValid
      ViewState("UrlParam") = Me._UrlParam
      ViewState("StandAlone") = Me._StandAlone

      ViewState("ParentIdField") = Me._ParentIdField

      ViewState("ParentControlName") = Me._ParentControlName
      ViewState("ParentIdFieldOfContainer") = Me._ParentIdFieldOfContainer

      ' Nothing values are removed rather than stored, and LoadViewState reads a missing entry
      ' back as Nothing.
      SaveTableToViewState(_DataBoundRecordTable, "_DataBoundRecordTable")
      If IsNothing(_DataBoundRecordId) Then
         Me.ViewState.Remove("_DataBoundRecordId")
      Else
         Me.ViewState("_DataBoundRecordId") = _DataBoundRecordId.ToXmlString()
      End If

      If IsNothing(_DataBoundRecordCheckSum) Then
         Me.ViewState.Remove("_DataBoundRecordCheckSum")
      Else
         Me.ViewState("_DataBoundRecordCheckSum") = _DataBoundRecordCheckSum.ToXmlString()
      End If

      Return MyBase.SaveViewState
   End Function

#End Region

   Friend Overloads Shared Sub RegisterUpdateDataExceptionAlert( _
         ByVal c As Control, ByVal e As Exception)
      Dim s As String
      ' A message ending in "." is shown alone; any other message shows the full exception text,
      ' stack trace included.
      If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".") Then
         s = e.Message
      Else
         s = e.ToString()
      End If
      Dim t As String
      If TypeOf c Is ITableSource Then
         t = DirectCast(c, ITableSource).GetTable.TableDefinition.Name
      Else
         t = "data"
      End If

      ' The alert key is built from UniqueID so each control has its own key. The text reads
      ' "Cannot update", then the table name, a colon, a line break and the message.
      MiscUtils.RegisterJScriptAlert( _
            c, c.UniqueID & "UnableToUpdateAlert", _
            String.Format("Cannot update {1}:{0}{2}", _
            vbCrLf, t, s))
   End Sub

   Public Function IsDataExists() As Boolean Implements IFieldValueComponentContainer.IsDataExists
      ' True only when a record is bound and already created, so a new unsaved record counts as no
      ' data.
      Dim thisRecord As IRecord = Me.GetRecord(False)
      If thisRecord Is Nothing Then Return False
      Return thisRecord.IsCreated
   End Function

End Class
End Namespace
