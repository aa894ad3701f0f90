' Defines two filters that turn application-level criteria into SQL filter expressions, plus the
' expression type they produce. ForeignKeyValueFilter matches one foreign key against a key value,
' while DrillDownFilter pairs a list of columns with a shorter-or-equal list of values and
' resolves them into an AND of column value filters before generating SQL. Both raise the base
' filter's change notification when their criteria change, and both write and read their state as
' XML elements using shared tag constants. FilterExpression carries the SQL text together with
' flags describing index use and speed, and its nested comparer sorts expressions so cheaper ones
' come first.
Imports System.Xml
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

    ''	<summary>
    ''	ForeignKeyValueFilter enables filtering on a foreign key. This filter filters directly on a foreign key, 
    ''	rather than filtering on the underlying table.
    '''' <seealso cref="CompoundFilter"/>
    ''	</summary>
    <Serializable()> _
    Public Class ForeignKeyValueFilter
        Inherits BaseFilter

#Region " Constructor(s) "
        ''' <summary>
        ''' Each assignment goes through a property setter, so building a filter can raise a change
        ''' notification for the key and the value. The operator raises one only when it differs
        ''' from its Equals default.
        ''' </summary>
        Public Sub New(ByVal foreignKey As ForeignKey, ByVal fkValue As KeyValue, ByVal op As ComparisonOperator)
            Me.Key = foreignKey
            Me.Value = fkValue
            Me.Operator = op
        End Sub

        ''' <summary>
        ''' Equality is the default comparison when no operator is given.
        ''' </summary>
        Public Sub New(ByVal foreignKey As ForeignKey, ByVal fkValue As KeyValue)
            Me.New(foreignKey, fkValue, ComparisonOperator.Equals)
        End Sub
#End Region


#Region " Fields and Properties "

        Private _Key As ForeignKey
        Public Property Key() As ForeignKey
            Get
                Return _Key
            End Get
            Set(ByVal Value As ForeignKey)
                ' When no key is held yet, any assignment counts as a change, even assigning
                ' Nothing.
                If IsNothing(_Key) OrElse Not _Key.Equals(Value) Then
                    _Key = Value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        Private _AliasInfo As IdentifierAliasInfo
        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal Value As IdentifierAliasInfo)
                ' Nothing replacing Nothing is not a change. If exactly one side is Nothing, the
                ' next test assigns and raises without calling Equals on a null reference.
                If IsNothing(_AliasInfo) AndAlso IsNothing(Value) Then
                    Exit Property
                End If
                If _AliasInfo Is Nothing OrElse Value Is Nothing OrElse Not _AliasInfo.Equals(Value) Then
                    _AliasInfo = Value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        Private _Value As KeyValue
        Public Property Value() As KeyValue
            Get
                Return _Value
            End Get
            Set(ByVal Value As KeyValue)
                ' A change is raised only for a real difference: a new non-null value over
                ' Nothing, or a value that is not Equal to the current one. Assigning Nothing over
                ' Nothing does nothing.
                Dim changed As Boolean = False
                If _Value IsNot Nothing Then
                    If Not _Value.Equals(Value) Then
                        _Value = Value
                        changed = True
                    End If
                Else
                    If Value IsNot Nothing Then
                        _Value = Value
                        changed = True
                    End If
                End If
                If changed Then
                    RaiseFilterChanged()
                End If
            End Set
        End Property


        Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
        Public Property [Operator]() As ComparisonOperator
            Get
                Return _ComparisonOperator
            End Get
            Set(ByVal Value As ComparisonOperator)
                If _ComparisonOperator <> Value Then
                    _ComparisonOperator = Value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Case-sensitive comparison is the default until changed or deserialized.
        ''' </summary>
        Private _IsCaseSensitive As Boolean = True
        Public Property IsCaseSensitive() As Boolean
            Get
                Return _IsCaseSensitive
            End Get
            Set(ByVal Value As Boolean)
                If _IsCaseSensitive <> Value Then
                    _IsCaseSensitive = Value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' A disabled filter yields an empty expression, so it adds no condition. Otherwise the SQL
        ''' is built from the key, alias, operator, case sensitivity and value in one call, and the
        ''' join list is left untouched.
        ''' </summary>
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' Disabled filter returns an empty expression.
            If Not Enabled Then
                Return New FilterExpression()
            End If

            Return ToSqlClause(Key, AliasInfo, [Operator], IsCaseSensitive, Value, generationArgs)
        End Function

        ''' <summary>
        ''' This filter already works directly on the key, so resolving returns the same instance
        ''' and IsResolved reports True.
        ''' </summary>
        Protected Friend Overrides Function Resolve() As BaseFilter
            Return Me
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns True only when every column of the key belongs to the given table, comparing
        ''' names in invariant upper case so letter case does not matter. A key with no columns
        ''' yields True. A null table throws before any column is checked.
        ''' </summary>
        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            Dim col As BaseColumn
            For Each col In Me.Key.Columns
                If Not StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
                    Return False
                End If
            Next col
            Return True
        End Function

        ''' <summary>
        ''' XML child tag names used by SerializeToXml and read back by DeSerializeFromXml. Renaming
        ''' one breaks reading data written earlier.
        ''' </summary>
        Public Const IML_TAG_FK_VALUE As String = "FkVal"
        Public Const IML_TAG_FK_NAME As String = "FkN"
        Public Const IML_TAG_FK_APPID As String = "FkAppId"
        Public Const IML_TAG_FK_TABLE_NAME As String = "FkTN"
        Public Const IML_TAG_KEY_ALIAS As String = "FkA"

        ''' <summary>
        ''' Rebuilds a filter from an element string written by SerializeToXml. The foreign key is
        ''' found by name on the table definition restored from the "tUt" child, so that table must
        ''' still define a key with that name.
        ''' </summary>
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ForeignKeyValueFilter
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim fkValueStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_FK_VALUE)
            Dim fkValue As KeyValue
            ' An empty value element leaves fkValue as Nothing, so the filter is built with no key
            ' value.
            If Len(fkValueStr) > 0 Then
                fkValue = KeyValue.XmlToKey(fkValueStr)
            End If
            ' The attribute holds the text form of a Boolean (for example "True"), which CType
            ' converts back.
            Dim enabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim fkName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_FK_NAME)
            Dim tableAccess As TableAccess = XmlDataObjectDefinition.DeserializeTableAccessFromXmlElement(myElement, "tUt")
            Dim fk As ForeignKey = tableAccess.TableDefinition.GetForeignKeyByKeyName(fkName)
            Dim distinguishedName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_KEY_ALIAS)


            Dim operatorStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
            Dim isCaseSensitiveStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)
            Dim filter As New ForeignKeyValueFilter(fk, fkValue)
            ' The enabled flag and the operator are written straight to the fields, so these two
            ' steps raise no change notification.
            filter._Enabled = enabled
            ' Enum.Parse is called with ignoreCase False, so the stored text must match an enum
            ' member name exactly. SerializeToXml writes it with ToString, which gives that exact
            ' name.
            filter._ComparisonOperator = CType([Enum].Parse(GetType(BaseFilter.ComparisonOperator), operatorStr, False), ComparisonOperator)
            ' An alias object is always created here, even when the stored alias text is empty. A
            ' filter that had no AliasInfo comes back from a round trip with one.
            Dim aliasInfo As New IdentifierAliasInfo
            aliasInfo.CurrentColumnAlias = distinguishedName
            filter.AliasInfo = aliasInfo
            filter.IsCaseSensitive = Boolean.Parse(isCaseSensitiveStr)
            Return filter
        End Function

        ''' <summary>
        ''' Writes the value, alias, key name, owning table access, operator and case flag as child
        ''' elements of a new element named by the caller. Key must be set, because its name and
        ''' table definition are read without a null check.
        ''' </summary>
        Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_FOREIGN_KEY_VALUE)
            myElement.SetAttribute("enabled", Me._Enabled)

            Dim fkValueStr As String
            ' Value is optional. When it is Nothing, fkValueStr stays Nothing for the value
            ' element.
            If IsNothing(Me.Value) = False Then
                fkValueStr = Me.Value.ToXmlString()
            End If

            Dim fkValueElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FK_VALUE, fkValueStr)
            myElement.AppendChild(fkValueElement)
            ' An empty alias is written when there is no AliasInfo. Only the column alias is
            ' stored, so a table alias set through SetTableAlias is not written.
            Dim keyAlias As String = ""
            If Not Me.AliasInfo Is Nothing Then
                keyAlias = Me.AliasInfo.CurrentColumnAlias
            End If
            Dim keyAliasElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_KEY_ALIAS, keyAlias)
            myElement.AppendChild(keyAliasElement)

            Dim fkName As String = Me.Key.Name
            Dim fkElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FK_NAME, fkName)
            myElement.AppendChild(fkElement)

            ' The table access for the key's table is stored under the "tUt" tag that
            ' DeSerializeFromXml reads to find the key again.
            Dim fkApp As XmlElement = XmlDataObjectDefinition.SerializeTableAccessToXmlElement(Me._Key.TableDefinition.CreateTableAccess, "tUt")
            myElement.AppendChild(fkApp)

            Dim operatorStr As String = Me._ComparisonOperator.ToString
            Dim operatorElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, operatorStr)
            myElement.AppendChild(operatorElement)

            Dim isCaseSensitive As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, Me._IsCaseSensitive.ToString())
            myElement.AppendChild(isCaseSensitive)

            Return myElement
        End Function

        ''' <summary>
        ''' Sets the table alias on the existing alias object in place, so the AliasInfo setter and
        ''' its change check do not run. If no alias object exists, one is created and assigned
        ''' through the setter, which raises a change, before the alias is set.
        ''' </summary>
        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            If Me.AliasInfo IsNot Nothing Then
                Me.AliasInfo.CurrentTableAlias = tableALias
            Else
                Me.AliasInfo = New IdentifierAliasInfo
                Me.AliasInfo.CurrentTableAlias = tableALias
            End If
        End Sub

#End Region

    End Class

    ''	<summary>
    ''	FilterExpression is the basic data in a Filter object. It is used within the Data Access Layer
    '''' to construct SQL statements to filter at the database level.
    '''' <seealso cref="DrillDownFilter"/>
    ''	</summary>
    <Serializable()> _
    Public Class FilterExpression
        Implements ICloneable

        ' ------ Inner Classes --------

        Public Class FilterExpressionExecutionSpeedComparer
            Implements System.Collections.IComparer

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Orders expressions so that cheaper ones sort first. Nothing sorts before any
            ''' expression, and a blank or whitespace-only expression sorts before a non-blank one.
            ''' Arguments that are not FilterExpression objects fail in the cast.
            ''' </summary>
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                If IsNothing(x) AndAlso IsNothing(y) Then
                    Return 0
                End If
                If IsNothing(x) Then
                    Return -1
                End If
                If IsNothing(y) Then
                    Return 1
                End If
                Dim x_fe As FilterExpression = CType(x, FilterExpression)
                Dim y_fe As FilterExpression = CType(y, FilterExpression)
                If Len(Trim(x_fe.Expression)) < 1 AndAlso Len(Trim(y_fe.Expression)) < 1 Then
                    Return 0
                End If
                If Len(Trim(x_fe.Expression)) < 1 Then
                    Return -1
                End If
                If Len(Trim(y_fe.Expression)) < 1 Then
                    Return 1
                End If
                Dim x_properties As ExpressionProperties = x_fe.Properties
                Dim y_properties As ExpressionProperties = y_fe.Properties
                ' The Xor keeps only the flags on which the two differ. They are checked in a
                ' fixed priority: Indexed, then fast, very slow, slow, partially indexed, and
                ' compound. Example: x = SlowExecutionSpeed (16) and y = FastExecutionSpeed (8)
                ' give diff = 24. Indexed is not in diff, Fast is, and x lacks it, so the result
                ' is 1 and x sorts after y.
                Dim diff As ExpressionProperties = x_properties Xor y_properties
                If (diff And ExpressionProperties.Indexed) <> 0 Then
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.Indexed) = 0, -1, 1)
                ElseIf (diff And ExpressionProperties.FastExecutionSpeed) <> 0 Then
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.FastExecutionSpeed) = 0, -1, 1)
                ElseIf (diff And ExpressionProperties.VerySlowExecutionSpeed) <> 0 Then
                    ' For the slow flags and CompoundExpression the signs are reversed: the side
                    ' that has the flag sorts later.
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.VerySlowExecutionSpeed) = 0, 1, -1)
                ElseIf (diff And ExpressionProperties.SlowExecutionSpeed) <> 0 Then
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.SlowExecutionSpeed) = 0, 1, -1)
                ElseIf (diff And ExpressionProperties.PartiallyIndexed) <> 0 Then
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.PartiallyIndexed) = 0, -1, 1)
                ElseIf (diff And ExpressionProperties.CompoundExpression) <> 0 Then
                    Return MiscUtils.IIff(Not (x_properties And ExpressionProperties.CompoundExpression) = 0, 1, -1)
                End If
                ' When the flags match, the expression text decides the order, so sorting is
                ' stable for identical flag sets.
                Return String.Compare(x_fe.Expression, y_fe.Expression)
            End Function
        End Class

        ''' <summary>
        ''' Bit flags, one bit each, so several can be combined and tested with And.
        ''' </summary>
        <Flags(), Serializable()> _
        Public Enum ExpressionProperties
            Unspecified = 0

            CompoundExpression = 1 << 0

            ' Index usage properties.
            ' Exactly one of Indexed or PartiallyIndexed or neither will be set if Unspecified is false.
            Indexed = 1 << 1
            PartiallyIndexed = 1 << 2

            ' Execution speed properties.
            ' None of FastExecutionSpeed or SlowExecutionSpeed or VerySlowExecutionSpeed will be set if Unspecified is false.
            ' Note that Indexed => FastExecutionSpeed.
            FastExecutionSpeed = 1 << 3
            SlowExecutionSpeed = 1 << 4
            VerySlowExecutionSpeed = 1 << 5
        End Enum

        ''' <summary>
        ''' Derives the flags of a combined expression. Speed flags survive only if both parts have
        ''' them. Index flags become Indexed when both parts are indexed, PartiallyIndexed when at
        ''' least one part has any index flag, and none otherwise. CompoundExpression is always
        ''' added. Example: ep1 = Indexed|Fast (10), ep2 = Slow (16) gives an intersection of 0; ep1
        ''' has Indexed, so PartiallyIndexed (4) is added, then Compound (1), for a result of 5.
        ''' </summary>
        Public Shared Function CreateCompoundExpressionProperties(ByVal ep1 As ExpressionProperties, ByVal ep2 As ExpressionProperties) As ExpressionProperties
            Dim props As ExpressionProperties = (ep1 And ep2)

            ' When both parts are Indexed, PartiallyIndexed is cleared so that at most one index
            ' flag remains.
            If (props And ExpressionProperties.Indexed) <> 0 Then
                props = props And (Not ExpressionProperties.PartiallyIndexed)
            ElseIf ((ep1 Or ep2) And (ExpressionProperties.Indexed Or ExpressionProperties.PartiallyIndexed)) <> 0 Then
                props = props Or ExpressionProperties.PartiallyIndexed
            Else
                props = props And (Not ExpressionProperties.PartiallyIndexed)
            End If

            props = props Or ExpressionProperties.CompoundExpression

            Return props
        End Function

        ' ------ Constructors and Fields --------

        Public Sub New()
            ' Through the Expression setter, Trim turns Nothing into an empty string, so a default
            ' expression is blank and the comparer treats it as cheapest.
            Me.New(Nothing, ExpressionProperties.Unspecified)
            Return
        End Sub

        Public Sub New(ByVal sqlExpr As String, ByVal exprProperties As ExpressionProperties)
            Me.Expression = sqlExpr
            Me.Properties = exprProperties
        End Sub

        ''' <summary>
        ''' The subexpressions are added to this expression's own list, so later changes to the
        ''' caller's array do not affect it. A null or empty array leaves the list empty.
        ''' </summary>
        Public Sub New(ByVal sqlExpr As String, ByVal exprProperties As ExpressionProperties, ByVal subExprs() As FilterExpression, ByVal subExprOperator As CompoundFilter.CompoundingOperators)
            Me.New(sqlExpr, exprProperties)
            If IsNothing(subExprs) OrElse CType(subExprs, System.Array).Length < 1 Then
                Me.Subexpressions.Clear()
            Else
                Me.Subexpressions.AddRange(subExprs)
            End If
            Me.SubexpressionCompoundingOperator = subExprOperator
        End Sub

        ''' <summary>
        ''' Delegates to CompoundFilter, which owns the combining logic.
        ''' </summary>
        Public Shared Function CreateCompoundFilterExpression(ByVal subexpressions() As FilterExpression, ByVal compoundingOperator As CompoundFilter.CompoundingOperators) As FilterExpression
            Return CompoundFilter.CreateCompoundFilterExpression(subexpressions, compoundingOperator)
        End Function

        Private _Expression As String
        Public Property Expression() As String
            Get
                Return Me._Expression
            End Get
            Set(ByVal Value As String)
                ' Surrounding whitespace is stripped, so Equals and the comparer see the
                ' expression without padding.
                Me._Expression = Trim(Value)
            End Set
        End Property

        Private _Properties As ExpressionProperties
        Public Property Properties() As ExpressionProperties
            Get
                Return Me._Properties
            End Get
            Set(ByVal Value As ExpressionProperties)
                Me._Properties = Value
            End Set
        End Property

        ''' <summary>
        ''' The list is created with each instance. Callers add to it through the read-only
        ''' property, because the list itself cannot be replaced.
        ''' </summary>
        Private _Subexpressions As New ArrayList(0)
        Public ReadOnly Property Subexpressions() As ArrayList
            Get
                Return Me._Subexpressions
            End Get
        End Property

        Private _SubexpressionCompoundingOperator As CompoundFilter.CompoundingOperators
        Public Property SubexpressionCompoundingOperator() As CompoundFilter.CompoundingOperators
            Get
                Return Me._SubexpressionCompoundingOperator
            End Get
            Set(ByVal Value As CompoundFilter.CompoundingOperators)
                Me._SubexpressionCompoundingOperator = Value
            End Set
        End Property

        ''' <summary>
        ''' Two expressions are equal when their trimmed SQL text matches. Properties,
        ''' subexpressions and operator are ignored, which keeps Equals consistent with GetHashCode.
        ''' Any failure returns False instead of throwing.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then Return False
                If Not GetType(FilterExpression).IsInstanceOfType(obj) Then Return False
                If Me.Expression <> DirectCast(obj, FilterExpression).Expression Then Return False
            Catch
                Return False
            End Try
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' The hash is based only on the text, matching Equals. If reading the text throws,
                ' the fixed hash -1 is returned.
                Return Me.Expression.GetHashCode()
            Catch
                Return -1
            End Try
        End Function

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return MiscUtils.CloneObject(Me)
        End Function
    End Class

    ''	<summary>
    ''	DrillDownFilter enables drill-down summary of data for reports. This filter takes as input two arrays of strings. The first array is list
    ''	of column aliases. The second set of arguments is the same length as the column alias array but contains data values. 
    '''' Each data is associated with the column which is at the same index in the other array. Essentially  
    '''' the two arrays represent a imaginary master-detail table that has was originated from the base table.
    ''	</summary>
    <Serializable()> _
    Public Class DrillDownFilter
        Inherits BaseFilter

#Region "Constructors and Methods"

        ''' <summary>
        ''' Columns must be added before values, because AddColumnValue refuses any value beyond the
        ''' column count.
        ''' </summary>
        Public Sub New(ByVal columns() As BaseColumn, ByVal values() As String)
            Me.New()
            If Not IsNothing(columns) Then
                Me.AddColumns(columns)
            End If
            If Not IsNothing(values) Then
                Dim value As String
                For Each value In values
                    Me.AddColumnValue(value)
                Next
            End If
        End Sub

        Public Sub New()
        End Sub

        Private ColumnValueFilters As New ArrayList
        ''' <summary>
        ''' Columns and ColumnValues are parallel lists: the value at index i belongs to the column
        ''' at index i. ColumnValues.Count is the current drill-down depth and is never more than
        ''' Columns.Count.
        ''' </summary>
        Private Columns As New ArrayList
        Private ColumnValues As New ArrayList

        Public Sub AddColumn(ByVal col As BaseColumn)
            Me.Columns.Add(col)
            RaiseFilterChanged()
        End Sub

        Public Sub AddColumns(ByVal cols() As BaseColumn)
            Me.Columns.AddRange(cols)
            RaiseFilterChanged()
        End Sub

        Public Function GetColumns() As BaseColumn()
            Return CType(Me.Columns.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

        Public Sub AddColumnValue(ByVal val As String)
            ' Throws when every column already has a value, which keeps the depth no greater than
            ' the number of columns.
            If Me.ColumnValues.Count >= Me.Columns.Count Then
                Throw New InvalidOperationException("All columns already have values.")
            End If
            Me.ColumnValues.Add(val)
            RaiseFilterChanged()
        End Sub

        Public Function GetColumnValues() As String()
            Return CType(Me.ColumnValues.ToArray(GetType(String)), String())
        End Function

        ''' <summary>
        ''' Turns each stored string into display text by parsing it with its own column, then
        ''' formatting the parsed value with the same column. The loop runs only to the number of
        ''' values, so columns not yet drilled into are skipped.
        ''' </summary>
        Public Function GetColumnDisplayValues() As String()
            If Me.ColumnValues.Count > 0 Then
                Dim vals() As String = CType(Array.CreateInstance(GetType(String), Me.ColumnValues.Count), String())
                Dim i As Integer
                For i = 0 To vals.Length - 1
                    Dim col As BaseColumn = CType(Me.Columns.Item(i), BaseColumn)
                    Dim valStr As String = CType(Me.ColumnValues.Item(i), String)
                    vals(i) = col.ToDisplayString(col.ParseValue(valStr))
                Next
                Return vals
            Else
                Return New String() {}
            End If
        End Function

        Public Function GetLastColumnValue() As String
            If Me.ColumnValues.Count > 0 Then
                Return CType(Me.ColumnValues.Item(Me.ColumnValues.Count - 1), String)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the column at the index equal to the current depth, which is the next one to
        ''' drill into. When the filter is at full depth it returns Nothing.
        ''' </summary>
        Public Function GetNextColumn() As BaseColumn
            If Me.ColumnValues.Count >= Me.Columns.Count Then
                Return Nothing
            Else
                Return CType(Me.Columns.Item(Me.ColumnValues.Count), BaseColumn)
            End If
        End Function

        Public Function GetDrilldownMaxDepth() As Integer
            Return Me.Columns.Count
        End Function

        Public Function GetDrilldownDepth() As Integer
            Return Me.ColumnValues.Count
        End Function

        ''' <summary>
        ''' Truncates the values to the given depth and keeps the columns. Example: with 3 values, a
        ''' depth of 1 removes 2 values and keeps the first. A depth larger than the current count
        ''' throws.
        ''' </summary>
        Public Sub SetDrilldownDepth(ByVal depth As Short)
            If Me.ColumnValues.Count < depth Then
                Throw New ArgumentOutOfRangeException
            End If
            Me.ColumnValues.RemoveRange(depth, Me.ColumnValues.Count - depth)
            RaiseFilterChanged()
        End Sub

        ''' <summary>
        ''' A disabled filter adds no condition. Otherwise the filter is first turned into a
        ''' compound filter, which then generates the SQL.
        ''' </summary>
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' Disabled filter returns an empty expression.
            If Not Enabled Then
                Return New FilterExpression()
            End If
            Dim cf As BaseFilter = Me.Resolve()
            Return cf.ToSql(generationArgs, joinList)
        End Function

        ''' <summary>
        ''' Builds an AND of one column value filter per drilled-into level, keyed by its index as
        ''' text ("0", "1", ...), then resolves that compound. Columns that have no value yet add no
        ''' condition.
        ''' </summary>
        Protected Friend Overrides Function Resolve() As BaseFilter
            Dim cvf As ColumnValueFilter
            Dim cf As New CompoundFilter
            cf.CompoundingOperator = CompoundFilter.CompoundingOperators.And_Operator
            Dim i As Integer
            For i = 0 To (Me.ColumnValues.Count - 1)
                cvf = New ColumnValueFilter(CType(Me.Columns.Item(i), BaseColumn), CType(Me.ColumnValues.Item(i), String), False)
                cf.AddFilter(CStr(i), cvf)
            Next
            Return cf.Resolve()
        End Function

        ''' <summary>
        ''' Always False, because SQL is produced only after Resolve.
        ''' </summary>
        Protected Friend Overrides Function IsResolved() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns True only when every column belongs to the given table, comparing names in
        ''' invariant upper case. A filter with no columns matches any table.
        ''' </summary>
        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            Dim col As BaseColumn
            For Each col In Me.Columns
                If Not StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
                    Return False
                End If
            Next col
            Return True
        End Function

        Public Const IML_TAG_COLUMN_VALUES As String = "ColVals"
        Public Const IML_TAG_COLUMN_VALUE As String = "ColVal"

        ''' <summary>
        ''' Columns are read from the "Cols" child and added before the values. This order is
        ''' required, because AddColumnValue throws when a value has no column.
        ''' </summary>
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As DrillDownFilter
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            ' The enabled flag is stored on the field directly, so it does not raise a change
            ' notification.
            Dim enabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim filter As New DrillDownFilter()
            filter._Enabled = enabled
            Dim cols() As BaseColumn = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(myElement.Item("Cols"))
            filter.AddColumns(cols)

            Dim columnValues() As String = XmlDataObjectDefinition.DeserializeStringsFromXmlElement(myElement, IML_TAG_COLUMN_VALUES, IML_TAG_COLUMN_VALUE)
            Dim columnValue As String
            For Each columnValue In columnValues
                filter.AddColumnValue(columnValue)
            Next
            Return filter
        End Function

        ''' <summary>
        ''' Writes the columns and then the current values. The depth is stored as the number of
        ''' value elements.
        ''' </summary>
        Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_DRILL_DOWN)
            myElement.SetAttribute("enabled", Me._Enabled)
            Dim colsElement As System.Xml.XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(Me.GetColumns())
            Dim colValsElement As System.Xml.XmlElement = XmlDataObjectDefinition.SerializeStringsToXmlElement(Me.GetColumnValues(), IML_TAG_COLUMN_VALUES, IML_TAG_COLUMN_VALUE)
            myElement.AppendChild(colsElement)
            myElement.AppendChild(colValsElement)
            Return myElement
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
        End Sub
#End Region

    End Class

End Namespace
