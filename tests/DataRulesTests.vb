Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils

' The rules, branches and error paths the data core rests on, on the table classes of
' DataCoreTests.vb.
Public Class DataRulesTests

    Private Shared Function T() As DataCoreProductsTable
        Return DataCoreProductsTable.Instance
    End Function

    ''' <summary>
    ''' Builds a one-column key on ProductID from the id's string form, so Key(5) holds ProductID
    ''' "5". Every keyed call in this class takes its key from here, so the key column name is
    ''' written in one place.
    ''' </summary>
    Private Shared Function Key(ByVal id As Integer) As KeyValue
        Dim k As New KeyValue()
        k.AddElement("ProductID", CStr(id))
        Return k
    End Function

    <Fact>
    Public Sub AMissingRowIsReportedWithItsKeyWhenReadOrDeleted()
        ' When RunHosted returns True the body stops here, so the checks below run only on the
        ' path where it returns False.
        If RunHosted(Me, NameOf(AMissingRowIsReportedWithItsKeyWhenReadOrDeleted)) Then Return
        ' Id 987654 is expected to match no row. Both the read and the delete must throw, and each
        ' message must carry the id so the missing key can be told from other failures.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() DataCoreTests.RolledBack(Function() T.GetRecordData(Key(987654), False).GetString(T.Column("ProductName"))))
        Assert.Contains("987654", ex.Message)
        ' The delete sits in a lambda that returns 0 because RolledBack is called with a Function,
        ' and the delete call alone gives no value back.
        ex = Assert.ThrowsAny(Of Exception)(Function() DataCoreTests.RolledBack(Function()
                                                                      T.DeleteRecordData(Key(987654))
                                                                      Return 0
                                                                  End Function))
        Assert.Contains("987654", ex.Message)
    End Sub

    <Fact>
    Public Sub WritesNeedATransactionAndATableThatAllowsThem()
        If RunHosted(Me, NameOf(WritesNeedATransactionAndATableThatAllowsThem)) Then Return
        Dim rec As New DataCoreProductsRecord()
        ' The record gets a value but no transaction is opened in this test, so Save is expected
        ' to refuse with InvalidOperationException rather than write.
        rec.SetString("Outside", T.Column("ProductName"))
        Assert.Throws(Of InvalidOperationException)(Sub() rec.Save())
        ' Reading with the second argument True is treated as a write as well, and so is
        ' DeleteRecords(Nothing) on the next line; both must throw outside a transaction.
        Assert.Throws(Of InvalidOperationException)(Function() T.GetRecordData(Key(1), True))
        Assert.Throws(Of InvalidOperationException)(Sub() T.DeleteRecords(Nothing))
        ' Even inside RolledBack, deleting from the keyless table throws the same exception, so
        ' the table itself can forbid the write, not only a missing transaction.
        Assert.Throws(Of InvalidOperationException)(Function() DataCoreTests.RolledBack(Function()
                                                                             DataCoreKeylessProducts.Instance.DeleteRecords(Nothing)
                                                                             Return 0
                                                                         End Function))
    End Sub

    <Fact>
    Public Sub ListsRefuseBadPagesKeysAndDistinctSorts()
        ' A page index of -1 and a page size of MAX_BATCH_SIZE + 1 are both out of range. A size
        ' of exactly MAX_BATCH_SIZE is not checked here.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() DataCoreTests.RolledBack(Function() T.GetRecordList(Nothing, Nothing, -1, 10)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() DataCoreTests.RolledBack(Function() T.GetRecordList(Nothing, Nothing, 0, BaseTable.MAX_BATCH_SIZE + 1)))
        ' A key array that holds Nothing is refused with ArgumentException instead of being
        ' skipped.
        Assert.Throws(Of ArgumentException)(Function() DataCoreTests.RolledBack(Function() T.GetRecordList(New KeyValue() {Key(1), Nothing}, Nothing, Nothing, 0, 10, 0)))
        ' The test expects ArgumentException when this selection of Category, built with the flags
        ' (False, True), is sorted by ProductName, a column outside the selection.
        Dim sel As New SqlBuilderColumnSelection(False, True)
        sel.AddColumn(T.Column("Category"))
        Dim byName As New SqlBuilderSortOrder(False, False)
        byName.AddColumn(T.Column("ProductName"), SqlBuilderSortDirection.OrderDir.Asc)
        Assert.Throws(Of ArgumentException)(Function() DataCoreTests.RolledBack(Function() T.GetColumnValues(sel, Nothing, byName, 0, 10)))
    End Sub

    <Fact>
    Public Sub KeysReadManyRowsOrOneFromTheTransactionCache()
        Dim names As String = DataCoreTests.RolledBack(Function()
                                             ' The keys are passed as 4 then 1 and the names are
                                             ' joined in list order, so the expected "Green
                                             ' tea,Butter" also fixes the order in which the list
                                             ' returns the rows.
                                             Dim two As ArrayList = T.GetRecordList(New KeyValue() {Key(4), Key(1)}, Nothing, Nothing, 0, 10, 0)
                                             Dim once As IRecord = T.GetRecordData(Key(5), False)
                                             Dim again As ArrayList = T.GetRecordList(Key(5), Nothing, Nothing, 0, 1, 0)
                                             ' Assert.Same checks identity, not equality. Listing
                                             ' key 5 after a single read of it must hand back the
                                             ' very object read earlier within the same RolledBack
                                             ' call.
                                             Assert.Same(once, again(0))
                                             Return String.Join(",", two.Cast(Of IRecord)().Select(Function(r) r.GetString(T.Column("ProductName"))))
                                         End Function)
        Assert.Equal("Green tea,Butter", names)
    End Sub

    <Fact>
    Public Sub KeysRoundTripThroughTheirStringForms()
        Dim pk As PrimaryKey = T.TableDefinition.PrimaryKey
        ' ToPrimaryKey parses "3" against the table definition into a KeyValue whose ProductID
        ' element reads back as "3".
        Dim k As KeyValue = PrimaryKey.ToPrimaryKey("3", T.TableDefinition)
        Assert.Equal("3", k.ColumnValueByName("ProductID"))
        ' Two string forms are checked, the XML form and the primary key's own format, and each
        ' must parse back to an equal key.
        Assert.Equal(k, KeyValue.XmlToKey(k.ToXmlString()))
        Assert.Equal(k, pk.ParseValue(pk.FormatValue(k)))
    End Sub

    <Fact>
    Public Sub ACheckSumValueIsCheckedAgainstTheTableMethod()
        Dim cs As CheckSum = T.TableDefinition.CheckSum
        Dim v As New CheckSumValue("12345")
        ' "12345" is accepted while "12.5" is refused, and the valid value must survive a
        ' format-then-parse round trip unchanged.
        Assert.True(cs.IsValidValue(v))
        Assert.False(cs.IsValidValue(New CheckSumValue("12.5")))
        Assert.Equal(v, cs.ParseValue(cs.FormatValue(v)))
        Dim kept As CheckSumValue = DataCoreTests.RolledBack(Function()
                                                   ' The record is read with True so it can be changed.
                                                   ' Setting the invalid checksum throws
                                                   ' ArgumentOutOfRangeException, and the valid one
                                                   ' must come back from GetCheckSumValue.
                                                   Dim rec As PrimaryKeyRecord = CType(T.GetRecordData(Key(1), True), PrimaryKeyRecord)
                                                   Assert.Throws(Of ArgumentOutOfRangeException)(Sub() rec.SetCheckSumValue(New CheckSumValue("12.5")))
                                                   rec.SetCheckSumValue(v)
                                                   Return rec.GetCheckSumValue()
                                               End Function)
        Assert.Equal(v, kept)
    End Sub

    <Fact>
    Public Sub ACaseInsensitiveSortStaysSoThroughItsCloneAndXml()
        ' The flags (False, True) give a case-insensitive sort, as the next lines assert. Both the
        ' clone and the XML round trip must keep that setting.
        Dim order As New OrderBy(False, True)
        order.AddColumn(T.Column("ProductName"), OrderByItem.OrderDir.Asc)
        Assert.True(CType(order.Clone(), OrderBy).IsCaseInSensitive)
        Assert.True(OrderBy.FromXmlString(order.ToXmlString()).IsCaseInSensitive)
    End Sub

    <Fact>
    Public Sub AWhereClauseJoinsItsFiltersByTheirOperators()
        Dim where As New WhereClause()
        ' Filters are joined in the order added: Category = Dairy, OR Category = Bakery, then AND
        ' ProductID <= 5. The expected count of 3 rests on the seeded rows and on how the clause
        ' groups the OR against the AND.
        where.iAND(T.Column("Category"), BaseFilter.ComparisonOperator.EqualsTo, "Dairy")
        where.AddFilter(New ColumnValueFilter(T.Column("Category"), "Bakery", BaseFilter.ComparisonOperator.EqualsTo, False), CompoundFilter.CompoundingOperators.Or_Operator)
        where.iAND(T.Column("ProductID"), BaseFilter.ComparisonOperator.Less_Than_Or_Equal, "5")
        Assert.Equal(3L, DataCoreTests.RolledBack(Function() T.GetRecordListCount(where.GetFilter(), Nothing)))
    End Sub

    <Fact>
    Public Sub TypedColumnsTellValidValuesFromInvalidOnes()
        Dim def As TableDefinition = DataCoreTests.TypedDefinition()
        ' The current culture is saved and set to en-US so parsing and formatting below do not
        ' depend on the machine. The Finally block restores it even when an assertion fails.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            ' Column number, then a valid and an invalid value as entered.
            Dim cases As String()() = {
                New String() {"0", "-5", "99999999999"},
                New String() {"5", "a@b.co", "tea@"},
                New String() {"6", "ftp://x.y", "not a url"},
                New String() {"8", "10001-1234", "12345-678"},
                New String() {"9", "NY", "Atlantis"},
                New String() {"10", "usa", "Atlantis"},
                New String() {"11", "5500 0000 0000 0004", "4111 1111 1111 1112"},
                New String() {"14", "6F9619FF-8B86-D011-B42D-00C04FC964FF", "not-a-guid"}}
            For Each c As String() In cases
                ' Each column is chosen by its position in the typed definition. The assertion
                ' message names the column type and the value so a failing case can be found.
                Dim col As BaseColumn = def.ColumnList(CInt(c(0)))
                ' Each value is parsed first, so IsValidValue judges the parsed value, not the raw
                ' text.
                Assert.True(col.IsValidValue(col.ParseValue(c(1))), col.GetType().Name & " " & c(1))
                Assert.False(col.IsValidValue(col.ParseValue(c(2))), col.GetType().Name & " " & c(2))
            Next
            ' A ZIP+4 code read back in the form it was formatted to stays the same code.
            Dim zip As BaseColumn = def.ColumnList(8)
            ' "100011234" is parsed and formatted twice, and the result must read "10001-1234".
            ' Formatting therefore stays stable when it is fed its own output.
            Assert.Equal("10001-1234", zip.FormatValue(zip.ParseValue(zip.FormatValue(zip.ParseValue("100011234")))))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub AForeignKeyIsFilteredAndListedThroughItsDisplayColumn()
        Dim r As DataCoreReviewsTable = DataCoreReviewsTable.Instance
        ' The seeded filter keeps ReviewID <= 4. The byName filter compares ProductID with the
        ' text "Butter", and the test relies on its True flag to make that match through the
        ' product's display column.
        Dim seeded As New ColumnValueFilter(r.Column("ReviewID"), "4", BaseFilter.ComparisonOperator.Less_Than_Or_Equal, False)
        Dim byName As New ColumnValueFilter(r.Column("ProductID"), "Butter", BaseFilter.ComparisonOperator.EqualsTo, True)
        ' The expected text after the bar fixes what GetColumnValues returns for this selection of
        ' ProductID, built with both flags True, over the seeded reviews.
        Dim expanded As New SqlBuilderColumnSelection(True, True)
        expanded.AddColumn(r.Column("ProductID"))
        Dim found As String = DataCoreTests.RolledBack(Function()
                                             ' Both filters are joined with AND, so only reviews
                                             ' up to id 4 whose product matches "Butter" are kept,
                                             ' and a single comment is expected.
                                             Dim comments As IEnumerable(Of String) = r.GetRecordList(New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator, byName, seeded), Nothing, 0, 10).Cast(Of IRecord)().Select(Function(x) x.GetString(r.Column("Comment")))
                                             Return String.Join(",", comments) & "|" & String.Join(",", r.GetColumnValues(expanded, seeded, Nothing, 0, 10))
                                         End Function)
        Assert.Equal("Good salted butter|1,4,5", found)
    End Sub

    <Fact>
    Public Sub ATransactionBelongsToItsThreadAndEndsOnlyCommittedOrRolledBack()
        DbUtils.StartTransaction()
        Try
            ' When a test connection exists, it is registered in this thread's transaction under
            ' its connection name before any record is saved.
            If DataCoreTests.Connection IsNot Nothing Then SqlTransaction.GetExistingTransaction().NameStringTable(DataCoreTests.Connection.ConnectionName) = DataCoreTests.Connection
            Dim other As SqlTransaction = SqlTransaction.GetExistingTransaction()
            ' A second thread looks up the current transaction and must see Nothing, so a
            ' transaction is visible only on the thread that started it.
            Dim worker As New Threading.Thread(Sub() other = SqlTransaction.GetExistingTransaction())
            worker.Start()
            worker.Join()
            Assert.Null(other)
            Dim rec As New DataCoreProductsRecord()
            rec.SetString("Unended milk", T.Column("ProductName"))
            rec.Save()
            ' After a Save, ending the transaction without a commit or rollback throws, and the
            ' message must say so.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() DbUtils.EndTransaction())
            Assert.Contains("must be committed or rolled back", ex.Message)
        Finally
            ' The Finally block rolls back and then ends, the order EndTransaction accepts, so no
            ' transaction remains on this thread afterwards.
            DbUtils.RollBackTransaction()
            DbUtils.EndTransaction()
        End Try
        Assert.Null(SqlTransaction.GetExistingTransaction())
        ' The unended row must not be found, which shows that the rollback discarded the save.
        Assert.Equal(0L, DataCoreTests.RolledBack(Function() T.GetRecordListCount(New ColumnValueFilter(T.Column("ProductName"), "Unended milk", BaseFilter.ComparisonOperator.EqualsTo, False), Nothing)))
    End Sub
End Class
