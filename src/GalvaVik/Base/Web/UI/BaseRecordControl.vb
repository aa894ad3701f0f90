Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Web.UI.WebControls


Namespace GalvaVik.Base.Web.UI


Public Class BaseRecordControl

   Inherits BaseUserControl

   Implements IRecordComponent, IRecordComponentContainer, ITableSource

   Private _IsRecordDataValid As Boolean = False
   Private _SuppressErrors As Boolean = True
   Private _StandAlone As Boolean = False

   Public Overridable Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs)
      Select Case args.EventType
         Case GalvaVikEventArgs.EventTypes.UpdateData
            ' The inner Try rolls back and rethrows, so the commit below runs only when UpdateData
            ' succeeds. A failing rollback is swallowed so the original error is the one reported.
            Try
               Try
                  UpdateData(args)
               Catch e As Exception
                  Try
                     CType(Page, BasePage).SystemUtils.RollBackTransaction()
                  Catch
                  End Try
                  Throw e
               End Try
               SystemUtils.CommitTransaction(True)
            Catch e As Exception
               ' kludge: unset args.RedirectUrl so we don't go to the new page
               ' when there is an error, but we don't seem to have a mechanism
               ' to cancel the redirect in another way.
               args.RedirectUrl = Nothing
               ' Exit Sub also skips ModifyRedirectUrl, so a failed save or commit never rewrites
               ' or follows the redirect.
               RegisterUpdateDataExceptionAlert(Me, e)
               Exit Sub
            End Try
            ' A redirect target means the page is leaving, so a rebind is done only when staying.
            If Len(args.RedirectUrl) < 1 Then
               ' not going to specified target page
               ' just stay on this page and rebind with the refreshed data from the db
               DataBind()
            End If

         Case GalvaVikEventArgs.EventTypes.ResetData
            DataBind()    ' rebind with the refreshed data from the db

         Case GalvaVikEventArgs.EventTypes.ExportData
            Dim fieldName As String = args.EventArgument
            ExportFieldValue(fieldName)

         Case GalvaVikEventArgs.EventTypes.DeleteRecord
            Dim record As IRecord = GetRecord(False)
            ' Only records of tables with a primary key can be deleted here. Otherwise the event
            ' does nothing.
            If Not IsNothing(record) AndAlso record.TableAccess.TableDefinition.IsHasPrimaryKey Then
               CType(record, IRecordWithPrimaryKey).DeleteRecord()
               If Len(args.RedirectUrl) < 1 Then
                  ' not going to specified target page
                  ' just stay on this page and rebind with the refreshed data from the db
                  Try
                     ' A failing page rebind after a delete is ignored, so the delete itself still
                     ' stands.
                     CType(Page, BasePage).ReDataBind()
                  Catch
                  End Try
               End If
            End If

      End Select
      ' Runs for every event type except a failed update, which has already exited above.
      ModifyRedirectUrl(args)
   End Sub

   Public Overridable Sub ModifyRedirectUrl(ByVal args As GalvaVikEventArgs)
      ' Rewriting happens only when the URL has a placeholder and there are expressions to fill
      ' it. Otherwise the URL is left untouched.
      If Not IsNothing(args) AndAlso Not IsNothing(args.RedirectUrl) _
            AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 _
            AndAlso Len(args.RedirectArgument) >= 1 Then
         Dim r As IRecord
         Select Case args.EventType
            Case GalvaVikEventArgs.EventTypes.UpdateData
               ' After an update the read-write record carries the values just saved, such as a
               ' newly assigned key. Other events read the read-only record.
               r = GetRecord(True)
            Case Else
               r = GetRecord(False)
         End Select
         If Not IsNothing(r) Then
            ' Each comma-separated expression fills the placeholder of the same index, so an
            ' expression cannot contain a comma. Example: URL "Edit.aspx?Id={0}&N={1}" with
            ' argument "ID,NoUrlEncode:Name" gives the URL-encoded ID and the raw Name.
            Dim fieldExpressions() As String = Split(args.RedirectArgument, ",")
            Dim fieldValues As New ArrayList(fieldExpressions.Length)
            For Each exp As String In fieldExpressions
               Dim bUrlEncode As Boolean = True
               ' The prefix is matched case-insensitively and stripped before the expression is
               ' evaluated.
               If StringUtils.InvariantLCase(exp).StartsWith(StringUtils.InvariantLCase("NoUrlEncode:")) Then
                  bUrlEncode = False
                  exp = exp.Substring("NoUrlEncode:".Length)
               End If
               Dim fv As Object = r.EvaluateExpression(exp)
               If IsNothing(fv) Then
                  fv = String.Empty
               Else
                  fv = fv.ToString
               End If
               If bUrlEncode Then
                  fv = System.Web.HttpUtility.UrlEncode(CStr(fv))
               End If
               fieldValues.Add(fv)
            Next
            ' String.Format throws FormatException if the URL uses a placeholder index beyond the
            ' number of expressions. Literal braces in the URL must be doubled.
            args.RedirectUrl = String.Format(args.RedirectUrl, fieldValues.ToArray)
         End If
      End If
   End Sub

    Public Property IsRecordDataValid() As Boolean Implements IRecordSource.IsRecordDataValid
        Get
            Return _IsRecordDataValid
        End Get
        Set(ByVal Value As Boolean)
            _IsRecordDataValid = Value
        End Set
    End Property

    Public Property SuppressErrors() As Boolean Implements IBaseRecordControl.SuppressErrors
        Get
            Return _SuppressErrors
        End Get
        Set(ByVal Value As Boolean)
            _SuppressErrors = Value
        End Set
    End Property
    'QCR #402298
    'To guarantee consistent behavior across similar objects in the page lifecycle we decided to make setting the StandAlone property a full fledge property instead of a simple attribute.  This ensures that the ViewState is updated in reponse to a value at design time, some users expect StandAlone to progagate to ViewState but without ever changing its default value of null (which is pointless) we can omit adding this value to ViewState which keeps it in sync with the rest of the items, it also servers the same purpose
    Public Property StandAlone() As Boolean Implements IBaseRecordControl.StandAlone
        Get
            Return _StandAlone
        End Get
        Set(ByVal Value As Boolean)
            ' Any change of record source invalidates the data, so the record is looked up again
            ' on the next bind.
            IsRecordDataValid = False
            _StandAlone = Value
        End Set
    End Property

    '_readOnlyRecord is set the first time record is obtained (if not already set)
    Protected Property ReadOnlyRecord() As IRecord
        Get
            Return _ReadOnlyRecord
        End Get
        Set(ByVal Value As IRecord)
            _ReadOnlyRecord = Value
        End Set
    End Property
    Private _ReadOnlyRecord As IRecord

    '_mutableRecord is set the first time record is obtained with readwrite access
    '(if not already set). This is used strictly to determine a delete or update operation
    '{Also during save time this object is checked to see if the record has been deleted}
    '_mutableRecord is reset to nothing at the end of the DataBind  
    '  (since a new instance is returned if it's datasource changes) 
    Protected Property MutableRecord() As IRecord
        Get
            Return _MutableRecord
        End Get
        Set(ByVal Value As IRecord)
            _MutableRecord = Value
        End Set
    End Property
    Private _MutableRecord As IRecord

    ' Heper methods to retrieve the table, ID and checksum of the record initially bound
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
    Protected Overridable Sub SetDataBoundRecordInfo(ByVal r As IRecord)
        ' All three are cleared first, so a record without a key or checksum, or no record at all,
        ' never keeps values from an earlier bind.
        _DataBoundRecordTable = Nothing
        _DataBoundRecordId = Nothing
        _DataBoundRecordCheckSum = Nothing
        If Not IsNothing(r) Then
            _DataBoundRecordTable = r.TableAccess
            If TypeOf r Is IRecordWithPrimaryKey Then
                Dim rwpk As IRecordWithPrimaryKey = CType(r, IRecordWithPrimaryKey)
                Dim id As KeyValue = rwpk.GetID
                _DataBoundRecordId = id
            ElseIf r.TableAccess.TableDefinition.IsHasDefaultKey Then
                Dim id As KeyValue = r.GetDefaultID
                _DataBoundRecordId = id
            End If
            ' No checksum is stored for records that don't support one, which makes
            ' ValidateCheckSum always pass for them.
            If TypeOf r Is IRecordWithCheckSum Then
                Dim rwcs As IRecordWithCheckSum = CType(r, IRecordWithCheckSum)
                Dim cs As CheckSumValue = rwcs.GetCheckSumValue
                _DataBoundRecordCheckSum = cs
            End If
        End If
    End Sub

    Public Property RecordId() As String Implements IBaseRecordControl.RecordId
        Get
            Return _RecordId
        End Get
        Set(ByVal Value As String)
            IsRecordDataValid = False
            ' Only a non-empty id switches to StandAlone, via the property, which also invalidates
            ' the data. Setting "" leaves StandAlone as it was.
            If Not IsNothing(Value) AndAlso Value <> "" Then
               StandAlone = True
            End If
            _RecordId = Value
        End Set
    End Property
    Private _RecordId As String
    'QCR #402298
    'To guarantee consistent behavior across similar objects in the page lifecycle we decided to make setting the VirtualId property a full fledge property instead of a simple attribute.  This ensures that the ViewState is updated in reponse to a value at design time, some users expect VirtualId to progagate to ViewState but without ever changing its default value of null (which is pointless) we can omit adding this value to ViewState which keeps it in sync with the rest of the items, it also servers the same purpose
    Public Property VirtualId() As String Implements IBaseRecordControl.VirtualId
        Get
            Return _VirtualId
        End Get
        Set(ByVal Value As String)
            IsRecordDataValid = False
            If Len(Value) > 0 Then
                StandAlone = True
            End If
            _VirtualId = Value
        End Set
    End Property
    Private _VirtualId As String

    Public Property RecordIndex() As String Implements IBaseRecordControl.RecordIndex
        Get
            Return _RecordIndex
        End Get
        Set(ByVal Value As String)
            IsRecordDataValid = False
            _RecordIndex = Value
        End Set
    End Property
    Private _RecordIndex As String


    'QCR #402298
    'To guarantee consistent behavior across similar objects in the page lifecycle we decided to make setting the UrlParam property a full fledge property instead of a simple attribute.  This ensures that the ViewState is updated in reponse to a value at design time, some users expect UrlParam to progagate to ViewState but without ever changing its default value of null (which is pointless) we can omit adding this value to ViewState which keeps it in sync with the rest of the items, it also servers the same purpose
    Public Property UrlParam() As String Implements IBaseRecordControl.UrlParam
        Get
            Return _UrlParam
        End Get
        Set(ByVal Value As String)
            IsRecordDataValid = False
            If Len(Value) > 0 Then
                ' UrlParam and the parent-based settings exclude each other: a non-empty UrlParam
                ' clears StandAlone's opposite and ParentIdFieldOfContainer, and the parent
                ' setters below clear UrlParam. Whichever is set last wins.
                _StandAlone = True
                _ParentIdFieldOfContainer = Nothing
            '  REMARK: setting UrlParam can be somewhat dangerous, because it will set a control to be "StandAlone"
            '    resulting potentially in data amnesia during postbacks for CHOICE# 3 (MERGED MASTER RECORD - CHILD 
            '    DETAIL OFFSPRING... which is a CHOICE# 5), since the basis for CHOICE# 5 is always in ViewState
            End If
            _UrlParam = Value
        End Set
    End Property
    Private _UrlParam As String

    'QCR #402298
    'To guarantee consistent behavior across similar objects in the page lifecycle we decided to make setting the ParentIdField property a full fledge property instead of a simple attribute.  This ensures that the ViewState is updated in reponse to a value at design time, some users expect ParentIdField to progagate to ViewState but without ever changing its default value of null (which is pointless) we can omit adding this value to ViewState which keeps it in sync with the rest of the items, it also servers the same purpose
    Public Property ParentIdField() As String Implements IBaseRecordControl.ParentIdField
        Get
            Return _ParentIdField
        End Get
        Set(ByVal Value As String)
            ' A non-empty value turns StandAlone off and clears UrlParam. Unlike the RecordId or
            ' TableName setters, this one leaves IsRecordDataValid unchanged.
            If Len(Value) > 0 Then
                _StandAlone = False
                _UrlParam = Nothing
            End If
            _ParentIdField = Value
        End Set
    End Property
    Private _ParentIdField As String

    Public Property ParentIdFieldOfContainer() As String Implements IBaseRecordControl.ParentIdFieldOfContainer
        Get
            Return _ParentIdFieldOfContainer
        End Get
        Set(ByVal Value As String)
            If Len(Value) > 0 Then
                _StandAlone = False
                _UrlParam = Nothing
            End If
            _ParentIdFieldOfContainer = Value
        End Set
    End Property
    Private _ParentIdFieldOfContainer As String

    Public Property ParentControlName() As String Implements IBaseRecordControl.ParentControlName
        Get
            Return _ParentControlName
        End Get
        Set(ByVal Value As String)
            If Len(Value) > 0 Then
                _StandAlone = False
                _UrlParam = Nothing
            End If
            _ParentControlName = Value
        End Set
    End Property
    Private _ParentControlName As String


    Public Property TableName() As String Implements IBaseRecordControl.TableName
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            IsRecordDataValid = False
            _TableName = Value
        End Set
    End Property
    Private _TableName As String

    Public Overridable Sub LoadData() Implements IRecordComponent.LoadData
        ' Cached table, sources and records are dropped first so each DataBind reads fresh data
        ' from the database.
        InitializeDataSources()
        Dim r As IRecord
        Try
            r = GetRecord(False)
            IsRecordDataValid = Not IsNothing(r)
        Catch
            IsRecordDataValid = False
        End Try
        ' set the HasBoundTableOrRecord info
        If IsRecordDataValid Then
            SetDataBoundRecordInfo(r)
        Else
            SetDataBoundRecordInfo(Nothing)
        End If
    End Sub

    Private Sub InitializeDataSources()
        RecordComponentContainer = Nothing
        RecordSource = Nothing
        TableSource = Nothing
        _Table = Nothing
        ReadOnlyRecord = Nothing
        MutableRecord = Nothing
    End Sub

    Public Overridable Sub UpdateData() Implements IRecordComponent.UpdateData
        UpdateData(CType(Nothing, GalvaVikEventArgs))
    End Sub

   Protected Overridable Sub UpdateData(ByVal eventArguments As GalvaVikEventArgs)
      Dim r As IRecord = GetRecord(True)
      If IsNothing(r) Then
         Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.UiConcurrency_RecordDeleted))
      End If
      ' This must follow GetRecord(True). ValidateCheckSum compares against MutableRecord and
      ' passes when MutableRecord is Nothing, so the concurrency check relies on the fetch above.
      If Not ValidateCheckSum() Then
         Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.UiConcurrency))
      End If
      ' With SuppressErrors on, invalid record data does not stop the save.
      If Not SuppressErrors AndAlso Not IsRecordDataValid Then
         Throw New Exception(RU.GetErrMsg(RU.ErrRes.UiUpdate_InvalidRecordData))
      End If

      Dim child As System.Web.UI.Control
      ' Every direct child pushes its posted values into the record before keys, workflow and
      ' creation are handled.
      For Each child In MyBase.Controls
         MiscUtils.UpdateDataHelper(child)
      Next

      If Len(ParentIdField) > 0 Then
         Dim record As IRecord = GetRecord(True)
         If Not IsNothing(record) AndAlso Not record.IsReadOnly() Then
            Dim parentRecordSource As IRecordSource = GetParentRecordSource()
            Dim parentRecord As IRecordWithPrimaryKey = _
                      CType(parentRecordSource.GetRecord(True), IRecordWithPrimaryKey)
            ' A parent that has no id yet is created first, so its key exists before it is copied
            ' into this record's foreign key.
            If IsNothing(parentRecord.GetID()) Then     ' new parent record so create it
               parentRecord.Create()
            End If
            Dim fk As ForeignKey = record.TableAccess.TableDefinition.GetForeignKeyByKeyName(ParentIdField)
            Dim parentKeyValue As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(fk, parentRecord)
            record.SetValue(parentKeyValue, fk)
         End If
      End If

      If Not IsNothing(eventArguments) AndAlso Not IsNothing(eventArguments.EventArgument) Then
         ' The argument is compared case-insensitively. "prev" and "previous", and "error" and
         ' "exception", are synonyms. Any other argument is ignored.
         Dim s As String = StringUtils.InvariantLCase(eventArguments.EventArgument)
         If s = "gotoworkflowstate:next" Then
            SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_NEXT)
         ElseIf s = "gotoworkflowstate:prev" OrElse s = "gotoworkflowstate:previous" Then
            SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_PREVIOUS)
         ElseIf s = "gotoworkflowstate:error" OrElse s = "gotoworkflowstate:exception" Then
            SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_EXCEPTION)
         End If
      End If

      ' Creation runs after field values and the parent key have been set on the record.
      If IsCreateMode() Then
         GetRecord(True).Create()
      End If
      If Len(ParentIdFieldOfContainer) > 0 Then
         Dim parentRecordSource As IRecordSource = MiscUtils.GetRecordSource(Parent, CType(Nothing, TableAccess))
         Dim parentRecord As IRecord = parentRecordSource.GetRecord(True)
         If Not IsNothing(parentRecord) AndAlso Not parentRecord.IsReadOnly() Then
            ' Here the container's table holds the foreign key named by ParentIdFieldOfContainer,
            ' pointing at this record. That is why dependencies are registered instead of saving
            ' directly.
            Dim fk As ForeignKey = parentRecord.TableAccess.TableDefinition.GetForeignKeyByKeyName(ParentIdFieldOfContainer)
            If Not IsNothing(fk) Then
               ' add dependency here
               Dim sqlT As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction
               Dim rddm As RecordDependencyManager = sqlT.GetRecordDependencyManager
               rddm.CreateSaveOtherRecordFirstDependency(r, parentRecord, True)
               rddm.CreateUpdateForeignKeyValueDependency(parentRecord, fk, r, False)
            ElseIf Not SuppressErrors Then
               Throw New Exception(RU.GetErrMsg(RU.ErrRes.UiUpdate_ContainerFK))
            End If
         End If
      End If
   End Sub

  ' I'm not REALLY comfortable with this, but not sure if there's 
  'a clearer way to check this, since it should never really be create
  'mode, when primary method of calling this is in an applypreferences
    Protected Overridable Function IsCreateMode() As Boolean
        ' When another record component supplies this very record instance, that component owns
        ' its creation, so it is not create mode here. This avoids creating it twice.
        If Not StandAlone Then
            If IsNothing(RecordSource) Then RecordSource = GetRecordSource()
            If Not IsNothing(RecordSource) AndAlso RecordSource IsNot Me AndAlso TypeOf RecordSource Is IRecordComponent Then
                Dim rc As IRecordComponent = CType(RecordSource, IRecordComponent)
                If rc.GetRecord(True) Is MutableRecord Then
                    Return False
                End If
            End If
        End If
        ' Create mode needs a read-write record whose table allows creation and which has not been
        ' created yet.
        If IsNothing(MutableRecord) OrElse Not MutableRecord.TableAccess.TableDefinition.IsAllowsRecordCreation _
                OrElse MutableRecord.IsCreated Then
            Return False
        Else
            Return True
        End If
    End Function

  '  (part of hooking up the event name to the overrideable function)
    Protected Overridable Sub FieldControlLoadingDataEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IFieldValueComponentContainer.LoadingDataEventHandler
        ' The CType throws InvalidCastException if a sender is not an IFieldValueComponent.
        Dim fvc As IFieldValueComponent = CType(sender, IFieldValueComponent)
        FieldControlLoadingData(fvc, e)
    End Sub
    Protected Overridable Sub FieldControlLoadedDataEventHandler(ByVal sender As Object, ByVal e As System.EventArgs) Implements IFieldValueComponentContainer.LoadedDataEventHandler
        Dim fvc As IFieldValueComponent = CType(sender, IFieldValueComponent)
        FieldControlLoadedData(fvc, e)
    End Sub
    Protected Overridable Sub FieldControlSavingDataEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IFieldValueComponentContainer.SavingDataEventHandler
        Dim fvc As IFieldValueComponent = CType(sender, IFieldValueComponent)
        FieldControlSavingData(fvc, e)
    End Sub
    Protected Overridable Sub FieldControlSavedDataEventHandler(ByVal sender As Object, ByVal e As System.EventArgs) Implements IFieldValueComponentContainer.SavedDataEventHandler
        Dim fvc As IFieldValueComponent = CType(sender, IFieldValueComponent)
        FieldControlSavedData(fvc, e)
    End Sub

    Protected Overridable Sub FieldControlLoadingData(ByVal sender As IFieldValueComponent, ByVal e As System.ComponentModel.CancelEventArgs)
        ' implemented by derived classes
    End Sub
    Protected Overridable Sub FieldControlLoadedData(ByVal sender As IFieldValueComponent, ByVal e As System.EventArgs)
        ' implemented by derived classes
    End Sub
    Protected Overridable Sub FieldControlSavingData(ByVal sender As IFieldValueComponent, ByVal e As System.ComponentModel.CancelEventArgs)
        ' implemented by derived classes
    End Sub
    Protected Overridable Sub FieldControlSavedData(ByVal sender As IFieldValueComponent, ByVal e As System.EventArgs)
        ' implemented by derived classes
    End Sub
    'BUG 1513551 changed to protected/implemented interface so property can be added to indicate whether it has been 
    '"initialized" which we would only do once per postback request
    Protected Overridable Sub InitializeFieldControl(ByVal fvc As IFieldValueComponent) Implements IFieldValueComponentContainer.InitializeFieldControl
        Try
            ' Without a table under SuppressErrors, the control is left as it is.
            If SuppressErrors AndAlso IsNothing(GetTable()) Then
                Exit Sub
            End If
            ' "refresh" the ListItems of SingleSelectListComponents based on the
            ' current constraints (if AutoGenerateItems is set)
            If TypeOf fvc Is IFieldValueListComponent Then
                Dim ifvl As IFieldValueListComponent = CType(fvc, IFieldValueListComponent)
                If ifvl.AutoGenerateItems Then
                    Dim listItems() As System.Web.UI.WebControls.ListItem = GetFieldListItems(fvc.Field, fvc)
                    If Not IsNothing(listItems) Then
                        ifvl.Items.Clear()
                        ifvl.Items.AddRange(listItems)
                    End If
                End If
            End If
            ' With invalid record data, lists are still refreshed but no value is loaded.
            If SuppressErrors AndAlso Not IsRecordDataValid Then
                Exit Sub
            End If
            ' set the initial value
            fvc.SetFieldValue(GetFieldValue(fvc.Field, fvc))
        Catch e As Exception
            ' Under SuppressErrors a failing field control is hidden instead of failing the page.
            If SuppressErrors Then
                If TypeOf fvc Is System.Web.UI.Control Then
                    CType(fvc, System.Web.UI.Control).Visible = False
                End If
            Else
                Throw New Exception("Can't initialize field value control.", e)
            End If
        End Try
    End Sub

  '  ' Validation routines
    Friend Shared Sub InitValidator(ByVal v As IValidatorComponent)
        ' Does nothing when the validator has no enclosing record component.
        Dim rc As IRecordComponent = MiscUtils.GetRecordComponent(CType(v, System.Web.UI.Control))
        If Not IsNothing(rc) Then
            rc.ValidatorInitialized(v)
        End If
    End Sub

    'BUG 1513551 changed to protected/implemented interface so property can be added to indicate whether it has been 
    '"initialized" which we would only do once per postback request
    Protected Overridable Sub ValidatorInitialized(ByVal v As IValidatorComponent) Implements IRecordComponent.ValidatorInitialized
        ' implemented by derived classes
    End Sub

    Protected Overridable Sub UpdateData(ByVal fvc As IFieldValueComponent) Implements IFieldValueComponentContainer.UpdateData
        ' Posted values are discarded when the record could not be loaded and errors are
        ' suppressed.
        If SuppressErrors AndAlso Not IsRecordDataValid Then
            Exit Sub
        End If
        SetFieldValue(fvc.Field, fvc.GetFieldValue, CType(fvc, System.Web.UI.Control))
    End Sub

   Protected Overridable Function ValidateData(ByVal v As RecordControlCustomValidator) As Boolean Implements IRecordComponent.ValidateData
      Return True
   End Function

   ''' <summary>
   ''' Returns False only when the checksum saved at bind time and the current one both exist and
   ''' differ. If either side has no checksum, the check passes. The saved value travels in
   ''' ViewState, so a change by someone else between render and postback is caught.
   ''' </summary>
   Protected Friend Overridable Function ValidateCheckSum() As Boolean
      Dim dbrCS As CheckSumValue = Me.DataBoundRecordCheckSum
      If IsNothing(dbrCS) Then
         Return True
      End If
      Dim mutableRec As IRecord = Me.MutableRecord
      If IsNothing(mutableRec) Then
         Return True
      End If
      If Not TypeOf mutableRec Is IRecordWithCheckSum Then
         Return True
      End If
      Dim irwcs As IRecordWithCheckSum = CType(mutableRec, IRecordWithCheckSum)
      Dim dbCS As CheckSumValue = irwcs.GetCheckSumValue()
      If IsNothing(dbCS) Then
         Return True
      End If
      If dbrCS.Equals(dbCS) Then
         Return True
      Else
         Return False
      End If
   End Function

    ''' <summary>
    ''' Assumes a record is available. Callers such as InitializeFieldControl check
    ''' IsRecordDataValid first.
    ''' </summary>
    Public Overridable Function GetFieldValue(ByVal field As String, ByVal requester As Object) As ColumnValue Implements IFieldValueComponentContainer.GetFieldValue
        Dim r As IRecord = GetRecord(False)
        Dim c As BaseColumn = GetField(field)
        Return r.GetValue(c)
    End Function

    ' DON'T DOCUMENT: Public calls should use the SetFieldValue method
    <Obsolete("This method will be removed from future versions.")> _
    Public Overridable Function GetFieldValueString(ByVal field As String, ByVal requester As Object) As String
        Dim c As BaseColumn = GetField(field)
        Dim columnValue As ColumnValue = GetFieldValue(field, requester)
        Return c.FormatValue(columnValue)
    End Function

    ' for backward compatibility - will be removed
    <Obsolete("This method will be removed from future versions.")> _
    Public Overridable Function GetFieldValueDisplayString(ByVal field As String, ByVal requester As Object) As String
        Dim c As BaseColumn = GetField(field)
        Dim columnValue As ColumnValue = GetFieldValue(field, requester)
        Return c.ToDisplayString(columnValue)
    End Function

    Public Overridable Sub ExportFieldValue(ByVal field As String) Implements IRecordControl.ExportFieldValue
        ' reset the offset to 0 so that the entire content is downloaded
        ExportFieldValue(field, 0)
    End Sub

    ' This is not going to work and shouldn't be called until we create an
    '    ITableWithExportableBlobSource. 
    Public Overridable Sub ExportFieldValue(ByVal field As String, ByVal offset As Integer) Implements IRecordControl.ExportFieldValue
        ' The file name is left Nothing so the full overload derives it from the column.
        Dim r As IRecord = GetRecord(False)
        Dim f As BaseColumn = GetField(field)
        Dim fileName As String = Nothing
        ExportFieldValue(r, f, fileName, offset)
    End Sub

    Public Overridable Sub ExportFieldValue(ByVal r As IRecord, ByVal f As BaseColumn, ByVal fileName As String, ByVal offset As Integer) Implements IRecordControl.ExportFieldValue
        Dim bIsBinaryCV As Boolean = f.IsColumnValueTypeBinary
        ' A blank or whitespace-only name is replaced by the column name plus an extension.
        ' Example: column "Photo" with default extension "jpg" gives "Photo.jpg". A binary column
        ' with no default gives "Photo.bin" and text gives "Photo.txt". An empty-string default
        ' means no extension is added.
        If Len(Trim(fileName)) < 1 Then
            Dim fileExtension As String = Nothing
            If TypeOf f Is BinaryColumn Then
                fileExtension = CType(f, BinaryColumn).GetDefaultFileExtension()
            ElseIf TypeOf f Is ClobColumn Then
                fileExtension = CType(f, ClobColumn).GetDefaultFileExtension()
            End If
            If IsNothing(fileExtension) Then
                fileExtension = MiscUtils.IIff(bIsBinaryCV, ".bin", ".txt")
            End If
            If Len(fileExtension) > 0 AndAlso Not fileExtension.StartsWith(".") Then
                fileExtension = "." & fileExtension
            End If
            fileName = f.Name
            If Len(fileExtension) > 0 Then
                fileName = fileName & fileExtension
            End If
        End If

        Dim cv As ColumnValue = GetFieldValue(f.UniqueName, Me)
        If bIsBinaryCV Then
            Dim binaryData() As Byte = f.ConvertToBinary(cv)
            ' Image columns are written without a Content-Disposition header.
            Dim bSetContentDispositionHeader As Boolean = Not (TypeOf f Is ImageColumn)
            NetUtils.WriteResponseBinaryAttachment(Page.Response, fileName, binaryData, offset, bSetContentDispositionHeader)
        Else
            Dim strV As String = f.FormatValue(cv)
            NetUtils.WriteResponseAttachment(Page.Response, fileName, strV)
        End If
    End Sub


    Protected Overridable Function GetFieldListItems(ByVal field As String, ByVal requester As Object) As System.Web.UI.WebControls.ListItem()
        Dim t As TableAccess = GetTable()
        Dim f As BaseColumn = GetField(field)
        ' This is the cap for every branch unless the requester is a list component with its own
        ' MaxGeneratedItems.
        Dim maxItems As Integer = 10000   ' really large number
        If TypeOf requester Is IFieldValueListComponent Then
            maxItems = CType(requester, IFieldValueListComponent).MaxGeneratedItems
        End If
        Dim dataFormat As String = Nothing
        If TypeOf requester Is IFieldValueComponent Then
            Dim ifvc As IFieldValueComponent = CType(requester, IFieldValueComponent)
            If Len(ifvc.DataFormat) > 0 Then
                dataFormat = ifvc.DataFormat
            End If
        End If
        ' Branches are tried in order: explicit constraint values, a single-column foreign key, a
        ' composite foreign key, then the column's own values.
        If Not IsNothing(f.GetConstraintValues) Then
            Dim constValues As ArrayList = f.GetConstraintValues
            ' Example: 12000 constraint values with a cap of 10000 removes 2000 entries starting
            ' at index 10000.
            If constValues.Count > maxItems Then
                constValues.RemoveRange(maxItems, constValues.Count - maxItems)
            End If
            Dim list As New ArrayList(constValues.Count + 1)
            If TypeOf requester Is WebControls.FieldValueRadioButtonList Then
                ' The first item is always the "no selection" entry with an empty value. Radio
                ' button lists get their own text for it.
                list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
            Else
                list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText), ""))
            End If
            For Each v As ColumnValue In constValues
                ' The text uses the control's DataFormat, while the value uses FormatValue, so a
                ' posted value can be parsed back.
                list.Add(New System.Web.UI.WebControls.ListItem(f.ToDisplayString(v, dataFormat), f.FormatValue(v)))
            Next
            Return CType(list.ToArray(GetType(System.Web.UI.WebControls.ListItem)), System.Web.UI.WebControls.ListItem())
        ElseIf f.IsNonCompositeForeignKeyElement Then
            ' An expandable foreign key is preferred, with the plain non-composite key as the
            ' fallback.
            Dim fk As ForeignKey = f.TableDefinition.GetExpandableNonCompositeForeignKey(f)
            If IsNothing(fk) Then
                fk = f.TableDefinition.GetNonCompositeForeignKey(f)
            End If
            Dim pkT As ITableWithPrimaryKey = CType(fk.PrimaryKeyTableDefinition.CreateTableAccess(), ITableWithPrimaryKey)
            Dim so As New SqlBuilderSortOrder(True, True)
            Dim displayColumns() As BaseColumn = fk.GetPrimaryKeyDisplayColumns
            ' Records are sorted by the key's display columns ascending. With none, the sort order
            ' stays empty.
            If Not IsNothing(displayColumns) AndAlso displayColumns.Length > 0 Then
                For Each dc As BaseColumn In displayColumns
                    so.AddColumn(dc, SqlBuilderSortDirection.OrderDir.Asc)
                Next
            End If
            Dim pkRecords As ArrayList = CType(pkT, ITable).GetRecordList(CType(Nothing, BaseFilter), so, TableAccess.MIN_PAGE_NUMBER, maxItems)
            Return CreateForeignKeyValueListItems(CType(pkRecords.ToArray(GetType(BaseRecord)), BaseRecord()), fk, requester)
        ElseIf f.IsCompositeForeignKeyElement Then
            ' First find the first key in case we have overlapping keys.  1987121 "infinite loop" when selecting from 
            ' a dropdown has overlapping foreign keys.
            Dim fks() As ForeignKey = f.TableDefinition.GetForeignKeys(f)
            Dim firstFk As ForeignKey
            ' Among overlapping keys that include this column, the one with the fewest columns
            ' wins, and ties keep the earliest. This gives a stable pick across calls.
            For i As Integer = 0 To fks.Length - 1
                Dim curfk As ForeignKey = fks(i)
                If IsNothing(firstFk) Then
                    firstFk = curfk
                ElseIf Not IsNothing(curfk) AndAlso firstFk.Columns.Count > curfk.Columns.Count Then
                    firstFk = curfk
                End If
            Next
            Dim parentCol As BaseColumn = firstFk.GetParentColumn(f)
            Dim pT As ITable = parentCol.TableDefinition.CreateTableAccess
            Dim sbcs As New SqlBuilderColumnSelection(False, True)
            sbcs.AddColumn(parentCol)
            Dim keyValues() As String = pT.GetColumnValues(sbcs, CType(Nothing, BaseFilter), CType(Nothing, SqlBuilderSortOrder), TableAccess.MIN_PAGE_NUMBER, maxItems)
            Dim list As New ArrayList(keyValues.Length)
            For Each s As String In keyValues
                ' Values that fail to parse or convert are dropped silently, so the list can be
                ' shorter than the rows read.
                Try
                    ' parse the value to go into the list
                    Dim cv As ColumnValue = f.ConvertToNativeFormat(parentCol.ParseValue(s))
                    If Not IsNothing(cv) Then
                        list.Add(cv)
                    End If
                Catch e As Exception
                End Try
            Next
            Return CreateFieldValueListItems(CType(list.ToArray(GetType(ColumnValue)), ColumnValue()), f, requester)
        Else
            ' need to handle specially when cs is in the values - avoid sending duplicate values
            Dim customSelectList As New SqlBuilderColumnSelection(False, True)
            customSelectList.AddColumn(f, SqlBuilderColumnOperation.OperationType.None)
            Dim cvf As New ColumnValueFilter(f, CType(Nothing, String), BaseFilter.ComparisonOperator.Not_Equals, False)
            Dim sbso As New SqlBuilderSortOrder(True, False)
            sbso.AddColumn(f, SqlBuilderSortDirection.OrderDir.Asc)

            'custom select set unable to handle cvf which allows pagination, though it's possible to
            '  specially code the custom select set to try to tell if cvf contains the same fields as
            '  sbsf, it seems risky and may get it wrong. If getting a record list can be done more
            '  efficiently from the custom select set with the cvf, the custom select set should either
            '  be better designed, or allow the custom select set to control the pagination (and the
            '  max list size)

            ' QCR #1019628, only handle first page. Nothing currently susceptible to this issue which
            '   does not page, so decided not to alter the above
            ' QCR #1993044, this caused the problem of select getting errors with an expression field
            '  and derived controls that get the listitems in other ways, should try not to call this with
            '  the cvf when dealing with an expression field and given list of values.
            Dim recordCount As Integer
            Dim columnValues() As String = t.GetColumnValues(customSelectList, cvf, sbso, 0, maxItems, recordCount)
            Dim list As New ArrayList(columnValues.Length)
            If TypeOf requester Is WebControls.FieldValueRadioButtonList Then
                list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
            Else
                list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText), ""))
            End If
            For Each s As String In columnValues
                ' Unlike the composite branch, a value that fails ParseValue here propagates.
                Dim v As ColumnValue = f.ParseValue(s)
                list.Add(New System.Web.UI.WebControls.ListItem(f.ToDisplayString(v, dataFormat), f.FormatValue(v)))
            Next
            Return CType(list.ToArray(GetType(System.Web.UI.WebControls.ListItem)), System.Web.UI.WebControls.ListItem())
        End If
    End Function

    ' DON'T DOCUMENT: Use the overloaded version that supports the requester param.
    <Obsolete("This method will be removed from future versions. Use the overloaded version that supports the requester param.")> _
    Protected Overridable Function CreateForeignKeyValueListItems(ByVal records() As BaseRecord, ByVal fk As ForeignKey) As System.Web.UI.WebControls.ListItem()
        Return CreateForeignKeyValueListItems(records, fk, Nothing)
    End Function
    Protected Overridable Function CreateForeignKeyValueListItems(ByVal records() As BaseRecord, ByVal fk As ForeignKey, ByVal requester As Object) As System.Web.UI.WebControls.ListItem()
        ' Only single-column foreign keys are accepted.
        If IsNothing(fk) Then Throw New ArgumentNullException("fk")
        If fk.IsCompositeKey Then Throw New ArgumentException("fk.IsCompositeKey must be False.", "fk")
        Dim list As New ArrayList(records.Length + 1)
        If TypeOf requester Is WebControls.FieldValueRadioButtonList Then
            list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
        Else
            list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText), ""))
        End If
        If records.Length > 0 Then
            ' Only the first record is checked against the key's primary-key table. An empty array
            ' yields just the "no selection" item.
            If Not TableDefinition.Equals(fk.PrimaryKeyTableDefinition, records(0).TableAccess.TableDefinition) Then
                Throw New ArgumentException("Records do not belong to the correct table.")   ' don't localize since the underlying implementation is lazy - better not to sweep the underlying problem under the rug.
            End If
            For Each pkr As IRecordWithPrimaryKey In records
                Dim pId As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(fk, pkr)
                Dim txt As String
                Dim value As String
                If fk.IsCompositeKey Then
                    value = pId.ToString()
                Else
                    value = pId.ColumnValue(0)
                End If
                txt = fk.ToDisplayString(pkr)
                list.Add(New System.Web.UI.WebControls.ListItem(txt, value))
            Next
        End If
        Return CType(list.ToArray(GetType(System.Web.UI.WebControls.ListItem)), System.Web.UI.WebControls.ListItem())
    End Function


    Protected Overridable Function CreateFieldValueListItems(ByVal values() As ColumnValue, ByVal f As BaseColumn, ByVal requester As Object) As System.Web.UI.WebControls.ListItem()
        If IsNothing(f) Then Throw New ArgumentNullException("f")
        If IsNothing(values) Then Throw New ArgumentNullException("values")
        Dim list As New ArrayList(values.Length + 1)
        If TypeOf requester Is WebControls.FieldValueRadioButtonList Then
            list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
        Else
            list.Add(New System.Web.UI.WebControls.ListItem(RU.GetStdMsg(RU.StdMsg.ListItemNoSelectionText), ""))
        End If
        Dim dataFormat As String = Nothing
        If TypeOf requester Is IFieldValueComponent Then
            Dim fvc As IFieldValueComponent = CType(requester, IFieldValueComponent)
            ' An empty DataFormat counts as none, so the column's default formatting is used.
            If Len(fvc.DataFormat) > 0 Then
                dataFormat = fvc.DataFormat
            End If
        End If
        For Each v As ColumnValue In values
            Dim value As String = f.FormatValue(v)
            Dim text As String = f.ToDisplayString(v, dataFormat)
            list.Add(New System.Web.UI.WebControls.ListItem(text, value))
        Next
        Return CType(list.ToArray(GetType(System.Web.UI.WebControls.ListItem)), System.Web.UI.WebControls.ListItem())
    End Function

    ' DON'T DOCUMENT: Public calls should use the SetFieldValue method
    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Overridable Function SetFieldValueString(ByVal field As String, ByVal fieldValue As String, ByVal initiator As System.Web.UI.Control) As String
        Dim r As IRecord = GetRecord(True)
        Dim c As BaseColumn = GetField(field)
        If Not r.IsReadOnly() AndAlso Not c.IsValuesReadOnly() Then
            r.SetString(fieldValue, c)
        Else
            If SuppressErrors Then Return Nothing
            If r.IsReadOnly() Then
                Throw New Exception("Record is ReadOnly and cannot be updated.")
            ElseIf c.IsValuesReadOnly() Then
                Throw New Exception("Field " & c.Name() & " is a ReadOnly column and cannot be updated.")
            Else
                Throw New Exception("Field " & c.Name() & " cannot be updated.")
            End If
        End If
    End Function

   Public Overridable Sub SetFieldValue(ByVal field As String, ByVal fieldValue As ColumnValue, ByVal initiator As System.Web.UI.Control) Implements IFieldValueComponentContainer.SetFieldValue
      Dim r As IRecord = GetRecord(True)
      Dim c As BaseColumn = GetField(field)
      ' The write happens only when both the record and the column are writable. Otherwise it is
      ' silently skipped under SuppressErrors, or an exception names the reason.
      If Not r.IsReadOnly() AndAlso Not c.IsValuesReadOnly() Then
         r.SetValue(fieldValue, c)
      Else
         If SuppressErrors Then Exit Sub
         If r.IsReadOnly() Then
            Throw New Exception("Record is ReadOnly and cannot be updated.")
         ElseIf c.IsValuesReadOnly() Then
            Throw New Exception("Field " & c.Name() & " is a ReadOnly column and cannot be updated.")
         Else
            Throw New Exception("Field " & c.Name() & " cannot be updated.")
         End If
      End If
   End Sub

   Public Overridable Sub SetRecordWorkflowState(ByVal state As BaseWorkflow.WorkflowState)
      Dim record As IRecord = Me.GetRecord(True)
      If IsNothing(record) OrElse Not record.TableAccess.TableDefinition.IsHasWorkflow _
            OrElse record.IsReadOnly() Then
         ' Detailed reasons are thrown only in DEBUG builds. Release builds always give the
         ' generic message.
         If Not Me.SuppressErrors Then
            ' code for workflow state change is very tedious
            ' so throw specific reason only when a debug build is built
#If DEBUG Then
            If IsNothing(record) Then
               Throw New InvalidOperationException("Cannot change workflow state of DELETED record.")
            ElseIf Not record.TableAccess.TableDefinition.IsHasWorkflow Then
               Throw New InvalidOperationException("Cannot change workflow state for a " & RU.GetErrMsg(RU.ErrRes.TableNoWorkflow))
            ElseIf record.IsReadOnly() Then
               Throw New InvalidOperationException("Cannot change workflow state in read-only mode.")
            Else
               Throw New InvalidOperationException("Cannot change workflow state.")
            End If
#Else
            Throw New InvalidOperationException("Cannot change workflow state.")
#End If
         End If
      End If
    End Sub

    ''' <summary>
    ''' Answers record requests from nested components. Each case either returns a record or passes
    ''' the request to the next ancestor container.
    ''' </summary>
    Public Overridable Function GetRecord(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord Implements IRecordComponentContainer.GetRecord
        Dim testStandAlone As Boolean = False
        If Not IsNothing(requester) Then
            If TypeOf requester Is BaseRecordControl Then
                Dim brc As BaseRecordControl = CType(requester, BaseRecordControl)
                If Len(brc.ParentIdFieldOfContainer) > 0 Then
                    Dim t As TableAccess = GetTable()
                    Dim fk As ForeignKey = _
                          t.TableDefinition.GetForeignKeyByKeyName(brc.ParentIdFieldOfContainer)
                    ' This control's table holds the requester's container key, so the requester's
                    ' record is the one this record points at. A new record is returned when the
                    ' key is empty.
                    If Not IsNothing(fk) AndAlso TableDefinition.Equals(fk.PrimaryKeyTableDefinition, brc.GetTable.TableDefinition()) Then
                        ' code this case separately because if created, the 
                        ' record needs to be saved before the container can be saved
                        Dim thisRecord As IRecord = GetRecord(bReadWrite)
                        Dim pkv As KeyValue = thisRecord.GetValue(fk)
                        Dim childTD As TableDefinition = fk.PrimaryKeyTableDefinition()
                        Dim pT As TableAccess = childTD.CreateTableAccess()
                        If IsNothing(pkv) Then
                            Return pT.CreateRecord()
                        Else
                            Dim r As IRecord = CType(pT, ITableWithPrimaryKey).GetRecord(pkv, bReadWrite)
                            Return r
                        End If
                    Else
                        ' A container key that doesn't link these tables blocks the same-table
                        ' shortcut below, so the request goes upward.
                        testStandAlone = True
                    End If
                End If
            ElseIf TypeOf requester Is WebControls.RecordControl Then
                Dim brc As WebControls.RecordControl = CType(requester, WebControls.RecordControl)
                If Len(brc.ParentIdFieldOfContainer) > 0 Then
                    Dim t As TableAccess = GetTable()
                    Dim fk As ForeignKey = _
                          t.TableDefinition.GetForeignKeyByKeyName(brc.ParentIdFieldOfContainer)
                    If Not IsNothing(fk) AndAlso TableDefinition.Equals(fk.PrimaryKeyTableDefinition, brc.GetTable.TableDefinition()) Then
                        ' code this case separately because if created, the 
                        ' record needs to be saved before the container can be saved
                        Dim thisRecord As IRecord = GetRecord(bReadWrite)
                        Dim pkv As KeyValue = thisRecord.GetValue(fk)
                        Dim childTD As TableDefinition = fk.PrimaryKeyTableDefinition()
                        Dim pT As TableAccess = childTD.CreateTableAccess()
                        If IsNothing(pkv) Then
                            Return pT.CreateRecord()
                        Else
                            Dim r As IRecord = CType(pT, ITableWithPrimaryKey).GetRecord(pkv, bReadWrite)
                            Return r
                        End If
                    Else
                        testStandAlone = True
                    End If
                End If
            End If
        End If
        If Not testStandAlone AndAlso TypeOf requester Is ITableSource Then
            Dim ts As ITableSource = CType(requester, ITableSource)
            ' A requester on the same table shares this control's record and its caching.
            If TableAccess.Equals(GetTable(), ts.GetTable()) Then
                Return GetRecord(bReadWrite)
            End If
        End If
        Dim rcc As IRecordComponentContainer = MiscUtils.GetRecordComponentContainer(Parent)
        If Not IsNothing(rcc) Then
            Return rcc.GetRecord(bReadWrite, requester)
        End If
        ' Nothing means no ancestor container could supply a record.
        Return Nothing
    End Function

    Public Overridable Function GetTable(ByVal requester As IRecordComponent) As TableAccess Implements IRecordComponentContainer.GetTable
        Return GetTable()
    End Function
    Public Overridable Function GetRecord(ByVal bReadWrite As Boolean) As IRecord Implements IRecordComponentContainer.GetRecord
        ' Read-only and read-write records are cached separately and are separate instances. Both
        ' are cleared by InitializeDataSources, which runs on each DataBind.
        If bReadWrite AndAlso Not IsNothing(MutableRecord) Then
            Return MutableRecord
        ElseIf Not bReadWrite AndAlso Not IsNothing(ReadOnlyRecord) Then
            Return ReadOnlyRecord
        Else
            ' determine the record source/id for retrieving the record
            If IsNothing(RecordSource) Then RecordSource = GetRecordSource()
            Dim rs As IRecordComponentContainer = RecordSource
            If Not IsNothing(rs) Then
                If rs Is Me Then
                    ' The id sources are tried in this order: VirtualId, then RecordId, then
                    ' UrlParam, then the parent record's id.
                    If Len(VirtualId) > 0 Then
                        If bReadWrite Then
                            ' A VirtualId always yields a new in-memory record instead of a
                            ' database lookup.
                            MutableRecord = CreateRecord(VirtualId)
                            Return MutableRecord
                        Else
                            ReadOnlyRecord = CreateRecord(VirtualId)
                            Return ReadOnlyRecord
                        End If
                    End If
                    Dim strRecordId As String
                    If Not IsNothing(RecordId) AndAlso RecordId <> "" Then
                        strRecordId = RecordId
                    ElseIf Not IsNothing(UrlParam) AndAlso UrlParam <> "" Then
                        strRecordId = NetUtils.GetUrlParam(Me, UrlParam, True)
                    ElseIf Len(ParentIdField) > 0 Then
                        Dim parentRecordSource As IRecordSource = GetParentRecordSource()
                        Dim parentRecord As IRecord = parentRecordSource.GetRecord(bReadWrite)
                        Dim rwpk As IRecordWithPrimaryKey = CType(parentRecord, IRecordWithPrimaryKey)
                        ' The parent's primary key is used directly as this record's id. A parent
                        ' with no id yet leads to Nothing or an exception below.
                        Dim id As KeyValue = rwpk.GetID()
                        If Not IsNothing(id) Then
                            strRecordId = id.ToString()
                        End If
                    ElseIf SuppressErrors Then
                        Return Nothing
                    Else
                        Throw New Exception("Unable to get Record. RecordID or UrlParam must be specified.")
                    End If
                    If Not IsNothing(strRecordId) AndAlso strRecordId <> "" Then
                        If bReadWrite Then
                            MutableRecord = GetRecord(strRecordId, bReadWrite)
                            Return MutableRecord
                        Else
                            ReadOnlyRecord = GetRecord(strRecordId, bReadWrite)
                            Return ReadOnlyRecord
                        End If
                    ElseIf SuppressErrors Then
                        Return Nothing
                    Else
                        Throw New Exception(RU.GetErrMsg_InvalidRecordId(strRecordId))
                    End If
                Else
                    If TypeOf rs Is IRecordComponentContainer Then
                        If bReadWrite Then
                            MutableRecord = rs.GetRecord(bReadWrite, Me)
                            Return MutableRecord
                        Else
                            ReadOnlyRecord = rs.GetRecord(bReadWrite, Me)
                            Return ReadOnlyRecord
                        End If
                    End If
                End If
            End If
        End If
        ' Reached when no record source is found. It throws regardless of SuppressErrors, and
        ' LoadData catches it.
        Throw New Exception("RecordSource is nothing")
    End Function

    Private Function GetRecord(ByVal strRecordId As String, ByVal bReadWrite As Boolean) As IRecord
        Try
            Dim t As ITableWithPrimaryKey = CType(GetTable(), ITableWithPrimaryKey)
            Dim r As IRecord = t.GetRecord(strRecordId, bReadWrite)
            Return r
        Catch e As Exception
            ' Any lookup failure maps to the invalid-id message. The original exception is not
            ' attached.
            If SuppressErrors Then
                Return Nothing
            Else
                Throw New Exception(RU.GetErrMsg_InvalidRecordId(strRecordId))
            End If
        End Try
    End Function

    Private Function CreateRecord(ByVal virtualRecordId As String) As IRecord
        Try
            Dim t As ITable = GetTable()
            ' An empty virtual id creates a plain new record.
            If Len(virtualRecordId) > 0 Then
                Return t.CreateRecord(virtualRecordId)
            Else
                Return t.CreateRecord()
            End If
        Catch e As Exception
            If SuppressErrors Then
                Return Nothing
            Else
                Throw New Exception("Unable to create Record '" & virtualRecordId & "'.", e)
            End If
        End Try
    End Function

    Protected Overridable Function GetField(ByVal fvc As IFieldValueComponent) As BaseColumn Implements IFieldValueComponentContainer.GetField
        Return GetField(fvc.Field)
    End Function
    Protected Overridable Function GetField(ByVal fieldname As String) As BaseColumn
        Dim columns As ColumnList = GetTable().TableDefinition.ColumnList()
        Return columns.GetByAnyName(fieldname)
    End Function

    Public Overridable Function GetTable() As TableAccess Implements ITableSource.GetTable
        ' The table is cached until InitializeDataSources clears it.
        If Not IsNothing(_Table) Then Return _Table
        Try
            If IsNothing(TableSource) Then TableSource = GetTableSource()
            Dim ts As ITableSource = TableSource
            If Not IsNothing(ts) Then
                If ts Is Me Then
                    _Table = TableAccess.CreateInstance(TableName)
                Else
                    _Table = ts.GetTable()
                End If
                Return _Table
            End If
            Throw New Exception("TableSource is nothing")
        Catch e As Exception
            If SuppressErrors Then
                Return Nothing
            Else
                Throw New Exception("Unable to get Table.", e)
            End If
        End Try
    End Function
    Private _Table As TableAccess

   Private Function GetTableSource() As ITableSource
      ' Any non-Nothing TableName, even "", makes this control its own table source. Otherwise the
      ' nearest ancestor supplies the table.
      If Not IsNothing(TableName) Then Return Me
      Return MiscUtils.GetTableSource(Parent)
   End Function
   Private TableSource As ITableSource

    Private Function GetRecordSource() As IRecordComponentContainer
        ' A StandAlone control resolves its own record, ignoring all containers.
        If StandAlone Then Return Me    ' self
        ' For inserts with both ParentControlName and VirtualId, a control that is itself a
        ' TableControl or RecordControl is its own source. Any other control falls through to the
        ' container search.
        If Not IsNothing(ParentControlName) AndAlso ParentControlName.Trim <> "" AndAlso Not IsNothing(VirtualId) AndAlso VirtualId.Trim <> "" Then
            ' so we have to make sure we don't already have a recordsource as a parentcomponent
            ' this is for INSERTS
            Dim rs As IRecordSource = CType(Me, IRecordSource)
            If TypeOf rs Is WebControls.TableControl Then
                Return CType(rs, WebControls.TableControl)
            ElseIf TypeOf rs Is WebControls.RecordControl Then
                Return CType(rs, WebControls.RecordControl)
            End If
        End If
        Dim parentContainer As IRecordComponentContainer = GetContainer()
        While Not IsNothing(parentContainer)
            ' With a container key set, the match is the ancestor whose table has that key
            ' pointing at this table. Otherwise it is the first ancestor on the same table.
            If Len(ParentIdFieldOfContainer) > 0 Then
                Dim t As TableAccess = parentContainer.GetTable(Me)
                Dim fk As ForeignKey = _
                      t.TableDefinition.GetForeignKeyByKeyName(ParentIdFieldOfContainer)
                If Not IsNothing(fk) AndAlso TableDefinition.Equals(fk.PrimaryKeyTableDefinition, GetTable.TableDefinition()) Then
                    Return parentContainer
                End If
            ElseIf TableAccess.Equals(GetTable(), parentContainer.GetTable(Me)) Then
                Return parentContainer
            End If
            If TypeOf parentContainer Is System.Web.UI.Control Then
                parentContainer = MiscUtils.GetRecordComponentContainer(CType(parentContainer, System.Web.UI.Control).Parent)
            Else
                parentContainer = Nothing
            End If
        End While
        Return Nothing
    End Function
    Private RecordSource As IRecordComponentContainer

    Private Function GetParentRecordSource() As IRecordSource
        If Len(ParentIdField) > 0 Then
            Dim t As TableAccess = GetTable()
            Dim fk As ForeignKey = t.TableDefinition.GetForeignKeyByKeyName(ParentIdField)
            ' Without ParentControlName, the parent is found by the key's primary-key table. With
            ' a name, the search covers ancestors first and then the whole page.
            If ParentControlName Is Nothing OrElse ParentControlName.Trim = "" Then
                Dim parentTable As TableAccess = fk.PrimaryKeyTableDefinition.CreateTableAccess
                Return MiscUtils.GetRecordSource(Parent, parentTable)
            Else    ' ParentControlName IS specified
                Dim parentRecordSource As IRecordSource = _
                     MiscUtils.GetRecordSource(Parent, ParentControlName)
                If IsNothing(parentRecordSource) Then
                    parentRecordSource = MiscUtils.GetRecordSource(Page, ParentControlName)
                End If
                Return parentRecordSource
            End If
        Else    ' no ParentIdField, can't specify ParentControlName
            ' Without ParentIdField, the nearest record source of any table is used.
            Return MiscUtils.GetRecordSource(Parent, CType(Nothing, TableAccess))
        End If
    End Function

    Public Overridable Function GetContainer() As IRecordComponentContainer Implements IRecordComponent.GetContainer
        ' Cached until InitializeDataSources clears it.
        If IsNothing(RecordComponentContainer) Then
            RecordComponentContainer = MiscUtils.GetRecordComponentContainer(Parent)
        End If
        Return RecordComponentContainer
    End Function
    Private RecordComponentContainer As IRecordComponentContainer

    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        ' LoadData runs after the base binding on every DataBind, which is why the update and
        ' reset paths rebind to refresh data.
        MyBase.OnDataBinding(e)
        LoadData()
    End Sub

#Region "ITablesSource / ITablesContainer Methods"
    Private Function GetTableFromViewState(ByVal tableVarName As String) As ITable
        ' Only the serialized table under the ".Name" key is stored. A missing key gives Nothing.
        Dim tName As String = CStr(ViewState(tableVarName & ".Name"))
        If Not IsNothing(tName) Then
            ' assume for now that the table name is enough to recreate the table / obj
            Dim t As ITable = TableAccess.DeserializeFromXml(tName)
            Return t
        End If
        Return Nothing
    End Function
    Private Sub SaveTableToViewState(ByVal t As ITable, ByVal tableVarName As String)
        If Not IsNothing(t) Then
            ' assume for now that the table name is enough to recreate the table / obj
            ViewState(tableVarName & ".Name") = TableAccess.SerializeToXml(CType(t, TableAccess))
        Else
            ViewState.Remove(tableVarName & ".Name")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Config fields are restored straight into the backing fields, not through the property
    ''' setters. This keeps the setters' side effects from firing: StandAlone flipping, UrlParam
    ''' being cleared and IsRecordDataValid being reset. A missing key gives Nothing for strings and
    ''' False for Booleans through CStr and CBool.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        Try
            _RecordId = CStr(ViewState("RecordId"))
            _VirtualId = CStr(ViewState("VirtualId"))
            _RecordIndex = CStr(ViewState("RecordIndex"))
            _TableName = CStr(ViewState("TableName"))

            _IsRecordDataValid = CBool(ViewState("IsRecordDataValid"))

            _UrlParam = CStr(ViewState("UrlParam"))
            _StandAlone = CBool(ViewState("StandAlone"))
            _ParentIdField = CStr(ViewState("ParentIdField"))
            _ParentControlName = CStr(ViewState("ParentControlName"))
            _ParentIdFieldOfContainer = CStr(ViewState("ParentIdFieldOfContainer"))
            'when viewstate is loaded set dependent fields to nothing
            'if there is saved viewstate, IsRecordDataValid is preserved by it
            'if there is not saved viewstate, then IsRecordDataValid is false
            If IsRecordDataValid Then
                ' The cached table, sources and records are dropped so they are resolved again
                ' from the settings just restored.
                InitializeDataSources()
            End If
            _DataBoundRecordTable = GetTableFromViewState("_DataBoundRecordTable")
            If IsNothing(ViewState("_DataBoundRecordId")) Then
                _DataBoundRecordId = Nothing
            Else
                _DataBoundRecordId = KeyValue.XmlToKey(CStr(ViewState("_DataBoundRecordId")))
            End If
            If IsNothing(ViewState("_DataBoundRecordCheckSum")) Then
                _DataBoundRecordCheckSum = Nothing
            Else
                _DataBoundRecordCheckSum = CheckSumValue.ParseXMLString(CStr(ViewState("_DataBoundRecordCheckSum")))
            End If
        Catch e As Exception
            ' A corrupt or unreadable state raises a page alert instead of failing the request.
            ' Fields restored before the failure keep their new values.
            BasePage.RegisterLoadViewStateExceptionAlert(Me, e)
        End Try
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Fields are written before MyBase.SaveViewState so they are part of the saved state. The
        ' key names must match LoadViewState.
        ViewState("RecordId") = _RecordId
        ViewState("VirtualId") = _VirtualId
        ViewState("RecordIndex") = _RecordIndex
        ViewState("TableName") = _TableName

        ViewState("IsRecordDataValid") = _IsRecordDataValid

        ViewState("UrlParam") = _UrlParam
        ViewState("StandAlone") = _StandAlone
        ViewState("ParentIdField") = _ParentIdField
        ViewState("ParentControlName") = _ParentControlName
        ViewState("ParentIdFieldOfContainer") = _ParentIdFieldOfContainer
        SaveTableToViewState(_DataBoundRecordTable, "_DataBoundRecordTable")
        ' Keys are removed when the value is Nothing, so LoadViewState restores Nothing instead of
        ' a stale value.
        If IsNothing(_DataBoundRecordId) Then
            ViewState.Remove("_DataBoundRecordId")
        Else
            ViewState("_DataBoundRecordId") = _DataBoundRecordId.ToXmlString
        End If
        If IsNothing(_DataBoundRecordCheckSum) Then
            ViewState.Remove("_DataBoundRecordCheckSum")
        Else
            ViewState("_DataBoundRecordCheckSum") = _DataBoundRecordCheckSum.ToXmlString
        End If
        Return MyBase.SaveViewState()
    End Function

    Friend Shared Sub RegisterUpdateDataExceptionAlert(ByVal c As System.Web.UI.Control, ByVal e As System.Exception)
        Dim msg As String
        ' A message ending in "." is shown as is. Anything else shows the full exception text.
        ' Example: "Record was changed." appears alone, while "Timeout" appears with its details.
        If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".") Then
            msg = e.Message
        Else
            msg = e.ToString()
        End If
        Dim tName As String
        If TypeOf c Is ITableSource Then
            tName = CType(c, ITableSource).GetTable.TableDefinition().Name()
        Else
            tName = "data"
        End If
        ' The key includes UniqueID, so each control registers at most one alert. The text reads
        ' "Cannot update <table>:", a new line, then the message.
        MiscUtils.RegisterJScriptAlert(c, c.UniqueID & "UnableToUpdateAlert", _
                             String.Format("Cannot update {1}:{0}{2}", _
                                           vbNewLine, tName, msg))
    End Sub

    Public Function IsDataExists() As Boolean
        Dim r As IRecord = Me.GetRecord(False)
        ' A new record that has not been created yet counts as no data.
        If r Is Nothing Then
            Return False
        End If
        Return r.IsCreated
    End Function

End Class

End Namespace
