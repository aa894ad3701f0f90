Imports System.Text
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base.Data

    '''<befunc>
    ''' Summary:
    '''     Defines what a table is for everything from code generation, LINQ queries, stored procedure generation, etc.
    '''</befunc>   
    <Serializable()> _
    Public Class TableDefinition

        Friend Const SIGNED_IN_USER_ID_ALIAS As String = "SignedInUserID"

        'NOTE: remember to update "TableDefinition.TableTypes ToTableType(String)" when adding.
        <Serializable()> _
        Enum TableTypes
            'Note: do not reorder
            Generic
            ''' <summary>
            ''' Generic to WorkflowJournal take their values 0 to 4 from declaration order, so
            ''' reordering them changes their numeric values.
            ''' </summary>
            View
            User
            Workflow
            WorkflowJournal
            Virtual = 5
            UserView = 6
        End Enum

        Public Shared Function ToTableType(ByVal s As String) As TableTypes
            Try
                ' Spaces become underscores and then all underscores are dropped, matched
                ' case-insensitively: "User View" and "user_view" both give UserView. A null or
                ' unknown string ends up as the ArgumentException below, with the original error
                ' as inner exception.
                Dim t As TableTypes = [Enum].Parse(GetType(TableTypes), s.Replace(" ", "_").Replace("_", ""), True)
                Return t
            Catch ex As Exception
                Throw New System.ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(TableTypes)), "s", ex)
            End Try
        End Function

#Region " Control "

        Private _IsReadOnly As Boolean = False
        Private Const NOT_WRITABLE_MSG As String = "This object's properties cannot be modified because it is ReadOnly."
        Private Const VIRTUAL_TABLE_INVALID_CALL As String = "This function call is not allowed for virtual table."

        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return _IsReadOnly
            End Get
        End Property
        ''' <summary>
        ''' Protected so subclasses can unlock again; the public overload can only lock.
        ''' </summary>
        Protected Sub SetReadOnly(ByVal b As Boolean)
            _IsReadOnly = b
        End Sub
        Public Sub SetReadOnly()
            SetReadOnly(True)
        End Sub

#End Region

#Region " Properties "

        Private _TableType As TableTypes
        Public Property TableType() As TableTypes
            Get
                Return _TableType
            End Get
            Set(ByVal Value As TableTypes)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _TableType = Value
            End Set
        End Property

        Private _Columns As New ColumnList
        Public ReadOnly Property ColumnList() As ColumnList
            Get
                If IsReadOnly Then
                    ' When locked, callers get a read-only wrapper; otherwise they get the live
                    ' list and can change it directly.
                    Return GalvaVik.Base.Data.ColumnList.ReadOnly(_Columns)
                Else
                    Return _Columns
                End If
            End Get
        End Property

        'return true if this table has any columns that are involved in 
        '  current state of a workflow
        Public ReadOnly Property IsHasWorkflow() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsHasDefaultKey() As Boolean
            Get
                ' Reading DefaultKey may compute and cache the implicit key, so this check has
                ' that side effect. It is True whenever PrimaryKey is set.
                Return Not IsNothing(DefaultKey)
            End Get
        End Property

        Public ReadOnly Property IsHasPrimaryKey() As Boolean
            Get
                Return Not IsNothing(PrimaryKey)
            End Get
        End Property

        Public Property Columns() As BaseColumn()
            Get
                Return _Columns.ToColumnArray()
            End Get
            Set(ByVal Value As BaseColumn())
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _Columns.Clear()
                _Columns.AddRange(Value)
            End Set
        End Property

        Private _DefaultKey As PrimaryKey

        Public Property DefaultKey() As PrimaryKey
            Get
                ' A declared PrimaryKey always wins, so a value set through DefaultKey is ignored
                ' while PrimaryKey is not Nothing.
                If IsHasPrimaryKey Then Return Me.PrimaryKey
                ' The implicit key is computed once and kept, and later column changes do not
                ' refresh it. When GetImplicitDefaultKey returns Nothing, it is recomputed on
                ' every read.
                If IsNothing(_DefaultKey) Then
                    _DefaultKey = GetImplicitDefaultKey()
                End If
                Return _DefaultKey
            End Get
            Set(ByVal Value As PrimaryKey)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _DefaultKey = Value
            End Set
        End Property

        Private _DefaultSort As SqlBuilderSortOrder
        Public Property DefaultSort() As SqlBuilderSortOrder
            Get
                If IsNothing(_DefaultSort) Then
                    ' GetImplicitSortOrder never returns Nothing, so the implicit sort is computed
                    ' at most once unless DefaultSort is set to Nothing.
                    _DefaultSort = GetImplicitSortOrder()
                End If
                Return _DefaultSort
            End Get
            Set(ByVal Value As SqlBuilderSortOrder)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _DefaultSort = Value
            End Set
        End Property

        Private _PrimaryKey As PrimaryKey
        Public Property PrimaryKey() As PrimaryKey
            Get
                Return _PrimaryKey
            End Get
            Set(ByVal Value As PrimaryKey)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _PrimaryKey = Value
            End Set
        End Property

        Private _CheckSum As CheckSum
        Public Property CheckSum() As CheckSum
            Get
                Return _CheckSum
            End Get
            Set(ByVal Value As CheckSum)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _CheckSum = Value
            End Set
        End Property

        Private _ForeignKeys As New System.Collections.ArrayList 'of ForeignKey
        Public ReadOnly Property ForeignKeys() As System.Collections.ArrayList
            Get
                ' Returned directly whatever IsReadOnly is, so additions and removals are not
                ' checked against it.
                Return _ForeignKeys
            End Get
        End Property

        Private _Owner As String
        Public Property Owner() As String
            Get
                Return _Owner
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _Owner = Value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _Name = Value
            End Set
        End Property

        Private _TableCodeName As String
        Public Property TableCodeName() As String
            Get
                Return _TableCodeName
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _TableCodeName = Value
            End Set
        End Property

        Private _TableAliasName As String
        Public Property TableAliasName() As String
            Get
                Return _TableAliasName
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _TableAliasName = Value
            End Set
        End Property

        Private _TableClassName As String
        Public Property TableClassName() As String
            Get
                Return _TableClassName
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _TableClassName = Value
                ' The cached instance was created from the old class name, so it has to be
                ' dropped.
                _TableAccess_Cached = Nothing
            End Set
        End Property

        Private _TableStoredProcPrefix As String
        Public Property TableStoredProcPrefix() As String
            Get
                Return _TableStoredProcPrefix
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _TableStoredProcPrefix = Value
            End Set
        End Property

#Region " GetTableAccess Method "
        ''' <summary>
        ''' Not serialized, so after deserialization the TableAccess is recreated on first use.
        ''' </summary>
        <NonSerialized()> _
        Private _TableAccess_Cached As TableAccess = Nothing
        ''' <summary>
        ''' If the TableAccess class implements the marker interface ISingleton, 
        ''' this function ensures that correctly returns a single object instance.
        ''' </summary>
        Public Overridable Function CreateTableAccess() As TableAccess
            '/* If we already have a TableAccess object and it implements ISingleton then there is nothing more to do. */
            If Not IsNothing(_TableAccess_Cached) Then Return _TableAccess_Cached

            '/* Otherwise make a call to the constructor. */
            If IsNothing(Me.TableClassName) Then Return Nothing
            ' Only ISingleton instances are cached; other types get a new instance on every call.
            Dim t As TableAccess = TableAccess.CreateInstance(Me.TableClassName)
            '/* Check if the type implements ISingleton interface. */
            If TypeOf t Is ISingleton Then
                _TableAccess_Cached = t
            End If
            Return t
        End Function
#End Region

        Private _IsAllowsRecordCreation As Boolean
        Public Property IsAllowsRecordCreation() As Boolean
            Get
                Return _IsAllowsRecordCreation
            End Get
            Set(ByVal Value As Boolean)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _IsAllowsRecordCreation = Value
            End Set
        End Property

        Private _IsAllowsRecordDeletion As Boolean
        Public Property IsAllowsRecordDeletion() As Boolean
            Get
                Return _IsAllowsRecordDeletion
            End Get
            Set(ByVal Value As Boolean)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _IsAllowsRecordDeletion = Value
            End Set
        End Property

        Private _IsAllowsRecordModification As Boolean
        Public Property IsAllowsRecordModification() As Boolean
            Get
                Return _IsAllowsRecordModification
            End Get
            Set(ByVal Value As Boolean)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _IsAllowsRecordModification = Value
            End Set
        End Property

        Private _IsAllowsRecordViewing As Boolean
        Public Property IsAllowsRecordViewing() As Boolean
            Get
                Return _IsAllowsRecordViewing
            End Get
            Set(ByVal Value As Boolean)
                If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                _IsAllowsRecordViewing = Value
            End Set
        End Property

#Region " Virtual Table Properties "
        ''' <summary>
        ''' Virtual table's single from clause table
        ''' </summary>
        Private _VirtualFromClauseTable As TableDefinition
        Public Property VirtualFromClauseTable() As TableDefinition
            Get
                Return _VirtualFromClauseTable
            End Get
            Set(ByVal Value As TableDefinition)
                ' No IsReadOnly check here; this stays settable after SetReadOnly, as do
                ' VirtualFromClauseTableAlias and AdapterMetaData.
                _VirtualFromClauseTable = Value
            End Set
        End Property

        ''' <summary>
        ''' Virtual table's from clause table alias. 
        ''' </summary>
        Private _VirtualFromClauseTableAlias As String
        Public Property VirtualFromClauseTableAlias() As String
            Get
                Return _VirtualFromClauseTableAlias
            End Get
            Set(ByVal Value As String)
                _VirtualFromClauseTableAlias = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The cached AdpaterMetaData object belonging to the DataAdapter for this table.
        ''' </summary>
        ''' <remarks>This property is a performance optimization.</remarks>
        Private _AdapterMetaData As GalvaVik.Base.Data.SqlProvider.AdapterMetaData
        Public Property AdapterMetaData() As GalvaVik.Base.Data.SqlProvider.AdapterMetaData
            Get
                Return _AdapterMetaData
            End Get
            Set(ByVal Value As GalvaVik.Base.Data.SqlProvider.AdapterMetaData)
                _AdapterMetaData = Value
            End Set
        End Property

#End Region

        Public Sub New()
            SetReadOnly(False)
        End Sub
        Public Sub New(ByVal tableType As TableTypes, ByVal name As String, ByVal columns As BaseColumn(), ByVal isReadonly As Boolean)
            ' Set through the field, while the other values go through setters that throw once
            ' locked, so SetReadOnly has to stay last.
            _TableType = tableType
            Me.Name = name
            Me.Columns = columns
            SetReadOnly(isReadonly)
        End Sub

        ''' <summary>
        ''' Copies only part of the definition. DefaultKey, DefaultSort, Owner, TableClassName, the
        ''' stored procedure prefix, the virtual-table values and AdapterMetaData are not copied, so
        ''' the copy works out its own implicit key and sort.
        ''' </summary>
        Public Sub New(ByVal table As TableDefinition, ByVal isReadonly As Boolean)
            Me.New()
            ' TableClassName is not copied, so the copy is Equal to the source only when the
            ' source's TableClassName is Nothing.
            Me.TableType = table.TableType
            Me.Name = table.Name
            Me.TableCodeName = table.TableCodeName
            Me.TableAliasName = table.TableAliasName
            Me.Columns = table.Columns
            Me.PrimaryKey = table.PrimaryKey
            Me._CheckSum = table.CheckSum
            ' Assigns the same ArrayList, so both definitions share one foreign key list.
            Me._ForeignKeys = table.ForeignKeys
            Me.IsAllowsRecordCreation = table.IsAllowsRecordCreation
            Me.IsAllowsRecordDeletion = table.IsAllowsRecordDeletion
            Me.IsAllowsRecordModification = table.IsAllowsRecordModification
            Me.IsAllowsRecordViewing = table.IsAllowsRecordViewing
            ' Must stay last, because the setters above throw once the object is locked.
            SetReadOnly(isReadonly)
        End Sub

        '''<befunc>
        ''' Summary:
        '''     Compares two TableDefinitions.
        '''</befunc>   
        Public Overloads Shared Function Equals(ByVal obj1 As TableDefinition, ByVal obj2 As TableDefinition) As Boolean
            ' Two Nothing values are equal. A Nothing obj2 with a non-Nothing obj1 is handled by
            ' the instance Equals, which returns False.
            If IsNothing(obj1) AndAlso IsNothing(obj2) Then
                Return (True)
            End If
            If IsNothing(obj1) Then
                Return (False)
            End If
            Return obj1.Equals(obj2)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then
                    Return (False)
                End If
                If Me Is obj Then
                    Return (True)
                End If
                ' Subclasses of TableDefinition are accepted, so instances of different subclasses
                ' can compare equal.
                If Not GetType(TableDefinition).IsInstanceOfType(obj) Then
                    Return (False)
                End If
                Dim other As TableDefinition = obj
                'System.Data.dll slighly modifies the Name value returned by the query
                If Not String.Equals(Name, other.Name) Then
                    Return (False)
                End If
                'This condition is added for the require of creating multiple instances of MasterDetails,
                ' they may have the same tablename but different Class names.
                If Not String.Equals(TableClassName, other.TableClassName) Then
                    Return (False)
                End If
                Return (True)
            Catch
                Return (False)
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Built from the same two values Equals compares, so equal definitions hash alike.
                ' VB's & treats Nothing as an empty string.
                Return (TableClassName & Name).GetHashCode
            Catch
                Return (-1)
            End Try
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns a variable name given a table name.
        ''' Arguments:
        '''     tableName - table name
        ''' Returns:
        '''     A legal variable name.
        ''' Throws:
        '''     ArgumentNullException
        '''     ArgumentOutOfRangeException
        '''</befunc>
        Public Shared Function GetVbName(ByVal tableName As String) As String

            If IsNothing(tableName) Then
                Throw New ArgumentNullException("tableName")
            End If

            ' Char.IsLetterOrDigit also accepts non-ASCII letters, so they are kept. Example: "
            ' 2nd Order-Items " gives "2nd_Order_Items", and then "_2nd_Order_Items".
            Dim fields As Char() = tableName.Trim.ToCharArray()
            For i As Integer = 0 To fields.Length - 1
                If Not Char.IsLetterOrDigit(fields(i)) Then
                    fields(i) = "_"c
                End If
            Next
            Dim vbTableName As String = New String(fields)

            ' If the table name starts with a number, then the COM interop stuff will prepend an underscore
            If Char.IsDigit(vbTableName.Chars(0)) Then
                vbTableName = "_" & vbTableName
            End If

            ' Check for names with '_' characters only. 
            ' The table names must contain atleast one legal character [a-z][A-Z]
            If StringUtils.RemoveCharsFromString("_".ToCharArray(), vbTableName).Length < 1 Then
                Throw New ArgumentOutOfRangeException("tableName", tableName, Nothing)
            End If

            Return vbTableName
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns true if the specified column is an element of the primary key of this table, false otherwise.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function IsPrimaryKeyElement(ByVal column As BaseColumn) As Boolean
            ' Does not fall back to DefaultKey; with no declared primary key this is always False.
            If Not IsNothing(Me.PrimaryKey) AndAlso Me.PrimaryKey.Columns.Contains(column) Then
                Return True
            End If
            Return False
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns true if the specified column is an element of any foreign key of this table, false otherwise.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function IsForeignKeyElement(ByVal column As BaseColumn) As Boolean
            If Not IsNothing(GetForeignKey(column)) Then
                Return True
            End If
            Return False
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns true if the specified column is an element of any composite key of this table, false otherwise.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function IsCompositeForeignKeyElement(ByVal column As BaseColumn) As Boolean
            For Each fk As ForeignKey In ForeignKeys
                If fk.IsCompositeKey AndAlso fk.Columns.Contains(column) Then
                    Return True
                End If
            Next
            Return False
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns true if the specified column is an element of any non-composite key of this table, false otherwise.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function IsNonCompositeForeignKeyElement(ByVal column As BaseColumn) As Boolean
            For Each fk As ForeignKey In ForeignKeys
                If Not fk.IsCompositeKey AndAlso fk.Columns.Contains(column) Then
                    Return True
                End If
            Next
            Return False
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns true if the specified column is an element of any non-composite, expandable key of this table, false otherwise.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function IsExpandableNonCompositeForeignKey(ByVal column As BaseColumn) As Boolean
            Return Not IsNothing(GetExpandableNonCompositeForeignKey(column))
        End Function

        '''<befunc>
        ''' Summary:
        '''     Gets the foreign key containing the specified column that is not a composite key, expandable field, or null if not found.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function GetExpandableNonCompositeForeignKey(ByVal column As BaseColumn) As ForeignKey
            Dim fk As ForeignKey, fks As ForeignKey() = GetForeignKeys(column)
            For Each fk In fks
                ' The first match in ForeignKeys order wins.
                If Not fk.IsCompositeKey AndAlso fk.IsExpandsValues Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        '''<befunc>
        ''' Summary:
        '''     Gets the foreign key containing the specified column that is not a composite key or null if not found.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function GetNonCompositeForeignKey(ByVal column As BaseColumn) As ForeignKey
            Dim fk As ForeignKey, fks As ForeignKey() = GetForeignKeys(column)
            For Each fk In fks
                If Not fk.IsCompositeKey Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        '''<befunc>
        ''' Summary:
        '''     Gets the foreign key containing the specified column or null if not found.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function GetForeignKey(ByVal column As BaseColumn) As ForeignKey
            ' Returns the first match in ForeignKeys order.
            For Each fk As ForeignKey In ForeignKeys
                If fk.Columns.Contains(column) Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        '''<befunc>
        ''' Summary:
        '''     Gets the list of foreign keys containing the specified column.
        ''' Arguments:
        '''     column - 
        '''</befunc>
        Public Function GetForeignKeys(ByVal column As BaseColumn) As ForeignKey()
            Dim fk As ForeignKey, fkList As ArrayList = New ArrayList(Me.ForeignKeys.Count)
            For Each fk In Me.ForeignKeys
                If fk.Columns.Contains(column) Then
                    fkList.Add(fk)
                End If
            Next
            Return fkList.ToArray(GetType(ForeignKey))
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns the foreign key referenced by the specified column name, or null if not found.
        ''' Arguments:
        '''     columnName - name of the column
        '''</befunc>
        Public Function GetForeignKeyByColumnName(ByVal columnName As String) As ForeignKey
            For Each fk As ForeignKey In ForeignKeys
                If fk.Contains(columnName) Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        '''<befunc>
        ''' Summary:
        '''     Returns the foreign key referenced by the specified key name, or null if not found.
        ''' Arguments:
        '''     keyName - name of the key
        '''</befunc>
        Public Function GetForeignKeyByKeyName(ByVal keyName As String) As ForeignKey
            For Each fk As ForeignKey In ForeignKeys
                If fk.Name = keyName Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        '''<befunc>
        ''' Summary:
        '''     Get the implicit "default" key for a table.
        ''' Returns:
        '''     PrimaryKey
        '''</befunc>
        Public Overridable Function GetImplicitDefaultKey() As PrimaryKey
            Dim pk As PrimaryKey = New PrimaryKey("defaultPK", Me)

            Dim column As BaseColumn
            If Me.TableType = TableTypes.Virtual Then
                'Since this is a virtual table, equivalent to a join of two or more tables, the implicit 
                'default key is the higgest unique column of every model tbale joined together, with the 
                'exception of joins on two keys or via a stored procedure.
                'For example: Order_Details join Orders table virtual table "Order_Details_Orders". Consider
                'the Orders on Order Details table to be "Orders-view", so it is effectively a join of two 
                'two table and can expand it N number of table in N-way join. In this virtual table, OrderID 
                'is the highest unique column of the "Orders-view" therefore, as long as "Order Details" has 
                'this column in the query we know that "Orders-view" is being joined on OrderID. Also knowing
                'that the "Order Details" table's largest unique column is OrderId + ProductID. 
                'In case of a join "Order Details & Orders on OrderID" query, the OrderId is saved in "Order Details"
                'table and OrderId column is Larger unique field of "Orders-View" in the virtual table.
                'In case of join "Orders&Orders_Addresses on CustomerID + EmployeeID " query, CustomerID + Employee is
                'the highest unique field of  "Orders-View".
                Dim columnsList() As ColumnList = Me.ColumnList.SplitByPhysicalTableAlias()
                For Each mtcl As ColumnList In columnsList
                    Dim ccol As BaseColumn
                    Dim mtcl_subNotNullablepk As ColumnList = New ColumnList
                    ' Requires each group to be non-empty and its inner table to yield a
                    ' DefaultKey, which may itself be computed implicitly.
                    Dim mtTableDefPK As PrimaryKey = CType(mtcl(0), BaseColumn).InnerTableDefinition.DefaultKey
                    For Each ccol In mtcl
                        If mtTableDefPK.Columns.Contains(ccol.InnerColumn) Then
                            mtcl_subNotNullablepk.Add(ccol)
                        End If
                    Next
                    ' Compares counts only. Example: a group holding OrderID and ProductID of an
                    ' inner key {OrderID, ProductID} contributes just those two; a group holding
                    ' only OrderID contributes every usable column of the group instead.
                    If mtcl_subNotNullablepk.Count = mtTableDefPK.Columns.Count Then
                        For Each ccol In mtcl_subNotNullablepk
                            pk.AddColumn(ccol)
                        Next
                    Else
                        For Each ccol In mtcl
                            If IsUsableInImplicitDefaultKey(ccol) Then
                                pk.AddColumn(ccol)
                            End If
                        Next
                    End If
                Next
            Else
                'verify that the column is a single column unique id
                For Each column In Me.ColumnList
                    If column.IsUnique AndAlso IsUsableInImplicitDefaultKey(column) Then
                        pk.AddColumn(column)
                        Return pk
                    End If
                Next

                'in case a default key does not exist, assume that all
                ' non-blob or large text columns are the default key. 
                'There is no way to indicate that there is not a unique key
                'among the various columns.
                For Each column In Me.ColumnList
                    If IsUsableInImplicitDefaultKey(column) Then
                        pk.AddColumn(column)
                    End If
                Next
            End If

            'verify that at least one key column was found
            'This condition occurs with Workflow tables.
            If pk.Columns.Count < 1 Then
                Return Nothing
            End If

            Return pk
        End Function

        Public Overridable Function GetImplicitSortOrder() As SqlBuilderSortOrder
            Dim col As BaseColumn

            Dim sort As New SqlBuilderSortOrder(False, False)

            'Sort on a unique column that's indexed and is a string
            For Each col In Me.ColumnList
                ' Every matching column is added, not just the first, in ColumnList order and
                ' always ascending.
                If col.AllowsQueryFiltering AndAlso col.IsUnique AndAlso col.IsIndexed AndAlso col.IsColumnValueTypeString() Then
                    sort.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                End If
            Next

            'If no sort column was found yet.
            If CType(sort.Items, Array).Length > 0 Then
                Return sort
            End If

            'Sort on the PrimaryKey
            If Me.IsHasPrimaryKey Then
                ' Uses PrimaryKey only; an implicit DefaultKey does not take part in sorting.
                For Each col In Me.PrimaryKey.Columns
                    If col.AllowsQueryFiltering Then
                        sort.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                    End If
                Next
            End If

            'If no sort column was found yet
            If CType(sort.Items, Array).Length > 0 Then
                Return sort
            End If

            'Sort on a unique column
            For Each col In Me.ColumnList
                If col.AllowsQueryFiltering AndAlso col.IsUnique Then
                    sort.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                End If
            Next

            'If no sort column was found yet
            If CType(sort.Items, Array).Length > 0 Then
                Return sort
            End If

            'Sort on any included column
            For Each col In Me.ColumnList
                If col.AllowsQueryFiltering Then
                    sort.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                End If
            Next

            'Return the sort whether it is null or not.
            Return sort
        End Function

        ''' <summary>
        ''' This filter applies to both the plain and the virtual-table paths of
        ''' GetImplicitDefaultKey, so an override changes both.
        ''' </summary>
        Protected Overridable Function IsUsableInImplicitDefaultKey(ByVal c As BaseColumn) As Boolean
            If IsNothing(c) Then Return False
            If Not c.AllowsQueryFiltering Then Return False
            If TypeOf c Is CreditCardNumberColumn Then Return False
            If TypeOf c Is PasswordColumn Then Return False
            If TypeOf c Is DateColumn OrElse TypeOf c Is CurrencyColumn OrElse TypeOf c Is PercentageColumn Then
                Return False
            End If
            Return True
        End Function

        '''<befunc>
        ''' Summary:
        '''     Get the SQL compatible identifier.
        ''' Returns:
        '''     SQL compatible string.
        '''</befunc>
        Public Function ToSQLIdentifier(ByVal generationArgs As SqlGenerationArgs) As String
            Dim value As String = ""
            ' Returns an empty string when generationArgs is Nothing; otherwise its Encoder must
            ' be set.
            If Not generationArgs Is Nothing Then
                Dim adp As IRelationalDataAdapter = generationArgs.Adapter
                Dim enc As IAdapterSqlFragmentEncoder = generationArgs.Encoder

                'Use the Adapter Encoder to encode the table name.
                value = enc.Encode(Me, adp)
            End If
            Return value
        End Function

        ''' <summary>
        ''' Return true if this TableDefinition can be selected from, false otherwise.  An AdapterMetaData object is required
        ''' to supply access to the DataAdapter.
        ''' </summary>
        ''' <remarks>
        ''' If any BaseColumn's AllowsSelect flag is turned off, we cannot select from the table because the 
        ''' query would cause an SQL error.  The same is true for the Ntext and Image DataTypes, but these 
        ''' settings are a given AdapterMetaData object.
        ''' </remarks>
        Public Function CanApplyDistinct() As Boolean
            ' A single column that refuses makes the whole table refuse; a table with no columns
            ' gives True. Uses this table's AdapterMetaData, which is Nothing unless it has been
            ' set.
            For Each col As BaseColumn In Me.ColumnList
                If Not col.CanApplyDistinct(Me.AdapterMetaData) Then
                    Return False
                End If
            Next
            Return True
        End Function

    End Class


    Public Class TableAlias

        Private _TableAliasName As String
        Private _TableName As String
        Private _ClassName As String

        Public Property TableAliasName() As String
            Get
                Return _TableAliasName
            End Get
            Set(ByVal Value As String)
                _TableAliasName = Value
            End Set
        End Property

        Public Property TableName() As String
            Get
                Return _TableName
            End Get
            Set(ByVal Value As String)
                _TableName = Value
            End Set
        End Property

        Public Property ClassName() As String
            Get
                Return _ClassName
            End Get
            Set(ByVal Value As String)
                _ClassName = Value
            End Set
        End Property

        Public Sub New(ByVal tableALiasName As String, ByVal tableName As String, ByVal className As String)
            Me.TableAliasName = tableALiasName
            Me.TableName = tableName
            Me.ClassName = className
        End Sub
    End Class

    <Serializable()> _
    Public Class TableAccessWithPrimaryKey
        Inherits TableAccess
        Implements ITableWithPrimaryKey

#Region " ** Constructors **"
        Protected Sub New()
            MyBase.New()
        End Sub
#End Region

#Region " ** Methods **"
#Region " ** METHOD: DeleteRecord(KeyValue) **"

        ''' <summary>
        ''' Deletes the specified record from the database.  
        ''' </summary>
        Public Sub DeleteRecord(ByVal id As KeyValue) _
            Implements ITableWithPrimaryKey.DeleteRecord
            ' The permission check comes before the transaction check, so a forbidden delete fails
            ' the same way with or without a transaction.
            If Not Me.TableDefinition.IsAllowsRecordDeletion Then
                Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowRecordDeletion(Me.TableDefinition))
            End If

            'If there is transaction, see if the record is modified or deleted.  If the record no longer
            'exists in the database, we can't delete the record.  
            Dim tx As SqlTransaction = SqlTransaction.GetExistingTransaction()
            If IsNothing(tx) Then
                Throw New InvalidOperationException("TableAccessWithPrimaryKey.DeleteRecord(KeyValue) called with no surrounding SqlTransaction boundary.")
            End If

            ' Both the read-only and writable cache entries are checked, read-only first. A cached
            ' record is deleted through the record itself so the transaction's copy stays in step
            ' with the database.
            Dim rec As ICacheableRecord = tx.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, False))
            Dim writableRec As ICacheableRecord = tx.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, True))
            'If the record is found in the cache, then it is handled by the transaction
            'and we don not need to allow the DeleteRecord to update the db.
            'Otherwise we do not have a transaction or it is newly modified.
            If Not IsNothing(rec) Then
                'Therefore this record exists in the database.
                DirectCast(rec, IRecordWithPrimaryKey).DeleteRecord()
            ElseIf Not IsNothing(writableRec) Then
                DirectCast(writableRec, IRecordWithPrimaryKey).DeleteRecord()
            Else
                DeleteRecordHelper(id)
            End If
        End Sub

        Protected Friend Overridable Sub DeleteRecordHelper(ByVal id As KeyValue)
            ' Filters on PrimaryKey, not DefaultKey, so the table needs a declared primary key.
            ' Only zero affected rows is an error; more than one is not rejected here.
            Dim pkFilter As PrimaryKeyValueFilter = New PrimaryKeyValueFilter(Me.TableDefinition.PrimaryKey, id)
            Dim rowsAffected As Integer = 0
            DataAdapter.DeleteRecords(Me.TableDefinition, pkFilter, Nothing, 0, TableAccess.MAX_BATCH_SIZE, rowsAffected)

            'if not a single row is affected, then raise an error
            If rowsAffected < 1 Then
                Dim errmsg As String = "Unable to delete record: " & id.ToString()
                Throw New Exception(errmsg)
            End If
        End Sub
#End Region

#Region " ** METHOD: GetRecord(String, Boolean) **"

        Public Function GetRecord(ByVal id As String, ByVal isWritable As Boolean) _
            As IRecord Implements ITableWithPrimaryKey.GetRecord
            ' The string id is turned into a key against this table's definition before the
            ' lookup.
            Return GetRecord(PrimaryKey.ToPrimaryKey(id, TableDefinition), isWritable)
        End Function

#End Region

#Region " ** METHOD: GetRecord(KeyValue, Boolean) **"

        ''' <summary>
        ''' Returns a record given by the specifed id.
        ''' </summary>
        Public Function GetRecord(ByVal id As KeyValue, ByVal isWritable As Boolean) As IRecord _
            Implements ITableWithPrimaryKey.GetRecord
            Dim tx As SqlTransaction = Nothing
            Try
                tx = SqlTransaction.GetExistingTransaction()
                ' Captured before GetOrCreateTransaction, so the cache is only consulted for a
                ' transaction the caller already had; a transaction created below starts with
                ' nothing cached for this record.
                Dim txExisted As Boolean = Not IsNothing(tx)
                If isWritable Then
                    If IsNothing(tx) Then
                        Throw New InvalidOperationException("TableAccessWithPrimaryKey.GetRecord(KeyValue, Boolean) with isWritable=True called with no surrounding SqlTransaction boundary.")
                    End If
                Else
                    tx = SqlTransaction.GetOrCreateTransaction("TableAccessWithPrimaryKey.GetRecord(KeyValue, Boolean)")
                End If

                'First try to obtain the record from the cache.
                If txExisted AndAlso Not IsNothing(tx) Then
                    ' The hash key includes isWritable, so read-only and writable copies of the
                    ' same row are cached under separate keys.
                    Dim cachedRec As IRecord = tx.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, isWritable))
                    If Not IsNothing(cachedRec) Then
                        If TraceUtils.IsTraceEnabled Then
                            TraceUtils.Trace_TransactionCacheAccess(True, "TableAccessWithPrimaryKey.GetRecord(KeyValue, " & isWritable & ") on " & Me.TableDefinition.Name)
                        End If
                        Return cachedRec
                    Else
                        If TraceUtils.IsTraceEnabled Then
                            TraceUtils.Trace_TransactionCacheAccess(False, "TableAccessWithPrimaryKey.GetRecord(KeyValue, " & isWritable & ") on " & Me.TableDefinition.Name)
                        End If
                    End If
                End If

                Dim column As BaseColumn
                Dim allIncluded As Boolean = True
                Dim allColsSelection As New SqlBuilderColumnSelection(False, False)
                For Each column In Me.TableDefinition.ColumnList
                    allColsSelection.AddColumn(column, SqlBuilderColumnOperation.OperationType.None)
                    If allIncluded Then
                        allIncluded = column(DataAdapter.AdapterMetaData)
                    End If
                Next

                Dim countSel As SqlBuilderColumnSelection = allColsSelection.Clone()
                Dim dataSel As SqlBuilderColumnSelection = allColsSelection.Clone()
                dataSel.IsDistinct = allIncluded

                'default to setting the record using a unique primary key
                Dim keyFilter As New PrimaryKeyValueFilter(Me.TableDefinition.PrimaryKey, id)
                Dim finalFilter As BaseFilter = PrepareFinalFilter(keyFilter)

                Dim rowsAffected As Integer = 0
                Dim recValues As ArrayList = DataAdapter.GetRecordValues(Me.TableDefinition, allColsSelection, _
                                                                        countSel, dataSel, finalFilter, _
                                                                        Nothing, 0, 1, rowsAffected)

                'if not a single row is affected then raise an error
                If rowsAffected < 1 Then
                    Dim errmsg As String = "Unable to get record: " & id.ToString()
                    MiscUtils.LogGalvaVikEvent(errmsg, EventLogEntryType.Warning)
                    Throw New Exception(errmsg)
                End If

                'if the key is not unique, then raise an error
                If rowsAffected > 1 Then
                    Dim errmsg As String = String.Format("Unable to get record: {0}.  The record ID is not unique.", id.ToString())
                    MiscUtils.LogGalvaVikEvent(errmsg, EventLogEntryType.Warning)
                    Throw New Exception(errmsg)
                End If

                Dim rec As RecordWithPrimaryKey = CreateRecord()
                DirectCast(rec, ICacheableRecord).RecordValue = DirectCast(recValues.Item(0), RecordValue)
                ' Runs after RecordValue is assigned so the freshly loaded record starts with no
                ' pending changes.
                DirectCast(rec, ICacheableRecord).ClearValuesChanged()
                DirectCast(rec, ICacheableRecord).IsSaved = True
                DirectCast(rec, ICacheableRecord).IsExistsInDatabase = True
                DirectCast(rec, ICacheableRecord).IsWritable = isWritable
                DirectCast(rec, ICacheableRecord).IsValid = True

                ' Also cached in a transaction created by this call.
                If Not IsNothing(tx) Then
                    tx.CacheRecord(rec, False)
                End If

                Return rec
            Finally
                ' Read-only calls pair GetOrCreateTransaction with this Release, also when an
                ' exception is thrown. Writable calls never release, because the caller's
                ' transaction boundary owns it.
                If Not isWritable AndAlso Not IsNothing(tx) Then
                    tx.Release()
                End If
            End Try
        End Function
#End Region

#End Region

    End Class
End Namespace
