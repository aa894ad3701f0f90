Imports System.IO
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports BaseClasses.Utils
Imports BaseClasses.IO.FileSystemInfoComparators

Public Class DelimitedDecoderTests

    ''' <summary>
    ''' Writes the text to a temporary file and decodes it from there, so the file path of
    ''' DelimitedDecoder is exercised. The file is deleted even when decoding throws. maxColumns
    ''' goes in by reference and comes back as the decoder leaves it.
    ''' </summary>
    Private Shared Function Decode(text As String, separator As Char, size As Integer, ByRef maxColumns As Integer) As ArrayList
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            File.WriteAllText(path, text)
            Return New DelimitedDecoder(separator).Decode(New FileInfo(path), size, maxColumns)
        Finally
            File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Sub DecodesACsvFileWithQuotedCellsAndSkipsBlankLines()
        Dim maxColumns As Integer = 0
        ' The input holds a header, a blank line, a row whose second cell is quoted around a comma
        ' and doubled quotes, and a plain row. The blank line is dropped and each doubled quote
        ' inside quotes becomes one, giving three rows of two cells.
        Dim rows As ArrayList = Decode("id,name" & vbLf & vbLf & "1,""Smith, """"J""""""" & vbLf & "2,Doe" & vbLf, DelimitedDecoder.SEPARATOR_COMMA, -1, maxColumns)
        Assert.Equal(3, rows.Count)
        Assert.Equal(New Object() {"id", "name"}, CType(rows(0), ArrayList).ToArray())
        Assert.Equal(New Object() {"1", "Smith, ""J"""}, CType(rows(1), ArrayList).ToArray())
        Assert.Equal(New Object() {"2", "Doe"}, CType(rows(2), ArrayList).ToArray())
        Assert.Equal(2, maxColumns)
    End Sub

    <Fact>
    Public Sub EmptyCellsAtTheStartMiddleAndEndAreKeptAndAllEmptyRowsDropped()
        Dim maxColumns As Integer = 0
        ' The first line starts and ends with a tab and has two tabs in a row, so its five cells
        ' are empty, b, empty, d and empty. The second line is a lone tab, giving two empty cells,
        ' and it is dropped because all its cells are empty.
        Dim rows As ArrayList = Decode(vbTab & "b" & vbTab & vbTab & "d" & vbTab & vbCrLf & vbTab & vbCrLf, DelimitedDecoder.SEPARATOR_TAB, -1, maxColumns)
        Assert.Single(rows)
        Assert.Equal(New Object() {"", "b", "", "d", ""}, CType(rows(0), ArrayList).ToArray())
        Assert.Equal(5, maxColumns)
    End Sub

    <Fact>
    Public Sub SizeKeepsTheFirstRowsAndMaxColumnsIsOnlyRaised()
        Dim maxColumns As Integer = 7
        ' A size of 2 keeps the first two rows, so the three-cell row is never kept. maxColumns
        ' starts at 7, wider than any kept row, and comes back unchanged.
        Dim rows As ArrayList = Decode("a,b" & vbCrLf & "c" & vbCrLf & "d,e,f" & vbCrLf, ","c, 2, maxColumns)
        Assert.Equal(2, rows.Count)
        Assert.Equal("c", CType(rows(1), ArrayList)(0))
        Assert.Equal(7, maxColumns)
    End Sub

    <Fact>
    Public Sub TextWithoutATrailingLineBreakKeepsItsLastCell()
        Dim maxColumns As Integer = 0
        ' Decoding a string rather than a file: the last cell is kept though no line break follows
        ' it, and a quoted cell with a doubled quote inside becomes a"b.
        Assert.Equal(New Object() {"a", "b"}, CType(New DelimitedDecoder(","c).Decode("a,b", -1, maxColumns)(0), ArrayList).ToArray())
        Assert.Equal(New Object() {"a""b"}, CType(New DelimitedDecoder(","c).Decode("""a""""b""", -1, maxColumns)(0), ArrayList).ToArray())
    End Sub
End Class

Public Class FileSortTests

    <Fact>
    Public Sub SortsFilesByLastWriteTimeNewestFirstWithTiesByLastAccessTime()
        ' A fresh directory with a random name keeps these three files apart from anything else in
        ' the temporary folder. The Finally deletes it with its contents.
        Dim dir As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "filesort" & Guid.NewGuid().ToString("N")))
        Try
            Dim names As String() = {"old", "newA", "newB"}
            For Each n As String In names
                File.WriteAllText(Path.Combine(dir.FullName, n), n)
            Next
            ' old gets the earliest write time. newA and newB share a later one and differ only in
            ' last access time, with newB's being the earlier.
            File.SetLastWriteTime(Path.Combine(dir.FullName, "old"), New DateTime(2020, 1, 1))
            File.SetLastWriteTime(Path.Combine(dir.FullName, "newA"), New DateTime(2024, 1, 1))
            File.SetLastWriteTime(Path.Combine(dir.FullName, "newB"), New DateTime(2024, 1, 1))
            File.SetLastAccessTime(Path.Combine(dir.FullName, "newA"), New DateTime(2024, 3, 1))
            File.SetLastAccessTime(Path.Combine(dir.FullName, "newB"), New DateTime(2024, 2, 1))

            Dim files As FileInfo() = dir.GetFiles()
            ' The outer comparator orders by write time descending (False) and passes ties to the
            ' inner one, which orders by access time ascending (True). Result: newB (earlier
            ' access), then newA, then old.
            Array.Sort(files, New LastWriteTimeComparator(False, New LastAccessTimeComparator(True, Nothing)))
            Assert.Equal(New String() {"newB", "newA", "old"}, Array.ConvertAll(files, Function(f) f.Name))
        Finally
            dir.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub NothingSortsFirstInBothDirections()
        ' f wraps the temporary folder, a real entry; the checks only concern where Nothing goes.
        Dim f As New FileInfo(Path.GetTempPath())
        For Each ascending As Boolean In {True, False}
            ' In both directions Nothing compares below a real entry, a real entry compares above
            ' Nothing, and two Nothings are equal, so the ascending flag never moves Nothing to
            ' the end.
            Assert.Equal(-1, New CreationTimeComparator(ascending, Nothing).Compare(Nothing, f))
            Assert.Equal(1, New LastAccessTimeComparator(ascending, Nothing).Compare(f, Nothing))
            Assert.Equal(0, New LastWriteTimeComparator(ascending, Nothing).Compare(Nothing, Nothing))
        Next
    End Sub
End Class

Public Class TimerAndThreadTests

    <Fact>
    Public Sub IntervalTimerMeasuresTheTimeBetweenStartAndStop()
        Dim t As New IntervalTimer()
        t.Start()
        Thread.Sleep(120)
        t.Stop()
        Dim span As TimeSpan = t.GetTimeSpan()
        ' A range around the 120 ms sleep, rather than an exact value, allows for clock resolution
        ' and slow runs.
        Assert.InRange(span.TotalMilliseconds, 100, 2000)
        ' The span is the difference of the two recorded times, so start plus span equals stop
        ' exactly.
        Assert.Equal(t.GetStartTime().Add(span), t.GetStopTime())
    End Sub

    <Fact>
    Public Sub IntervalTimerRejectsCallsOutOfOrder()
        Dim t As New IntervalTimer()
        ' Stop before Start, a second Start while running, and GetTimeSpan before Stop each throw
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() t.Stop())
        t.Start()
        Assert.Throws(Of InvalidOperationException)(Sub() t.Start())
        Assert.Throws(Of InvalidOperationException)(Function() t.GetTimeSpan())
    End Sub

    <Fact>
    Public Sub ThreadWithTimeoutRunsTheMethodAndAbortsItAfterTheLimit()
        Dim quick As New ManualResetEvent(False)
        Dim aborted As New ManualResetEvent(False)
        Dim finished As Boolean = False

        Dim runner As New ThreadWithTimeout()
        ' The quick method only sets an event; waiting up to five seconds for it shows that Run
        ' executed it within the limit of 5.
        runner.Run(Sub() quick.Set(), 5)
        Assert.True(quick.WaitOne(5000))

        Dim slow As New ThreadWithTimeout()
        ' The slow method sleeps for 10 seconds, far beyond the limit of 1. It is expected to be
        ' interrupted by ThreadAbortException, which sets aborted before finished can be assigned.
        slow.Run(Sub()
                     Try
                         Thread.Sleep(10000)
                         finished = True
                     Catch ex As ThreadAbortException
                         aborted.Set()
                     End Try
                 End Sub, 1)
        ' The wait of at most five seconds is shorter than the 10-second sleep, so only the limit
        ' can have ended the method in time.
        Assert.True(aborted.WaitOne(5000))
        Assert.False(finished)
    End Sub
End Class

Public Class ListHelperTests

    <Fact>
    Public Sub ListItemComparerSortsByTextIgnoringCaseAndByValueDescendingAsText()
        Dim items As New List(Of ListItem) From {New ListItem("banana", "9"), New ListItem("Apple", "10"), New ListItem("cherry", "2")}
        ' Ascending by text with the invariant culture gives Apple, banana, cherry, though only
        ' Apple starts with a capital.
        items.Sort(New ListItemComparer(True, ListItemComparer.SortBy.Text, Globalization.CultureInfo.InvariantCulture))
        Assert.Equal(New String() {"Apple", "banana", "cherry"}, items.ConvertAll(Function(i) i.Text).ToArray())

        ' Values are compared as text, not numbers: descending, "9" comes before "2" and "2"
        ' before "10", because "10" starts with "1", which is lower than "2".
        items.Sort(New ListItemComparer(False, ListItemComparer.SortBy.Value, Globalization.CultureInfo.InvariantCulture))
        Assert.Equal(New String() {"9", "2", "10"}, items.ConvertAll(Function(i) i.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ArrayAndCollectionHelpersClampAndSkipNothing()
        Dim src As String() = {"a", "b", "c", "d"}
        ' GetSubArray clamps its arguments: from index 2, an upper value of 10 past the end is cut
        ' to the end, giving c and d, and a start of -3 is raised to 0, giving a and b. Starting
        ' at the end, or with Nothing, gives an empty array.
        Assert.Equal(New String() {"c", "d"}, ArrayUtils.GetSubArray(src, 2, 10))
        Assert.Equal(New String() {"a", "b"}, ArrayUtils.GetSubArray(src, -3, 2))
        Assert.Empty(ArrayUtils.GetSubArray(src, 4))
        Assert.Empty(ArrayUtils.GetSubArray(CType(Nothing, String()), 0))
        ' RemoveNulls keeps the remaining items in their order.
        Assert.Equal(New Object() {"a", 1}, ArrayUtils.RemoveNulls(New Object() {Nothing, "a", Nothing, 1}).ToArray())
        Assert.True(ArrayUtils.ContainsAny(src, "x", "c"))
        Assert.False(ArrayUtils.ContainsAny(src, "x"))
        ' GetCount treats Nothing as an empty collection.
        Assert.Equal(0, CollectionUtils.GetCount(Nothing))
        Assert.Equal(4, CollectionUtils.GetCount(src))
    End Sub

    <Fact>
    Public Sub ListItemsMakeAJsonRoundTrip()
        Dim items As New ListItemCollection()
        items.Add(New ListItem("One", "1"))
        items.Add(New ListItem("Two ""2""", "2"))

        ' Each item becomes an object with Value written before Text, inside a List array, and the
        ' quotes in the text are escaped with a backslash.
        Dim json As String = MiscUtils.SerializeJSON(items)
        Assert.Equal("{""List"":[{""Value"":""1"",""Text"":""One""},{""Value"":""2"",""Text"":""Two \""2\""""}]}", json)

        ' Deserializing restores the text with its quotes. An empty string gives an empty
        ' collection, and serializing Nothing gives an empty List.
        Dim back As ListItemCollection = MiscUtils.DeserializeJSON(json)
        Assert.Equal(2, back.Count)
        Assert.Equal("Two ""2""", back(1).Text)
        Assert.Equal("2", back(1).Value)
        Assert.Equal(0, MiscUtils.DeserializeJSON("").Count)
        Assert.Equal("{""List"":[]}", MiscUtils.SerializeJSON(Nothing))
    End Sub

    <Fact>
    Public Sub AJsonObjectWithoutAListIsRejected()
        Dim serializer As New JavaScriptSerializer()
        ' With the converter registered, an object lacking the List key fails with
        ' KeyNotFoundException instead of yielding an empty collection.
        serializer.RegisterConverters(New JavaScriptConverter() {New ListItemCollectionConverter()})
        Assert.Throws(Of KeyNotFoundException)(Function() serializer.Deserialize(Of ListItemCollection)("{""Items"":[]}"))
    End Sub
End Class

Public Class HttpRuntimeUtilsTests

    ' HttpRuntimeUtils is internal: it is reached through the repeater that takes its messages.
    <Fact>
    Public Sub RepeaterRejectsADataSourceThatIsNoList()
        Dim r As New BaseClasses.Web.UI.WebControls.Repeater()
        r.ID = "rep"
        ' Only a list-like source is accepted: an integer throws ArgumentException, while an array
        ' and Nothing are both taken.
        Assert.Throws(Of ArgumentException)(Sub() r.DataSource = 42)
        r.DataSource = New String() {"a"}
        r.DataSource = Nothing
    End Sub
End Class

' DbUtils runs the calling thread's SqlTransaction; the rows go to the Products table of site/db.sql
' through the connection of App.config. A transaction that has touched the database is committed or
' rolled back before it ends; EndTransaction ends it however often it was started.
Public Class DbUtilsTests

    ''' <summary>
    ''' Builds the Products table definition by hand: an identity key ProductID and an 80-character
    ''' ProductName, read through the DatabaseBackEnd connection with the MySQL adapter type.
    ''' </summary>
    Private Shared Function Products() As BaseClasses.Data.TableDefinition
        Dim t As New BaseClasses.Data.TableDefinition()
        t.TableType = BaseClasses.Data.TableDefinition.TableTypes.Generic
        t.Name = "Products"
        t.TableCodeName = "Products"
        t.TableAliasName = "Products_"
        t.ConnectionName = "DatabaseBackEnd"
        Dim id As New BaseClasses.Data.NumberColumn(0, "ProductID", "ProductID", t, "10.0", "", "ProductID")
        id.DbDataType = "int"
        id.IsIdentity = True
        id.IsValuesReadOnly = True
        Dim name As New BaseClasses.Data.StringColumn(1, "ProductName", "ProductName", t, 80, "", Nothing, "ProductName")
        name.DbDataType = "varchar"
        t.Columns = New BaseClasses.Data.BaseColumn() {id, name}
        Dim pk As New BaseClasses.Data.PrimaryKey("PK_Products", t)
        pk.AddColumn(id)
        t.PrimaryKey = pk
        t.AdapterMetaData = New BaseClasses.Data.SqlProvider.AdapterMetaData() With {.AdapterType = BaseClasses.Data.SqlProvider.AdapterMetaData.SQLAdapterType.MySQL}
        Return t
    End Function

    Private Shared Function Insert(t As BaseClasses.Data.TableDefinition, name As String) As BaseClasses.Data.KeyValue
        Dim values As New BaseClasses.Data.RecordValue(2)
        values.ColumnValues(1) = New BaseClasses.Data.ColumnValue(name)
        ' One flag per column, False for the identity key and True for the name, with only the
        ' name given a value; the call returns the new record's key.
        Return New BaseClasses.Data.SqlProvider.DynamicMySqlAdapter("DatabaseBackEnd").InsertRecord(t, values, New Boolean() {False, True})
    End Function

    Private Shared Function Count(t As BaseClasses.Data.TableDefinition, name As String) As Long
        ' The count runs in a transaction of its own and rolls it back, so reading changes
        ' nothing.
        DbUtils.StartTransaction()
        Try
            Return New BaseClasses.Data.SqlProvider.DynamicMySqlAdapter("DatabaseBackEnd").GetCount(t, Nothing, Nothing,
                New BaseClasses.Data.ColumnValueFilter(t.ColumnList(1), name, BaseClasses.Data.BaseFilter.ComparisonOperator.EqualsTo, False))
        Finally
            DbUtils.RollBackTransaction()
            DbUtils.EndTransaction()
        End Try
    End Function

    <Fact>
    Public Sub RollBackDiscardsWhatTheTransactionWroteAndEndReleasesIt()
        ' Run in an application domain of its own, whose Web.config gives the connection string.
        If RunHosted(Me, NameOf(RollBackDiscardsWhatTheTransactionWroteAndEndReleasesIt)) Then Return
        Dim t As BaseClasses.Data.TableDefinition = Products()
        ' A new GUID makes the name unique, so a count of 0 can only mean the rolled-back row is
        ' gone.
        Dim name As String = "Rolled back " & Guid.NewGuid().ToString("N")

        ' Started twice but ended once in the Finally. The check afterwards, that no transaction
        ' remains, shows that a single EndTransaction releases both starts.
        DbUtils.StartTransaction()
        DbUtils.StartTransaction()
        Try
            Assert.NotNull(Insert(t, name))
            DbUtils.RollBackTransaction()
        Finally
            DbUtils.EndTransaction()
        End Try
        Assert.Null(BaseClasses.Data.SqlProvider.SqlTransaction.GetExistingTransaction())
        Assert.Equal(0L, Count(t, name))
    End Sub

    <Fact>
    Public Sub CommitAndRollBackWithoutATransactionDoNothing()
        Assert.Null(BaseClasses.Data.SqlProvider.SqlTransaction.GetExistingTransaction())
        DbUtils.CommitTransaction()
        DbUtils.RollBackTransaction()
        DbUtils.EndTransaction()
        ' With no transaction, no created records are reported.
        Assert.Empty(DbUtils.GetCreatedRecords(Nothing))
    End Sub
End Class
