#Region " Imports "

Imports System
Imports System.Web
Imports System.Collections
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Security.Permissions
Imports System.Text.RegularExpressions

Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports BaseClasses.Utils
Imports BaseClasses.Data.SqlProvider


#End Region

Namespace BaseClasses.Data


	''' <summary>
	''' Stores metadata describing a database table.
	''' </summary>
	<Serializable()> _
	Public Class TableDefinition

#Region "Constants"

		''' <summary>
		''' The alias to use for the signed in user id when evaluating current 
		''' user based key values for key columns.
		''' </summary>
		''' <remarks>
		''' The provider code is usually responsible for substituting the correct
		''' value.
		''' </remarks>
		Friend Const SIGNED_IN_USER_ID_ALIAS As String = "SignedInUserID"

#End Region

#Region " Shared Methods "

		''' <summary>
		''' Converts a string to a TableTypes value.
		''' </summary>
		''' <param name="s">A string.</param>
		''' <returns>The TableTypes value corresponding to s.</returns>
		''' <exception cref="System.ArgumentException">s is not the name of a TableTypes value.</exception>
		Public Shared Function ToTableType(ByVal s As String) As TableTypes

			Try
				' Spaces become underscores and then every underscore is dropped, and the parse
				' ignores case. So "workflow journal", "Workflow_Journal" and "WORKFLOWJOURNAL"
				' all give WorkflowJournal, and "User View" gives UserView. A Nothing s fails on
				' Replace inside the Try, so it also comes out as an ArgumentException.
				Dim parsedType As TableTypes = CType([Enum].Parse(GetType(TableTypes), s.Replace(" ", "_").Replace("_", ""), True), TableTypes)
				Return parsedType
			Catch ex As Exception
				' The failure from the parse is kept as the inner exception, so the cause stays
				' visible.
				Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(TableTypes)), "s", ex)
			End Try

		End Function

#End Region

#Region " Class Member Declarations "

		''' <summary>
		''' All guarded setters throw InvalidOperationException once this is True. PagingMethod,
		''' InUse, VirtualFromClauseTable, VirtualFromClauseTableAlias and AdapterMetaData have no
		''' guard, so they stay settable on a read-only instance.
		''' </summary>
		Private _IsReadOnly As Boolean = False

		Private _TableType As TableTypes
		Private _Columns As ColumnList = New ColumnList()
		Private _DefaultKey As PrimaryKey
		Private _DefaultSort As OrderBy
		Private _PrimaryKey As PrimaryKey
		Private _CheckSum As CheckSum
		Private _ForeignKeys As ArrayList = New ArrayList()
		Private _Owner As String
		Private _Name As String
		Private _ConnectionName As String
		Private _TableCodeName As String
		Private _TableAliasName As String
		Private _TableClassName As String
		Private _TableStoredProcPrefix As String
		''' <summary>
		''' This is not serialized, so a deserialized instance builds its BaseTable again on the
		''' next CreateBaseTable call.
		''' </summary>
		<NonSerialized()> _
		Private _BaseTable_Cached As BaseTable = Nothing
		Private _IsAllowsRecordCreation As Boolean
		Private _IsAllowsRecordDeletion As Boolean
		Private _IsAllowsRecordModification As Boolean
		Private _IsAllowsRecordViewing As Boolean
		Private _PagingMethod As String
		Private _InUse As Boolean
		' These exist so that we can access the virtual from clause property 
		' in this metadata file even though this property is defined in 
		' the Runtime qo.aspx file.
		Private _VirtualFromClauseTable As TableDefinition
		Private _VirtualFromClauseTableAlias As String
        Private _AdapterMetaData As AdapterMetaData



#End Region

#Region "Constructors"

        ''' <summary>
        ''' Constructs a TableDefinition with no columns and no keys.
        ''' </summary>
        ''' 
        Public Sub New()
			'
			' Set read-level flag first, otherwise property designated as write will throw an error
			'
            SetReadOnly(False)
        End Sub

		''' <summary>
		''' Constructs a TableDefinition with the given properties.
		''' </summary>
		''' <param name="tableType">The type of the table.</param>
		''' <param name="name">The name of the table.</param>
		''' <param name="columns">The columns in the table.</param>
		''' <param name="isReadonly">If true, the set methods for the returned
		''' object's properties will throw a InvalidOperationException.</param>
		Public Sub New(ByVal tableType As TableTypes, ByVal name As String, ByVal columns() As BaseColumn, ByVal isReadonly As Boolean)

			' The field is set directly, but Name and Columns go through their setters. Those
			' succeed only because _IsReadOnly is still False until SetReadOnly runs last.
			_TableType = tableType
			Me.Name = name
			Me.Columns = columns

			SetReadOnly(isReadonly)
		End Sub

		''' <summary>
		''' Constructs a TableDefinition as a copy of an existing TableDefinition.
		''' </summary>
		''' <param name="table">A TableDefinition to copy basic table information from. This method copies only members with primitive types.</param>
		''' <param name="isReadonly">If true, the set methods for the returned
		''' object's properties will throw a InvalidOperationException.</param>
		''' <remarks>
		''' This is primarily used to create modifiable copies of ReadOnly TableDefinitions.
		''' </remarks>
		Public Sub New(ByVal table As TableDefinition, ByVal isReadonly As Boolean)
			' This runs the parameterless constructor first, so the instance is mutable while the
			' guarded setters below run.
			MyClass.New()

			'
			' Copy basic table metadata
			'
			Me.TableType = table.TableType
			Me.Name = table.Name
			Me.TableCodeName = table.TableCodeName
			Me.TableAliasName = table.TableAliasName

			' The source's columns are added to this instance's own ColumnList, so later adds or
			' removes on one list do not change the other.
			Me.Columns = table.Columns
			Me.PrimaryKey = table.PrimaryKey
			' These fields are assigned directly, so this copy and the source hold the same
			' ForeignKeys ArrayList. A key added to one shows in the other. Owner, ConnectionName,
			' TableClassName, TableStoredProcPrefix, DefaultKey, DefaultSort, the virtual
			' from-clause members and AdapterMetaData are not copied.
			Me._CheckSum = table.CheckSum
			Me._ForeignKeys = table.ForeignKeys
			Me.IsAllowsRecordCreation = table.IsAllowsRecordCreation
			Me.IsAllowsRecordDeletion = table.IsAllowsRecordDeletion
			Me.IsAllowsRecordModification = table.IsAllowsRecordModification
			Me.IsAllowsRecordViewing = table.IsAllowsRecordViewing
			Me.PagingMethod = table.PagingMethod
			Me.InUse = table.InUse

			' This must come last, because every guarded setter above would throw once the
			' instance is read-only.
			SetReadOnly(isReadonly)

		End Sub

#End Region

#Region "IsReadOnly Property and supporting code"

		''' <summary>
		''' Returns true if this object is marked as read only.
		''' </summary>
		Public ReadOnly Property IsReadOnly() As Boolean
			Get
				Return _IsReadOnly
			End Get
		End Property

		''' <summary>
		''' Marks this object as read only or mutable.
		''' </summary>
		''' <param name="b">Pass in true to set as readonly and false
		''' to set as mutable.</param>
		Protected Sub SetReadOnly(ByVal b As Boolean)
			_IsReadOnly = b
		End Sub

		''' <summary>
		''' Marks this object as read only.
		''' </summary>
		Public Sub SetReadOnly()
			SetReadOnly(True)
		End Sub

#End Region

#Region "Public Properties"

		''' <summary>
		''' The type of the table.
		''' </summary>
		Public Property TableType() As TableTypes
			Get
				Return _TableType
			End Get
			Set(ByVal Value As TableTypes)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_TableType = Value
			End Set
		End Property

		''' <summary>
		''' The ColumnList for this object. ColumnList is a helper class that 
		''' makes it easier to work with the columns in the table. 
		''' This property is a dynamically created representation of 
		''' the <see cref="BaseClasses.Data.TableDefinition.Columns"/> property.
		''' </summary>
		Public ReadOnly Property ColumnList() As ColumnList
			Get
				If (Me.IsReadOnly) Then
					' A read-only instance hands out a read-only wrapper. A mutable one returns
					' the internal list itself, so edits made through it change this table's
					' columns directly.
					Return ColumnList.ReadOnly(_Columns)
				Else
					Return _Columns
				End If
			End Get
		End Property

		Public ReadOnly Property IsHasWorkflow() As Boolean
			Get
				' This is always False for this class, whatever the TableType.
				Return False
			End Get
		End Property

		Public ReadOnly Property IsHasDefaultKey() As Boolean
			Get
				' Reading this can compute and cache an implicit default key as a side effect.
				Return Not IsNothing(Me.DefaultKey)
			End Get
		End Property

		Public ReadOnly Property IsHasPrimaryKey() As Boolean
			Get
				Return Not IsNothing(Me.PrimaryKey)
			End Get
		End Property

		''' <summary>
		''' The columns in the table.
		''' </summary>
        Public Property Columns() As BaseColumn()
            Get
                ' Each read builds the array from the list again; replacing elements in the
                ' returned array does not alter the table.
                Return _Columns.ToColumnArray()
            End Get
            Set(ByVal value As BaseColumn())
                If (Me.IsReadOnly) Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                ' The existing columns are cleared first, so assigning replaces the whole set
                ' rather than appending to it.
                _Columns.Clear()
                _Columns.AddRange(value)
            End Set
        End Property

        ''' <summary>
        ''' The default key. Must be either the primary key or be null.
        ''' </summary>
        Public Property DefaultKey() As PrimaryKey
            Get
                ' A primary key always takes precedence, so a DefaultKey that was set is used only
                ' while PrimaryKey is Nothing.
                If (Me.IsHasPrimaryKey) Then
                    Return Me.PrimaryKey
                End If

                ' The implicit key is cached in the field directly, even on a read-only instance.
                ' Column changes made after the first read do not refresh it.
                If IsNothing(_DefaultKey) Then
                    _DefaultKey = Me.GetImplicitDefaultKey()
                End If
                Return _DefaultKey
            End Get
            Set(ByVal Value As PrimaryKey)
                If (Me.IsReadOnly) Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                _DefaultKey = Value
            End Set
        End Property

        ''' <summary>
        ''' Used to specify what order to sort the values in if they are displayed
        ''' in a drop down, radio button list etc...This is in addition to specifying
        ''' the order in which ForeignKey columns are displayed.
        ''' </summary>
        Public Property DefaultSort() As OrderBy
            Get
                ' GetImplicitSortOrder never returns Nothing, so the first result is cached for
                ' good, even an empty one. Column changes made later do not refresh it.
                If IsNothing(_DefaultSort) Then
                    _DefaultSort = GetImplicitSortOrder()
                End If
                Return _DefaultSort
            End Get
            Set(ByVal Value As OrderBy)
                If (Me.IsReadOnly) Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                _DefaultSort = Value
            End Set
        End Property

		''' <summary>
		''' The primary key for the table.
		''' </summary>
		Public Property PrimaryKey() As Data.PrimaryKey
			Get
				Return _PrimaryKey
			End Get
			Set(ByVal Value As Data.PrimaryKey)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_PrimaryKey = Value
			End Set
		End Property


		Public Property CheckSum() As Data.CheckSum
			Get
				Return _CheckSum
			End Get
			Set(ByVal Value As Data.CheckSum)

				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_CheckSum = Value

			End Set
		End Property

		''' <summary>
		''' The foreign keys for the table. This list does not include the implicit
		''' foreign keys created as a result of record expansion.
		''' </summary>
		Public ReadOnly Property ForeignKeys() As ArrayList
			Get
				' The live list is returned even when read-only, so callers can add or remove keys
				' after SetReadOnly.
				Return _ForeignKeys
			End Get
		End Property

		''' <summary>
		''' The owner of the table if any; Not currently used.
		''' </summary>
		Public Property Owner() As String
			Get
				Return _Owner
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_Owner = Value
			End Set
		End Property

		''' <summary>
		''' The name of the table.
		''' </summary>
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_Name = Value
			End Set
		End Property

        ''' <summary>
        ''' The id of the database connection the table can be found in for the current application.
        ''' </summary>
        Public Property ConnectionName() As String
            Get
                Return _ConnectionName
            End Get
            Set(ByVal Value As String)
                If (Me.IsReadOnly) Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If
                _ConnectionName = Value
            End Set
        End Property

		''' <summary>
		''' The name by which the table is referred to in code.
		''' </summary>
		Public Property TableCodeName() As String
			Get
				Return _TableCodeName
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_TableCodeName = Value
			End Set
		End Property

		''' <summary>
		''' The display name of the table.
		''' </summary>
		Public Property TableAliasName() As String
			Get
				Return _TableAliasName
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_TableAliasName = Value
			End Set
		End Property

		''' <summary>
		''' The name of the class to instantiate when creating an instance of 
		''' BaseTable for this table.
		''' </summary>
		Public Property TableClassName() As String
			Get
				Return _TableClassName
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_TableClassName = Value
				' The cached BaseTable was created from the old class name, so it is dropped to
				' force creation from the new one.
				_BaseTable_Cached = Nothing
			End Set
		End Property

		''' <summary>
		''' As part of the "record modification recovery" feature enabled by
		''' using this data access framework, a table's InsertRecord, UpdateRecord and
		''' DeleteRecord stored procedures must be able to save the record's pre-modification
		''' state to a record in the tablename_RecordModificationJournal table.
		''' The affect of this requirement is that the Naming Convention within the database
		''' to distinguish among the saved records for a given tablename_RecordModificationJournal 
		''' record and their related rows in tables other than tablename_RecordModificationJournal
		''' is to make all other field names in the database unique.
		''' 
		''' Uniqueness of all database names is not required by this data access framework. The
		''' TableStoredProcPrefix allows stored procedures to use a prefix, that is unique within the 
		''' scope of the stored procedure, to refer to data in tables other than tablename_RecordModificationJournal.
		''' 
		''' The TableStoredProcPrefix for a tablename is usually just "tablename" However, this
		''' can get around the requirement that all database object names be unique. For instance,
		''' compoundtablename could be aliased as compoundtablename_ or any other tablename. In these cases,
		''' compoundtablename would be unique within the scope of the stored procedures that access the compoundtablename
		''' table.
		''' </summary>
		Public Property TableStoredProcPrefix() As String
			Get
				Return _TableStoredProcPrefix
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_TableStoredProcPrefix = Value
			End Set
		End Property

		''' <summary>
		''' Whether the table allows record creation.
		''' </summary>
		Public Property IsAllowsRecordCreation() As Boolean
			Get
				Return _IsAllowsRecordCreation
			End Get
			Set(ByVal Value As Boolean)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_IsAllowsRecordCreation = Value
			End Set
		End Property

		''' <summary>
		''' Whether the table allows record deletion.
		''' </summary>
		Public Property IsAllowsRecordDeletion() As Boolean
			Get
				Return _IsAllowsRecordDeletion
			End Get
			Set(ByVal Value As Boolean)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_IsAllowsRecordDeletion = Value
			End Set
		End Property

		''' <summary>
		''' Whether the table allows record modification.
		''' </summary>
		Public Property IsAllowsRecordModification() As Boolean
			Get
				Return _IsAllowsRecordModification
			End Get
			Set(ByVal Value As Boolean)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_IsAllowsRecordModification = Value
			End Set
		End Property


		''' <summary>
		''' Whether the table allows record viewing.
		''' </summary>
		Public Property IsAllowsRecordViewing() As Boolean
			Get
				Return _IsAllowsRecordViewing
			End Get
			Set(ByVal Value As Boolean)
				If (Me.IsReadOnly) Then
					Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If
				_IsAllowsRecordViewing = Value
			End Set
		End Property

		''' <summary>
		''' Method of paging used for this table.
		''' </summary>
		Public Property PagingMethod() As String
			Get
				Return _PagingMethod
			End Get
			Set(ByVal Value As String)
				_PagingMethod = Value
			End Set
		End Property

		''' <summary>
		''' Whether the table is in use. If false, this table cannot be seen in the 
		''' runtime.
		''' </summary>
		Public Property InUse() As Boolean
			Get
				Return _InUse
			End Get
			Set(ByVal Value As Boolean)
				_InUse = Value
			End Set
		End Property

		''' <summary>
		''' When a virtual table is defined, the from clause contains the name of 
		''' another table.
		''' </summary>
		Public Property VirtualFromClauseTable() As TableDefinition
			Get
				Return _VirtualFromClauseTable
			End Get
			Set(ByVal Value As TableDefinition)
				_VirtualFromClauseTable = Value
			End Set
		End Property

		''' <summary>
		''' When a virtual table is defined, the from caluse contains alias for
		''' another table.
		''' </summary>
		Public Property VirtualFromClauseTableAlias() As String
			Get
				Return _VirtualFromClauseTableAlias
			End Get
			Set(ByVal Value As String)
				_VirtualFromClauseTableAlias = Value
			End Set
		End Property


        ''' <summary>
        ''' Additional information about the table that is specific to the adapter.
        ''' </summary>
        Public Property AdapterMetaData() As AdapterMetaData
            Get
                Return _AdapterMetaData
            End Get
            Set(ByVal value As AdapterMetaData)
                _AdapterMetaData = value
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' This method retrieves the singleton class for the associated data (table), assuming it exists, 
        '''   or it may create a new object.
        ''' </summary>
        ''' <returns>Returns a valid object or null</returns>
        ''' <remarks>You shouldn't have to call this method if you are working with a RecordControl.  You 
        '''   should only call CreateRecord() when writing your own data access wrapper and you do not 
        '''   intend to use a RecordControl.</remarks>

        Public Overridable Function CreateBaseTable() As Data.BaseTable

            ' Only instances implementing ISingleton are cached. Every other call creates a new
            ' instance.
            If Not IsNothing(_BaseTable_Cached) Then
                Return _BaseTable_Cached
            End If

            ' Without a class name there is nothing to instantiate, so Nothing is returned instead
            ' of an exception.
            If IsNothing(TableClassName) Then
                Return Nothing
            End If

            Dim result As BaseTable = BaseTable.CreateInstance(TableClassName)


            If TypeOf result Is ISingleton Then
                _BaseTable_Cached = result
            End If

            Return result

        End Function


#End Region

#Region "Object visible methods: ToString, GetHashCode, Equals"

		''' <summary>
		''' Returns true if obj1 and obj2 represent objects that are equivalent.
		''' For TableDefinitions, two objects are equivalent if they have the same type
		''' and name.
		''' </summary>
		''' <param name="obj1">A TableDefinition.</param>
		''' <param name="obj2">A TableDefinition.</param>
		''' <returns>True if obj1 and obj2 represent objects that are equivalent.</returns>
		Public Overloads Shared Function Equals(ByVal obj1 As TableDefinition, ByVal obj2 As TableDefinition) As Boolean
			' When only obj2 is Nothing, the instance Equals below returns False.
			If IsNothing(obj1) AndAlso IsNothing(obj2) Then
				' Both params are Nothing. Return true.
				Return True
			End If

			If IsNothing(obj1) Then
				' Only the first param is Nothing. Return false.
				Return False
			End If

			Return obj1.Equals(obj2)
		End Function

		''' <summary>
		''' Returns true if this object is equivalent to obj2. For TableDefinitions, two 
		''' objects are equivalent if they have the same type and name.
		''' </summary>
		''' <param name="obj">A TableDefinition.</param>
		''' <returns>True if this object is equivalent to obj.</returns>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Try
				If IsNothing(obj) Then
					Return False
				End If

				If Me Is obj Then
					' Reference equals
					Return True
				End If

				If Not TypeOf obj Is TableDefinition Then
					Return False
				End If

				Dim objTypedObj As TableDefinition = CType(obj, TableDefinition)

				' Equality rests on Name and TableClassName only, compared ordinally and
				' case-sensitively. TableType, columns and keys play no part, and two Nothing
				' names count as equal.
				If Not String.Equals(Me.Name, objTypedObj.Name) Then
					Return False
				End If

				If Not String.Equals(Me.TableClassName, objTypedObj.TableClassName) Then
					Return False
				End If

				Return True
			Catch
				' Comparisons always succeed
				Return False
			End Try
		End Function

        ''' <summary>
        ''' Returns a hashcode for this object.
        ''' </summary>
        ''' <returns>A hashcode for this object.</returns>
        ''' <example>
        ''' Create a hashcode by concatenating key class members
        ''' and return the hashcode of the resultant string.
        ''' </example>
        Public Overrides Function GetHashCode() As Integer
            Try
                ' The & operator treats Nothing as an empty string, so a missing name does not
                ' throw here. Equal instances have equal Name and TableClassName, so they hash
                ' alike. Different pairs can still collide, for example "AB" & "C" and "A" & "BC".
                Return (Me.TableClassName & Me.Name).GetHashCode()
            Catch
                ' Should never happen, but just in case
                Return -1
            End Try
        End Function

		''' <summary>
		''' Given a table name, this function returns a String that can be used as a VB identifier.
		''' </summary>
		Public Shared Function GetVbName(ByVal tableName As String) As String

            If IsNothing(tableName) Then
                Throw New ArgumentNullException("tableName")
            End If

            ' After trimming, every character that is not a letter or digit becomes an underscore.
            ' For example, "9 Order-Items" becomes "9_Order_Items".
            Dim charBuffer As Char() = tableName.Trim().ToCharArray()

            For i As Integer = 0 To charBuffer.Length - 1
                If (Not Char.IsLetterOrDigit(charBuffer(i))) Then
                    charBuffer(i) = "_"c
                End If
            Next i

            Dim results As String = New String(charBuffer)

            ' A VB identifier cannot start with a digit, so an underscore is prefixed, giving
            ' "_9_Order_Items".
            If Char.IsDigit(results.Chars(0)) Then
                results = "_" & results
            End If

            Dim testString As String = StringUtils.RemoveCharsFromString("_".ToCharArray(), results)

            ' A name made only of symbols, such as "---", becomes all underscores and is rejected
            ' here.
            If testString.Length < 1 Then
                Throw New ArgumentOutOfRangeException("tableName", CObj(tableName), Nothing)
            End If

            Return results

        End Function

#End Region

#Region "Public Methods"

		''' <summary>
		''' Returns >true if the passed column is a primary key element.
		''' </summary>
		''' <param name="column">The column to test.</param>
		''' <returns>True if the column is a primary key element in this table, otherwise false.</returns>
		Public Function IsPrimaryKeyElement(ByVal column As BaseColumn) As Boolean
			' A table without a primary key reports False for every column instead of throwing.
			If (Not IsNothing(Me.PrimaryKey)) AndAlso (Me.PrimaryKey.Columns.Contains(column)) Then
				Return True
			End If

			Return False
		End Function

		''' <summary>
		''' Returns true if the passed column is a foreign key element in this table.
		''' </summary>
		''' <param name="column">The column to test.</param>
		''' <returns>True if the column is a foreign key element in this table, otherwise false.</returns>
		Public Function IsForeignKeyElement(ByVal column As BaseColumn) As Boolean
			If Not (IsNothing(Me.GetForeignKey(column))) Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Returns true if the passed column is a foreign key element in this table 
		''' that is part of a composite foreign key.
		''' </summary>
		''' <param name="column">The column to test.</param>
		''' <returns>True if the column is a foreign key element in this table 
		''' that is part of a composite foreign key, otherwise false.</returns>
		Public Function IsCompositeForeignKeyElement(ByVal column As BaseColumn) As Boolean
			For Each fk As ForeignKey In ForeignKeys
				If (fk.IsCompositeKey AndAlso fk.Columns.Contains(column)) Then
					Return True
				End If
			Next fk

			'
			' Not part of any composite keys
			'
			Return False
		End Function

		''' <summary>
		''' Returns true if the passed column is a foreign key element in this table 
		''' that is part of a non composite foreign key.
		''' </summary>
		''' <param name="column">The column to test.</param>
		''' <returns>True if the column is a foreign key element in this table 
		''' that is part of a non composite foreign key, otherwise false.</returns>
		Public Function IsNonCompositeForeignKeyElement(ByVal column As BaseColumn) As Boolean
			For Each fk As ForeignKey In ForeignKeys
				If (Not fk.IsCompositeKey AndAlso fk.Columns.Contains(column)) Then
					Return True
				End If
			Next fk

			'
			' Not part of any non-composite keys
			'
			Return False
		End Function

		''' <summary>
		''' Returns true if the passed column is a foreign key element in this table 
		''' that can be expanded.
		''' </summary>
		''' <param name="column">The column to test.</param>
		''' <returns>True if the column is a foreign key element in this table
		''' that can be expanded, otherwise false.</returns>
		Public Function IsExpandableNonCompositeForeignKey(ByVal column As BaseColumn) As Boolean
			Return (Not IsNothing(GetExpandableNonCompositeForeignKey(column)))
		End Function

		''' <summary>
		''' Returns the foreign key element for this column if any that can be expanded.
		''' </summary>
		''' <param name="column">The column.</param>
		''' <returns>The foreign key element for this column if any.</returns>
		Public Function GetExpandableNonCompositeForeignKey(ByVal column As BaseColumn) As ForeignKey
			' Keys are checked in ForeignKeys order, and the first non-composite expandable key
			' among those containing the column is returned.
			Dim fks() As ForeignKey = GetForeignKeys(column)

			For Each fk As ForeignKey In fks
				If (Not fk.IsCompositeKey AndAlso (fk.IsExpandsValues)) Then
					Return fk
				End If
			Next fk

			' No expandable non-composite keys
			Return Nothing
		End Function

		''' <summary>
		''' Returns the foreign key element consisting of just this column if any.
		''' </summary>
		''' <param name="column">The column.</param>
		''' <returns>The foreign key element for this column if any.</returns>
		Public Function GetNonCompositeForeignKey(ByVal column As BaseColumn) As ForeignKey
			Dim fks() As ForeignKey = GetForeignKeys(column)

			For Each fk As ForeignKey In fks
				If (Not fk.IsCompositeKey) Then
					Return fk
				End If
			Next fk

			' No non-composites
			Return Nothing
		End Function

		''' <summary>
		''' Returns the first foreign key element for this column if any.
		''' </summary>
		''' <param name="column">The column.</param>
		''' <returns>The foreign key element for this column if any.</returns>
		Public Function GetForeignKey(ByVal column As BaseColumn) As ForeignKey
			' When a column belongs to several keys, only the first in list order is returned. Use
			' GetForeignKeys for all of them.
			For Each fk As ForeignKey In ForeignKeys
				If (fk.Columns.Contains(column)) Then
					Return fk
				End If
			Next fk

			' Not found
			Return Nothing
		End Function

		''' <summary>
		''' Returns all foreign key elements for this column.
		''' </summary>
		''' <param name="column">The column.</param>
		''' <returns>Any foreign key elements for this column.</returns>
		Public Function GetForeignKeys(ByVal column As BaseColumn) As ForeignKey()
			Dim foundKeys As ArrayList = New ArrayList(ForeignKeys.Count)

			For Each fk As ForeignKey In ForeignKeys
				If (fk.Columns.Contains(column)) Then
					foundKeys.Add(fk)
				End If
			Next fk

			' When no key matches, an empty array is returned rather than Nothing.
			Return CType(foundKeys.ToArray(GetType(ForeignKey)), ForeignKey())
		End Function

		''' <summary>
		''' Returns a ForeignKey that contains a column with the given name if any.
		''' </summary>
		''' <param name="columnName">The name of the column to test against.</param>
		''' <returns>A ForeignKey containing a column with the given name, or null if none exists.</returns>
		Public Function GetForeignKeyByColumnName(ByVal columnName As String) As ForeignKey
			For Each fk As ForeignKey In ForeignKeys
				If (fk.Contains(columnName)) Then
					Return fk
				End If
			Next fk

			' Not found
			Return Nothing
		End Function

		''' <summary>
		''' Returns a ForeignKey with the given name if any.
		''' </summary>
		''' <param name="keyName">The name of the foreign key.</param>
		''' <returns>A ForeignKey with the given name, or Nothing if it doesn't exist.</returns>
		Public Function GetForeignKeyByKeyName(ByVal keyName As String) As ForeignKey
			For Each fk As ForeignKey In ForeignKeys
				If (fk.Name = keyName) Then
					Return fk
				End If
			Next fk

			' Not found
			Return Nothing
		End Function

		''' <summary>
		''' Returns a default primary key for this table.
		''' For a virtual table, the columns are grouped by their source table. For each
		''' group, the columns matching the source table's default key are used if all of
		''' them are present; otherwise every usable column of the group is used.
		''' For any other table, the first unique usable column is returned if there is one;
		''' otherwise all usable columns are returned.
		''' It returns Nothing if no such columns exist.
		''' </summary>
		''' <returns>A default primary key column for this table.</returns>
		Public Overridable Function GetImplicitDefaultKey() As PrimaryKey

			Dim results As PrimaryKey = New PrimaryKey("defaultPK", Me)

			Select Case (Me.TableType)
				Case TableTypes.Virtual
					' We must find the primary key for the table that this table expands to.
					Dim primaryKeyColumnsGroupedBySourceTable As ColumnList() = Me.ColumnList.SplitByPhysicalTableAlias()

					Dim columnsFromOneSimpleTable As ColumnList
					For Each columnsFromOneSimpleTable In primaryKeyColumnsGroupedBySourceTable

						Dim useSourceTablePK As ColumnList = New ColumnList

						' Assumes the PK in the source table is defined.
						' Therefore, you must define primary keys for simple tables used as
						' sources of virtual tables.
						Dim sourceTablePK As PrimaryKey = CType(columnsFromOneSimpleTable(0), BaseColumn).InnerTableDefinition.DefaultKey

						For Each column As BaseColumn In columnsFromOneSimpleTable
							If (sourceTablePK.Columns.Contains(column.InnerColumn)) Then
								useSourceTablePK.Add(column)
							End If
						Next column

						' The source key is used only when every one of its columns appears in
						' this group. For example, with a source key of OrderID and LineNo, a
						' group holding OrderID, LineNo and Qty yields OrderID and LineNo. A group
						' holding only OrderID and Qty (1 of 2 key columns) falls back to the
						' usable columns of the group instead. Source key columns are added here
						' without the usability test.
						If (useSourceTablePK.Count = sourceTablePK.Columns.Count) Then
							' This solution deals with having a 1:N situation for a simple table
							' mapping to the source table for this virtual table.
							For Each column As BaseColumn In useSourceTablePK
								results.AddColumn(column)
							Next column

						Else
							For Each column As BaseColumn In columnsFromOneSimpleTable
								If (IsUsableInImplicitDefaultKey(column)) Then
									results.AddColumn(column)
								End If
							Next column
						End If

					Next columnsFromOneSimpleTable

				Case Else
					' The first unique usable column in column order wins on its own and ends the
					' search. Only when there is none do all usable columns form the key together.
					For Each column As BaseColumn In Me.ColumnList
						If column.IsUnique AndAlso Me.IsUsableInImplicitDefaultKey(column) Then
							results.AddColumn(column)
							Return results
						End If
					Next column

					For Each column As BaseColumn In Me.ColumnList
						If (Me.IsUsableInImplicitDefaultKey(column)) Then
							results.AddColumn(Column)
						End If
					Next column

			End Select
			' An empty key is reported as Nothing rather than as a key with no columns. Because of
			' this, DefaultKey recomputes on every call for such a table.
			If (results.Columns.Count < 1) Then
				Return Nothing
			End If
			Return results
		End Function

		''' <summary>
		''' Adds the first sortable, indexed string column whose uniqueness matches
		''' mustBeUnique and whose name contains fieldName to the sort order.
		''' </summary>
		''' <returns>True if a column was added, otherwise false.</returns>
		''' <remarks>Important note: It is necessary that mustBeUnique be
		''' the overriding factor and the field name be the secondary factor
		''' so as to favor unique columns.</remarks>
		Private Function FindSortCol(ByRef sortOrder As OrderBy, ByVal fieldName As String, _
					   Optional ByVal mustBeUnique As Boolean = True) As Boolean

			' Names are compared upper-cased with underscores and spaces removed. So "Last_Name"
			' and "last name" both become "LASTNAME" and match the field name "LASTNAME". Matching
			' is by containment, not equality.
			Dim simpleFieldName As String = fieldName.ToUpperInvariant().Replace("_", "").Replace(" ", "")

			For Each column As BaseColumn In Me.ColumnList
				If (column.IsValuesSortable(AdapterMetaData) AndAlso _
							(column.IsUnique = mustBeUnique) AndAlso column.IsIndexed AndAlso _
							column.IsColumnValueTypeString()) Then
					' An empty field name accepts the first column that passes the tests above.
					' Only one column is ever added per call.
					If (simpleFieldName = "" OrElse _
								column.Name.ToUpperInvariant().Replace("_", "").Replace(" ", "").Contains(simpleFieldName)) Then
						sortOrder.AddColumn(column, OrderByItem.OrderDir.Asc)
						Return True
					End If
				End If
			Next column

			Return False

		End Function

		''' <summary>
		''' Returns a default sort criteria for this table.
		''' 
		''' Columns are searched among the sortable, indexed string columns. They must be
		''' unique, except for the tables of the SOUTHWIND.MDB and JOBAPPLICATION.MDB databases.
		''' If a column containing surname, last name or lname is found together with a column
		''' containing given name, first name or fname, these are used as the default sort.
		''' Otherwise the first column containing "NAME", "DESCRIPTION", "DESC" or "TITLE", 
		''' or else the first such column at all, is added.
		''' If no column was found and the table has a primary key, its sortable columns are used.
		''' Otherwise all sortable unique columns are used.
		''' 
		''' No default sort returns no columns.
		''' </summary>
		''' <returns>A default sort criteria for this table.</returns>
		Public Overridable Function GetImplicitSortOrder() As OrderBy

			Dim results As New OrderBy(False, False)

			Dim mustBeUnique As Boolean = True
			' Uniqueness is relaxed only when this table's connection points at one of the two
			' named databases. The search stops at the first connection with a matching name.
			For Each connection As Configuration.DatabaseConnection In Configuration.ApplicationSettings.Current.GetConnections()
				If (connection.ConnectionName = Me.ConnectionName) Then
					If (connection.DatabaseName.ToUpperInvariant() = "SOUTHWIND.MDB" _
								OrElse connection.DatabaseName.ToUpperInvariant() = "JOBAPPLICATION.MDB") Then
						mustBeUnique = False
					End If
					Exit For
				End If
			Next connection

			'
			' Of course it would be nice to find a column called name or description planned as unique.
			'
			If Not ((FindSortCol(results, "SURNAME", mustBeUnique) OrElse _
					FindSortCol(results, "LASTNAME", mustBeUnique) OrElse _
					FindSortCol(results, "LNAME", mustBeUnique)) AndAlso _
					(FindSortCol(results, "GIVENNAME", mustBeUnique) OrElse _
					 FindSortCol(results, "FIRSTNAME", mustBeUnique) OrElse _
					 FindSortCol(results, "FNAME", mustBeUnique))) Then
				' This is reached unless both a surname column and a given-name column were added.
				' AndAlso skips the given-name search when no surname column exists. When a
				' surname column was added but no given-name column matched, that column stays in
				' results and this chain adds one more. The NAME search also matches columns such
				' as LastName, because it tests containment after normalising.
				If Not FindSortCol(results, "NAME", mustBeUnique) Then
					If Not FindSortCol(results, "DESCRIPTION", mustBeUnique) Then
						If Not FindSortCol(results, "DESC", mustBeUnique) Then
							If Not FindSortCol(results, "TITLE", mustBeUnique) Then
								FindSortCol(results, "", mustBeUnique)
							End If
						End If
					End If
				End If
			End If

			' A name-based match is returned without also appending key columns.
			If results.Items.Length > 0 Then
				Return results
			End If

			'
			' If we get here then there no columns that should be used for a default sort.
			'

			If IsHasPrimaryKey Then
				' This fallback uses only the sortable primary key columns; the indexed and string
				' tests do not apply.
				For Each col As BaseColumn In Me.PrimaryKey.Columns
					If (col.IsValuesSortable(AdapterMetaData)) Then
						results.AddColumn(col, OrderByItem.OrderDir.Asc)
					End If
				Next col
			End If
			If results.Items.Length > 0 Then
				Return results
			End If

			' This last fallback takes every sortable unique column, in column order.
			For Each col As BaseColumn In Me.ColumnList
				If (col.IsValuesSortable(AdapterMetaData) AndAlso col.IsUnique) Then
					results.AddColumn(col, OrderByItem.OrderDir.Asc)
				End If
			Next col
			If results.Items.Length > 0 Then
				Return results
			End If

			'
			' No default sort
			'
			Return results
		End Function

		''' <summary>
		''' Returns true if the column can be used in an implicit default key.
		''' </summary>
		Protected Overridable Function IsUsableInImplicitDefaultKey(ByVal c As BaseColumn) As Boolean
			If (IsNothing(c)) Then
				Return False
			End If
			' The same sortability test also decides CanApplyDistinct and the sort fallbacks.
			If Not c.IsValuesSortable(AdapterMetaData) Then
				Return False
			End If
			'
			' Credit card numbers and passwords should never be the first column displayed
			' in a table
			'
			If (TypeOf c Is CreditCardNumberColumn OrElse TypeOf c Is PasswordColumn) Then
				Return False
			End If
			' This rule seems like something that, if it is in this function, it should
			' be in IsValuesSortable instead. So, when we test other databases,
			' it would be good to see how often useful default key selection will be
			' harmed because of this.
			If (TypeOf c Is DateColumn OrElse TypeOf c Is CurrencyColumn OrElse TypeOf c Is PercentageColumn) Then
				' These types are left out of implicit default keys even though they pass the
				' sortability test.
				Return False
			End If

			Return True

		End Function

		''' <summary>
		''' ToSQLIdentifier generates an MS-SQL identifier for this database table object.
		''' </summary>
		''' <returns>A String that can be used as an MS-SQL identifier for this database table object.</returns>
		''' <param name="generationArgs">The arguments that determine how the SQL will be generated.</param>
		Public Function ToSQLIdentifier(ByVal generationArgs As SqlProvider.SqlGenerationArgs) As String
			Dim result As String = ""
			' With no generation arguments, an empty identifier is returned.
			If generationArgs IsNot Nothing Then
				Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
				Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
				result = encoder.Encode(Me, adapter)
			End If
			Return result
		End Function

		''' <summary>
		''' Determines whether SQL DISTINCT clauses can be applied to this table.
		''' They can't if any of the columns is a blob or memo.
		''' </summary>
		''' <returns>Returns true if DISTINCT can be applied, otherwise false.</returns>
		Public Function CanApplyDistinct() As Boolean
			For Each col As BaseColumn In Me.ColumnList
				' A single non-sortable column is enough to rule out DISTINCT. A table with no
				' columns reports True.
				If (Not col.IsValuesSortable(AdapterMetaData)) Then
					Return False
				End If
			Next col
			Return True
		End Function

#End Region

		''' <summary>
		''' Represents the possible types of tables.
		''' </summary>        
		<Serializable()> _
		Public Enum TableTypes
			''' <summary>
			''' A generic table.
			''' </summary>
			Generic
			''' <summary>
			''' A view onto other database objects.
			''' </summary>
			View
			''' <summary>
			''' The user table. This table stores profile information
			''' for the signed in user.
			''' </summary>
			User
			''' <summary>
			''' An approval workflow table.
			''' </summary>
			[Workflow]
			''' <summary>
			''' A workflow journal table.
			''' </summary>
			[WorkflowJournal]
			''' <summary>
			''' A virtual table.
			''' </summary>
			Virtual
			''' <summary>
			''' Members take their numbers from their position, so new members go at the end.
			''' Otherwise stored or serialized values would change meaning.
			''' </summary>
			UserView
			''' <summary>
			''' A virtual table that stores profile information for the signed in user.
			''' </summary>
			VirtualUser
		End Enum

	End Class

End Namespace
