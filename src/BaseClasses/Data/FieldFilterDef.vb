' Two query filters: PrimaryKeyValueFilter compares a table's primary key with one KeyValue, and
' SearchFilter matches any of several search strings in any of several columns. Each property
' setter calls RaiseFilterChanged only when its stored value changes, so listeners hear about real
' edits. The key filter renders itself through ToSqlClause. SearchFilter is never rendered
' directly: Resolve expands it into an OR of ColumnValueFilter clones, one per column and string,
' and ToSql renders that result. Both classes write themselves as tagged XML children in
' SerializeToXml, and their Shared DeSerializeFromXml reads the same tags back into a new filter.
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils
Imports System.Xml


Namespace BaseClasses.Data

    ''' <summary>
    ''' Represents a primary key value filter.
    ''' </summary>
    <Serializable()> _
    Public Class PrimaryKeyValueFilter
        Inherits BaseFilter

        ''' <summary>
        ''' Element names shared by SerializeToXml and DeSerializeFromXml; renaming one stops stored
        ''' filters from being read back.
        ''' </summary>
        Public Const IML_TAG_PK_VALUE As String = "PkVal"
        Public Const IML_TAG_PK_NAME As String = "PkN"
        Public Const IML_TAG_PK_APPID As String = "PkAppId"
        Public Const IML_TAG_PK_TABLE_NAME As String = "PkTN"
        Public Const IML_TAG_KEY_ALIAS As String = "FkA"

        ''' <summary>
        ''' The first assignment always calls RaiseFilterChanged, even with Nothing, because
        ''' equality is checked only once a key is already held.
        ''' </summary>
        Private _Key As PrimaryKey
        Public Property Key() As PrimaryKey
            Get
                Return _Key
            End Get
            Set(ByVal value As PrimaryKey)
                If (IsNothing(_Key) OrElse _Key.Equals(value) = False) Then
                    _Key = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        Private _AliasInfo As IdentifierAliasInfo
        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal value As IdentifierAliasInfo)
                ' No change is signalled when old and new are both Nothing or compare equal; any
                ' other assignment, including clearing to Nothing, is stored and raised.
                If (IsNothing(_AliasInfo) AndAlso IsNothing(value)) Then
                    'both previous and current values are nothing, so nothing has changed
                ElseIf (Not _AliasInfo Is Nothing AndAlso Not value Is Nothing AndAlso _AliasInfo.Equals(value)) Then
                    'both the previous and current values are the same, so nothing has changed
                Else
                    _AliasInfo = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        Private _Value As KeyValue
        Public Property Value() As KeyValue
            Get
                Return _Value
            End Get
            Set(ByVal value As KeyValue)
                ' NewValue records whether a store happened; going from Nothing to Nothing stores
                ' and raises nothing, and otherwise KeyValue.Equals decides.
                Dim NewValue As Boolean = False
                If Not _Value Is Nothing Then
                    If Not _Value.Equals(value) Then
                        _Value = value
                        NewValue = True
                    End If
                Else
                    If Not value Is Nothing Then
                        _Value = value
                        NewValue = True
                    End If
                End If
                If NewValue Then
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Defaults to EqualsTo, which is what the two-argument constructor relies on.
        ''' </summary>
        Private _ComparisonOperator As BaseFilter.ComparisonOperator = BaseFilter.ComparisonOperator.EqualsTo
        Public Property FilterOperator() As BaseFilter.ComparisonOperator
            Get
                Return _ComparisonOperator
            End Get
            Set(ByVal value As BaseFilter.ComparisonOperator)
                If _ComparisonOperator = value Then
                Else
                    _ComparisonOperator = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The key filter starts case-sensitive, while SearchFilter starts case-insensitive.
        ''' </summary>
        Private _IsCaseSensitive As Boolean = True
        Public Property IsCaseSensitive() As Boolean
            Get
                Return _IsCaseSensitive
            End Get
            Set(ByVal value As Boolean)
                If _IsCaseSensitive = value Then
                Else
                    _IsCaseSensitive = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        Public Sub New(ByVal primaryKey As PrimaryKey, ByVal pkValue As KeyValue, ByVal op As BaseFilter.ComparisonOperator)
            ' Values go through the property setters, so construction calls RaiseFilterChanged at
            ' least once, from the first Key assignment.
            MyBase.New()
            Me.Key = primaryKey
            Me.Value = pkValue
            Me.FilterOperator = op
        End Sub

        Public Sub New(ByVal primaryKey As PrimaryKey, ByVal pkValue As KeyValue)
            Me.New(primaryKey, pkValue, BaseFilter.ComparisonOperator.EqualsTo)
        End Sub

        Protected Friend Overrides Function ToSql(ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' A disabled filter yields an empty FilterExpression and contributes no condition;
            ' joinList is never read or changed in this method.
            If Me.Enabled = False Then
                Return New FilterExpression()
            End If

            Return ToSqlClause(Me.Key, Me.AliasInfo, Me.FilterOperator, Me.IsCaseSensitive, Me.Value, generationArgs)
        End Function

        Protected Friend Overrides Function Resolve() As BaseFilter
            ' Already a single comparison, so resolving returns the instance itself and IsResolved
            ' reports True.
            Return Me
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            Return True
        End Function

        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then
                Throw New System.ArgumentNullException("table")
            End If

            ' True only when every key column's table name matches after invariant upper-casing,
            ' so "Orders" matches "ORDERS"; a key with no columns yields True.
            For Each col As BaseColumn In Me.Key.Columns
                If Not StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As PrimaryKeyValueFilter
            ' Reads the element text produced by SerializeToXml.
            Dim xml As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

            Dim valueStr As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_PK_VALUE)
            Dim keyValue As KeyValue = Nothing

            ' An empty PkVal leaves the value Nothing, mirroring SerializeToXml when Value is
            ' Nothing.
            If Len(valueStr) > 0 Then
                keyValue = KeyValue.XmlToKey(valueStr)
            End If

            ' The attribute text is turned into a Boolean by Visual Basic's implicit conversion;
            ' "True" or "False" work, while a missing attribute, which reads as an empty string,
            ' throws InvalidCastException.
            Dim isEnabled As Boolean = xml.GetAttribute("enabled")
            Dim pkName As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_PK_NAME)

            Dim dummyPkObj As BaseTable
            ' The key is not looked up by name: a base table is rebuilt from the tUt child, and
            ' its table definition supplies the primary key.
            dummyPkObj = XmlDataObjectDefinition.DeserializeBaseTableFromXmlElement(xml, "tUt")

            Dim tableKey As PrimaryKey = dummyPkObj.TableDefinition.PrimaryKey
            Dim aliasName As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_KEY_ALIAS)
            ' Only the table alias is restored; other alias parts stay at their defaults.
            Dim keyAliasInfo As New IdentifierAliasInfo()
            keyAliasInfo.CurrentTableAlias = aliasName

            Dim operatorStr As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_OPERATOR)
            Dim isCaseSensitivevStr As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_CASE_SENSITIVE)

            ' Built with the default EqualsTo; the stored operator and _Enabled are then written
            ' straight to fields, bypassing change events, while AliasInfo and IsCaseSensitive go
            ' through their setters.
            Dim filter As New PrimaryKeyValueFilter(tableKey, keyValue)
            filter._Enabled = isEnabled
            ' The operator is stored by enum member name; this Parse matches case exactly and
            ' throws on an unknown or empty name.
            filter._ComparisonOperator = DirectCast([Enum].Parse(GetType(BaseFilter.ComparisonOperator), operatorStr, False), BaseFilter.ComparisonOperator)
            filter.AliasInfo = keyAliasInfo
            ' Boolean.Parse accepts "True" or "False" in any case and throws on any other text.
            filter.IsCaseSensitive = Boolean.Parse(isCaseSensitivevStr)

            Return filter
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim xml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            ' The filter-type attribute set to FILTER_TYPE_PRIMARY_KEY_VALUE marks this element as
            ' a key-value filter.
            xml.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_PRIMARY_KEY_VALUE)
            ' The Boolean becomes "True" or "False" for the string attribute, the form
            ' DeSerializeFromXml converts back.
            xml.SetAttribute("enabled", _Enabled)


            ' strKey stays Nothing when there is no value; the reader treats an empty PkVal as no
            ' value.
            Dim strKey As String = Nothing
            If Not IsNothing(Me.Value) Then
                strKey = Me.Value.ToXmlString()
            End If
            Dim valueXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_PK_VALUE, strKey)
            xml.AppendChild(valueXml)

            Dim strKeyName As String = Me.Key.Name
            Dim pkNameXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_PK_NAME, strKeyName)
            xml.AppendChild(pkNameXml)


            ' An empty alias is written when there is no alias info, so the FkA element is always
            ' present.
            Dim strAliasInfo As String = ""
            If Not AliasInfo Is Nothing Then
                strAliasInfo = AliasInfo.CurrentTableAlias
            End If

            Dim aliasName As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_KEY_ALIAS, strAliasInfo)
            xml.AppendChild(aliasName)

            ' A fresh base table of the key's table is written so the reader can recover the key
            ' from its table definition; Key must be set before serializing.
            Dim dummytable As XmlElement = XmlDataObjectDefinition.SerializeBaseTableToXmlElement(Me._Key.TableDefinition.CreateBaseTable(), "tUt")
            xml.AppendChild(dummytable)

            ' Written by enum member name, for example EqualsTo, matching the Enum.Parse in
            ' DeSerializeFromXml.
            Dim strOperator As String = Me._ComparisonOperator.ToString()

            Dim operatorXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, strOperator)
            xml.AppendChild(operatorXml)

            Dim isCaseSensitiveXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, Me._IsCaseSensitive.ToString())
            xml.AppendChild(isCaseSensitiveXml)

            Return xml
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            ' Existing alias info is changed in place, which skips the AliasInfo setter and raises
            ' nothing; only when none exists is a new one assigned through the setter, which does
            ' raise.
            If Not Me.AliasInfo Is Nothing Then
                Me.AliasInfo.CurrentTableAlias = tableALias
            Else
                Me.AliasInfo = New IdentifierAliasInfo()
                Me.AliasInfo.CurrentTableAlias = tableALias
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Searches for the specified string(s) in the specified columns.
    ''' </summary>
    <Serializable()> _
    Public Class SearchFilter
        Inherits BaseFilter

        ''' <summary>
        ''' Element names for the XML form, shared by SerializeToXml and DeSerializeFromXml.
        ''' </summary>
        Public Const IML_IS_CASE_SENSITIVE As String = "CaseSens"
        Public Const IML_IS_MUST_START_WITH As String = "MustStrtW"
        Public Const IML_IS_MUST_END_WITH As String = "MustEndW"
        Public Const IML_TAG_SEARCH_STRINGS As String = "SrchStrs"
        Public Const IML_TAG_SEARCH_STRING As String = "SrchStr"

        ''' <summary>
        ''' The alias info for the column.
        ''' </summary>
        Private _AliasInfo As IdentifierAliasInfo
        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal value As IdentifierAliasInfo)
                ' No change is signalled when old and new are both Nothing or compare equal; every
                ' other assignment is stored and raised.
                If (IsNothing(_AliasInfo) AndAlso IsNothing(value)) Then
                    'both previous and current values are nothing, so nothing has changed
                ElseIf (Not _AliasInfo Is Nothing AndAlso Not value Is Nothing AndAlso _AliasInfo.Equals(value)) Then
                    'both the previous and current values are the same, so nothing has changed
                Else
                    _AliasInfo = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether or not this filter is case sensitive
        ''' </summary>
        Private _IsCaseSensitive As Boolean = False
        ''' <summary>
        ''' Defaults to False, so a new SearchFilter ignores case.
        ''' </summary>
        Public Property IsCaseSensitive() As Boolean
            Get
                Return _IsCaseSensitive
            End Get
            Set(ByVal value As Boolean)
                If _IsCaseSensitive = value Then
                Else
                    _IsCaseSensitive = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether or not values must begin with the specified search term.
        ''' </summary>
        Private _IsMustStartWith As Boolean = False
        ''' <summary>
        ''' Together with IsMustEndWith this flag encodes the operator that FilterOperator reports.
        ''' </summary>
        Public Property IsMustStartWith() As Boolean
            Get
                Return _IsMustStartWith
            End Get
            Set(ByVal value As Boolean)
                If _IsMustStartWith = value Then
                Else
                    _IsMustStartWith = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether or not values must end with the specified search term.
        ''' </summary>
        Private _IsMustEndWith As Boolean = False
        Public Property IsMustEndWith() As Boolean
            Get
                Return _IsMustEndWith
            End Get
            Set(ByVal value As Boolean)
                If _IsMustEndWith = value Then
                Else
                    _IsMustEndWith = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' This property combines the information in IsMustStartWith & IsMustEndWith
        ''' </summary>
        ''' <remarks> 
        ''' Setting this property results in updates to other properties
        ''' </remarks>
        Public Property FilterOperator() As BaseFilter.ComparisonOperator
            Get
                ' Derived, not stored: both flags give EqualsTo, since starting and ending with
                ' the term means the whole value; start only gives Starts_With, end only gives
                ' Ends_With, and neither gives Contains.
                If Me.IsMustStartWith = True AndAlso Me.IsMustEndWith = True Then
                    Return BaseFilter.ComparisonOperator.EqualsTo
                ElseIf Me.IsMustStartWith = True Then
                    Return BaseFilter.ComparisonOperator.Starts_With
                ElseIf Me.IsMustEndWith = True Then
                    Return BaseFilter.ComparisonOperator.Ends_With
                Else
                    Return BaseFilter.ComparisonOperator.Contains
                End If
            End Get
            Set(ByVal value As BaseFilter.ComparisonOperator)
                ' Assigning the current operator does nothing.
                If Me.FilterOperator = value Then
                    Return
                End If
                ' Each case sets both flags, and each flag that changes raises FilterChanged; the
                ' final call raises once more, so going from Contains to EqualsTo raises three
                ' times.
                Select Case value
                    Case BaseClasses.Data.BaseFilter.ComparisonOperator.EqualsTo
                        Me.IsMustStartWith = True
                        Me.IsMustEndWith = True
                    Case BaseClasses.Data.BaseFilter.ComparisonOperator.Starts_With
                        Me.IsMustStartWith = True
                        Me.IsMustEndWith = False
                    Case BaseClasses.Data.BaseFilter.ComparisonOperator.Ends_With
                        Me.IsMustStartWith = False
                        Me.IsMustEndWith = True
                    Case BaseClasses.Data.BaseFilter.ComparisonOperator.Contains
                        Me.IsMustStartWith = False
                        Me.IsMustEndWith = False
                    Case Else
                        ' Only the four operators the two flags can express are accepted.
                        Throw New ArgumentOutOfRangeException("FilterOperator", value, Nothing)
                End Select
                Me.RaiseFilterChanged()
            End Set
        End Property

        Public Sub New(ByVal bIsCaseSensitive As Boolean, ByVal bIsMustStartWith As Boolean, ByVal bIsMustEndWith As Boolean)
            MyBase.New()
            ' All three flags start False, so passing False raises nothing and each True raises
            ' once.
            Me.IsCaseSensitive = bIsCaseSensitive
            Me.IsMustStartWith = bIsMustStartWith
            Me.IsMustEndWith = bIsMustEndWith
        End Sub

        Public Sub New(ByVal bIsCaseSensitive As Boolean, ByVal bIsMustStartWith As Boolean, ByVal bIsMustEndWith As Boolean, ByVal columns() As BaseColumn, ByVal searchStrings() As String)
            Me.New(bIsCaseSensitive, bIsMustStartWith, bIsMustEndWith)
            ' A Nothing array is skipped; elements go through AddColumn and AddSearchStr, so a
            ' Nothing element, or a column whose type derives from ClobColumn or DateColumn,
            ' throws.
            If Not IsNothing(columns) Then
                For Each aColumn As BaseColumn In columns
                    Me.AddColumn(aColumn)
                Next
            End If

            If Not IsNothing(searchStrings) Then
                For Each aString As String In searchStrings
                    Me.AddSearchStr(aString)
                Next
            End If
        End Sub

        Public Sub New()
            ' All flags False: a case-insensitive Contains search.
            Me.New(False, False, False)
        End Sub

        ''' <summary>
        ''' Search strings in the order added; duplicates are kept.
        ''' </summary>
        Private _SearchStrings As New ArrayList

        Public Sub AddSearchStr(ByVal searchStr As String)
            ' Nothing is rejected, but empty strings and repeats are accepted, and each add raises
            ' FilterChanged.
            If IsNothing(searchStr) Then Throw New System.ArgumentNullException()
            _SearchStrings.Add(searchStr)
            Me.RaiseFilterChanged()
        End Sub

        Public Sub RemoveAllSearchStrings()
            ' Raises FilterChanged even when the list was already empty.
            _SearchStrings.Clear()
            Me.RaiseFilterChanged()
        End Sub

        ''' <summary>
        ''' Returns the list of search strings associated with this filter.
        ''' </summary>
        Public Function GetSearchStrings() As String()
            ' ToArray copies into a new array, so changing the returned array leaves the filter
            ' unchanged.
            Return DirectCast(_SearchStrings.ToArray(GetType(String)), String())
        End Function
        ''' <summary>
        ''' Returns the number of search strings Residing in this filter
        ''' </summary>
        Public Function GetSearchStringsCount() As Integer
            Return (_SearchStrings.Count)
        End Function

        Private _Columns As New ArrayList

        ''' <summary>
        ''' Adds the specified column to the list of columns in which to search
        ''' </summary>
        ''' <param name="column">The column to add. If the column is a clob or date column, then an exception is raised.</param>
        Public Sub AddColumn(ByVal column As BaseColumn)
            If IsNothing(column) Then Throw New System.ArgumentNullException()
            ' Columns whose runtime type derives from ClobColumn or DateColumn are refused with
            ' ArgumentOutOfRangeException before anything is stored.
            If column.GetType().IsSubclassOf(GetType(BaseClasses.Data.ClobColumn)) OrElse _
                column.GetType().IsSubclassOf(GetType(BaseClasses.Data.DateColumn)) Then
                Throw New ArgumentOutOfRangeException("column", column, Nothing)
            End If

            _Columns.Add(column)
            Me.RaiseFilterChanged()
        End Sub

        ''' <summary>
        ''' Returns the list of columns associated with this filter.
        ''' </summary>
        Public Function GetColumns() As BaseColumn()
            ' Returns a new array, so callers cannot change the stored column list through it.
            Return DirectCast(_Columns.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

        ''' <summary>
        ''' Returns the number of columns and thus the number of conditions in this filter.
        ''' </summary>
        Public Function GetColumnCount() As Integer
            Return (_Columns.Count)
        End Function

        Protected Friend Overrides Function ToSql(ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' A disabled filter renders as an empty expression; otherwise the expanded compound
            ' filter renders itself, and joinList is passed on to it.
            If Me.Enabled = False Then
                Return New FilterExpression()
            End If

            Dim resolvedFilter As BaseFilter = Me.Resolve()
            Return resolvedFilter.ToSql(generationArgs, joinList)
        End Function

        Protected Friend Overrides Function Resolve() As BaseFilter
            ' A disabled filter resolves to itself.
            If Me.Enabled = False Then
                Return Me
            End If

            ' Example: Select these rows where one of the columns contains the search string
            ' First we are going to build up a CompoundFilter and make every condition be an OR condition between [column1 like *searchstr*] OR [column2 like *searchstr*]
            ' (like represents the type of comparison that takes case sensitivity. CONTAINS, ENDS_WITH, STARTS_WITH operators into account)

            ' Create a prototype filter that will be replicated.
            Dim cvfPrototype As ColumnValueFilter

            ' The operator is derived from the start and end flags once, and every generated
            ' condition shares it.
            Dim columnComparisonFilterOperator As BaseFilter.ComparisonOperator = Me.FilterOperator


            ' One prototype is reused: each pass sets its column and value, then adds a Clone;
            ' adding the prototype itself would put one shared object, holding the last column and
            ' string, in every slot.
            cvfPrototype = New ColumnValueFilter(CType(Nothing, BaseColumn), CType(Nothing, String), columnComparisonFilterOperator, True)
            cvfPrototype.IsCaseSensitive = Me.IsCaseSensitive

            ' With Or_Operator a row passes when any column matches any string; for example, 2
            ' columns and 3 strings give 6 conditions joined by OR.
            Dim filters As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)


            Dim i As Integer = 0

            For Each col As BaseColumn In Me.GetColumns()
                cvfPrototype.Column = col

                ' Only the table alias reaches the conditions, through a new IdentifierAliasInfo
                ' whose second argument is Nothing; without alias info the prototype keeps the
                ' alias it was built with.
                If Not IsNothing(Me.AliasInfo) Then
                    Dim dummyAliasName As New IdentifierAliasInfo(Me.AliasInfo.CurrentTableAlias, Nothing)
                    cvfPrototype.AliasInfo = dummyAliasName
                End If

                For Each searchStr As String In Me.GetSearchStrings()
                    cvfPrototype.ColumnValue = searchStr
                    filters.AddFilter(cvfPrototype.Clone())
                Next
            Next

            ' The compound filter is resolved again before returning, so callers receive its
            ' resolved form.
            Return filters.Resolve()
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            ' Always False, since this filter reaches SQL only through the expansion in Resolve.
            Return False
        End Function

        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then
                Throw New System.ArgumentNullException("table")
            End If

            ' True only when every search column belongs to the given table, with names compared
            ' after invariant upper-casing; no columns yields True.
            For Each col As BaseColumn In Me.GetColumns()
                If Not StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
                    Return False
                End If
            Next

            Return True
        End Function


        Public Shared Function DeSerializeFromXml(myElementStr As String) As SearchFilter
            ' Reads the element text produced by SerializeToXml.
            Dim xml As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

            Dim currentColumnAliasStr As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_COLUMN_ALIAS)
            Dim currentTableAliasStr As String = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_TAG_COLUMN_TABLE_ALIAS)

            Dim isEnabled As Boolean = xml.GetAttribute("enabled")

            Dim filter As New SearchFilter()

            ' Alias info is always created, even when both alias strings are empty, so a
            ' deserialized filter never has Nothing AliasInfo.
            Dim dummyAliasInfo As New IdentifierAliasInfo
            dummyAliasInfo.CurrentColumnAlias = currentColumnAliasStr
            dummyAliasInfo.CurrentTableAlias = currentTableAliasStr

            filter.AliasInfo = dummyAliasInfo

            ' Flags are written straight to fields from element text by implicit string-to-Boolean
            ' conversion, raising no FilterChanged; text that is not a Boolean form throws
            ' InvalidCastException.
            filter._IsCaseSensitive = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_IS_CASE_SENSITIVE)
            filter._IsMustStartWith = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_IS_MUST_START_WITH)
            filter._IsMustEndWith = XmlDataObjectDefinition.DeserializeElementNode(xml, IML_IS_MUST_END_WITH)
            filter._Enabled = isEnabled
            ' Columns come from the child element named Cols; Nothing entries are skipped, and the
            ' rest pass through AddColumn with its clob and date check.
            Dim cols As BaseColumn() = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(xml.Item("Cols"))

            For Each col As BaseColumn In cols
                If (Not IsNothing(col)) Then
                    filter.AddColumn(col)
                End If
            Next

            ' Search strings are read from the SrchStrs container's SrchStr children and re-added
            ' in that order.
            Dim searchStrings As String() = XmlDataObjectDefinition.DeserializeStringsFromXmlElement(xml, IML_TAG_SEARCH_STRINGS, IML_TAG_SEARCH_STRING)

            For Each searchString As String In searchStrings
                filter.AddSearchStr(searchString)
            Next

            Return filter

        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim xml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            ' The filter-type attribute set to FILTER_TYPE_SEARCH marks this element as a search
            ' filter.
            xml.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SEARCH)
            xml.SetAttribute("enabled", Me._Enabled)

            ' Empty strings are written when there is no alias info, so both alias elements are
            ' always present.
            Dim currentColumnAlias As String = ""
            Dim currentTableAlias As String = ""
            If Not Me.AliasInfo Is Nothing Then
                currentColumnAlias = Me.AliasInfo.CurrentColumnAlias
                currentTableAlias = Me.AliasInfo.CurrentTableAlias
            End If
            Dim isCaseSensitiveXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_CASE_SENSITIVE, Me._IsCaseSensitive)
            Dim isMustStartWithXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_MUST_START_WITH, Me._IsMustStartWith)
            Dim isMustEndWithXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_MUST_END_WITH, Me._IsMustEndWith)
            Dim colsXml As XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(Me.GetColumns())
            ' tableAliasXml holds the column alias under IML_TAG_COLUMN_ALIAS, and columnAliasxml
            ' holds the table alias under IML_TAG_COLUMN_TABLE_ALIAS, the tags DeSerializeFromXml
            ' reads each one from.
            Dim tableAliasXml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, currentColumnAlias)
            Dim columnAliasxml As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, currentTableAlias)

            'Serialize search strings
            Dim strings As XmlElement = XmlDataObjectDefinition.SerializeStringsToXmlElement(Me.GetSearchStrings(), IML_TAG_SEARCH_STRINGS, IML_TAG_SEARCH_STRING)

            xml.AppendChild(isCaseSensitiveXml)
            xml.AppendChild(isMustStartWithXml)
            xml.AppendChild(isMustEndWithXml)
            xml.AppendChild(colsXml)
            xml.AppendChild(tableAliasXml)
            xml.AppendChild(columnAliasxml)
            xml.AppendChild(strings)
            Return xml
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            ' Existing alias info is changed in place and raises nothing; only a newly created one
            ' goes through the AliasInfo setter and raises FilterChanged.
            If Not Me.AliasInfo Is Nothing Then
                Me.AliasInfo.CurrentTableAlias = tableALias
            Else
                Me.AliasInfo = New IdentifierAliasInfo()
                Me.AliasInfo.CurrentTableAlias = tableALias
            End If
        End Sub
    End Class

End Namespace
