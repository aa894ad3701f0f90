Imports System.ComponentModel
Imports BaseClasses.Utils

Namespace BaseClasses.Data.SqlProvider

''' <summary>
''' Public class within the Data.SqlProvider namespace that is used to implement transaction processing for the 
''' various database types (SQL Server, Oracle, etc.)
''' </summary>
''' <seealso cref="BaseTable"/>
''' <seealso cref="BaseRecord"/>
Public Class SqlTransaction
	Implements IDisposable

#Region "Events"

	Public Event WriteData(ByVal sender As Object, ByVal e As CancelEventArgs)
	Public Event PreCommit(ByVal sender As Object, ByVal e As EventArgs)
	Public Event PostCommit(ByVal sender As Object, ByVal e As EventArgs)

	Public Sub Commit()
		Commit(EventArgs.Empty)
	End Sub

	Public Sub Commit(ByVal e As EventArgs)

		' write the data
		Dim c As New CancelEventArgs()
		' WriteData runs before any ADO commit. A cancel at this point leaves the ADO transactions
		' open and the caches intact.
		Me.OnWriteData(c)

		' don't save anything if we've been canceled
		If c.Cancel Then
			Return
		End If

		' Fire the notifications
		Me.OnPreCommit(e)
		Me.OnCommit(e)
		Me.OnPostCommit(EventArgs.Empty)
	End Sub

	Protected Overridable Sub OnWriteData(ByVal e As CancelEventArgs)
		Try
			'Used to avoid and infinite loop when the rule has been violated and the record is saved each time the transaction is committed, or the form is submitted.
			Me.IsWritingData = True

			'This is the only event that should trigger a re-save 
			Dim i As Int32 = 0 'an additional safeguard, to make sure we don't fire more than 100 times
			' The first pass always runs because i is 0. Later passes run only while a cached
			' record was saved, or an unsaved auto-save record was cached, during the previous
			' pass, and no handler set Cancel. The check on i caps WriteData at 100 invocations,
			' so records that keep re-saving cannot loop forever.
			Do While (i = 0 OrElse (Me.IsReAutoSaveRequired AndAlso (Microsoft.VisualBasic.IsNothing(e) OrElse Not e.Cancel)))
				i = i + 1
				If (i > 100) Then Exit Do
				' Reset before invoking, so only saves made during this pass can request another
				' pass.
				Me.IsReAutoSaveRequired = False
				MiscUtils.InvokeCancellableDelegateInvocationList(Me.WriteDataEvent, e, New Object() {Me, e})
			Loop

		Catch ex As System.Reflection.TargetInvocationException
			Me.LogCommitError(ex.InnerException, "OnWriteData")
			Throw ex.InnerException
		Catch ex As System.Exception
			Me.LogCommitError(ex, "OnWriteData")
			Throw ex
		Finally
			' Cleared even when a handler throws, so later saves outside a commit do not request
			' re-save passes.
			Me.IsWritingData = False
		End Try
	End Sub

	Protected Overridable Sub OnCommit(ByVal e As EventArgs)
		Me.OnCommitHelper()
	End Sub

	Protected Overridable Sub OnPreCommit(ByVal e As EventArgs)
		Try
			MiscUtils.InvokeDelegateInvocationList(Me.PreCommitEvent, New Object() {Me, e})
		Catch ex As System.Exception
			Me.LogCommitError(ex, "OnPreCommit")
			Throw New Exception("Error before committing transaction.", ex)
		End Try
	End Sub

	Protected Overridable Sub OnPostCommit(ByVal e As EventArgs)
		Try
			' Clearing runs before the PostCommit handlers. They see empty caches, closed
			' connections and an empty transaction list.
			Me.ClearObjects()
			MiscUtils.InvokeDelegateInvocationList(Me.PostCommitEvent, New Object() {Me, e})
		Catch ex As System.Exception
			Me.LogCommitError(ex, "OnPostCommit")
			Throw New Exception("Error committing transaction.", ex)
		End Try
	End Sub

	Private Property IsWritingData As Boolean = False
	Private Property IsReAutoSaveRequired As Boolean = False

	''' <summary>
	''' Attached to SavedData of every cached ISavesData record in OnRecordCached. It only requests
	''' a re-save while OnWriteData is running, so saves made outside a commit do nothing here.
	''' </summary>
	Public Sub CachedRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
		If (Me.IsWritingData) Then Me.IsReAutoSaveRequired = True
	End Sub

	Public Event PreRollback(ByVal sender As Object, ByVal e As CancelEventArgs)
	Public Event PostRollback(ByVal sender As Object, ByVal e As EventArgs)

	''' <summary>
	''' Only this overload strips the WriteData and Released handlers, and it does so even when a
	''' PreRollback handler cancels. RollBack(e) leaves all handlers in place.
	''' </summary>
	Public Sub RollBack()
		RollBack(EventArgs.Empty)
		RemoveAllEventsAfterRollBack()
	End Sub

	Public Sub RollBack(ByVal e As EventArgs)

		' write the data
		Dim c As New CancelEventArgs()
		' A PreRollback handler can cancel. That leaves the ADO transactions, connections and
		' caches untouched.
		Me.OnPreRollback(c)

		' don't save anything if we've been canceled
		If c.Cancel Then
			Return
		End If

		' Fire the notifications
		Me.OnRollBack(e)
		Me.OnRolledBack(EventArgs.Empty)
	End Sub

	Protected Overridable Sub OnPreRollback(ByVal e As CancelEventArgs)
		Const strMsg1 As String = "Error in SqlTransaction.OnRollingBack()"

		Try
			MiscUtils.InvokeCancellableDelegateInvocationList(Me.PreRollbackEvent, e, New Object() {Me, e})
		Catch ex As System.Exception
			Throw New Exception(strMsg1, ex)
		End Try
	End Sub

	Protected Overridable Sub OnRollBack(ByVal e As EventArgs)
		Me.OnRollBackHelper()
	End Sub

	Protected Overridable Sub OnRolledBack(ByVal e As EventArgs)
		Const strMsg1 As String = "Error in SqlTransaction.OnRolledBack()"

		Try
			MiscUtils.InvokeDelegateInvocationList(Me.PostRollbackEvent, New Object() {Me, e})
			' Here the handlers run before the caches are cleared, the reverse of the commit
			' order. PostRollback handlers can still read cached records.
			Me.ClearObjects()
		Catch ex As System.Exception
			Throw New Exception(strMsg1, ex)
		End Try
	End Sub

	Public Event Released(ByVal sender As Object, ByVal e As System.EventArgs)

	Protected Overridable Sub OnReleased(ByVal e As EventArgs)
		MiscUtils.InvokeDelegateInvocationList(Me.ReleasedEvent, New Object() {Me, e})
	End Sub

	Private Sub RemoveAllEventHandlers()
		Me.RemoveAllWriteDataEventHandlers()
		Me.RemoveAllPreCommitEventHandlers()
		Me.RemoveAllPostCommitEventHandlers()
		Me.RemoveAllPreRollbackEventHandlers()
		Me.RemoveAllPostRollbackEventHandlers()
		Me.RemoveAllReleasedEventHandlers()
	End Sub

	''' <summary>
	''' The PreCommit, PostCommit, PreRollback and PostRollback handlers are kept.
	''' </summary>
	Private Sub RemoveAllEventsAfterRollBack()

		'After a RollBack all Commit related events no longer need be handled.
		Me.RemoveAllWriteDataEventHandlers()
		Me.RemoveAllReleasedEventHandlers()
	End Sub

	Private Sub RemoveAllWriteDataEventHandlers()
		Dim d As [Delegate]
		' RemoveAll of a list from itself removes every entry and yields Nothing. It also works
		' when no handler is attached.
		d = [Delegate].RemoveAll(Me.WriteDataEvent, Me.WriteDataEvent)
		Me.WriteDataEvent = CType(d, WriteDataEventHandler)
	End Sub

	Private Sub RemoveAllPreCommitEventHandlers()
		Dim d As [Delegate]
		d = [Delegate].RemoveAll(Me.PreCommitEvent, Me.PreCommitEvent)
		Me.PreCommitEvent = CType(d, PreCommitEventHandler)
	End Sub

	Private Sub RemoveAllPostCommitEventHandlers()
		Dim d As [Delegate]
		d = [Delegate].RemoveAll(Me.PostCommitEvent, Me.PostCommitEvent)
		Me.PostCommitEvent = CType(d, PostCommitEventHandler)
	End Sub

	Private Sub RemoveAllPreRollbackEventHandlers()
		Dim d As [Delegate]
		d = [Delegate].RemoveAll(Me.PreRollbackEvent, Me.PreRollbackEvent)
		Me.PreRollbackEvent = CType(d, PreRollbackEventHandler)
	End Sub

	Private Sub RemoveAllPostRollbackEventHandlers()
		Dim d As [Delegate]
		d = [Delegate].RemoveAll(Me.PostRollbackEvent, Me.PostRollbackEvent)
		Me.PostRollbackEvent = CType(d, PostRollbackEventHandler)
	End Sub

	Private Sub RemoveAllReleasedEventHandlers()
		Dim d As [Delegate]
		d = [Delegate].RemoveAll(Me.ReleasedEvent, Me.ReleasedEvent)
		Me.ReleasedEvent = CType(d, ReleasedEventHandler)
	End Sub

#End Region

#Region "Initialize / Destruction"

	''' <summary>
	''' Closes connections and disposes ADO transactions without committing them, clears the caches,
	''' then drops all handlers.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		'Very important !!!
		ClearObjects()

		'Remove the event handlers
		RemoveAllEventHandlers()

	End Sub

#End Region

#Region "Properties"

	Protected ReadOnly Property RecordCache() As Hashtable
		Get
			Return _RecordCache
		End Get
	End Property

	Private _NameStringTable As Hashtable
	Public Property NameStringTable As Hashtable
		Get
			If (_NameStringTable Is Nothing) Then _NameStringTable = New Hashtable
			Return _NameStringTable
		End Get
		Set(ByVal value As Hashtable)
			If (_NameStringTable Is Nothing) Then _NameStringTable = New Hashtable
			_NameStringTable = value
		End Set
	End Property

	Protected ReadOnly Property ListCache() As Hashtable
		Get
			Return _ListCache
		End Get
	End Property
	Protected ReadOnly Property DrillDownCache() As Hashtable
		Get
			Return _DrillDownCache
		End Get
	End Property

	Public Property ThreadId() As String
		Get
			Return _ThreadId
		End Get
		Set(ByVal value As String)
			_ThreadId = value
		End Set
	End Property

	Private ReadOnly Property ConnectionObjects() As ArrayList
		Get
			Return _ConnectionObjects
		End Get
	End Property

	Private ReadOnly Property TransactionObjects() As ArrayList
		Get
			Return _TransactionObjects
		End Get
	End Property

	Private _RecordDependencyManager As RecordDependencyManager
	''' <summary>
	''' Created on first use. ClearObjects clears dependencies only when this manager exists.
	''' </summary>
	Public Function GetRecordDependencyManager() As RecordDependencyManager
		If Microsoft.VisualBasic.IsNothing(_RecordDependencyManager) Then
			_RecordDependencyManager = New RecordDependencyManager
		End If
		Return _RecordDependencyManager
	End Function

	' Used to keep track of how many times the topmost method has been invoked, and GetTransactionObject not released.
	' A new instance from the SqlTransaction class is created when this value is 0. Otherwise, if a SqlTransaction class
	' is initilized, then Increment _ReferenceCount.
	Private _ReferenceCount As Integer = 0
	Public Property ReferenceCount() As Integer
		Get
			Return _ReferenceCount
		End Get
		Set(ByVal value As Integer)
			_ReferenceCount = value
		End Set
	End Property

	Private _LastInvoke As String = Nothing
	Public Property LastInvoke() As String
		Get
			Return _LastInvoke
		End Get
		Set(ByVal value As String)
			_LastInvoke = value
		End Set
	End Property

#End Region

#Region "Private Variables"

	Public Const DB_COMMIT As Integer = 1
	Public Const DB_ROLLBACK As Integer = 2

	Private _RecordCache As New Hashtable()
	Private _ListCache As New Hashtable()
	Private _DrillDownCache As New Hashtable()
	Private _ThreadId As String
	Private _ConnectionObjects As New ArrayList()
	Private _TransactionObjects As New ArrayList()

#End Region

#Region "Constructor"

	''' <summary>
	''' This constructor is for internal use only. Creating an instance of SqlTransaction is not supported;
	''' Instead use GetTransactionObject
	''' </summary>
	Public Sub New()
	End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' This class is not thread-safe
    ''' </summary>    
    Private Class SqlTransactionPool
        ''' <summary>
        ''' Each thread sees its own instance, which starts as Nothing, so the pool needs no
        ''' locking.
        ''' </summary>
        <ThreadStatic()>
        Private Shared _ThreadInstance As SqlTransaction
        Private Sub New()
        End Sub
        Public Shared Property ThreadInstance As SqlTransaction
            Get
                Return _ThreadInstance
            End Get
            Set(value As SqlTransaction)
                _ThreadInstance = value
            End Set
        End Property

        Public Shared Function GetOrCreateTransaction() As SqlTransaction
            ' Get a SqlTransaction object off the threadpool
            Dim t As SqlTransaction

            If (Microsoft.VisualBasic.IsNothing(_ThreadInstance)) Then
                'create a new SqlTransaction and set the ThreadID
                _ThreadInstance = New SqlTransaction
                ' Thread.Name is Nothing for unnamed threads, so ThreadId can be Nothing.
                _ThreadInstance.ThreadId = System.Threading.Thread.CurrentThread.Name
            End If
            t = _ThreadInstance

            Return t
        End Function

    End Class

	''' <summary>
	''' Transactions are committed in the order they were added. If one Commit throws, the earlier
	''' ones are already committed. RollBack then runs over all of them, and OnRollBackHelper
	''' ignores the "already completed" errors from those. RollBack also clears the caches and
	''' strips the WriteData and Released handlers.
	''' </summary>
	Private Sub OnCommitHelper()
		'The ADO transaction needs to be commited last.
		Dim enumerator As IEnumerator
		Dim stran As IDbTransaction

		enumerator = Me.TransactionObjects.GetEnumerator
		stran = Nothing

		Try
			Do While (enumerator.MoveNext)
				stran = CType(enumerator.Current, IDbTransaction)
				stran.Commit()
			Loop

		Catch ex As System.Exception
			' Log the exception, read the connection before the rollback clears it, then roll back and rethrow
			Me.LogCommitError(ex)
			Dim connection As System.Data.IDbConnection = If(Microsoft.VisualBasic.IsNothing(stran), Nothing, stran.Connection)
			Try
				Me.RollBack()
			Catch rollbackEx As System.Exception
				Me.LogCommitError(rollbackEx, "RollBack")
			End Try
			Dim adapterType As AdapterMetaData.SQLAdapterType = AdapterMetaData.ToAdapterType(connection)
			Dim ex1 As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to commit transaction. ", adapterType)
			Throw ex1
		End Try
	End Sub

	''' <summary>
	''' Two errors are treated as "already finished" and skipped. They are matched by exact message
	''' text, so any other wording is rethrown.
	''' </summary>
	Private Sub OnRollBackHelper()
		' The ADO transaction needs to be roll backed first.
		Dim enumerator As IEnumerator
		Dim stran As IDbTransaction

		enumerator = Me.TransactionObjects.GetEnumerator
		Try
			Do While (enumerator.MoveNext)
				stran = CType(enumerator.Current, IDbTransaction)
				Try
					stran.Rollback()
				Catch ioe As InvalidOperationException
					'This is an internal process which is fired twice. We can ignore it.
					If ioe.Message = "This SqlTransaction has completed; it is no longer usable." Then
						'Do nothing. Just continue
					Else
						Throw ioe
					End If
				Catch se As System.Data.SqlClient.SqlException
					'If the ADO transaction has already completed, then you can not rollback the ADO transaction again
					If se.Message = "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION." Then
						'Do nothing. Just continue
					Else
						Throw se
					End If
				End Try
			Loop
		Catch ex As System.Exception
			Const strMsg1 As String = "Error in SqlTransaction.Rollback()"
			Throw New Exception(strMsg1, ex)
		End Try
	End Sub

	''' <summary>
	''' Given a connection string, locates a database connection (hopefully) or creates it.
	''' </summary>
	''' <param name="connectionString">Connection String</param>
	''' <returns>An ADO.NET connection object</returns>
	Public Function GetADOConnection(ByVal connectionString As String) _
						As IDbConnection

		' if this connection matches one that already exists,
		' reuse it
		Dim enumerator As IEnumerator = ConnectionObjects.GetEnumerator
		Dim cnn As IDbConnection

		' This only searches. It returns Nothing when no connection matches and never opens one.
		Do While (enumerator.MoveNext)
			cnn = CType(enumerator.Current, IDbConnection)
			If SqlProvider.CompareConnectionStrings(cnn.ConnectionString, _
							   connectionString) Then

				Return cnn
			End If
		Loop
		Return Nothing
	End Function

	Public Function GetADOConnectionByName(ByVal connectionName As String) _
						As IDbConnection

		' if this connection matches one that already exists,
		' reuse it
		Dim enumerator As IEnumerator = ConnectionObjects.GetEnumerator
		Dim cnn As IDbConnection
		Dim connectionString As String

		' First try to get the connection string from the web.config
		connectionString = SqlProvider.GetConnectionString(connectionName)
		Dim bLookedUpInAppSettings As Boolean = True

		'If connectionString is an Empty String, that means its not in web.config
		'Now get it from the DatabaseConnections table
		If (String.IsNullOrEmpty(connectionString)) Then
			bLookedUpInAppSettings = False
			If NameStringTable.ContainsKey(connectionName) Then
				connectionString = CType(_NameStringTable.Item(connectionName), BaseClasses.Configuration.DatabaseConnection).ConnectionString
			End If
		End If

		' An open connection with a matching string is reused rather than opening a second one.
		Do While (enumerator.MoveNext)
			cnn = CType(enumerator.Current, IDbConnection)
			If SqlProvider.CompareConnectionStrings(cnn.ConnectionString, _
							   connectionString) Then

				Return cnn
			End If
		Loop


		Try
			' When the string came from NameStringTable, the connection is built from that entry's
			' type and string. Otherwise it is created by name.
			If (Not bLookedUpInAppSettings AndAlso _NameStringTable.ContainsKey(connectionName)) Then
				cnn = SqlProvider.GetConnection(CType(_NameStringTable.Item(connectionName), BaseClasses.Configuration.DatabaseConnection).TypeOfConnection, CType(_NameStringTable.Item(connectionName), BaseClasses.Configuration.DatabaseConnection).ConnectionString)
			Else
				cnn = SqlProvider.GetConnectionByName(connectionName)
			End If
			cnn.Open()
			' Kept in the list so ClearObjects closes it and later lookups reuse it.
			ConnectionObjects.Add(cnn)

		Catch ex As System.Exception
			Dim adapterType As AdapterMetaData.SQLAdapterType = AdapterMetaData.ToAdapterType(cnn)
			Dim ex1 As Exception = RDbAdapterUtils.ConvertDBException(cnn, ex, "Unable to connect to database. ", adapterType)
			Throw ex1
		End Try

		Return cnn
	End Function

	''' <summary>
	''' Given a connection object and a bCreateIfNoneExist boolean, locates a database transaction (hopefully or creates it.
	''' </summary>
	''' <param name="connObject">Conection Object</param>
	''' <param name="createIfNoneExists">Indicates whether a transaciton will be created if one doesn't exist in the IDbTransaction cache or not.</param>
	''' <returns>An ADO transaction object</returns>
	Public Function GetADOTransaction(ByVal connObject As IDbConnection, _
					  ByVal createIfNoneExists As Boolean) _
					  As IDbTransaction

		If Microsoft.VisualBasic.IsNothing(connObject) Then
			Throw New ArgumentNullException("connObject")
		End If

		Dim enumerator As IEnumerator
		Dim t, tran As IDbTransaction

		enumerator = TransactionObjects.GetEnumerator
		' This matches by exact ConnectionString equality, unlike the CompareConnectionStrings
		' match in GetADOConnection. Transactions whose Connection is Nothing are skipped.
		Do While (enumerator.MoveNext)
			t = CType(enumerator.Current, IDbTransaction)

			If Microsoft.VisualBasic.IsNothing(t.Connection) Then

			ElseIf String.Equals(t.Connection.ConnectionString, connObject.ConnectionString) Then
				Return t
			End If
		Loop

		If Not createIfNoneExists Then
			Return Nothing
		End If

		'Looks like we need to create a new one ...
		Try
			' Oracle doesn't like the settings we're using
			If (TypeOf connObject Is System.Data.OracleClient.OracleConnection) Then
				tran = connObject.BeginTransaction()
			Else
				tran = connObject.BeginTransaction( _
					System.Data.IsolationLevel.ReadCommitted)
			End If
			' Registering it lets Commit, RollBack and ClearObjects reach it. It also makes the
			' last Release throw until the transaction is finished.
			TransactionObjects.Add(tran)
		Catch ex As System.Exception
			Const strMsg1 As String = "Error in SqlTransaction.GetADOTransaction()"
			Throw New Exception(strMsg1, ex)
		End Try

		Return tran
	End Function

	'This method is obsolete.
	<Obsolete("This method will be removed from future versions. Use the GetOrCreateTransaction method instead.", False)>
	Public Shared Function GetTransactionObject(ByVal invokingClass As String) As SqlTransaction
		Return GetOrCreateTransaction(invokingClass)
	End Function

	<Obsolete("This method will be removed from future versions. Use the GetOrCreateTransaction method instead.", False)>
	Public Shared Function GetTransactionObject() As SqlTransaction
		Return GetOrCreateTransaction()
	End Function

	''' <summary>
	''' Fetches the SqlTransaction object of the current thread out of the SqlTransactionPool, or creates it afresh.
	''' Pass the invoking class to enable debugging on errors. 
	''' (this is the very first method that will be called by your application; typically you will want to put your class name in here
	''' for debugging.)
	''' </summary>    
	Public Shared Function GetOrCreateTransaction(ByVal invokingClass As String) As SqlTransaction
		' Only the most recent caller's name is kept.
		Dim t As SqlTransaction = GetOrCreateTransaction()
		t.LastInvoke = invokingClass
		Return t
	End Function

	''' <summary>
	''' Fetches the SqlTransaction object of the current thread out of the SqlTransactionPool, or creates it afresh.
	''' </summary> 
	Public Shared Function GetOrCreateTransaction() As SqlTransaction
		Dim t As SqlTransaction

		t = SqlTransactionPool.GetOrCreateTransaction()
		' Every GetOrCreateTransaction call must be paired with exactly one Release on the same
		' thread.
		t.ReferenceCount += 1
		Return t
	End Function

	''' <summary>
	''' Does not touch ReferenceCount. Returns Nothing when this thread has no instance.
	''' </summary>
	Public Shared Function GetExistingTransaction() As SqlTransaction
		Dim t As SqlTransaction

		t = SqlTransactionPool.ThreadInstance
		Return t
	End Function

	<Obsolete("This method will be removed from future versions. Use the ReturnTransaction method instead.", False)>
	Public Shared Sub ReturnTransactionObject(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
		If Not Microsoft.VisualBasic.IsNothing(transactionObject) Then
			transactionObject.Release(killTransaction)
		End If
	End Sub

	<Obsolete("This method will be removed from future versions. Use the Release method instead.", False)>
	Public Shared Sub ReturnTransaction(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
		ReturnTransactionHelper(transactionObject, killTransaction)
	End Sub

	''' <summary>
	''' Rules: Nothing is ignored. A normal release with a count below 1 throws. A kill release
	''' forces the count to 0. For example, two GetOrCreateTransaction calls give 2; the first
	''' Release leaves 1 and does nothing, and the second reaches 0 and tears the instance down.
	''' </summary>
	Private Shared Sub ReturnTransactionHelper(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
		If transactionObject Is Nothing Then
			Return
		ElseIf Not killTransaction AndAlso transactionObject.ReferenceCount < 1 Then
			Throw New InvalidOperationException("The transaction has already been completely released.")
		ElseIf (killTransaction) Then
			transactionObject.ReferenceCount = 0
		Else
			transactionObject.ReferenceCount -= 1
		End If
		' At 0 the transaction list must be empty, so Commit or RollBack must run before the last
		' Release, since both empty it through ClearObjects. If this throws, the count stays at 0
		' and the instance stays attached to the thread, so the next GetOrCreateTransaction reuses
		' it with a count of 1.
		If (transactionObject.ReferenceCount <= 0) Then
			'No longer have to do a Dispose of ADO transaction objects, instead - release them back to the pool
			If transactionObject.TransactionObjects.Count > 0 Then
				Throw New InvalidOperationException("The transaction contains open ADO transaction(s) and must be committed or rolled back.")
			End If

			' Released fires before Dispose, because Dispose removes all handlers.
			transactionObject.OnReleased(EventArgs.Empty)
			transactionObject.Dispose()
			' This clears only the calling thread's slot, so the last Release must run on the
			' thread that created the instance.
			SqlTransactionPool.ThreadInstance = Nothing
		End If
	End Sub

	Public Sub Release(ByVal bKillTransaction As Boolean)
		ReturnTransactionHelper(Me, bKillTransaction)
	End Sub

	Public Sub Release()
		Release(False)
	End Sub

	''' <summary>
	''' Dependencies and caches are cleared first, then connections are closed, then transactions
	''' are disposed. Both lists end empty, which lets the last Release pass its open-transaction
	''' check.
	''' </summary>
	Private Sub ClearObjects()
		Dim cnn As IDbConnection
		Dim tran As IDbTransaction

		If Not Microsoft.VisualBasic.IsNothing(_RecordDependencyManager) Then
			_RecordDependencyManager.RemoveAllDependencies()
		End If
		For Each cachedRec As ICacheableRecord In Me.RecordCache.Values
			Me.OnRecordUnCached(cachedRec)
		Next
		Me.RecordCache.Clear()
		Me.ListCache.Clear()
		Me.DrillDownCache.Clear()

		Dim enumerator As IEnumerator

		enumerator = Me.ConnectionObjects.GetEnumerator
		Do While (enumerator.MoveNext)
			cnn = CType(enumerator.Current, System.Data.IDbConnection)
			cnn.Close()
		Loop

		Me.ConnectionObjects.Clear()

		Dim tranEnumerator As IEnumerator

		tranEnumerator = Me.TransactionObjects.GetEnumerator
		Do While (tranEnumerator.MoveNext)
			tran = CType(tranEnumerator.Current, System.Data.IDbTransaction)
			tran.Dispose()
		Loop

		Me.TransactionObjects.Clear()
	End Sub

	<Obsolete("This member is no longer supported and will be removed from future versions.", True)>
	Public Shared Function GetStats() As ArrayList
		Return Nothing
	End Function

#End Region

#Region "Public and Protected Methods that rely on the WebConfig"

	''' <summary>
	''' Helper function for logging errors on commiting a transaction. 
	''' Setting the LogCommitExceptions key to 'all' logs all exceptions, no matter aplication state.
	''' </summary>
	''' <param name="e">Exception object</param>        
	Public Shared Sub LogCommitError(ByVal e As Exception, ByVal msg As String)
		Const strKeyAll As String = "all"

		Dim strControl As String
		Dim strMsg1 As String
		strControl = BaseClasses.Configuration.ApplicationSettings.Current.GetAppSetting( _
				BaseClasses.Configuration.ApplicationSettings.ConfigurationKey.LogCommitExceptions)

		' Logs only when the LogCommitExceptions setting equals "all"; every other value logs
		' nothing.
		If strControl = strKeyAll Then
			If (Not IsNothing(e)) Then
				strMsg1 = String.Format("Error in SqlTransaction.Commit(). Commit failed.{0}{0}Exception details:{0}{1}{0}{2}", _
						vbCrLf, IIf(Not IsNothing(msg), msg, ""), e.ToString())

				MiscUtils.LogApplicationEvent(strMsg1, EventLogEntryType.Warning, False)
			End If
		End If
	End Sub

	Public Shared Sub LogCommitError(ByVal e As System.Exception)
		LogCommitError(e, "")
	End Sub

#End Region


	''' <summary>
	''' Caches a record for this transaction. This allows you to recall the object in the transaction by passing a hash of the
	''' unique key information. The method that uses this is GetRecord() [without the code parameter]
	''' </summary>
	''' <param name="rec">The record to cache.</param>
	''' <param name="bReplaceExistingObject">Whether to overwrite an existing object in the cache if there
	''' is an object that matches this key.</param>
	''' <returns>True if successful. False if the object wasn't added and the bReplaceExistingObject
	''' was False.  Exception if some other reason.</returns>
	''' <seealso cref="BaseRecord.GetRecord(Object)"/>    
	Public Function CacheRecord(ByVal rec As ICacheableRecord, _
					ByVal bReplaceExistingObject As Boolean, _
					ByVal bThrowOnError As Boolean, _
					ByVal table As BaseTable) _
					As Boolean

		Try
			If Microsoft.VisualBasic.IsNothing(rec) Then
				Throw New System.ArgumentNullException("rec")
			End If

			Dim key As RecordCacheHashKey
			Dim oldRec As ICacheableRecord
			Dim removedRec As ICacheableRecord

			' A table without a primary key gets True without caching. Its record is never hooked
			' to the transaction's events. table must not be Nothing.
			If Not (table.TableDefinition.IsHasPrimaryKey) Then
				Return True 'Just return. There's no point in caching a record table with no keys. 
			End If
			key = rec.GetCacheHashKey()
			' A key with neither RecordId nor VirtualId is not cached, but still returns True.
			If (Not IsNothing(key.RecordId)) Or Not (IsNothing(key.VirtualId)) Then
				oldRec = CType(Me.RecordCache.Item(key), ICacheableRecord)
				If Not Microsoft.VisualBasic.IsNothing(oldRec) Then
					' The same instance is already cached. The result is bReplaceExistingObject,
					' and handlers are not registered a second time.
					If ((rec Is oldRec)) Then
						Return bReplaceExistingObject
					ElseIf bReplaceExistingObject Then
						removedRec = oldRec
						Me.RecordCache.Remove(key)
						Me.OnRecordUnCached(removedRec)
						removedRec.UnregisterTransactionEventHandlers(Me)
					ElseIf Not oldRec.IsValid AndAlso rec.IsValid Then
						oldRec.RecordValue = rec.RecordValue
						oldRec.ValuesChanged = rec.ValuesChanged
						oldRec.IsSaved = rec.IsSaved
						oldRec.IsExistsInDatabase = rec.IsExistsInDatabase
						oldRec.IsValid = rec.IsValid
						Return False
					Else
						Return False
					End If
				End If

				' Handlers are registered before the Add, and OnRecordCached runs after it. The
				' key is known to be free at this point, so Add does not hit a duplicate.
				rec.RegisterTransactionEventHandlers(Me)
				Me.RecordCache.Add(key, rec)
				OnRecordCached(rec)
				Return True
			End If
			Return True
		Catch ex As System.Exception
			ex = New Exception("Unable to update the transaction record cache.", ex)
			Const strMsg2 As String = "Error in {0}.CacheRecord(IRecord, {1}, {2})"
			Dim strMsg3 As String

			strMsg3 = String.Format(strMsg2, Me.GetType.ToString, bReplaceExistingObject, bThrowOnError) & vbCrLf &
				ex.ToString

			MiscUtils.LogApplicationEvent(strMsg3, _
				EventLogEntryType.Warning, False)

			If bThrowOnError Then
				Throw ex
			End If
		End Try

		Return False
	End Function

	Private Sub OnRecordCached(ByVal rec As ICacheableRecord)
		' A record cached in the middle of OnWriteData, with auto-save enabled and not yet saved,
		' would be missed by the current pass. Flagging it forces one more WriteData pass.
		If (IsWritingData AndAlso rec.IsAutoSaveEnabled AndAlso Not rec.IsSaved) Then IsReAutoSaveRequired = True
		If (TypeOf rec Is ISavesData) Then
			AddHandler CType(rec, ISavesData).SavedData, AddressOf Me.CachedRecord_SavedRecord
		End If
	End Sub

	Private Sub OnRecordUnCached(ByVal rec As ICacheableRecord)
		If (TypeOf rec Is ISavesData) Then
			RemoveHandler CType(rec, ISavesData).SavedData, AddressOf Me.CachedRecord_SavedRecord
		End If
	End Sub

	''' <summary>
	''' Caches a record for this transaction. This overloaded version calls the
	''' long version with bThrowOnError set to false
	''' The method that uses this is GetRecord() [without the code parameter]
	''' </summary>
	''' <param name="rec">The record to cache.</param>
	''' <param name="bReplaceExistingObject">Whether to overwrite an existing object in the cache if there
	''' is an object that matches this key.</param>
	''' <returns>True if successful. False if the object wasn't added and the bReplaceExistingObject
	''' was False.  Exception if some other reason.</returns>
	''' <seealso cref="BaseRecord.GetRecord(Object)"/>
	Public Function CacheRecord(ByVal rec As ICacheableRecord, _
					ByVal bReplaceExistingObject As Boolean) _
					As Boolean
		Return CacheRecord(rec, bReplaceExistingObject, False, rec.TableAccess)
	End Function

	''' <summary>
	''' Get the record object from the cache
	''' </summary>
	''' <param name="hashkey">Key used to identify the record to be fetched from the cache</param>
	''' <returns>Database record object</returns>
	Public Function GetCachedRecord(ByVal hashkey As RecordCacheHashKey) As ICacheableRecord
		Return CType(Me.RecordCache.Item(hashkey), ICacheableRecord)
	End Function

	''' <summary>
	''' Builds a key of ten fields joined by nine CRLFs. A missing part leaves its field empty, so
	''' every field keeps its position. The XML prefixes S1, S2, S3, J, F and O keep the serialized
	''' parts distinct.
	''' </summary>
	Public Shared Function GetListCacheHashKey( _
				ByVal t As System.Type, _
				ByVal method As String, _
				ByVal requestedCols As SqlBuilderColumnSelection, _
				ByVal workingSelCols As SqlBuilderColumnSelection, _
				ByVal distinctSelCols As SqlBuilderColumnSelection, _
				ByVal join As BaseFilter, _
				ByVal filter As BaseFilter, _
				ByVal orderBy As OrderBy, _
				ByVal pageIndex As Integer, _
				ByVal pageSize As Integer _
				) As String

		Dim s As String
		Dim sb As New Text.StringBuilder(1024)

		If Not IsNothing(t) Then
			sb.Append(t.ToString())
		End If

		sb.Append(ControlChars.CrLf)

		If Not IsNothing(method) Then
			sb.Append(method)
		End If

		sb.Append(ControlChars.CrLf)

		If Not IsNothing(requestedCols) Then
			sb.Append(requestedCols.SerializeToXml("S1").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)

		If Not IsNothing(workingSelCols) Then
			sb.Append(workingSelCols.SerializeToXml("S2").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)

		If Not IsNothing(distinctSelCols) Then
			sb.Append(distinctSelCols.SerializeToXml("S3").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)

		If Not (join Is Nothing) Then
			sb.Append(join.SerializeToXml("J").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)

		If Not (filter Is Nothing) Then
			sb.Append(filter.SerializeToXml("F").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)

		If Not (orderBy Is Nothing) Then
			sb.Append(orderBy.SerializeToXml("O").OuterXml)
		End If

		sb.Append(ControlChars.CrLf)
		sb.Append(pageIndex)
		sb.Append(ControlChars.CrLf)
		sb.Append(pageSize)
		s = sb.ToString()

		Return s
	End Function

	''' <summary>
	''' Caches a list data.
	''' </summary>
	''' <param name="hashkey">Key used to identify the list data in the list cache</param>
	''' <param name="listData">An object that contains a list of records and the total number of records for the given Get List query</param>
	''' <returns>True if successful. False if the object wasn't added and the bReplaceExistingObject
	''' was False.  Exception if some other reason.</returns>
	Public Function CacheList(ByVal hashkey As String, _
				  ByVal listData As System.Web.UI.Pair, _
				  ByVal bReplaceExistingObject As Boolean, _
				  ByVal bThrowOnError As Boolean) As Boolean

		Try
			' An existing key is kept and False is returned unless bReplaceExistingObject is set.
			If Not Me.ListCache.ContainsKey(hashkey) Then
				Me.ListCache.Add(hashkey, listData)
				Return True
			ElseIf bReplaceExistingObject Then
				Me.ListCache.Remove(hashkey)
				Me.ListCache.Add(hashkey, listData)
				Return True
			End If
		Catch ex As System.Exception
			ex = New Exception("Unable to update the transaction record cache.", ex)
			Const strMsg2 As String = "Error in {0}.CacheList({1}, {2}, {3}, {4})"
			Dim strMsg3 As String

			strMsg3 = String.Format(strMsg2, Me.GetType.ToString, hashkey, IIf(Microsoft.VisualBasic.IsNothing(listData), "Nothing", "Pair"), bReplaceExistingObject, bThrowOnError) + vbCrLf + _
				ex.ToString
			MiscUtils.LogApplicationEvent(strMsg3, _
				EventLogEntryType.Warning, False)

			If bThrowOnError Then
				Throw ex
			End If
		End Try

		Return False
	End Function

	''' <summary>
	''' Caches a list data.
	''' </summary>
	''' <param name="hashkey">Key used to identify the list data in the list cache</param>
	''' <param name="list">An object that contains a list of records and the total number of records for the given Get List query</param>
	''' <returns>True if successful. False if the object wasn't added and the bReplaceExistingObject
	''' was False.  Exception if some other reason.</returns>
	Public Function CacheList(ByVal hashkey As String, _
		ByVal list As System.Web.UI.Pair, _
		ByVal bReplaceExistingObject As Boolean) As Boolean
		Return CacheList(hashkey, list, bReplaceExistingObject, False)
	End Function

	''' <summary>
	''' Returns a List object from the list cache.
	''' </summary>
	''' <param name="hashkey">Key used to identify a List object in the list cache</param>
	''' <returns>List object</returns>
	Public Function GetCachedList(ByVal hashkey As String) As System.Web.UI.Pair
		Return CType(Me.ListCache.Item(hashkey), System.Web.UI.Pair)
	End Function

	''' <summary>
	''' Clears only the list cache. Cached records and drill-downs stay.
	''' </summary>
	Public Sub ClearCachedLists()
		Me.ListCache.Clear()
	End Sub

	''' <summary>
	''' Caches a Pair containing a list of records for drildown
	''' </summary>
	Public Function CacheDrillDown(ByVal hashkey As String, _
					   ByVal drillDownData As System.Web.UI.Pair, _
					   ByVal bReplaceExistingObject As Boolean, _
					   ByVal bThrowOnError As Boolean) As Boolean
		Try
			' Same rule as CacheList: an existing key is kept and False is returned unless
			' replacement is requested.
			If Not Me.DrillDownCache.ContainsKey(hashkey) Then
				Me.DrillDownCache.Add(hashkey, drillDownData)
				Return True
			ElseIf bReplaceExistingObject Then
				Me.DrillDownCache.Remove(hashkey)
				Me.DrillDownCache.Add(hashkey, drillDownData)
				Return True
			End If
		Catch ex As System.Exception
			ex = New Exception("Unable to update the transaction record cache.", ex)
			Const strMsg2 As String = "Error in {0}.CacheDrillDown({1}, {2}, {3}, {4})"
			Dim strMsg3 As String

			strMsg3 = String.Format(strMsg2, Me.GetType.ToString, hashkey, IIf(Microsoft.VisualBasic.IsNothing(drillDownData), "Nothing", "Pair"), _
			  bReplaceExistingObject, bThrowOnError) + vbCrLf + ex.ToString
			MiscUtils.LogApplicationEvent(strMsg3, _
				EventLogEntryType.Warning, False)

			If bThrowOnError Then
				Throw ex
			End If
		End Try

		Return False
	End Function

	Public Function GetCachedDrillDown(ByVal hashkey As String) As System.Web.UI.Pair
		Return CType(Me.DrillDownCache.Item(hashkey), System.Web.UI.Pair)
	End Function

	Public Sub ClearCachedDrillDowns()
		Me.DrillDownCache.Clear()
	End Sub

#Region "ADO.NET Helper Methods"

	''' <summary>
	''' Trace the ADO.NET command execution if appropriate switch is turned on and the duration of the command execution
	''' is over the specified threshold
	''' </summary>
	''' <param name="command">ADO.NET command to execute</param>    
	''' <returns>Number of rows affected (same as ADO.NET command execution functions)</returns>
	Public Shared Function ExecuteNonQuery(ByVal command As IDbCommand) As Integer

		Dim bIsTraceDbCommandEnabled As Boolean = Utils.TraceUtils.IsTraceDbCommandEnabled()
		Dim bIsLogDbCommandEnabled As Boolean = Utils.TraceUtils.IsLogDbCommandEnabled()

		' With both switches off, there is no timing or logging, and exceptions pass straight
		' through.
		If Not (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
			' in the most common case avoid the overhead of the stopwatch, dates, and string concatenation and pass the call directly to the database.
			Return command.ExecuteNonQuery()
		Else
			Dim bIsCommandSuccessful As Boolean = True
			Dim iCount As Integer
			Dim dsWatch As IntervalTimer = New IntervalTimer

			Dim command_summary As String = Nothing
			Dim exception_summary As String = Nothing

			Try
				dsWatch.Start()
				' The inner Finally stops the timer before the return or the Catch, so the
				' duration covers only the database call.
				Try
					iCount = command.ExecuteNonQuery()
					' DON'T try anything else here because it will skew the time.
				Finally
					dsWatch.Stop()
				End Try
				Return iCount
			Catch ex As Exception
				'Log the exception and rethrow.
				bIsCommandSuccessful = False
				If (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
					LogDbCommandExecution(command, Nothing, ex, dsWatch.GetStartTime(), dsWatch.GetTimeSpan())
				End If
				Throw
			Finally
				' Logs successes only. Failures were already logged in the Catch, and the flag
				' stops a second entry.
				If (bIsCommandSuccessful) Then
					If (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
						LogDbCommandExecution(command, Nothing, Nothing, dsWatch.GetStartTime(), dsWatch.GetTimeSpan())
					End If
				End If
			End Try
		End If
	End Function

	''' <summary>
	''' Trace the ADO.NET command execution if appropriate switch is turned on and the duration of the command execution
	''' is over the specified threshold
	''' </summary>
	''' <param name="command">ADO.NET command to execute</param>
	''' <returns>A data reader for the results just like the ADO.NET command execution functions</returns>    
	Public Shared Function ExecuteReader(ByVal command As IDbCommand) As IDataReader
		Return ExecuteReader(command, CommandBehavior.Default)
	End Function

	''' <summary>
	''' Trace the ADO.NET command execution if appropriate switch is turned on and the duration of the command execution
	''' is over the specified threshold
	''' </summary>
	''' <param name="command">ADO.NET command to execute</param>
	''' <param name="behavior">The instructions the ExecuteReader function should use to run the command</param>    
	''' <returns>A data reader for the results just like the ADO.NET command execution functions</returns>    
	Public Shared Function ExecuteReader(ByVal command As IDbCommand, ByVal behavior As CommandBehavior) As IDataReader

		Dim bIsTraceDbCommandEnabled As Boolean = Utils.TraceUtils.IsTraceDbCommandEnabled()
		Dim bIsLogDbCommandEnabled As Boolean = Utils.TraceUtils.IsLogDbCommandEnabled()

		If Not (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
			' in the most common case avoid the overhead of the stopwatch, dates, and string concatenation and pass the call directly to the database.
			Return command.ExecuteReader(behavior)
		Else
			Dim _bIsCommandSuccessful As Boolean = True
			Dim rdr As IDataReader
			Dim dsWatch As IntervalTimer = New IntervalTimer

			Dim command_summary As String = Nothing
			Dim exception_summary As String = Nothing

			Try
				dsWatch.Start()
				Try
					' The duration covers opening the reader, not reading its rows.
					rdr = command.ExecuteReader(behavior)
					' DON'T try anything else here because it will skew the time.
				Finally
					dsWatch.Stop()
				End Try
				Return rdr
			Catch ex As Exception
				'Log the exception and rethrow.
				_bIsCommandSuccessful = False
				If (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
					LogDbCommandExecution(command, behavior, ex, dsWatch.GetStartTime(), dsWatch.GetTimeSpan())
				End If
				Throw
			Finally
				If (_bIsCommandSuccessful) Then
					If (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
						LogDbCommandExecution(command, behavior, Nothing, dsWatch.GetStartTime(), dsWatch.GetTimeSpan())
					End If
				End If
			End Try
		End If
	End Function

	''' <summary>
	''' Purpose :
	'''    Provides a common location to trace various aspects of the ADO.NET command interface.
	'''    It also implements a common process for formating the output to a common standard and
	'''    writing it to the System.Diagnostics.Trace interface. A consuming page or application can then
	'''    choose to add a listener to the listeners collection and get access to the information.
	''' Arguments : 
	'''    command    - System.Data.IDbCommand instance
	'''    ex as Exception - a System.Exception instance from a catch block
	''' </summary>
	Private Shared Sub LogDbCommandExecution(ByVal command As IDbCommand, ByVal behavior As Object, _
		ByVal ex As Exception, ByVal startTime As DateTime, ByVal duration As TimeSpan)

		Dim bIsTraceDbCommandEnabled As Boolean
		Dim bIsLogDbCommandEnabled As Boolean

		Try
			bIsTraceDbCommandEnabled = BaseClasses.Utils.TraceUtils.IsTraceDbCommandEnabled()
			bIsLogDbCommandEnabled = BaseClasses.Utils.TraceUtils.IsLogDbCommandEnabled()

			If Not (bIsTraceDbCommandEnabled OrElse bIsLogDbCommandEnabled) Then
				Return ' minimize the active path when tracing and logging is not enabled.
			End If

			Dim command_summary As String = Nothing
			Dim exception_summary As String = Nothing
			Dim bIsCommandSuccessful As Boolean

			command_summary = CreateSummary(command, behavior, ex, startTime, duration)

			bIsCommandSuccessful = Microsoft.VisualBasic.IsNothing(ex)

			If bIsTraceDbCommandEnabled Then
				BaseClasses.Utils.TraceUtils.Trace_DbCommandExecution(bIsCommandSuccessful, duration, command_summary, Nothing)
			End If

			' The Information entry is written for failed commands too. Their exception text is
			' already inside the summary.
			If bIsLogDbCommandEnabled Then
				If (Microsoft.VisualBasic.IsNothing(exception_summary)) Then
					BaseClasses.Utils.MiscUtils.LogApplicationEvent(command_summary, EventLogEntryType.Information, False)
				End If
			End If
		Catch logging_ex As Exception
			Dim msg As String = String.Format("Error in SqlTransaction.LogDbCommandExecution(...):{0}{1}", ControlChars.CrLf, logging_ex.ToString())
			BaseClasses.Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning, False)
		End Try
	End Sub

	Friend Shared Function CreateSummary(ByVal command As IDbCommand, ByVal behavior As Object, _
		 ByVal ex As Exception, ByVal startTime As DateTime, ByVal duration As TimeSpan) As String

		Dim buf As New Text.StringBuilder(1024)

		buf.Append("SQL Command Executed:")
		buf.Append(ControlChars.CrLf)
		' Milliseconds are padded to three digits, so 5 ms prints as ".005".
		buf.AppendFormat("{2}:{1}{3}{0}", ControlChars.CrLf, vbTab, "Executed at", startTime.ToString("s") & "." & startTime.Millisecond.ToString("000"))
		' TotalMilliseconds is fractional, e.g. "12.5ms".
		buf.AppendFormat("{2}:{1}{3}{0}", ControlChars.CrLf, vbTab, "Execution duration", duration.TotalMilliseconds & "ms")
		buf.Append(ControlChars.CrLf)

		If Not IsNothing(ex) Then
			buf.Append("Exception Details:")
			buf.Append(ControlChars.CrLf)
			buf.Append(ex.ToString())
			buf.Append(ControlChars.CrLf)
			buf.Append(ControlChars.CrLf)
		End If

		' ExecuteNonQuery passes Nothing, so this section appears only for readers.
		If Not IsNothing(behavior) Then
			Dim cb As CommandBehavior = CType(behavior, CommandBehavior)
			buf.Append("CommandBehavior:")
			buf.Append(ControlChars.CrLf)
			buf.Append(cb.ToString())
			buf.Append(ControlChars.CrLf)
			buf.Append(ControlChars.CrLf)
		End If

		buf.Append("Command Details:")
		buf.Append(ControlChars.CrLf)
		buf.Append(CreateSummary(command))
		buf.Append(ControlChars.CrLf)

		Return buf.ToString().Trim()
	End Function

	''' <summary>
	''' command.Connection must be set, because its Database and State are read below.
	''' </summary>
	Friend Shared Function CreateSummary(ByVal command As IDbCommand) As String
		If (IsNothing(command)) Then
			Throw New System.ArgumentNullException("command")
		End If

		' In these formats {0} is the newline, {1} a tab, {2} the label and {3} the value.
		' CommandText and parameter values go on their own line so multi-line text stays readable.
		Const DELIMITER As String = "{2}:{1}{3}{0}"
		Const DELIMITER_NEWLINE As String = "{2}:{0}{1}{3}{0}"
		Const PARAM_DELIMITER As String = "{1}{2}:{1}{3}{0}"
		Const PARAM_VALUE_DELIMITER As String = "{1}{2}:{0}{1}{1}{3}{0}"

		Dim buf As New Text.StringBuilder(1024)
		Dim index As Integer
		Dim value As Object

		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "ToString()", command.ToString())
		buf.AppendFormat(DELIMITER_NEWLINE, ControlChars.CrLf, vbTab, "CommandText", command.CommandText)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "CommandTimeout", command.CommandTimeout)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "CommandType", command.CommandType)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "Connection", command.Connection)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "Connection.Database", command.Connection.Database)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "Connection.State", command.Connection.State)
		buf.AppendFormat(DELIMITER, ControlChars.CrLf, vbTab, "Parameter Count", command.Parameters.Count)

		If (command.Parameters.Count > 0) Then
			value = CType(command.Parameters, IList)(0)
			index = 0
			For Each value In command.Parameters
				buf.AppendFormat("Parameter #{1}:{0}", ControlChars.CrLf, index)
				' A parameter whose properties throw gets an error line, and logging moves on to
				' the next parameter.
				Try
					buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".ToString()", value.ToString())
					If (TypeOf value Is System.Data.IDataParameter) Then
						Dim arg As System.Data.IDataParameter = CType(value, IDataParameter)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".DbType", arg.DbType)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".Direction", arg.Direction)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".IsNullable", arg.IsNullable)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".ParameterName", arg.ParameterName)
						Dim d As Object = arg.Value
						' DBNull prints as NULL. A Value of Nothing fails on ToString and is
						' reported by the Catch below.
						If (Microsoft.VisualBasic.IsDBNull(d)) Then
							d = "NULL"
						End If
						buf.AppendFormat(PARAM_VALUE_DELIMITER, ControlChars.CrLf, vbTab, ".Value", d.ToString())
					End If
					If (TypeOf value Is IDbDataParameter) Then
						Dim arg As System.Data.IDbDataParameter = CType(value, IDbDataParameter)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".Precision", arg.Precision)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".Scale", arg.Scale)
						buf.AppendFormat(PARAM_DELIMITER, ControlChars.CrLf, vbTab, ".Size", arg.Size)
					End If
				Catch ex As Exception
					buf.AppendFormat("Error logging info for Parameter #{1}:{0}{2}{0}", ControlChars.CrLf, index, ex.ToString())
				End Try
				index = index + 1
			Next
		End If

		Return buf.ToString().Trim()
	End Function

#End Region

End Class

End Namespace
