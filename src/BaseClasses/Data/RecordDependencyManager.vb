' Keeps a queue of dependency objects that tie a dependent record to the save events of an
' independent record. A dependency either copies a column value into the dependent record or saves
' the dependent record. Each Create method builds its dependency already enabled, so the handler
' is attached to the independent record's SavingData event (before its save) or SavedData event
' (after its save) at the moment of creation. The foreign-key variant checks its arguments and
' then creates one column-copy dependency per key column. RemoveAllDependencies disposes every
' queued dependency, which detaches its handler, so nothing fires after that call.
Imports System
Imports System.Collections

Namespace BaseClasses.Data


	Public Class RecordDependencyManager


#Region " Private Class objects/variables: "
		''' <summary>
		''' Every entry must implement IDisposable, because RemoveAllDependencies casts each one to
		''' it when clearing the queue.
		''' </summary>
		Private _Dependencies As Queue
#End Region

#Region "Class Constructor: "
		''' <summary>
		''' Build a new BaseClasses.Data.RecordDependencyManager object.
		''' </summary>
		Public Sub New()
			MyBase.New()
			' Starts with zero capacity and grows as dependencies are enqueued.
			Me._Dependencies = New Queue(0)
			Return
		End Sub
#End Region

#Region " Helper Properties: "
		Private ReadOnly Property Dependencies() As Queue
			Get
				Return Me._Dependencies
			End Get
		End Property
#End Region

#Region "Public methods"
		''' <summary>
		''' Dependencies are disposed in the order they were created, which unhooks each one from
		''' its independent record's events. TrimToSize then releases the queue's spare capacity.
		''' </summary>
		Public Sub RemoveAllDependencies()
			Do While Me.Dependencies.Count > 0
				CType(Me.Dependencies.Dequeue(), IDisposable).Dispose()
			Loop
			Me.Dependencies.TrimToSize()
			Return
		End Sub
		''' <summary>
		''' When the independent record raises its chosen save event, the dependent record's Save is
		''' called. With bActivateBeforeSave set, this happens inside the independent record's
		''' SavingData handling.
		''' </summary>
		Public Sub CreateSaveOtherRecordFirstDependency(ByVal dependentRecord As IRecord, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean)
			Dim dependency As SaveOtherRecordFirstDependency = New RecordDependencyManager.SaveOtherRecordFirstDependency(dependentRecord, independentRecord, bActivateBeforeSave, True)
			Me.Dependencies.Enqueue(dependency)
			Return
		End Sub
		''' <summary>
		''' On the chosen save event, the independent column's current value is written into the
		''' dependent column.
		''' </summary>
		Public Sub CreateUpdateColumnValueDependency(ByVal dependentRecord As IRecord, ByVal dependentRecordColumn As BaseColumn, ByVal independentRecord As IRecord, ByVal independentRecordColumn As BaseColumn, ByVal bActivateBeforeSave As Boolean)
			Dim dependency As UpdateColumnValueDependency = New RecordDependencyManager.UpdateColumnValueDependency(dependentRecord, dependentRecordColumn, independentRecord, independentRecordColumn, bActivateBeforeSave, True)
			Me.Dependencies.Enqueue(dependency)
			Return
		End Sub
		''' <summary>
		''' Validates everything up front, so a bad key or record throws before any dependency is
		''' queued.
		''' </summary>
		Public Sub CreateUpdateForeignKeyValueDependency(ByVal dependentRecord As IRecord, ByVal dependentRecordKey As ForeignKey, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean)

			If IsNothing(dependentRecord) Then
				Throw New ArgumentNullException("dependentRecord")
			End If
			If IsNothing(independentRecord) Then
				Throw New ArgumentNullException("independentRecord")
			End If
			If IsNothing(dependentRecordKey) Then
				Throw New ArgumentNullException("dependentRecordKey")
			End If
			If Not TypeOf independentRecord Is ISavesData Then
				Throw New ArgumentException("object must implement the BaseClasses.ISavesData interface", "independentRecord")
			End If
			' The key must point at the independent record's table; otherwise the parent-column
			' lookup below would not match that record's columns.
			If Not TableDefinition.Equals(dependentRecordKey.PrimaryKeyTableDefinition, independentRecord.TableAccess.TableDefinition) Then
				Throw New ArgumentException("The foreign key's parent table is different than the independentRecord's table.", "dependentRecordKey")
			End If

			Dim bTypesMatch = True
			If bTypesMatch Then
				Dim keyValue As KeyValue = dependentRecord.GetValue(dependentRecordKey)
			End If
			' For a two-column key, two column-copy dependencies are queued, each copying its
			' parent column into the matching foreign-key column.
			For Each dependentRecordColumnExpression In dependentRecordKey.Columns
				Dim fk_col As BaseColumn = CType(dependentRecordColumnExpression, BaseColumn)
				Dim pk_col As BaseColumn = dependentRecordKey.GetParentColumn(fk_col)
				Me.CreateUpdateColumnValueDependency(dependentRecord, fk_col, independentRecord, pk_col, bActivateBeforeSave)
			Next
			Return
		End Sub
#End Region

		''' <summary>
		''' Copies one column from the independent record to the dependent record when the
		''' independent record saves.
		''' </summary>
		Private NotInheritable Class UpdateColumnValueDependency
			Implements IDisposable
#Region "Properties"
			''' <summary>
			''' Starts False so that SetEnabled(True) in the constructor does not return early and
			''' actually attaches the handler.
			''' </summary>
			Private _IsEnabled As Boolean = False
			Public ReadOnly Property IsEnabled() As Boolean
				Get
					Return Me._IsEnabled
				End Get
			End Property

			Private _DependentRecord As IRecord
			Public ReadOnly Property DependentRecord() As IRecord
				Get
					Return Me._DependentRecord
				End Get
			End Property

			Private _DependentRecordColumn As BaseColumn
			Public ReadOnly Property DependentRecordColumn() As BaseColumn
				Get
					Return Me._DependentRecordColumn
				End Get
			End Property

			Private _IndependentRecord As IRecord
			Public ReadOnly Property IndependentRecord() As IRecord
				Get
					Return Me._IndependentRecord
				End Get
			End Property

			Private _IndependentRecordColumn As BaseColumn
			Public ReadOnly Property IndependentRecordColumn() As BaseColumn
				Get
					Return Me._IndependentRecordColumn
				End Get
			End Property

			Private _IsActivateBeforeSave As Boolean
			Public ReadOnly Property IsActivateBeforeSave() As Boolean
				Get
					Return Me._IsActivateBeforeSave
				End Get
			End Property
#End Region

			Public Sub New(ByVal dependentRecord As IRecord, ByVal dependentRecordColumn As BaseColumn, ByVal independentRecord As IRecord, ByVal independentRecordColumn As BaseColumn, ByVal bActivateBeforeSave As Boolean, ByVal bEnableImmediately As Boolean)
				MyBase.New()
				If IsNothing(dependentRecord) Then
					Throw New ArgumentNullException("dependentRecord")
				End If
				If IsNothing(independentRecord) Then
					Throw New ArgumentNullException("independentRecord")
				End If
				If IsNothing(dependentRecordColumn) Then
					Throw New ArgumentNullException("dependentRecordColumn")
				End If
				If IsNothing(independentRecordColumn) Then
					Throw New ArgumentNullException("independentRecordColumn")
				End If
				If Not TypeOf independentRecord Is ISavesData Then
					Throw New ArgumentException("Object must implement the BaseClasses.ISavesData interface", "independentRecord")
				End If

				Me._DependentRecord = dependentRecord
				Me._DependentRecordColumn = dependentRecordColumn
				Me._IndependentRecord = independentRecord
				Me._IndependentRecordColumn = independentRecordColumn
				Me._IsActivateBeforeSave = bActivateBeforeSave
				If bEnableImmediately Then
					Me.SetEnabled(True)
				End If
				Return
			End Sub

			''' <summary>
			''' Setting the current state again does nothing, so handlers are never added twice.
			''' IsActivateBeforeSave is fixed at construction, so removal always targets the same
			''' event that was subscribed.
			''' </summary>
			Public Sub SetEnabled(ByVal b As Boolean)
				If b = Me.IsEnabled Then
					Return
				Else
					Me._IsEnabled = b
					' The cast succeeds because the constructor rejects records that do not
					' implement ISavesData.
					Dim savesData As ISavesData = CType(Me._IndependentRecord, ISavesData)
					If b Then
						If Me._IsActivateBeforeSave Then
							AddHandler savesData.SavingData, AddressOf Me.IndependentRecord_SavingRecord
						Else
							AddHandler savesData.SavedData, AddressOf Me.IndependentRecord_SavedRecord
						End If
					Else
						If Me._IsActivateBeforeSave Then
							RemoveHandler savesData.SavingData, AddressOf Me.IndependentRecord_SavingRecord
						Else
							RemoveHandler savesData.SavedData, AddressOf Me.IndependentRecord_SavedRecord
						End If
					End If
				End If
				Return
			End Sub

			Public Sub IndependentRecord_SavingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
				' If an earlier handler has already cancelled the save, the value is not copied.
				If e.Cancel Then Return
				Me.OnActivate()
				Return
			End Sub
			Public Sub IndependentRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
				Me.OnActivate()
				Return
			End Sub


			''' <summary>
			''' A raised event can still reach this method after disabling, so this guard stops the
			''' copy.
			''' </summary>
			Private Sub OnActivate()
				If Not Me.IsEnabled Then Return
				' Reads the value at event time, so changes made to the independent record before
				' the save are carried over.
				Dim independentValue As ColumnValue = Me.IndependentRecord.GetValue(Me.IndependentRecordColumn)
				Me.DependentRecord.SetValue(independentValue, Me.DependentRecordColumn)
				Return
			End Sub

			''' <summary>
			''' Detaches the event handler. A second call finds the dependency already disabled and
			''' returns.
			''' </summary>
			Public Sub Dispose() Implements IDisposable.Dispose
				Me.SetEnabled(False)
				Return
			End Sub
		End Class

		''' <summary>
		''' Saves the dependent record whenever the independent record raises its chosen save event.
		''' Enabling, disabling and disposal work the same way as in the column-copy dependency.
		''' </summary>
		Private NotInheritable Class SaveOtherRecordFirstDependency
			Implements IDisposable
#Region "Properties"
			Private _IsEnabled As Boolean = False
			Public ReadOnly Property IsEnabled() As Boolean
				Get
					Return Me._IsEnabled
				End Get
			End Property

			Private _DependentRecord As IRecord
			Public ReadOnly Property DependentRecord() As IRecord
				Get
					Return Me._DependentRecord
				End Get
			End Property

			Private _IndependentRecord As IRecord
			Public ReadOnly Property IndependentRecord() As IRecord
				Get
					Return Me._IndependentRecord
				End Get
			End Property

			Private _IsActivateBeforeSave As Boolean
			Public ReadOnly Property IsActivateBeforeSave() As Boolean
				Get
					Return Me._IsActivateBeforeSave
				End Get
			End Property
#End Region

			Public Sub New(ByVal dependentRecord As IRecord, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean, ByVal bEnableImmediately As Boolean)
				MyBase.New()
				If IsNothing(dependentRecord) Then
					Throw New ArgumentNullException("dependentRecord")
				End If
				If IsNothing(independentRecord) Then
					Throw New ArgumentNullException("independentRecord")
				End If
				If Not TypeOf independentRecord Is ISavesData Then
					Throw New ArgumentException("Object must implement the BaseClasses.ISavesData interface", "independentRecord")
				End If

				Me._DependentRecord = dependentRecord
				Me._IndependentRecord = independentRecord
				Me._IsActivateBeforeSave = bActivateBeforeSave
				If bEnableImmediately Then
					Me.SetEnabled(True)
				End If
				Return
			End Sub

			Public Sub SetEnabled(ByVal b As Boolean)
				If b = Me.IsEnabled Then
					Return
				Else
					Me._IsEnabled = b
					Dim savesData As ISavesData = CType(Me._IndependentRecord, ISavesData)
					If b Then
						If Me._IsActivateBeforeSave Then
							AddHandler savesData.SavingData, AddressOf Me.IndependentRecord_SavingRecord
						Else
							AddHandler savesData.SavedData, AddressOf Me.IndependentRecord_SavedRecord
						End If
					Else
						If Me._IsActivateBeforeSave Then
							RemoveHandler savesData.SavingData, AddressOf Me.IndependentRecord_SavingRecord
						Else
							RemoveHandler savesData.SavedData, AddressOf Me.IndependentRecord_SavedRecord
						End If
					End If
				End If
				Return
			End Sub

			Public Sub IndependentRecord_SavingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
				' A save that an earlier handler has already cancelled does not trigger the
				' dependent record's save.
				If e.Cancel Then Return
				Me.OnActivate()
				Return
			End Sub
			Public Sub IndependentRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
				Me.OnActivate()
				Return
			End Sub

			Private Sub OnActivate()
				If Not Me.IsEnabled Then Return

				' Runs inside the independent record's event handling, so an exception here
				' propagates into that save call.
				Me.DependentRecord.Save()

				Return
			End Sub

			Public Sub Dispose() Implements IDisposable.Dispose
				Me.SetEnabled(False)
				Return
			End Sub
		End Class
	End Class

End Namespace
