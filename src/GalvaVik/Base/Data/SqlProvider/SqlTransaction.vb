Imports System.ComponentModel
Imports System.Web.UI
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data.SqlProvider

	'############################################################################################
	'######################### Start of the SqlTransaction Class ################################
	'############################################################################################

	''' <summary>
	''' Summary of SqlTransaction.
	''' </summary>
	Public Class SqlTransaction
		Implements IDisposable
		'''	<summary>
		'''	Occurs when the transaction is being committed.
		'''	</summary>
		'''	<remarks>
		'''	If the transaction is committed by explicitly calling the SqlTransaction.Commit
		'''	method then the handlers of this event are called before the actual commit operation
		'''	begins and provide the opportunity to cancel the commit operation.
		''' </remarks>
		''' <seealso cref="CommittingEventHandler"/>
		''' <seealso cref="OnCommit"/>
		Public Event Committing(ByVal sender As Object, ByVal e As CancelEventArgs)
		'''	<summary>
		'''	Occurs after the transaction has been successfully committed.
		'''	</summary>
		'''	<seealso cref="CommittedEventHandler"/>
		'''	<seealso cref="OnCommitted"/>
		Public Event Committed(ByVal sender As Object, ByVal e As EventArgs)

		'''	<summary>
		'''	Occurs when the transaction is being rolled back.
		'''	</summary>
		'''	<remarks>
		'''	If the transaction is rolled back by explicitly calling the SqlTransaction.RollBack
		'''	method then the handlers of this event are called before the actual rollback operation
		'''	begins and provide the opportunity to cancel the rollback operation.
		'''	</remarks>
		'''	<seealso cref="RollingBackEventHandler"/>
		'''	<seealso cref="OnRollBack"/>
		Public Event RollingBack(ByVal sender As Object, ByVal e As CancelEventArgs)
		'''	<summary>
		'''	Occurs after the transaction has been succesfully rolled back.
		'''	</summary>
		'''	<seealso cref="RolledBackEventHandler"/>
		'''	<seealso cref="OnRolledBack"/>
		Public Event RolledBack(ByVal sender As Object, ByVal e As EventArgs)

		'''	<summary>
		'''	Occurs after the tranasction has been released and no longer referenced.
		'''	</summary>
		'''	<seealso cref="ReleasedEventHandler"/>
		'''	<seealso cref="OnReleased"/>
		Public Event Released(ByVal sender As Object, ByVal e As EventArgs)

		' Is the transaction being committed
		Private _IsCommitting As Boolean = False

		' Does the autosave need to be re-processed?
		Private _IsReAutoSaveRequired As Boolean = False

		''' <summary>
		''' Does the auto save need to be tried again
		''' </summary>
		''' <value></value>
		''' <remarks></remarks>
		Private Property IsReAutoSaveRequired() As Boolean
			Get
				Return _IsReAutoSaveRequired
			End Get
			Set(ByVal Value As Boolean)
				_IsReAutoSaveRequired = Value
			End Set

		End Property

		''' <summary>
		''' Is the Transaction currently being committed
		''' </summary>
		''' <value></value>
		''' <remarks></remarks>
		Private Property IsCommitting() As Boolean
			Get
				Return _IsCommitting
			End Get
			Set(ByVal Value As Boolean)
				_IsCommitting = Value
			End Set

		End Property

		Public Const DB_COMMIT As Integer = 1
		Public Const DB_ROLLBACK As Integer = 2

		'Cache of records
		Private _RecordCache As New Hashtable()

		'Cache of lists
		Private _ListCache As New Hashtable()
		'Cache of DrillDown info
		Private _DrillDownCache As New Hashtable()

		'Property for the thread name
		Private _ThreadId As String

		Private _ReferenceCount As Integer = 0
		Private _LastInvoke As String = Nothing

		'Connection Objects
		Private _ConnectionObjects As New ArrayList()
		'Transaction Objects
		Private _TransactionObjects As New ArrayList()

		' This object keeps track of inter-record dependencies.
		' It gets initialized if there are any such dependencies.
		Private _RecordDependencyManager As RecordDependencyManager

#Region "Public Methods"
		''' <summary>
		''' Returns the ReordDependencyManager object for the Transaction
		''' </summary>
		''' <returns></returns>
		''' <remarks>
		'''	This method creates a new ReordDependencyManager object, if none has been defined yet.
		''' </remarks>
		Public Function GetRecordDependencyManager() As RecordDependencyManager
			' Created on first request. ClearObjects only removes its dependencies and keeps the
			' instance.
			If IsNothing(_RecordDependencyManager) Then
				_RecordDependencyManager = New RecordDependencyManager()
			End If

			Return _RecordDependencyManager
		End Function
#End Region

		''' <summary>
		''' Initializes a SqlTransaction object.
		''' </summary>
		''' <remarks>
		''' Use the SqlTransaction.GetOrCreateTransaction method to obtain the transaction of the current thread.
		''' </remarks>
		''' <seealso cref="GetOrCreateTransaction"/>
		Public Sub New()
		End Sub

#Region "Commit Methods / Events"
		'''	<summary>
		'''	Commits the transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>The Commit method triggers an ADO.NET commit which makes all of the ADO.NET transaciton objects durable.</para>
		'''	</remarks>
		'''	<seealso cref="Committed"/>
		Public Sub Commit()
			Commit([EventArgs].Empty)
		End Sub

		'''	<summary>
		'''	Commits the transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>The Commit method triggers an ADO.NET commit which makes all of the ADO.NET transaciton objects durable.</para>
		'''	</remarks>
		'''	<seealso cref="Committed"/>
		Public Sub Commit(ByVal e As EventArgs)
			' Committing handlers get a fresh CancelEventArgs. The caller's e goes only to
			' OnCommit, and Committed always gets EventArgs.Empty. If a handler cancels, nothing
			' is committed and the ADO transactions stay open, so a later Release at count 0
			' throws.
			Dim cancelEventArgs As New CancelEventArgs()
			OnCommitting(cancelEventArgs)
			If (Not cancelEventArgs.Cancel) Then
				OnCommit(e)
				OnCommitted([EventArgs].Empty)
			End If
		End Sub

		'''	<summary>
		'''	Raises the Committing event.
		'''	</summary>
		'''	<param name="e">A CancelEventArgs object that contains the event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnCommitting
		'''	you should call the base class's method from your derived class to ensure
		'''	all registered delegates receive the event.</para>
		'''	</remarks>
		'''	<seealso cref="Committing"/>
		'''	<seealso cref="CommittingEventHandler"/>
		Protected Overridable Sub OnCommitting(ByVal e As CancelEventArgs)
			'To handle the commit event
			Try
				' While this is set, CachedRecord_SavedRecord and OnRecordCached can request
				' another Committing pass. The Finally resets it even when a handler throws.
				IsCommitting = True
				Dim loopCounter As Integer = 0
				' Handlers run at least once, then again while IsReAutoSaveRequired was set during
				' the last pass and no handler cancelled. A handler that saves records can
				' therefore cascade into more passes until nothing new needs saving.
				Do While ((loopCounter = 0) OrElse (IsReAutoSaveRequired AndAlso (IsNothing(e) OrElse Not e.Cancel)))
					'Safety measure to guard against endless loop
					loopCounter += 1
					' After 100 passes the method returns without cancelling, so Commit still goes
					' on to the ADO commit with whatever records are still unsaved.
					If (loopCounter > 100) Then
						Return
					End If
					' Reset before each pass so that only saves or caching during this pass
					' request another one.
					IsReAutoSaveRequired = False
					'Thought 6865 :Use Invoke 
					MiscUtils.InvokeCancellableDelegateInvocationList(Me.CommittingEvent, e, Me, e)
				Loop

			Catch tie As Reflection.TargetInvocationException
				' A handler failure that arrives wrapped in TargetInvocationException is logged
				' and rethrown as the inner exception, so callers see the handler's own error.
				LogCommitError(tie.InnerException, "OnCommitting")
				Throw tie.InnerException
			Catch ex As Exception
				LogCommitError(ex, "OnCommitting")
				Throw ex
			Finally
				IsCommitting = False
			End Try
		End Sub

		'''	<summary>
		'''	Commit's the transaction.
		'''	</summary>
		'''	<param name="e">An EventArgs object that contains event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnCommit
		'''	you should not call the base class's method from your derived class as this method
		'''	performs the actual commit operation and does not actually deal with any events.  The
		'''	operation should be performed most likely on the final class that you are inheriting
		'''	from and not the base class component.</para>
		'''	</remarks>
		'''	<seealso cref="Commit"/>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.OnCommitHelper"]/*' />
		Protected Overridable Sub OnCommit(ByVal e As EventArgs)
			OnCommitHelper()
		End Sub

		'''	<summary>
		'''	Raises the Committed event.
		'''	</summary>
		'''	<param name="e">An EventArgs object that contains the event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnCommitted
		'''	you should call the base class's method from your derived class to ensure
		'''	all registered delegates receive the event.</para>
		'''	</remarks>
		'''	<seealso cref="Committed"/>
		'''	<seealso cref="CommittedEventHandler"/>
		Protected Overridable Sub OnCommitted(ByVal e As EventArgs)
			Try
				'Thought 6865 :Use Invoke 
				MiscUtils.InvokeDelegateInvocationList(Me.CommittedEvent, Me, e)
				' ClearObjects runs only after every Committed handler returns. If one throws, the
				' ADO commit has already happened, but caches, connections and transaction objects
				' are kept, and the wrapped error reaches Commit's caller. Handlers stay
				' registered here, unlike RollBack().
				ClearObjects()

			Catch ex As Exception
				LogCommitError(ex, "OnCommitted")
				Throw New Exception("Error committing transaction.", ex)
			End Try
		End Sub

		'''	<include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.CachedRecord_SavedRecord"]/*' />
		Public Sub CachedRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
			' Saves outside a commit are ignored.
			If IsCommitting Then
				IsReAutoSaveRequired = True
			End If
		End Sub

#End Region

#Region "RollBack Methods / Events"
		'''	<summary>
		'''	Rolls back the transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>The Rollback method triggers an ADO.NET rollback which returns all of
		'''	the ADO.NET transaction objects to the same state they were in before the
		'''	transaction began.</para>
		'''	</remarks>
		'''	<seealso cref="RolledBack"/>
		Public Sub RollBack()

			RollBack([EventArgs].Empty)

			' Only this overload drops all handlers, and only after RolledBack handlers have run.
			' RollBack(e) and Commit leave them registered.
			RemoveAllEventHandlers()
		End Sub

		'''	<summary>
		'''	Rolls back the transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>The Rollback method triggers an ADO.NET rollback which returns all of
		'''	the ADO.NET transaction objects to the same state they were in before the
		'''	transaction began.</para>
		'''	</remarks>
		'''	<seealso cref="RolledBack"/>
		Public Sub RollBack(ByVal e As EventArgs)

			Dim cancelEventArgs As New CancelEventArgs()

			' As in Commit, a cancel leaves the ADO transactions open and the caches untouched.
			OnRollingBack(cancelEventArgs)
			If (Not cancelEventArgs.Cancel) Then
				OnRollBack(e)
				OnRolledBack([EventArgs].Empty)
			End If

		End Sub

		'''	<summary>
		'''	Raises the RollingBack event.
		'''	</summary>
		'''	<param name="e">A CancelEventArgs object that contains the event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnRollingBack
		'''	you should call the base class's method from your derived class to ensure
		'''	all registered delegates receive the event.</para>
		'''	</remarks>
		'''	<seealso cref="RollingBack"/>
		Protected Overridable Sub OnRollingBack(ByVal e As CancelEventArgs)
			' Thought 6865 : use invoke
			Try
				MiscUtils.InvokeCancellableDelegateInvocationList(Me.RollingBackEvent, e, Me, e)
			Catch ex As Exception
				Dim msg As String = "Error in SqlTransaction.OnRollingBack()"
				Throw New Exception(msg, ex)
			End Try
		End Sub

		'''	<summary>
		'''	Rolls back the transaction.
		'''	</summary>
		'''	<param name="e">An EventArgs object that contains event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnRollBack
		'''	you should not call the base class's method from your derived class as this
		'''	method performs the actual rollback operation and does not actually deal with
		'''	any events.  The operation should be performed most likely on the final class
		'''	that you are inheriting from and not the base class component.</para>
		'''	</remarks>
		'''	<seealso cref="OnRollingBack"/>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.OnRollBackHelper"]/*' />
		Protected Overridable Sub OnRollBack(ByVal e As EventArgs)
			OnRollBackHelper()
		End Sub

		'''	<summary>
		'''	Raises the RolledBack event.
		'''	</summary>
		'''	<param name="e">An EventArgs object that contains the event data.</param>
		'''	<remarks>
		'''	<para>Notes to Inheritors: When you inherit from SqlTransaction.OnRolledBack
		'''	you should call the base class's method from your derived class to ensure
		'''	all registered delegates receive the event.</para>
		'''	</remarks>
		'''	<seealso cref="RolledBack"/>
		'''	<seealso cref="RolledBackEventHandler"/>
		Protected Overridable Sub OnRolledBack(ByVal e As EventArgs)
			Try
				' Thought 6865 : use invoke
				MiscUtils.InvokeDelegateInvocationList(Me.RolledBackEvent, Me, e)
				ClearObjects()
			Catch ex As Exception
				Dim msg As String = "Error in SqlTransaction.OnRolledBack()"
				Throw New Exception(msg, ex)
			End Try

		End Sub
#End Region

		'''	<summary>
		'''	Raises the Released event.
		'''	</summary>
		'''	<param name="e">An EventArgs object that contains the event data.</param>
		'''	<remarks>
		'''	<para>Should only be called by
		'''	SqlTransaction.ReturnTransaction.</para>
		'''	<para>
		'''	Notes to Inheritors: When you inherit from SqlTransaction.OnReleased
		'''	you should call the base class's method from your derived class to ensure
		'''	all registered delegates receive the event.</para>
		'''	</remarks>
		'''	<seealso cref="ReturnTransaction"/>
		'''	<seealso cref="Release"/>
		'''	<seealso cref="Released"/>
		'''	<seealso cref="ReleasedEventHandler"/>
		Protected Overridable Sub OnReleased(ByVal e As EventArgs)
			MiscUtils.InvokeDelegateInvocationList(Me.ReleasedEvent, Me, e)
		End Sub

		'''	<summary>
		'''	Removes all of the Committing, Committed, RollingBack,
		'''	RolledBack, and Released event handlers.
		'''	</summary>
		Private Sub RemoveAllEventHandlers()

			RemoveAllCommittingEventHandlers()
			RemoveAllCommittedEventHandlers()
			RemoveAllRollingBackEventHandlers()
			RemoveAllRolledBackEventHandlers()
			RemoveAllReleasedEventHandlers()

		End Sub

		'	<summary>
		'	Removes all Committing event handlers.
		'	</summary>
		Private Sub RemoveAllCommittingEventHandlers()

			' Removing a delegate list from itself leaves Nothing, which drops every subscriber of
			' the event.
			Dim newDelegate As [Delegate] = [Delegate].RemoveAll(CommittingEvent, CommittingEvent)
			CommittingEvent = CType(newDelegate, CommittingEventHandler)

		End Sub

		'	<summary>
		'	Removes all Committed event handlers.
		'	</summary>
		Private Sub RemoveAllCommittedEventHandlers()

			Dim newDelegate As [Delegate] = [Delegate].RemoveAll(CommittedEvent, CommittedEvent)
			CommittedEvent = CType(newDelegate, CommittedEventHandler)

		End Sub

		'	<summary>
		'	Removes all RollingBack event handlers.
		'	</summary>
		Private Sub RemoveAllRollingBackEventHandlers()

			Dim newDelegate As [Delegate] = [Delegate].RemoveAll(RollingBackEvent, RollingBackEvent)
			RollingBackEvent = CType(newDelegate, RollingBackEventHandler)

		End Sub

		'	<summary>
		'	Removes all RolledBack event handlers.
		'	</summary>
		Private Sub RemoveAllRolledBackEventHandlers()

			Dim newDelegate As [Delegate] = [Delegate].RemoveAll(RolledBackEvent, RolledBackEvent)
			RolledBackEvent = CType(newDelegate, RolledBackEventHandler)

		End Sub

		'	<summary>
		'	Removes all Released event handlers.
		'	</summary>
		Private Sub RemoveAllReleasedEventHandlers()

			Dim newDelegate As [Delegate] = [Delegate].RemoveAll(ReleasedEvent, ReleasedEvent)
			ReleasedEvent = CType(newDelegate, ReleasedEventHandler)

		End Sub

		'	<summary>
		'	Clears the cached objects and removes all of the event handlers.
		'	</summary>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.Dispose"]/*' />
		Public Sub Dispose() Implements System.IDisposable.Dispose

			' Clears caches, closes connections and disposes transactions without committing or
			' rolling back, then removes every handler. ReturnTransactionHelper calls this only
			' after Released handlers have run.
			ClearObjects()

			RemoveAllEventHandlers()
		End Sub

#Region "Cache-Related Properties"
		'''	<summary>
		'''	Provides access to the cache of records being tracked by this transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>NOTE: Changes to the object returned by this property affect the
		'''	cache associated with this SqlTransaction.  This operation is performed
		'''	by the higher level BusinessLayer, but can be performed by any other component.</para>
		'''	</remarks>
		Protected ReadOnly Property RecordCache() As Hashtable
			Get
				Return _RecordCache
			End Get

		End Property

		'''	<summary>
		'''	Provides access to the cache of lists of records being tracked
		'''	by this transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>NOTE: Changes to the object returned by this property affect the
		'''	cache associated with this SqlTransaction.  This operation is performed
		'''	by the higher level BusinessLayer, but can be performed by any other component.</para>
		'''	</remarks>
		Protected ReadOnly Property ListCache() As Hashtable
			Get
				Return _ListCache

			End Get
		End Property

		'''	<summary>
		'''	Provides access to the cache of DrillDown records being tracked
		'''	by this transaction.
		'''	</summary>
		'''	<remarks>
		'''	<para>NOTE: Changes to the object returned by this property affect the
		'''	cache associated with this SqlTransaction.  This operation is performed
		'''	by the higher level BusinessLayer, but can be performed by any other component.</para>
		'''	</remarks>
		Protected ReadOnly Property DrillDownCache() As Hashtable
			Get
				Return _DrillDownCache
			End Get
		End Property
#End Region

		''' <summary>
		''' Gets or sets the Thread name associated with this class
		''' </summary>
		Public Property ThreadId() As String

			Get
				Return _ThreadId
			End Get

			Set(ByVal Value As String)
				_ThreadId = Value
			End Set

		End Property


		''' <summary>
		''' Gets or sets the number of times this object has been referenced.
		''' </summary>
		Public Property ReferenceCount() As Integer

			Get
				Return _ReferenceCount
			End Get

			Set(ByVal Value As Integer)
				_ReferenceCount = Value
			End Set

		End Property


		'''	<summary>
		'''	Gets or sets the method name that last retrieved this object.
		'''	</summary>
		Public Property LastInvoke() As String

			Get
				Return (_LastInvoke)
			End Get

			Set(ByVal Value As String)
				_LastInvoke = Value
			End Set

		End Property


		'''	<summary>
		'''	Returns the ArrayList of connection Objects that is
		'''	being tracked.
		'''	</summary>
		Private ReadOnly Property ConnectionObjects() As ArrayList
			Get
				Return _ConnectionObjects
			End Get

		End Property


		'''	<summary>
		'''	Returns the ArrayList of transaction Objects that is
		'''	being tracked.
		'''	</summary>
		Private ReadOnly Property TransactionObjects() As ArrayList
			Get
				Return _TransactionObjects
			End Get

		End Property

#Region "Commit Private Methods"
		'''	<summary>
		'''	Used by OnCommit() to commit the ADO.NET transaction
		'''	objects.
		'''	</summary>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.OnCommitHelper"]/*' />
		Private Sub OnCommitHelper()

			Dim transactionObject As System.Data.IDbTransaction = Nothing
			Dim e As IEnumerator

			e = TransactionObjects.GetEnumerator
			Try
				While (e.MoveNext)
					transactionObject = e.Current
					transactionObject.Commit()
				End While
			Catch ex As Exception
				' Any failure is logged first, then rolls back every tracked transaction, clears
				' caches and connections and removes all event handlers, before the error is
				' converted. With SqlClient, transactions already committed earlier in this loop
				' stay committed, because their rollback raises the completed-transaction error
				' that OnRollBackHelper skips. If a RollingBack handler cancels, nothing is rolled
				' back here.
				LogCommitError(ex)

				Dim connection As System.Data.IDbConnection
				If (Not IsNothing(transactionObject)) Then
					connection = transactionObject.Connection
				Else
					connection = Nothing
				End If
				Dim sqlAdapterType As AdapterMetaData.SQLAdapterType = AdapterMetaData.ToAdapterType(connection)

				Try
					RollBack()
				Catch rollbackEx As Exception
					LogCommitError(rollbackEx, "RollBack")
				End Try

				Dim sourceEx As Exception
				sourceEx = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to commit transaction. ", sqlAdapterType)
				Throw sourceEx
			End Try

		End Sub

#End Region

#Region "Rollback Private Methods"
		'''	<summary>
		'''	Used by OnRollBack() to rollback to the start of the
		'''	transaction objects.
		'''	</summary>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlTransaction.OnRollBackHelper"]/*' />
		Private Sub OnRollBackHelper()

			Dim transactionObject As System.Data.IDbTransaction
			Dim e As IEnumerator
			Dim msg As String

			e = TransactionObjects.GetEnumerator
			Try
				While (e.MoveNext)

					transactionObject = e.Current
					Try
						' Rollback is tried on each tracked transaction in list order. Any
						' exception not skipped below ends the loop, and later transactions are
						' not rolled back.
						transactionObject.Rollback()
					Catch ex As InvalidOperationException

						' Converting the below code to check the Error desc instead of error numbers.
						' Error Number: 3902: The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION
						' Error Number: 3903: The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION
						If (ex.Message <> "This SqlTransaction has completed; it is no longer usable.") Then
							' Only a transaction that has already completed is skipped. The test
							' is an exact match on the message text, so any other message,
							' including a differently worded report of the same condition, is
							' rethrown.
							Throw (ex)
						End If

					Catch ex As SqlClient.SqlException

						' Converting the below code to check the Error desc instead of error numbers.
						' Error Number: 3902: The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION
						' Error Number: 3903: The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION
						If (ex.Message <> "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.") Then
							' Same rule for a server rollback with no open transaction: only this
							' exact message text is ignored.
							Throw (ex)
						End If

					End Try
				End While

			Catch ex As Exception
				msg = "Error in SqlTransaction.Rollback()"
				Throw New Exception(msg, ex)
			End Try

		End Sub
#End Region

#Region "Connection and Transaction Creation"
		'	<summary>
		'	Function to return an ADO.NET Connection object.
		'	</summary>
		'	<remarks>
		'	<para>Searches the connection object cache for an existing
		'	Connection object that uses the same ConectionString.  If none exist,
		'	it returns Nothing.</para>
		'	</remarks>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlProvider.GetADOConnection"]/*' />
		Public Function GetADOConnection(ByVal connectionString As String) As IDbConnection

			Dim connectionObject As IDbConnection

			' First check if there is an existing connection that can be used.
			For Each connectionObject In ConnectionObjects
				If SqlProvider.CompareConnectionStrings(connectionObject.ConnectionString, connectionString) Then
					Return connectionObject			' return the already open connection
				End If
			Next

			' Unlike GetADOConnectionByName, this never opens or caches a connection; a miss
			' returns Nothing.
			Return Nothing

		End Function

		''' <summary>
		''' Function to return an ADO.NET Connection object.
		''' </summary>
		''' <remarks>
		''' First searches the connection object cache for an existing
		''' Connection object that uses the same ConectionString.  If none exist,
		''' it creates a new Connection object, opens it and caches it for future retrieval.
		''' </remarks>
		''' <param name="connectionName">Value of connectionName.</param>
		''' <returns>Returns the connection.</returns>
		''' <include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlProvider.GetADOConnectionByName"]/*' />
		Public Function GetADOConnectionByName(ByVal connectionName As String) As IDbConnection

			Dim connectionString As String = SqlProvider.GetConnectionString(connectionName)
			Dim connectionObject As IDbConnection = Nothing

			' First check if there is an existing connection that can be used.
			For Each connectionObject In ConnectionObjects
				If SqlProvider.CompareConnectionStrings(connectionObject.ConnectionString, connectionString) Then
					Return connectionObject			' return the already open connection
				End If
			Next

			' No existing connection found so create a new one and open it
			Try
				connectionObject = SqlProvider.GetConnectionByName(connectionName)
				connectionObject.Open()
				' A connection is cached only after Open succeeds, so a connection that failed to
				' open is never reused.
				ConnectionObjects.Add(connectionObject)
			Catch ex As Exception
				Dim sqlAdapterType As AdapterMetaData.SQLAdapterType = AdapterMetaData.ToAdapterType(connectionObject)

				Dim sourceEx As Exception
				sourceEx = RDbAdapterUtils.ConvertDBException(connectionObject, ex, "Unable to connect to database. ", sqlAdapterType)
				Throw sourceEx
			End Try

			Return connectionObject

		End Function

		'''	<summary>
		'''	Function to return an ADO.NET Transaction object.
		'''	</summary>
		'''	<remarks>
		'''	<para>First searches the transaction object cache for an existing
		'''	Transaction object that uses the same Connection object.  If none exist,
		'''	it creates a new Transaction object (based on the Connect object), caches
		'''	it for future retrieval and returns the transaction object.</para>
		'''	<para>If none exist and CreateIfNoneExists was false, returns Nothing.</para>
		'''	</remarks>
		Public Function GetADOTransaction(ByVal connObject As IDbConnection, ByVal createIfNoneExists As Boolean) As IDbTransaction

			If IsNothing(connObject) Then
				Throw New System.ArgumentNullException("connObject")
			End If
			Dim transactionObject As IDbTransaction

			' First check if there is an existing transaction that can be used.
			For Each transactionObject In TransactionObjects
				' Matches by exact connection string equality, unlike the connection lookup, which
				' uses CompareConnectionStrings. A transaction whose Connection is Nothing has
				' completed and is passed over.
				If (Not IsNothing(transactionObject.Connection)) AndAlso String.Equals(transactionObject.Connection.ConnectionString, connObject.ConnectionString) Then
					Return transactionObject			' return the already open connection
				End If
			Next

			' No existing transaction found so create one using the specified connection.
			If (Not createIfNoneExists) Then
				' With createIfNoneExists False, a miss returns Nothing and begins nothing.
				Return Nothing
			End If

			Try
				transactionObject = connObject.BeginTransaction
				' A transaction is tracked only after BeginTransaction succeeds, so commit and
				' rollback cover every transaction begun here.
				TransactionObjects.Add(transactionObject)
			Catch ex As Exception
				Dim msg As String = "Error in SqlTransaction.GetADOTransaction()"
				Throw New Exception(msg, ex)
			End Try

			Return transactionObject

		End Function

#End Region

#Region "Transaction Object Management"
		'''	<summary>
		'''	Returns the current transaction object.  Creates a new
		'''	SqlTransaction object and returns it if none exists.
		'''	</summary>
		'''	<param name="invokingClass">The string name of the invoking class.</param>
		'''	<remarks>
		'''	<para> Will automatically set the invokingClass parameter with
		'''	the LastInvoke property making it available on
		'''	the same thread if needed.</para>
		'''	</remarks>
		'''	<seealso cref="LastInvoke"/>
		<Obsolete("This method will be removed from future versions. Use the GetOrCreateTransaction method instead.")> _
		Public Shared Function GetTransactionObject(ByVal invokingClass As String) As SqlTransaction
			Return GetOrCreateTransaction(invokingClass)
		End Function
		'	<summary>
		'	Returns the current transaction object.  Creates a new
		'	SqlTransaction object and returns it if none exists.
		'	</summary>
		<Obsolete("This method will be removed from future versions. Use the GetOrCreateTransaction method instead.")> _
		Public Shared Function GetTransactionObject() As SqlTransaction
			Return GetOrCreateTransaction()
		End Function
		'	<include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlProvider.GetOrCreateTransaction"]/*' />
		Public Shared Function GetOrCreateTransaction(ByVal invokingClass As String) As SqlTransaction
			Dim xact As SqlTransaction = GetOrCreateTransaction()
			xact.LastInvoke = invokingClass
			Return xact
		End Function

		'	<include file='doc\BaseClasses.System.Data.SqlProvider.SqlTransaction.uex' path='docs/doc[@for="SqlProvider.GetOrCreateTransaction_2"]/*' />
		Public Shared Function GetOrCreateTransaction() As SqlTransaction
			Dim xact As SqlTransaction = SqlTransactionPool.GetOrCreateTransaction()
			' Every call through here adds one reference that needs a matching Release.
			xact.ReferenceCount += 1
			Return xact
		End Function

		Public Shared Function GetExistingTransaction() As SqlTransaction

			' Does not change ReferenceCount, and returns Nothing when this thread has no
			' transaction.
			Dim transaction As SqlTransaction = SqlTransactionPool.ThreadInstance
			Return transaction

		End Function

		'	<summary>
		'	'Release' the transaction object for the thread.
		'	Check transaction stats to free unused memory.
		'	</summary>
		<Obsolete("This method will be removed from future versions. Use the ReturnTransaction method instead.")> _
		Public Shared Sub ReturnTransactionObject(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
			' A Nothing transaction is ignored, here and in ReturnTransactionHelper.
			If (Not IsNothing(transactionObject)) Then
				transactionObject.Release(killTransaction)
			End If
		End Sub
		<Obsolete("This method will be removed from future versions. Use the Release method instead.")> _
		Public Shared Sub ReturnTransaction(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
			ReturnTransactionHelper(transactionObject, killTransaction)
		End Sub
		Private Shared Sub ReturnTransactionHelper(ByVal transactionObject As SqlTransaction, ByVal killTransaction As Boolean)
			If transactionObject Is Nothing Then
				Return
			End If
			' A plain release on a count already below 1 is an error, while a kill release is
			' always accepted. Example: two GetOrCreateTransaction calls give a count of 2.
			' Release() brings it to 1 and does nothing else, a second Release() reaches 0 and
			' frees it, and a third Release() throws.
			If (Not killTransaction And transactionObject.ReferenceCount < 1) Then
				Throw New InvalidOperationException("The transaction has already been completely released.")
			End If
			If killTransaction Then
				transactionObject.ReferenceCount = 0
			Else
				transactionObject.ReferenceCount -= 1
			End If
			If transactionObject.ReferenceCount <= 0 Then
				' The count is already 0 when this throws, so the transaction stays in the thread
				' slot. Only Commit or RollBack empties TransactionObjects, through ClearObjects.
				If (transactionObject.TransactionObjects.Count > 0) Then
					Throw New InvalidOperationException("The transaction contains open ADO transaction(s) and must be committed or rolled back.")

				End If
				' Released handlers must run before Dispose removes them, or they would never be
				' called.
				transactionObject.OnReleased([EventArgs].Empty)
				transactionObject.Dispose() 'Dispose() removes all of the active event handlers.
				' This clears the calling thread's slot whichever transaction was passed in, so
				' release has to happen on the thread that obtained it. The next
				' GetOrCreateTransaction on this thread builds a new instance.
				SqlTransactionPool.ThreadInstance = Nothing
			End If
		End Sub

		'	<summary>
		'	Behaves the same as the static ReturnTransaction method.
		'	</summary>
		'	<seealso cref="ReturnTransaction"/>
		Public Sub Release(ByVal bKillTransaction As Boolean)
			SqlTransaction.ReturnTransactionHelper(Me, bKillTransaction)
		End Sub

		'	<summary>
		'	Behaves the same as the overloaded Release method.
		'	</summary>
		'	<seealso cref="ReturnTransaction"/>
		Public Sub Release()
			Release(False)
		End Sub


#End Region


		''' <summary>
		''' Clears objects such as CachedRecords, and ADO Connection
		''' objects.
		''' </summary>
		Private Sub ClearObjects()
			' The dependency manager is created lazily, so there is nothing to clear unless
			' GetRecordDependencyManager was called.
			If (Not IsNothing(_RecordDependencyManager)) Then
				_RecordDependencyManager.RemoveAllDependencies()
			End If

			Dim cachedRec As Object
			For Each cachedRec In RecordCache.Values
				OnRecordUnCached(CType(cachedRec, ICacheableRecord))
			Next
			RecordCache.Clear()
			ListCache.Clear()
			DrillDownCache.Clear()

			Dim obj As System.Data.IDbConnection

			' Connections are closed before their transactions are disposed. Both lists are
			' emptied, so ReturnTransactionHelper afterwards sees no open ADO transactions.
			For Each obj In ConnectionObjects
				obj.Close()
			Next
			ConnectionObjects.Clear()

			Dim trans As System.Data.IDbTransaction
			For Each trans In TransactionObjects
				trans.Dispose()
			Next

			TransactionObjects.Clear()

		End Sub


#Region "Cache Objects Public Methods"
		'	<summary>
		'	Returns transaction object statistics.
		'	Deprecated. This is no longer supported.
		'	</summary>
		<Obsolete("This member is no longer supported and will be removed from future versions.", True)> _
		Public Shared Function GetStats() As ArrayList
			Return Nothing
		End Function


		Public Shared Sub LogCommitError(ByVal e As Exception, ByVal msg As String)
			Dim bLog As String
			bLog = Base.Configuration.ApplicationSettings.Current.GetAppSetting(Base.Configuration.ApplicationSettings.ConfigurationKey.LogCommitExceptions)
			' Log exceptions if app setting says so
			If bLog = "all" AndAlso Not IsNothing(e) Then
				' Only the exact setting value "all" enables this; any other value, including a
				' different case, logs nothing. A Nothing msg is written as empty.
				Dim extraInfo As String = _
					String.Format("Error in SqlTransaction.Commit(). Commit failed.{0}{0}Exception details:{0}{1}{0}{2}", _
						vbCrLf, IIf(Not IsNothing(msg), msg, ""), e.ToString)
				MiscUtils.LogGalvaVikEvent(extraInfo, EventLogEntryType.Warning)
			End If
		End Sub

		Public Shared Sub LogCommitError(ByVal e As Exception)
			LogCommitError(e, "")
		End Sub

		'	<summary>
		'	Adds the provided Record into the Transaction cache.
		'	<para>Throws an exception if specified record has no DefaultID or VirtualID.</para>
		'	<para>Returns the object found in the cache for the same DefaultID or VirtualID based on input parameters.</para>
		'	</summary>
		Public Function CacheRecord( _
				ByVal rec As ICacheableRecord, _
				ByVal bReplaceExistingObject As Boolean, _
				ByVal bThrowOnError As Boolean _
			) As Boolean

			Try
				Dim objCurrent As Object
				Dim dbkey As RecordCacheHashKey

				' This check is inside the Try, so a Nothing record is wrapped and logged, and it
				' is returned as False unless bThrowOnError is set.
				If IsNothing(rec) Then Throw New System.ArgumentNullException("rec")

				' Check record has a valid DefaultID or VirtualID
				' ----------------------------------------------
				dbkey = rec.GetCacheHashKey()
				' At least one of RecordId and VirtualId must be set for the key to identify a
				' record.
				If IsNothing(dbkey.RecordId) AndAlso IsNothing(dbkey.VirtualId) Then
					Throw New ArgumentException("Specified record has no DefaultID or VirtualID.", "rec")
				End If

				'	If there is an existing object in the cache with the same key
				'	remove the existing object from the cache and insert the new
				'	record at the same location in the list where the duplicate
				'	object pointed to by the key existed.  If bReplaceExistingObject=False
				'	then cache is left unchanged and the existing object found is returned.
				' ----------------------------------------------
				objCurrent = RecordCache.Item(dbkey)
				If Not IsNothing(objCurrent) Then

					' Check existing object is a record and same as new record
					' --------------------------------------------------------
					If Object.ReferenceEquals(rec, objCurrent) Then
						' The same instance is already cached, so nothing changes and the result
						' echoes bReplaceExistingObject.
						Return bReplaceExistingObject
					End If

					'	If the new object is set to replace then purge the
					'	existing object only if it is not the same as the
					'	new object.
					' ---------------------------------------------------------
					If bReplaceExistingObject Then
						' The old record is uncached and loses its transaction handlers before the
						' new record is registered in its place.
						Dim origRec As ICacheableRecord = CType(objCurrent, ICacheableRecord)
						RecordCache.Remove(dbkey)
						OnRecordUnCached(origRec)
						origRec.UnregisterTransactionEventHandlers(Me)
					Else
						'	If there is already an object then use it as the
						'	master and if the existing object is not valid and
						'	it is being replaced with a valid record then put the
						'	data into the cached object.
						'	NOTE - Original object should always point to the
						'	cached object that is marked as valid.
						' -----------------------------
						If Not CType(objCurrent, ICacheableRecord).IsValid AndAlso rec.IsValid Then
							' In keep-existing mode the cached object stays the one all callers
							' share. Data from the newcomer is copied into it only when the cached
							' copy is invalid and the newcomer is valid. Either way, False tells
							' the caller that rec itself was not cached.
							Dim recValue As Object = rec.RecordValue
							CType(objCurrent, ICacheableRecord).RecordValue = recValue
							CType(objCurrent, ICacheableRecord).ValuesChanged = rec.ValuesChanged
							CType(objCurrent, ICacheableRecord).IsSaved = rec.IsSaved
							CType(objCurrent, ICacheableRecord).IsExistsInDatabase = rec.IsExistsInDatabase
							CType(objCurrent, ICacheableRecord).IsValid = rec.IsValid
						End If
						Return False
					End If
				End If
				rec.RegisterTransactionEventHandlers(Me)
				RecordCache.Add(dbkey, rec)
				OnRecordCached(rec)
				' True means rec is now the cached instance for this key.
				Return True

			Catch ex As Exception

				' Log and re-throw errors if requested
				' -----------------------------
				ex = New Exception("Unable to update the transaction record cache.", ex)
				Dim msg As String = String.Concat(String.Format( _
					"Error in {0}.CacheRecord(IRecord, {1}, {2})", _
						Me.GetType().ToString(), _
						bReplaceExistingObject, _
						bThrowOnError), _
					vbCrLf, ex.ToString())
				' Errors are always logged at Error level. bThrowOnError decides only whether they
				' also propagate.
				MiscUtils.LogGalvaVikEvent(msg, EventLogEntryType.Error)
				If bThrowOnError Then
					Throw ex
				End If
			End Try

			Return False
		End Function

		Private Sub OnRecordCached(ByVal rec As ICacheableRecord)
			' See if we need to perform another auto-save.
			If IsCommitting AndAlso rec.IsAutoSaveEnabled AndAlso Not rec.IsSaved Then
				IsReAutoSaveRequired = True
			End If

			If (TypeOf rec Is ISavesData) Then
				' Subscribing to SavedData lets a save during commit request another pass through
				' CachedRecord_SavedRecord. OnRecordUnCached removes the same handler when a
				' record is replaced.
				AddHandler CType(rec, ISavesData).SavedData, AddressOf CachedRecord_SavedRecord
			End If

		End Sub


		Private Sub OnRecordUnCached(ByVal rec As ICacheableRecord)
			If (TypeOf rec Is ISavesData) Then
				RemoveHandler CType(rec, ISavesData).SavedData, AddressOf CachedRecord_SavedRecord
			End If
		End Sub


		'	<summary>
		'	Calls CacheRecord() with bThrowOnError = False.
		'	</summary>
		'	<remarks>
		'	Any errors that may occur are logged with the Event Log and
		'	errors are suppressed, but detailed error messages are not
		'	returned to the caller.
		'    </remarks>
		Public Function CacheRecord(ByVal rec As ICacheableRecord, ByVal bReplaceExistingObject As Boolean) As Boolean
			Return Me.CacheRecord(rec, bReplaceExistingObject, False)
		End Function


		'	<summary>
		'	Retrieves a Record from the cache using an DefaultID or VirtualID
		'	<para>Returns the Record found in the cache for the same DefaultID or VirtualID.</para>
		'	</summary>
		Public Function GetCachedRecord(ByVal hashkey As RecordCacheHashKey) As ICacheableRecord
			' Returns Nothing for a key that is not cached.
			Return CType(RecordCache.Item(hashkey), ICacheableRecord)
		End Function


		Public Shared Function GetListCacheHashKey( _
				ByVal t As Type, _
				ByVal method As String, _
				ByVal requestedCols As SqlBuilderColumnSelection, _
				ByVal workingSelCols As SqlBuilderColumnSelection, _
				ByVal distinctSelCols As SqlBuilderColumnSelection, _
				ByVal filter As BaseFilter, _
				ByVal orderBy As SqlBuilderSortOrder, _
				ByVal pageIndex As Integer, _
				ByVal pageSize As Integer _
			) As String

			' Every part is followed by a CrLf even when it is Nothing, so each value keeps its
			' position. Example: no type, method "Get", no column selections, filter or order, and
			' page 2 of size 10 give CrLf, "Get", six CrLfs, "2", CrLf, "10".
			Dim sb As New System.Text.StringBuilder(1024)
			If Not IsNothing(t) Then sb.Append(t.ToString())
			sb.Append(vbCrLf)
			If Not IsNothing(method) Then sb.Append(method)
			sb.Append(vbCrLf)
			If Not IsNothing(requestedCols) Then sb.Append(requestedCols.SerializeToXml("S1").OuterXml())
			sb.Append(vbCrLf)
			If Not IsNothing(workingSelCols) Then sb.Append(workingSelCols.SerializeToXml("S2").OuterXml())
			sb.Append(vbCrLf)
			If Not IsNothing(distinctSelCols) Then sb.Append(distinctSelCols.SerializeToXml("S3").OuterXml())
			sb.Append(vbCrLf)
			If Not IsNothing(filter) Then sb.Append(filter.SerializeToXml("F").OuterXml())
			sb.Append(vbCrLf)
			If Not IsNothing(orderBy) Then sb.Append(orderBy.SerializeToXml("O").OuterXml())
			sb.Append(vbCrLf)
			sb.Append(pageIndex)
			sb.Append(vbCrLf)
			sb.Append(pageSize)

			Return sb.ToString
		End Function


		Public Function CacheList( _
					ByVal hashkey As String, _
					ByVal listData As Pair, _
					ByVal bReplaceExistingObject As Boolean, _
					ByVal bThrowOnError As Boolean _
					) As Boolean

			Try
				' A Nothing hashkey makes the Hashtable throw ArgumentNullException, which is
				' logged and returned as False unless bThrowOnError is set. An existing key
				' without bReplaceExistingObject leaves the cache unchanged and returns False.
				' listData may be Nothing and is stored as it is.
				If Not ListCache.ContainsKey(hashkey) Then
					ListCache.Add(hashkey, listData)
					Return True
				Else
					If bReplaceExistingObject Then
						ListCache.Remove(hashkey)
						ListCache.Add(hashkey, listData)
						Return True
					End If
				End If

			Catch ex As Exception

				' Log and re-throw errors if requested
				' -----------------------------
				ex = New Exception("Unable to update the transaction record cache.", ex)
				Dim msg As String = String.Format( _
					"Error in {0}.CacheList({1}, {2}, {3}, {4})", _
						Me.GetType().ToString(), _
						hashkey, _
						IIf(IsNothing(listData), "Nothing", "Pair"), _
						bReplaceExistingObject, _
						bThrowOnError) + vbCrLf + ex.ToString()
				MiscUtils.LogGalvaVikEvent(msg, EventLogEntryType.Warning)
				If bThrowOnError Then
					Throw ex
				End If
			End Try

			Return False
		End Function

		'	<summary>
		'	Calls CacheList() with bThrowOnError = False.
		'	</summary>
		'	<remarks>
		'	Any errors that may occur are logged with the Event Log and
		'	errors are suppressed, but detailed error messages are not
		'	returned to the caller.
		'    </remarks>
		Public Function CacheList(ByVal hashkey As String, ByVal list As Pair, ByVal bReplaceExistingObject As Boolean) As Boolean
			Return Me.CacheList(hashkey, list, bReplaceExistingObject, False)
		End Function

		Public Function GetCachedList(ByVal hashkey As String) As Pair
			' Returns Nothing for a missing key; a Nothing key throws.
			Return CType(ListCache.Item(hashkey), Pair)
		End Function

		Public Sub ClearCachedLists()
			Me.ListCache.Clear()
		End Sub

		Public Function CacheDrillDown( _
				ByVal hashkey As String, _
				ByVal drillDownData As Pair, _
				ByVal bReplaceExistingObject As Boolean, _
				ByVal bThrowOnError As Boolean) As Boolean

			Try
				' Same rules as CacheList: a duplicate key is replaced only when
				' bReplaceExistingObject is set, and errors are logged as warnings.
				If Not DrillDownCache.ContainsKey(hashkey) Then
					DrillDownCache.Add(hashkey, drillDownData)
					Return True
				Else
					If bReplaceExistingObject Then
						DrillDownCache.Remove(hashkey)
						DrillDownCache.Add(hashkey, drillDownData)
						Return True
					End If
				End If

			Catch ex As Exception

				' Log and re-throw errors if requested
				ex = New Exception("Unable to update the transaction record cache.", ex)
				Dim msg As String = String.Format( _
					"Error in {0}.CacheDrillDown({1}, {2}, {3}, {4})", _
						Me.GetType().ToString(), _
						hashkey, _
						IIf(IsNothing(drillDownData), "Nothing", "Pair"), _
						bReplaceExistingObject, _
						bThrowOnError) + vbCrLf + ex.ToString()
				MiscUtils.LogGalvaVikEvent(msg, EventLogEntryType.Warning)
				If bThrowOnError Then
					Throw ex
				End If
			End Try

			Return False

		End Function

		Public Function GetCachedDrillDown(ByVal hashkey As String) As Pair
			' Returns Nothing for a missing key.
			Return CType(DrillDownCache.Item(hashkey), Pair)
		End Function

		Public Sub ClearCachedDrillDowns()
			Me.DrillDownCache.Clear()
		End Sub

#End Region

#Region "DBCommand Execution (Tracing and Logging)"
		''' <summary>
		'''		Executes the <see cref="IDbCommand"/> and calls either ExecuteReader
		'''		or ExecuteNonQuery to return the appropriate results. Will trace and
		'''		log details of the execution of the command as controlled by application
		'''		settings.
		''' </summary>
		''' <param name="command">The command to execute.</param>
		''' <returns>
		'''		The results of executing the command.
		''' </returns>
		''' <seealso cref="IDbCommand.ExecuteNonQuery">IDbCommand.ExecuteNonQuery</seealso>
		Public Shared Function ExecuteNonQuery(ByVal command As IDbCommand) As Integer

			' Check if logging and/or tracing is enabled.
			' Bail early if neither one is enabled.
			Dim bTraceEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsTraceDbCommandEnabled()
			Dim bLogEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsLogDbCommandEnabled()
			If Not bTraceEnabled AndAlso Not bLogEnabled Then
				' With neither tracing nor logging enabled, the command runs untimed and its
				' exceptions pass through untouched.
				Return command.ExecuteNonQuery()
			End If

			' Logging and/or tracing is enabled so do it
			Dim timer As New IntervalTimer
			Dim bExecutedSuccessfully As Boolean

			bExecutedSuccessfully = True
			Try
				timer.Start()
				Try
					Return command.ExecuteNonQuery()
				Finally
					' The timer stops before the outer Catch or Finally runs, so both success and
					' failure entries record only the command's own duration.
					timer.Stop()
				End Try

			Catch ex As Exception

				' Marks the failure so the Finally does not also write a success entry for the
				' same call.
				bExecutedSuccessfully = False

				If bTraceEnabled OrElse bLogEnabled Then
					LogDbCommandExecution(command, Nothing, ex, timer.GetStartTime(), timer.GetTimeSpan())
				End If

				' DO NOT swallow exception here.
				' The exception thrown from the method call is the appropriate exception
				' to throw from SqlTransaction.ExecuteNonQuery
				Throw

			Finally
				If bTraceEnabled OrElse bLogEnabled Then
					If bExecutedSuccessfully Then
						' A Return inside the Try still runs this Finally, so success is logged
						' after the command returns. For a reader, that is before any rows are
						' read.
						LogDbCommandExecution(command, Nothing, Nothing, timer.GetStartTime(), timer.GetTimeSpan())
					End If
				End If
			End Try

		End Function
		''' <summary>
		'''		Executes the <see cref="IDbCommand"/> and calls either ExecuteReader
		'''		or ExecuteNonQuery to return the appropriate results. Will trace and
		'''		log details of the execution of the command as controlled by application
		'''		settings.
		''' </summary>
		''' <param name="command">The command to execute.</param>
		''' <returns>
		'''		The results of executing the command.
		''' </returns>
		''' <seealso cref="IDbCommand.ExecuteReader()">IDbCommand.ExecuteReader</seealso>
		Public Shared Function ExecuteReader(ByVal command As IDbCommand) As IDataReader
			' CommandBehavior.Default is still passed on, so a reader's summary always carries a
			' CommandBehavior section.
			Return ExecuteReader(command, CommandBehavior.Default)
		End Function


		''' <summary>
		'''		Executes the <see cref="IDbCommand"/> and calls either ExecuteReader
		'''		or ExecuteNonQuery to return the appropriate results. Will trace and
		'''		log details of the execution of the command as controlled by application
		'''		settings.
		''' </summary>
		''' <param name="command">The command to execute.</param>
		''' <param name="behavior">One of the CommandBehavior values that can be passed to the
		''' method to set the connection closure behavior after the method execution completes.</param>
		''' <returns>
		''' The results of executing the command.
		''' </returns>
		''' <seealso cref="IDbCommand.ExecuteReader(CommandBehavior)">IDbCommand.ExecuteReader(CommandBehavior)</seealso>
		Public Shared Function ExecuteReader(ByVal command As IDbCommand, ByVal behavior As CommandBehavior) As IDataReader

			' Check if logging and/or tracing is enabled.
			' Bail early if neither one is enabled.
			Dim bTraceEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsTraceDbCommandEnabled()
			Dim bLogEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsLogDbCommandEnabled()
			If Not bTraceEnabled AndAlso Not bLogEnabled Then
				Return command.ExecuteReader(behavior)
			End If

			' Logging and/or tracing is enabled so do it
			Dim timer As New IntervalTimer
			Dim bExecutedSuccessfully As Boolean

			bExecutedSuccessfully = True
			Try
				timer.Start()
				Try
					Return command.ExecuteReader(behavior)
				Finally
					timer.Stop()
				End Try

			Catch ex As Exception

				bExecutedSuccessfully = False

				If bTraceEnabled OrElse bLogEnabled Then
					LogDbCommandExecution(command, behavior, ex, timer.GetStartTime(), timer.GetTimeSpan())
				End If

				' DO NOT swallow exception here.
				' The exception thrown from the method call is the appropriate exception
				' to throw from SqlTransaction.ExecuteReader
				Throw

			Finally
				If bTraceEnabled OrElse bLogEnabled Then
					If bExecutedSuccessfully Then
						LogDbCommandExecution(command, behavior, Nothing, timer.GetStartTime(), timer.GetTimeSpan())
					End If
				End If
			End Try

		End Function

		' This method will use the application settings to log control logging
		' of the command execution. If a logging target is not configured then
		' the event log is assumed as the target.
		Private Shared Sub LogDbCommandExecution( _
				ByVal command As IDbCommand, _
				ByVal behavior As Object, _
				ByVal ex As Exception, _
				ByVal startTime As DateTime, _
				ByVal duration As TimeSpan)

			' Wrap everything in a try catch because this is a utility routine which should
			' be extremely fault tolerant and never cause the calling code to have any problems.
			Try
				' Settings are read again here, so the values at logging time decide what gets
				' written.
				Dim bTraceEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsTraceDbCommandEnabled()
				Dim bLogEnabled As Boolean = GalvaVik.Base.Utils.TraceUtils.IsLogDbCommandEnabled()
				If Not bTraceEnabled AndAlso Not bLogEnabled Then
					Return
				End If

				' Prepare info about logging target
				Dim summary As String
				Dim targetPath As String = Nothing

				summary = CreateSummary(command, behavior, ex, startTime, duration)

				' Now do the actual logging or tracing
				Dim bExecutedSuccessfully As Boolean
				bExecutedSuccessfully = IsNothing(ex)

				If bTraceEnabled Then
					GalvaVik.Base.Utils.TraceUtils.Trace_DbCommandExecution(bExecutedSuccessfully, duration, summary, Nothing)
				End If

				' If logging target is explicitly set to "event" or if no logging target is set (in which case the
				' default value of "event" is assumed) then write to the application's event log.
				If bLogEnabled AndAlso IsNothing(targetPath) Then
					' targetPath stays Nothing, so enabled logging always writes the summary to
					' the event log at Information level.
					MiscUtils.LogGalvaVikEvent(summary, EventLogEntryType.Information)
				End If

			Catch ex2 As Exception
				' A failure while building or writing the summary is logged as a warning and never
				' reaches the command's caller.
				Dim msg As String
				msg = String.Format("Error in SqlTransaction.LogDbCommandExecution(...):{0}{1}", vbCrLf, ex2.ToString)
				MiscUtils.LogGalvaVikEvent(msg, EventLogEntryType.Warning)
			End Try

		End Sub

		' Create a summary of the current command. This method will include all relevant pieces of info
		' about the command in a string suitable for displaying to the user (in the event log for example)
		Friend Shared Function CreateSummary( _
				ByVal command As IDbCommand, _
				ByVal behavior As Object, _
				ByVal ex As Exception, _
				ByVal startTime As DateTime, _
				ByVal duration As TimeSpan) As String

			Dim sb As Text.StringBuilder = New Text.StringBuilder(1024)
			Dim behaviorVal As CommandBehavior

			sb.Append("SQL Command Executed:")
			sb.Append(vbCrLf)

			' Milliseconds are padded to three digits, so 7 ms prints as ".007".
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Executed at", startTime.ToString("s") & "." & startTime.Millisecond.ToString("000"))
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Execution duration", duration.TotalMilliseconds & "ms")
			sb.Append(vbCrLf)

			If Not IsNothing(ex) Then
				sb.Append("Exception Details:")
				sb.Append(vbCrLf)
				sb.Append(ex.ToString())
				sb.Append(vbCrLf)
				sb.Append(vbCrLf)
			End If

			' Nothing means the call came from ExecuteNonQuery. A reader always passes a value,
			' because Default is a real behavior and could not stand for "none".
			If Not IsNothing(behavior) Then
				behaviorVal = CType(behavior, CommandBehavior)
				sb.Append("CommandBehavior:")
				sb.Append(vbCrLf)
				sb.Append(behaviorVal.ToString())
				sb.Append(vbCrLf)
				sb.Append(vbCrLf)
			End If

			sb.Append("Command Details:")
			sb.Append(vbCrLf)
			sb.Append(CreateSummary(command))
			sb.Append(vbCrLf)

			Return sb.ToString.Trim
		End Function

		' Create a summary of the current command. This method will include all relevant pieces of info
		' about the command in a string suitable for displaying to the user (in the event log for example)
		Friend Shared Function CreateSummary(ByVal command As IDbCommand) As String

			' A Nothing command throws here; when called from LogDbCommandExecution, that becomes
			' a logged warning.
			If IsNothing(command) Then
				Throw New System.ArgumentNullException("command")
			End If

			Dim sb As Text.StringBuilder = New Text.StringBuilder(1024)
			Dim param As IDataParameter
			Dim dbParam As IDbDataParameter
			Dim objValue As Object
			Dim paramValue As Object
			Dim paramIndex As Integer
			Dim ex As Exception

			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "ToString()", command.ToString())
			sb.AppendFormat("{2}:{0}{1}{3}{0}", vbCrLf, vbTab, "CommandText", command.CommandText)
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "CommandTimeout", command.CommandTimeout)
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "CommandType", command.CommandType)
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Connection", command.Connection)
			' command.Connection must be set. A Nothing connection throws here, and the caller
			' then logs a warning instead of the summary.
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Connection.Database", command.Connection.Database)
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Connection.State", command.Connection.State)
			sb.AppendFormat("{2}:{1}{3}{0}", vbCrLf, vbTab, "Parameter Count", command.Parameters.Count)

			If command.Parameters.Count > 0 Then
				objValue = command.Parameters.Item(0)
				paramIndex = 0
				For Each objValue In command.Parameters
					sb.AppendFormat("Parameter #{1}:{0}", vbCrLf, paramIndex)

					' Each parameter has its own Try, so a failing parameter keeps the lines
					' already written for it, adds an error note, and the remaining parameters are
					' still listed.
					Try
						sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".ToString()", objValue.ToString())

						If TypeOf objValue Is IDataParameter Then
							param = CType(objValue, IDataParameter)
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".DbType", param.DbType())
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".Direction", param.Direction)
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".IsNullable", param.IsNullable)
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".ParameterName", param.ParameterName)

							' Some of these next lines are a bit kooky. AppendFormat is an overloaded method
							' and it gets nuts deciding which overload to use if there is a param of type object
							' so we assign it to an object variable here, force it to a String, and pass that object
							' variable to AppendFormat.
							paramValue = param.Value()
							' DBNull becomes Nothing, which converts to an empty value. A value
							' with no String conversion throws InvalidCastException into the Catch
							' below.
							If IsDBNull(paramValue) Then
								paramValue = Nothing
							End If
							sb.AppendFormat("{1}{2}:{0}{1}{1}{3}{0}", vbCrLf, vbTab, ".Value", CType(paramValue, String))
						End If

						If TypeOf objValue Is IDbDataParameter Then
							dbParam = CType(objValue, IDbDataParameter)
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".Precision", dbParam.Precision())
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".Scale", dbParam.Scale())
							sb.AppendFormat("{1}{2}:{1}{3}{0}", vbCrLf, vbTab, ".Size", dbParam.Size())
						End If

					Catch ex
						sb.AppendFormat("Error logging info for Parameter #{1}:{0}{2}{0}", vbCrLf, paramIndex, ex.ToString)
					End Try
					paramIndex += 1
				Next
			End If

			' Trim removes the trailing CrLf left by the last line.
			Return sb.ToString.Trim
		End Function

#End Region


		' Class to insure that each Thread would have its own SqlTransaction object

		Private Class SqlTransactionPool
			''' <summary>
			''' Summary of ThreadInstance.
			''' </summary>
			<ThreadStatic()> _
			Private Shared _ThreadInstance As SqlTransaction

			''' <summary>
			''' Private constructor: only the shared members are used, and the per-thread slot is
			''' the only state.
			''' </summary>
			Private Sub New()
				'   Prevent any one else instantiating
			End Sub

			Public Shared Property ThreadInstance() As SqlTransaction
				Get
					Return (_ThreadInstance)
				End Get
				Set(ByVal Value As SqlTransaction)
					_ThreadInstance = Value
				End Set
			End Property

			Public Shared Function GetOrCreateTransaction() As SqlTransaction
				' The field is ThreadStatic, so each thread has its own slot. An instance that is
				' never released stays on the thread and is handed to later work running on that
				' same thread.
				If IsNothing(_ThreadInstance) Then
					_ThreadInstance = New SqlTransaction()
					' Thread.Name is Nothing for an unnamed thread, so ThreadId can be Nothing.
					_ThreadInstance.ThreadId() = System.Threading.Thread.CurrentThread.Name
				End If
				Return _ThreadInstance
			End Function
		End Class

	End Class
	'############################################################################################
	'######################### End of the SqlTransaction Class #################################
	'############################################################################################

End Namespace
