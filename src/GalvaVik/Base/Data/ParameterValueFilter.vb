' Filters a column by a value looked up at SQL generation time from DataAccessSettings.Current,
' under the name held in Parameter. ToSql calls Resolve, which reads that setting and extracts
' this column's value when the setting holds serialized key XML. Resolve then returns a
' ColumnValueFilter carrying that value along with this filter's column, operator, foreign-key
' expansion, alias info and case sensitivity, and that filter produces the SQL. Most setters raise
' FilterChanged only on a real change. XML serialization writes each setting as a child element,
' which DeSerializeFromXml reads back.
Imports System.Xml

Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

	<Serializable()> _
	Public Class ParameterValueFilter
		Inherits BaseFilter

#Region "IML Tags"

		Public Const IML_TAG_EXPAND_FOREIGN_KEY As String = "ExpFK"

#End Region

#Region "Private variables"
		Private _Column As BaseColumn
        Private _AliasInfo As IdentifierAliasInfo
		Private _Parameter As String
        Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
        Private _IsCaseSensitive As Boolean = False
		Private _ExpandForeignKey As Boolean = False
#End Region


#Region "Constructor"

		Public Property Column() As BaseColumn
            Get
                Return Me._Column
            End Get
            Set(ByVal value As BaseColumn)

                ' Only a type that derives from ClobColumn is rejected; ClobColumn itself is not
                ' its own subclass and so passes this check.
                If Not (IsNothing(value)) AndAlso value.GetType().IsSubclassOf(GetType(ClobColumn)) Then
                    Throw New ArgumentOutOfRangeException("value", value, Nothing)
                End If

                ' With no column set yet, the value is always stored and a change raised, even if
                ' it is Nothing; otherwise BaseColumn.Equals decides.
                If (IsNothing(_Column)) OrElse Not (_Column.Equals(value)) Then
                    _Column = value
                    Me.RaiseFilterChanged()
                End If
            End Set
		End Property

        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal value As IdentifierAliasInfo)
                ' Setting Nothing over Nothing does nothing, and if either side is Nothing the new
                ' value is stored. Otherwise IdentifierAliasInfo.Equals compares all three
                ' aliases. The caller's instance itself is kept, not a clone.
                If (IsNothing(_AliasInfo) AndAlso IsNothing(value)) Then
                    Return
                End If

                If (_AliasInfo Is Nothing OrElse value Is Nothing OrElse Not (_AliasInfo.Equals(value))) Then
                    _AliasInfo = value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

		Public Property [Parameter]() As String
			Get
				Return _Parameter
			End Get
			Set(ByVal Value As String)
                ' The shared String.Equals accepts Nothing on either side, so first setting or
                ' clearing the name compares without an exception.
                If Not (String.Equals(_Parameter, Value)) Then
                    _Parameter = Value
                    Me.RaiseFilterChanged()
                End If
			End Set
		End Property

		Public Property [Operator]() As ComparisonOperator
            Get
                Return _ComparisonOperator
            End Get
            Set(ByVal Value As ComparisonOperator)
                If (_ComparisonOperator <> Value) Then
                    _ComparisonOperator = Value
                    Me.RaiseFilterChanged()
                End If
            End Set
		End Property

        Public Property IsCaseSensitive() As Boolean
            Get
                Return _IsCaseSensitive
            End Get
            Set(ByVal Value As Boolean)
                If (_IsCaseSensitive <> Value) Then
                    _IsCaseSensitive = Value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

		Public Property ExpandForeignKey() As Boolean
			Get
				Return _ExpandForeignKey
			End Get
			Set(ByVal Value As Boolean)
				_ExpandForeignKey = Value
			End Set
		End Property

        Public Sub New()
            MyBase.New()
        End Sub
		Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean)
            Me.New(col, param, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))
		End Sub

        <Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.")> _
        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, _
            ByVal bExpandForeignKeyCol As Boolean, ByVal columnTableAlias As String)

            Me.New(col, param, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))
            ' A non-Nothing table alias becomes an IdentifierAliasInfo with only its table alias
            ' set; a Nothing alias leaves AliasInfo as Nothing.
            If (Not (IsNothing(columnTableAlias))) Then
                Me.AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Each value goes through its property setter, so the ClobColumn check applies and
        ''' FilterChanged fires for each value that differs from the defaults.
        ''' </summary>
        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal aliasInfo As IdentifierAliasInfo)
            Me.New()
            Me.Column = col
            Me.Parameter = param
            Me.Operator = op
            Me.ExpandForeignKey = bExpandForeignKeyCol
            Me.AliasInfo = aliasInfo
        End Sub

		Public Sub New(ByVal col As BaseColumn, ByVal param As String)
			Me.New(col, param, ComparisonOperator.Equals, False)
			
		End Sub

		Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal bExpandForeignKeyCol As Boolean)
			Me.New(col, param, ComparisonOperator.Equals, bExpandForeignKeyCol)
		End Sub

#End Region


#Region "Methods"

		''' <summary>
		''' A disabled filter yields an empty expression. Otherwise resolution runs on every call,
		''' so the SQL reflects the setting's value at the moment of generation.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            If Not (Me.Enabled) Then
                Return New FilterExpression()
            End If

            Dim resolvedFilter As BaseFilter = Me.Resolve()

            Return resolvedFilter.ToSql(generationArgs, joinList)
		End Function

		Protected Friend Overrides Function Resolve() As BaseFilter
			' A parameter name that is absent from the settings leaves value as Nothing, and
			' Nothing is passed on to the ColumnValueFilter.
			Dim appSettings As DataAccessSettings = DataAccessSettings.Current
            Dim nullCheckValue As String = Nothing

            If (appSettings.ContainsKey(Me.Parameter) = True) Then
                nullCheckValue = CType(appSettings.Item(Me.Parameter), String)
            End If

			Dim value As String = nullCheckValue
			' A setting that starts with "<key" is treated as serialized KeyValue XML and reduced
			' to this column's value, but the exact text "<key />" is passed on unparsed. For
			' example, a plain setting of "42" becomes the value "42". Key XML that has no entry
			' for this column gives Nothing.
			If Not(value Is Nothing) AndAlso (value.StartsWith("<key") AndAlso ("<key />" <> value)) Then
                Dim keyVal As KeyValue = KeyValue.XmlToKey(value)
                Dim field As ColumnValue = keyVal.GetColumnValue(Me.Column)
                If field Is Nothing Then
                    value = Nothing
                Else
                    value = field.ToString()

                End If
			End If

			' Case sensitivity is set after construction, since the constructor used here takes no
			' argument for it.
			Dim cFil = New ColumnValueFilter(Me.Column, value, Me.Operator, Me.ExpandForeignKey, Me.AliasInfo)
			cFil.IsCaseSensitive = Me.IsCaseSensitive
            Return cFil
		End Function

		''' <summary>
		''' Returning False tells callers that this filter must be replaced by the result of Resolve
		''' before its condition is fixed.
		''' </summary>
		Protected Friend Overrides Function IsResolved() As Boolean
			Return False
		End Function

		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If (table Is Nothing) Then
                Throw New ArgumentNullException("table")
            End If

            ' Table names are compared after invariant upper-casing, so "Orders" and "ORDERS"
            ' match. Column must be set, since its TableDefinition is read directly.
            If (StringUtils.InvariantUCase(Me.Column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name))) Then
                Return True
            Else
                Return False
            End If
        End Function
#End Region
		
#Region "IML Serialization and Deserialization"

		'This method deserializes IML to generate ParameterValueFilter
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ParameterValueFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim col As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement.Item("Col"))
            Dim strColumnAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
            Dim strColumnTableAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
            Dim strParam As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, "ColParam")
            ' The enabled attribute and the ExpFK element must hold text convertible to Boolean.
            ' The operator text must match a ComparisonOperator name exactly, because the
            ' ignoreCase argument to Enum.Parse is False.
            Dim enabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim expandFk As Boolean = CType(XmlDataObjectDefinition.DeserializeElementNode(myElement, _
                IML_TAG_EXPAND_FOREIGN_KEY), Boolean)
            Dim strComparisonOperator As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
            Dim strIsCaseSensitive As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

            ' An alias object is created even when both alias elements are empty, so a
            ' deserialized filter never has a Nothing AliasInfo.
            Dim outputtedColumnInfo As New IdentifierAliasInfo()
            outputtedColumnInfo.CurrentColumnAlias = strColumnAlias
            outputtedColumnInfo.CurrentTableAlias = strColumnTableAlias

            ' The two-argument constructor sets Equals and no foreign-key expansion; the field
            ' writes below then overwrite those values directly and raise no FilterChanged.
            Dim obj As New ParameterValueFilter(col, strParam)
            obj.AliasInfo = outputtedColumnInfo
            obj._ExpandForeignKey = expandFk
            obj._Enabled = enabled
            obj._ComparisonOperator = CType(System.Enum.Parse(GetType(ComparisonOperator), _
                strComparisonOperator, False), ComparisonOperator)

            ' A missing or blank case-sensitivity element keeps the default of False.
            If Not (strIsCaseSensitive Is Nothing OrElse strIsCaseSensitive.Trim() = "") Then
                obj.IsCaseSensitive = Boolean.Parse(strIsCaseSensitive)
            End If

            Return obj
		End Function

		'This method serializes self to XML
		Public Overrides Overloads Function SerializeToXml(ByVal name As String) As XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_PARAMETER_VALUE)
            myElement.SetAttribute("enabled", CType(_Enabled, String))
            ' With no AliasInfo, both alias elements are still written and hold empty strings;
            ' ColumnOutputAlias is not serialized.
            Dim strColumnAlias As String = ""
            Dim strColumnTableAlias As String = ""
            If Not (AliasInfo Is Nothing) Then
                strColumnAlias = AliasInfo.CurrentColumnAlias
                strColumnTableAlias = AliasInfo.CurrentTableAlias
            End If
            Dim xmlColumn As XmlElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(_Column)
            Dim xmlColumnAlias As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, strColumnAlias)
            Dim xmlColumnTableAlias As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, strColumnTableAlias)
            Dim xmlParameter As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode("ColParam", _Parameter)
            Dim xmlExpFK As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY, _
                CStr(_ExpandForeignKey))
            Dim xmlComparisonOperator As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _
                _ComparisonOperator.ToString())
            Dim xmlIsCaseSensitive As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _
                _IsCaseSensitive.ToString())
            myElement.AppendChild(xmlColumn)
            myElement.AppendChild(xmlColumnAlias)
            myElement.AppendChild(xmlColumnTableAlias)
            myElement.AppendChild(xmlParameter)
            myElement.AppendChild(xmlExpFK)
            myElement.AppendChild(xmlComparisonOperator)
            myElement.AppendChild(xmlIsCaseSensitive)
            Return myElement
        End Function

        ''' <summary>
        ''' An existing alias object is changed in place, which bypasses the AliasInfo setter and
        ''' raises no FilterChanged; only the branch that creates a new object raises it.
        ''' </summary>
        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            If Not Me.AliasInfo Is Nothing Then
                Me.AliasInfo.CurrentTableAlias = tableALias
            Else
                Me.AliasInfo = New IdentifierAliasInfo()
                Me.AliasInfo.CurrentTableAlias = tableALias
            End If
        End Sub
#End Region

	End Class

End Namespace
