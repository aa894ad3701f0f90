Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' A TableAccess object is used only to access the TableDefinition (see the Table Class below)
    ''' </summary>
    <Serializable()> _
    Partial Public MustInherit Class TableAccess
        Implements ITable

        ''' <summary>
        ''' The limits on batch size for batch operations are intended as suggestions to the 
        ''' RDBMS provider implementation, and are typically more relevant for bulk operations 
        ''' (Update/Insert/Delete)
        ''' </summary>
        Public Shared ReadOnly MAX_BATCH_SIZE As Integer = 1073741824   ' = 1024*1024*1024
        Public Shared ReadOnly MIN_BATCH_SIZE As Integer = 1

        ''' <summary>
        ''' The minimum page number is 0 (first page is 0 instead of 1). It may seem like this 
        ''' complicates our internal logic (using pageIndex*pageSize as a row offset), but our 
        ''' initial versions didn't have this very minor distinction, and fixing our code involved 
        ''' too much breaking changes. It may well be something we'll do in the future though, 
        ''' given enough compelling reasons.
        ''' </summary>
        Public Shared ReadOnly MIN_PAGE_NUMBER As Integer = 0

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <devdoc>
        ''' Contains the meta data for the table
        ''' </devdoc>
        Public Property TableDefinition() As TableDefinition
            Get
                Return _tableDefinition
            End Get
            Set(ByVal value As TableDefinition)
                _tableDefinition = value
            End Set
        End Property

        ''' <devdoc>
        ''' The full type name of concrete instances of BaseRecord that live in this table
        ''' </devdoc>
        Public Property RecordClassName() As String
            Get
                Return _recordClassName
            End Get
            Set(ByVal value As String)
                _recordClassName = value
            End Set
        End Property

        ''' <devdoc>
        ''' Name of the database connection
        ''' </devdoc>
        Public Property ConnectionName() As String
            Get
                Return _connectionName
            End Get
            Set(ByVal value As String)
                _connectionName = value
            End Set
        End Property

        ''' <devdoc>
        ''' Name of current Application
        ''' </devdoc>
        Public Property ApplicationName() As String
            Get
                Return _applicationName
            End Get
            Set(ByVal value As String)
                _applicationName = value
            End Set
        End Property

        ''' <summary>
        ''' OBSOLETE; use the ApplicationName member.  This member is only present for backwards
        ''' compatibility with serialization.
        ''' </summary>
        <Obsolete("This member will be removed from future versions. Use the ApplicationName member.", False)> _
        Public Property NameSpaceName() As String
            Get
                ' This property has no storage of its own: reading or writing it reads or writes
                ' ApplicationName.
                Return ApplicationName
            End Get
            Set(ByVal value As String)
                ApplicationName = value
            End Set
        End Property

        ''' <devdoc>
        ''' Base filter variable for Security filtering
        ''' </devdoc>
        Public Property DefaultFilter() As BaseFilter
            Get
                Return _defaultFilter
            End Get
            Set(ByVal value As BaseFilter)
                _defaultFilter = value
            End Set
        End Property
        Private _DefaultFilter As BaseFilter

        ''' <devdoc>
        ''' Top level does not know the specific type of record (concrete instance of BaseRecord class).
        ''' This factory is named CreateRecord and defined
        ''' in the table level subclass with Shadows specifier.
        ''' </devdoc>
        Public Overridable Function CreateRecord() As IRecord Implements ITable.CreateRecord
            Dim recordTypeName As String
            Try

                ' A Nothing RecordClassName makes Type.GetType throw, so every failure comes out
                ' as the wrapped exception below.
                recordTypeName = Me.RecordClassName
                'Return the instance of an object of type RecordClassName
                Return GetRecordInstance(recordTypeName)

            Catch ex As Exception
                Throw New Exception("Unable to create record.", ex)
            End Try
        End Function

        ''' <devdoc>
        ''' Creates an instance of the given record type using its default constructor.
        ''' </devdoc>
        Private Function GetRecordInstance(ByVal typeName As String) As IRecord
            ' The name must resolve to a loadable type, assembly-qualified unless the type lives
            ' in the calling assembly or mscorlib. The lookup ignores case and throws instead of
            ' returning Nothing.
            Dim type As System.Type = System.Type.GetType(typeName, True, True)

            ' Only a public parameterless constructor is used. Without one, GetConstructor returns
            ' Nothing and Invoke fails, which CreateRecord wraps.
            Return DirectCast(type.GetConstructor(Type.EmptyTypes).Invoke(Nothing), IRecord)
        End Function

        ''' <devdoc>
        ''' Creates a TableAccess instance of the given type name.
        ''' </devdoc>
        Public Shared Function CreateInstance(ByVal typeName As String) As TableAccess
            Dim result As Object

            Try

                Dim t As System.Type

                t = System.Type.GetType(typeName, True, True)

                ' Only a public static field named Instance matches, in any letter case. A type
                ' without such a field makes InvokeMember throw, and that exception ends in the
                ' generic catch below. So the constructor fallback runs only when the field exists
                ' but holds Nothing or a value that is not a TableAccess.
                result = t.InvokeMember("Instance", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.GetField Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static, Nothing, t, New Object() {})

                If Not IsNothing(result) AndAlso TypeOf (result) Is TableAccess Then
                    Return DirectCast(result, TableAccess)
                End If

                ' GetConstructor with EmptyTypes finds only a public parameterless constructor.
                ' The protected ones of PhysicalTableAccess and PhysicalKeylessTableAccess are not
                ' found, so Invoke fails on Nothing and the generic catch rewraps it.
                result = t.GetConstructor(System.Type.EmptyTypes).Invoke(Nothing)

                If Not IsNothing(result) AndAlso TypeOf (result) Is TableAccess Then
                    Return DirectCast(result, TableAccess)
                End If

            Catch ex As TypeLoadException
                ' A type that cannot be loaded keeps its TypeLoadException type for callers that
                ' catch it separately. Every other failure becomes a plain Exception with the
                ' cause as inner exception.
                Throw New TypeLoadException(String.Format("Unable to create TableAccess instance of Type '{0}'.", typeName), ex)

            Catch ex As Exception
                Throw New Exception(String.Format("Unable to create TableAccess instance of Type '{0}'.", typeName), ex)

            End Try

            ' Reached only when neither the Instance field nor the constructor produced a
            ' TableAccess.
            Throw New Exception(String.Format("Unable to create TableAccess instance of Type '{0}'.", typeName))
        End Function

        ''' <devdoc>
        ''' Generates a string from the given TableAccess object so that the object can be serialized
        ''' </devdoc>
        Public Shared Function SerializeToXml(ByVal t As TableAccess) As String
            ' For now just return the assembly qualified type name
            Return t.GetType.AssemblyQualifiedName
        End Function

        ''' <devdoc>
        ''' Given a string generated by SerializeToXml(), generate a TableAccess object.
        ''' </devdoc>
        Public Shared Function DeserializeFromXml(ByVal s As String) As TableAccess
            ' For now just create an instance using the given assembly qualified type name
            Return CreateInstance(s)
        End Function


        ''' <devdoc>
        ''' The Equals method is overridden due to some quirk in the ASP.NET 2.0 framework
        ''' </devdoc>
        Public Overloads Shared Function Equals(ByVal obj1 As TableAccess, ByVal obj2 As TableAccess) As Boolean
            ' Two Nothing arguments are equal, and a Nothing first argument with a non-Nothing
            ' second is not. A Nothing second argument is passed to the instance Equals, which
            ' returns False.
            If IsNothing(obj1) AndAlso IsNothing(obj2) Then
                Return True
            Else
                If IsNothing(obj1) Then
                    Return False
                Else
                    Return obj1.Equals(obj2)
                End If
            End If
        End Function

        ''' <devdoc>
        ''' Under certain situations, this Equals optional parameter is being handed an object 
        ''' whose type of TableAccess; but with different content
        ''' </devdoc>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                ' Any failure counts as not equal: obj is Nothing, obj is not a TableAccess, or
                ' this instance has no TableDefinition. Two instances whose TableDefinition is
                ' Nothing therefore never compare equal.
                Return Me.TableDefinition.Equals(CType(obj, TableAccess).TableDefinition)
            Catch
                Return False
            End Try
        End Function

        ''' <devdoc>
        ''' Equals method is overridden, so we need to override GetHashCode as well.
        ''' </devdoc>
        Public Overrides Function GetHashCode() As Integer
            Try
                ' -1 is returned when TableDefinition is Nothing. Such instances are never equal
                ' under Equals, so this keeps the Equals/GetHashCode contract.
                Return Me.TableDefinition.GetHashCode()
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Given an array of records, create a representative DataTable
        ''' </summary>
        Public Function CreateDataTable(ByVal records() As BaseRecord, Optional ByVal tableName As String = Nothing) As DataTable
            Dim dataTable As DataTable
            ' IIf evaluates both branches, so TableDefinition.Name is read, and TableDefinition
            ' must be set, even when tableName is given. An empty tableName is used as is; only
            ' Nothing falls back to the definition's name.
            dataTable = New DataTable(CType(IIf(IsNothing(tableName), Me.TableDefinition.Name, tableName), String))

            ' Add the columns
            Dim column As BaseColumn
            Dim myArrayList As New ArrayList(Me.TableDefinition.Columns.Length)
            For Each column In Me.TableDefinition.Columns
                ' Column order here fixes the position of each value in ItemArray below, which
                ' walks the same Columns in the same order.
                dataTable.Columns.Add(New DataColumn(column.InternalName, DataTypes.TypeCodeToType(column.ColumnValueType)))
            Next


            ' A Nothing records array throws, and an empty one yields a table with columns but no
            ' rows. A Nothing element makes every GetValue fail, which gives a row of empty cells.
            For Each r As BaseRecord In records
                ' The list is reused for every record. It must be cleared before each row, or
                ' values would pile up past the column count.
                myArrayList.Clear()
                For Each column In Me.TableDefinition.Columns
                    Try
                        ' A value that cannot be read becomes Nothing, which the DataRow stores as
                        ' the column default, DBNull.
                        myArrayList.Add(r.GetValue(column).Value)
                    Catch
                        myArrayList.Add(Nothing)
                    End Try
                Next
                Dim dataRow As DataRow = dataTable.NewRow()
                ' Assigning ItemArray is outside the Try. A value whose type the column cannot
                ' accept throws here and aborts the whole conversion.
                dataRow.ItemArray = myArrayList.ToArray()
                dataTable.Rows.Add(dataRow)
            Next

            Return dataTable
        End Function

        ''' <summary>
        ''' Given an array of records, create a representative DataTable
        ''' </summary>
        Public Function CreateStringDataTable(ByVal records() As BaseRecord, Optional ByVal tableName As String = Nothing) As DataTable
            Dim dataTable As DataTable
            dataTable = New DataTable(CType(IIf(IsNothing(tableName), Me.TableDefinition.Name, tableName), String))

            ' Add the columns
            Dim column As BaseColumn
            Dim myArrayList As New ArrayList(Me.TableDefinition.Columns.Length)
            For Each column In Me.TableDefinition.Columns
                ' Every column is String, so unlike CreateDataTable no value can be rejected by a
                ' column type when ItemArray is set.
                dataTable.Columns.Add(New DataColumn(column.InternalName, GetType(String)))
            Next


            For Each r As BaseRecord In records
                myArrayList.Clear()
                For Each column In Me.TableDefinition.Columns
                    Try
                        myArrayList.Add(r.GetString(column))
                    Catch
                        myArrayList.Add(Nothing)
                    End Try
                Next
                Dim dataRow As DataRow = dataTable.NewRow()
                dataRow.ItemArray = myArrayList.ToArray()
                dataTable.Rows.Add(dataRow)
            Next

            Return dataTable
        End Function


        ''' <summary>
        ''' Returns the set of Records contained in the table.
        ''' 
        ''' For paginated query, user passes in "pagenumber" and "pagesize", which are both integers.
        ''' In non-paginated case, pass in pageIndex=0 and pageSize=max integer value.
        ''' Designer may send pagenumber = 0 while designer model is 1.
        ''' </summary>
        Public Overridable Function GetRecordList(ByVal ids() As KeyValue, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalItems As Integer = 0) As ArrayList
            Try

                ' The enter trace here pairs with the exit trace in the Finally, which runs even
                ' when the arguments are rejected.
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(True, "TableAccess.GetList(KeyValue(),...)")
                End If

                If IsNothing(ids) Then
                    Throw New ArgumentNullException("ids")
                End If
                ' An empty array is rejected rather than treated as match-nothing or match-all.
                If ids.Length < 1 Then
                    Throw New ArgumentException("ids.length = 0", "ids")
                End If

                If ids.Length = 1 Then
                    Return Me.GetList(ids(0), filter, orderBy, pageIndex, pageSize, totalItems)
                End If

                ' The keys are ORed together and the result is ANDed with the caller's filter. For
                ' ids A and B and filter F, the query matches (key = A OR key = B) AND F.
                Dim compoundIdFilter As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
                Dim id As KeyValue
                For Each id In ids
                    ' A Nothing key aborts the whole call even if earlier keys were valid, and the
                    ' partly built filter is discarded.
                    If (IsNothing(id)) Then
                        Throw New ArgumentException("One or more KeyValue items in the ids array is Nothing.", "ids")
                    End If

                    compoundIdFilter.AddFilter(CreateSubFilterForPrimaryKeyValue(id))
                Next

                Dim compoundOuterFilter As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
                compoundOuterFilter.AddFilter(compoundIdFilter)
                If Not IsNothing(filter) Then
                    compoundOuterFilter.AddFilter(filter)
                End If

                Return GetRecordList(compoundOuterFilter, orderBy, pageIndex, pageSize, totalItems)
            Finally

                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(False, "TableAccess.GetList(KeyValue(),...)")
                End If

            End Try
        End Function

        ''' <summary>
        ''' Given specific parameters, return a subset of records from this table or "View" or "Query". 
        ''' </summary>
        Private Function GetRecordList(ByVal id As KeyValue, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalItems As Integer = 0) As ArrayList Implements ITable.GetRecordList
            ' This overload is Private and declared with Implements, so outside code reaches it
            ' only through ITable.GetRecordList.
            Try

                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(True, "TableAccess.GetList(KeyValue,...)")
                End If

                If IsNothing(id) Then
                    Throw New ArgumentNullException("id")
                End If

                ' The shortcut applies only to the first page of size one with no filter and no
                ' sort order. Any other combination, for example page 0 with size 10, goes
                ' straight to the filtered query.
                If pageIndex = MIN_PAGE_NUMBER AndAlso pageSize = 1 AndAlso IsNothing(filter) AndAlso IsNothing(orderBy) Then
                    ' When the key is a valid primary key value and Me implements
                    ' ITableWithPrimaryKey, this branch always returns. A hit gives one record. A
                    ' Nothing result or any exception from GetRecord gives an empty list with
                    ' totalItems 0, and the filtered query below is never run. Without
                    ' ITableWithPrimaryKey the call falls through to that query.
                    If Me.TableDefinition.IsHasPrimaryKey AndAlso Me.TableDefinition.PrimaryKey.IsValidValue(id) Then
                        ' This is the "get record/edit you know exists in the table" scenario

                        ' See if there's an object cached in the table access, and if so if it matches.
                        ' Because GetRecord() will only return cached objects when ok to do so (ie, it
                        ' does Safety Checks), this can simply call through to the table access GetRecord().
                        ' This means to fix bugs with Safety Checks, you only need to fix GetRecord.

                        ' If pageIndex = 0 and pageSize = 1 and filter and orderBy are Nothing, this should be a single-record get
                        If TypeOf Me Is ITableWithPrimaryKey Then
                            Try
                                ' Call record fetch function, to check thru the table-level cache
                                Dim record As IRecord = CType(Me, ITableWithPrimaryKey).GetRecord(id, False)
                                If Not IsNothing(record) Then
                                    ' Cache hit!
                                    totalItems = 1
                                    Dim recordList As ArrayList = New ArrayList(1)
                                    recordList.Add(record)
                                    Return recordList
                                End If
                            Catch ex As Exception
                                ' Do nothing; a failed record fetch is treated as not found
                            End Try

                            ' Ran to the cache, but the record was not there: must be NOT FOUND
                            totalItems = 0
                            Return New ArrayList(0)
                        End If

                    ElseIf Me.TableDefinition.IsHasDefaultKey AndAlso Me.TableDefinition.DefaultKey.IsValidValue(id) Then

                        ' The Finally is empty and there is no Catch. Unlike the primary key
                        ' branch, an exception from the transaction lookup reaches the caller. A
                        ' missing transaction or a cache miss falls through to the filtered query.
                        Try
                            ' Attempt: check against the transaction cache for a match before doing DB access
                            Dim transaction As GalvaVik.Base.Data.SqlProvider.SqlTransaction = Data.SqlProvider.SqlTransaction.GetExistingTransaction
                            If Not IsNothing(transaction) Then
                                ' Cache hit?
                                Dim record As IRecord = transaction.GetCachedRecord(Me, id, False)
                                If Not IsNothing(record) Then
                                    If TraceUtils.IsTraceEnabled() Then
                                        TraceUtils.Trace_TransactionCacheAccess(True, "TableAccess.GetList(KeyValue, ...)")
                                    End If

                                    totalItems = 1
                                    Dim recordList As ArrayList = New ArrayList(1)
                                    recordList.Add(record)
                                    Return recordList
                                End If
                                If TraceUtils.IsTraceEnabled() Then
                                    TraceUtils.Trace_TransactionCacheAccess(False, "TableAccess.GetList(KeyValue, ...)")
                                End If
                            End If
                        Finally
                        End Try
                    End If
                End If

                ' Generic case: use GetRecordList(filter...)
                Dim compoundExpression As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
                compoundExpression.AddFilter(CreateSubFilterForPrimaryKeyValue(id))
                If Not IsNothing(filter) Then
                    compoundExpression.AddFilter(filter)
                End If

                Return GetRecordList(compoundExpression, orderBy, pageIndex, pageSize, totalItems)
            Finally

                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(False, "TableAccess.GetList(KeyValue,...)")
                End If

            End Try
        End Function

        ''' <summary>
        ''' Creates a subfilter matching the given KeyValue -- for example, if this is a 2-column
        ''' key equal to ["StudentID"="S33", "SemesterID"="Fall2006"] then returns a CompoundFilter
        ''' filter with And_Operator, containing a ColumnValueFilter constraining StudentUid column
        ''' Equal to "S33" -AND- SemesterUid Equal to "Fall2006".
        ''' </summary>
        Private Function CreateSubFilterForPrimaryKeyValue(ByVal id As KeyValue) As BaseFilter
            If IsNothing(id) Then
                Throw New ArgumentNullException("id")
            End If

            Dim column As BaseColumn
            Dim value As String
            ' A single-column key yields a bare ColumnValueFilter instead of a one-member
            ' CompoundFilter. A key with zero columns takes the other branch and yields an empty
            ' CompoundFilter.
            If id.Count() = 1 Then
                ' GetByAnyName resolves the name given in the key. A name that matches no column
                ' raises ArgumentOutOfRangeException, with the whole key as the actual value.
                column = Me.TableDefinition.ColumnList.GetByAnyName(id.ColumnName(0))
                value = id.ColumnValue(0)
                If IsNothing(column) Then
                    Throw New ArgumentOutOfRangeException("id", id, Nothing)
                End If

                Dim cvFilter As ColumnValueFilter
                cvFilter = New ColumnValueFilter(column, value, BaseFilter.ComparisonOperator.Equals, False)
                Return cvFilter
            Else
                Dim compoundIdFilter As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
                Dim i As Integer
                For i = 0 To id.Count() - 1
                    column = Me.TableDefinition.ColumnList.GetByAnyName(id.ColumnName(i))
                    value = id.ColumnValue(i)

                    If IsNothing(column) Then
                        Throw New ArgumentOutOfRangeException("id", id, Nothing)
                    End If

                    Dim cvFilter As ColumnValueFilter
                    cvFilter = New ColumnValueFilter(column, value, BaseFilter.ComparisonOperator.Equals, False)
                    compoundIdFilter.AddFilter(cvFilter)
                Next

                Return compoundIdFilter
            End If
        End Function

        ''' <summary>
        ''' Return the complete results of a select-distinct SQL projection statement.
        ''' </summary>
        ''' <remarks>
        ''' Note that this function doesn't provide client pagination.
        ''' This function is primarily to populate an "Add to Filter" lookup list, which may have 100's of entries.
        ''' </remarks>
        <Obsolete("This function will be removed from future versions. Use the overloaded version that supports pagination.", False)> _
        Public Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As String()
            Dim totalItems As Integer = 0
            ' Page 0 with MAX_BATCH_SIZE (1024*1024*1024) as the page size asks for every value in
            ' one page.
            Return GetColumnValues(selectCol, filter, orderBy, MIN_PAGE_NUMBER, MAX_BATCH_SIZE, totalItems)
        End Function
    End Class

    ''' <summary>
    ''' This class extends TableAccess to include the description of the primary key
    ''' </summary>
    <Serializable()> _
    Public Class PhysicalTableAccess
        Inherits BasePhysicalTableAccess
        Implements ITableWithPrimaryKey

        ''' <summary>
        ''' Hide implicit default constructor
        ''' </summary>
        Protected Sub New()
            ' Do nothing
        End Sub

        ''' <summary>
        ''' This class should only be instantiated by the code generator created subclasses.
        ''' </summary>
        Public Sub New(ByVal definition As TableDefinition, ByVal sqlAccess As GalvaVik.Base.Data.SqlProvider.SqlTableAccess)
            MyBase.New(definition, sqlAccess)
        End Sub

        ''' <summary>
        ''' This method is only used by the Forms code to delete a record using the primary key.
        ''' 
        '''  THIS METHOD IS NOT INTENDED FOR PUBLIC API.
        ''' </summary>
        Public Sub DeleteRecord(ByVal id As KeyValue)
            ' The transaction check comes before the Try, so a rejected call leaves no enter or
            ' exit trace. The transaction stays owned by the caller.
            If IsNothing(GalvaVik.Base.Data.SqlProvider.SqlTransaction.GetExistingTransaction()) Then
                Throw New InvalidOperationException("PhysicalTableAccess.DeleteRecord() called with no surrounding SqlTransaction boundary.")
            End If

            Try
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(True, "PhysicalTableAccess.DeleteRecord")
                End If

                Me.SqlTableAccess.DeleteRecord(id)
            Finally
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(False, "PhysicalTableAccess.DeleteRecord")
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Deletes all records matching the given filter.  
        ''' 
        ''' Caution:  If null filter is provided, this method deletes all records
        ''' in the table.
        ''' </summary>
        <Obsolete("This method will be removed from future versions. Use the DeleteRecords method.", False)> _
        Public Sub DeleteAll(ByVal filter As BaseFilter)
            DeleteRecords(filter)
        End Sub

        ''' <summary>
        ''' Create the appropriate GalvaVik.Base.Data.SqlProvider.SqlTableAccess instance.
        ''' </summary>
        Protected Function GetSqlTableAccess(ByVal id As String, ByVal isWritable As Boolean) As GalvaVik.Base.Data.SqlProvider.SqlTableAccess
            ' Starts as Nothing so the Finally can tell whether a transaction was obtained,
            ' including when GetOrCreateTransaction throws.
            Dim autoTransaction As GalvaVik.Base.Data.SqlProvider.SqlTransaction = Nothing
            Try
                If isWritable Then
                    ' Writable access requires the caller's transaction. Read-only access joins or
                    ' creates one just for this fetch.
                    If IsNothing(GalvaVik.Base.Data.SqlProvider.SqlTransaction.GetExistingTransaction()) Then
                        Throw New InvalidOperationException("PhysicalTableAccess.GetSqlTableAccess() with isWritable=True called with no surrounding SqlTransaction boundary.")
                    End If
                Else
                    ' We create a "DB Access" SqlTransaction to encapsulate DB access, eg, WIP or multiple queries
                    autoTransaction = SqlProvider.SqlTransaction.GetOrCreateTransaction("PhysicalTableAccess.GetSqlTableAccess")
                End If

                Return SqlTableAccess.NewInstance().GetRecord(id, isWritable)
            Finally
                ' We release this transaction (avoiding a SQL Connection leak)
                If Not isWritable AndAlso Not IsNothing(autoTransaction) Then
                    ' Only the read path releases, and only what it obtained; a writable fetch
                    ' leaves the caller's transaction untouched.
                    autoTransaction.Release()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same transaction rules as the String overload above: writable needs an existing
        ''' transaction, read-only obtains and releases its own.
        ''' </summary>
        Protected Function GetSqlTableAccess(ByVal id As KeyValue, ByVal isWritable As Boolean) As GalvaVik.Base.Data.SqlProvider.SqlTableAccess
            Dim autoTransaction As GalvaVik.Base.Data.SqlProvider.SqlTransaction = Nothing
            Try
                If isWritable Then
                    If IsNothing(GalvaVik.Base.Data.SqlProvider.SqlTransaction.GetExistingTransaction()) Then
                        Throw New InvalidOperationException("PhysicalTableAccess.GetSqlTableAccess() with isWritable=True called with no surrounding SqlTransaction boundary.")
                    End If
                Else
                    ' We create a "DB Access" SqlTransaction to encapsulate DB access, eg, WIP or multiple queries
                    autoTransaction = SqlProvider.SqlTransaction.GetOrCreateTransaction("PhysicalTableAccess.GetSqlTableAccess")
                End If

                Return SqlTableAccess.NewInstance().GetRecord(id, isWritable)
            Finally
                ' We release this transaction (avoiding a SQL Connection leak)
                If Not isWritable AndAlso Not IsNothing(autoTransaction) Then
                    autoTransaction.Release()
                End If
            End Try
        End Function

        ''' <summary>
        ''' A create instance of a derived BaseRecord object and populate it with the row identified by the primary key value.
        ''' </summary>
        Public Function GetRecord(ByVal id As String, ByVal isWritable As Boolean) As IRecord
            Try
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(True, "PhysicalTableAccess.GetRecord(String)")
                End If

                Return CreateRecord(GetSqlTableAccess(id, isWritable))
            Finally
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(False, "PhysicalTableAccess.GetRecord(String)")
                End If
            End Try
        End Function

        ''' <summary>
        ''' See GetRecord()
        ''' </summary>
        ''' <param name="id">A value for each column of the primary key. The order of values must match the order of the primary key column ordinals.</param>
        ''' <param name="isWritable">When true, the backing database table will be write locked, the record will be cached, and optimistic concurency fields will be read for integrity testing.</param>
        Public Function GetRecord(ByVal id As KeyValue, ByVal isWritable As Boolean) As IRecord Implements ITableWithPrimaryKey.GetRecord
            Try
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(True, "PhysicalTableAccess.GetRecord(KeyValue)")
                End If

                Return CreateRecord(GetSqlTableAccess(id, isWritable))
            Finally
                If TraceUtils.IsTraceEnabled() Then
                    TraceUtils.Trace_DataAccess(False, "PhysicalTableAccess.GetRecord(KeyValue)")
                End If
            End Try
        End Function

    End Class

    ''' <devdoc>
    ''' This class extends BasePhysicalTableAccess for tables without a primary key
    ''' </devdoc>
    <Serializable()> _
    Public Class PhysicalKeylessTableAccess
        Inherits BasePhysicalTableAccess

        ''' <summary>
        ''' Hide implicit default constructor
        ''' </summary>
        Protected Sub New()
            ' Do nothing
        End Sub

        ''' <summary>
        ''' This class should only be instantiated by the code generator created subclasses.
        ''' </summary>
        Public Sub New(ByVal definition As TableDefinition, ByVal sqlAccess As GalvaVik.Base.Data.SqlProvider.SqlTableAccess)
            MyBase.New(definition, sqlAccess)
        End Sub

    End Class

End Namespace
