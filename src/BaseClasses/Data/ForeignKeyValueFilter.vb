' Compares the value of a foreign key against a given key value and turns that comparison into a
' SQL filter expression through the shared ToSqlClause helper, passing the key, alias info,
' operator, case flag and value. The property setters store a value and call RaiseFilterChanged
' only when the new value counts as a change, so listeners are told only about real updates.
' SerializeToXml and DeSerializeFromXml round-trip the filter as child elements named by the
' IML_TAG constants, plus a serialized base table under "tUt" from which the key is looked up
' again by name. AliasInfo carries the column alias through XML, and SetTableAlias fills in its
' table alias.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports BaseClasses
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	''' <summary>
	''' BaseClasses.Data.ForeignKeyValueFilter
	''' </summary>
	''' <remarks>
	''' Compares a foreign table's foreign key value to a given value.
	''' </remarks>
	<Serializable()> _
	Public Class ForeignKeyValueFilter
		Inherits BaseFilter

		''' <summary>
		''' Assigning through the property setters means construction itself can raise
		''' RaiseFilterChanged: the Key setter always fires here, because no key is stored yet.
		''' </summary>
		Public Sub New(ByVal foreignKey As ForeignKey, ByVal fkValue As KeyValue, ByVal op As BaseFilter.ComparisonOperator)
			Me.Key = foreignKey
			Me.Value = fkValue
			Me.FilterOperator = op
		End Sub

		Public Sub New(ByVal foreignKey As ForeignKey, ByVal fkValue As KeyValue)

			' EqualsTo is also the field's initial value, so the FilterOperator setter raises no
			' change event from this overload.
			Me.New(foreignKey, fkValue, BaseFilter.ComparisonOperator.EqualsTo)

		End Sub

#Region "Filter Properties"

		''' <summary>
		''' These names are the XML child element tags written by SerializeToXml and read by
		''' DeSerializeFromXml, so changing one stops older serialized filters from being read.
		''' </summary>
		Public Const IML_TAG_FK_VALUE As String = "FkVal"
		Public Const IML_TAG_FK_NAME As String = "FkN"
		Public Const IML_TAG_FK_APPID As String = "FkAppId"
		Public Const IML_TAG_FK_TABLE_NAME As String = "FkTN"
		Public Const IML_TAG_KEY_ALIAS As String = "FkA"

		Private _Key As ForeignKey
		Private _AliasInfo As IdentifierAliasInfo
		Private _Value As KeyValue
		Private _ComparisonOperator As BaseFilter.ComparisonOperator = BaseFilter.ComparisonOperator.EqualsTo
		''' <summary>
		''' Case sensitivity starts as True, and DeSerializeFromXml overwrites it from the stored
		''' element.
		''' </summary>
		Private _IsCaseSensitive As Boolean = True

		Public Property Key() As ForeignKey
			Get
				Return _Key
			End Get
			Set(ByVal Value As ForeignKey)
				' While no key is stored, any value is taken and the change is raised, even
				' Nothing; after that, Equals decides.
				If IsNothing(_Key) OrElse Not _Key.Equals(Value) Then
					_Key = Value
					RaiseFilterChanged()
				End If

			End Set
		End Property

		Public Property AliasInfo() As IdentifierAliasInfo
			Get
				Return _AliasInfo
			End Get
			Set(ByVal value As IdentifierAliasInfo)
				' The empty branches mean no change when both are Nothing or both are equal; any
				' other combination, including Nothing over an existing alias, stores the value
				' and raises the change.
				If IsNothing(_AliasInfo) AndAlso IsNothing(value) Then
				ElseIf Not IsNothing(_AliasInfo) AndAlso Not IsNothing(value) AndAlso _AliasInfo.Equals(value) Then
				Else
					_AliasInfo = value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		Public Property Value() As KeyValue
			Get
				Return _Value
			End Get
			Set(ByVal Value As KeyValue)
				Dim changed As Boolean = False
				' Assigning Nothing when nothing is stored changes nothing and raises no event;
				' otherwise the stored value's Equals decides.
				If Not _Value Is Nothing Then
					If Not _Value.Equals(Value) Then
						_Value = Value
						changed = True
					End If
				Else
					If Not Value Is Nothing Then
						_Value = Value
						changed = True
					End If
				End If
				If changed Then
					RaiseFilterChanged()
				End If
			End Set
		End Property

		Public Property FilterOperator() As BaseFilter.ComparisonOperator
			Get
				Return _ComparisonOperator
			End Get
			Set(ByVal Value As BaseFilter.ComparisonOperator)
				If _ComparisonOperator <> Value Then
					_ComparisonOperator = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		Public Property IsCaseSensitive() As Boolean
			Get
				Return _IsCaseSensitive
			End Get
			Set(ByVal value As Boolean)
				If _IsCaseSensitive <> value Then
					_IsCaseSensitive = value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		''' <summary>
		''' Returns a FilterExpression object without hard-coded table aliases.
		''' Table names are specified using the TableAlias placeholder.
		''' </summary>
		''' <param name="generationArgs"></param>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, _
				ByRef joinList As BaseClasses.Data.TableJoinList) As FilterExpression

			' A disabled filter returns an empty FilterExpression (Nothing expression, Unspecified
			' properties), so it adds no condition.
			If Not Me.Enabled Then
				Return New FilterExpression()
			End If

			Return ToSqlClause(Key, AliasInfo, FilterOperator, IsCaseSensitive, Value, generationArgs)

		End Function

		''' <summary>
		''' A key value filter has nothing left to resolve, so it returns itself, and IsResolved
		''' always reports True.
		''' </summary>
		Protected Friend Overrides Function Resolve() As BaseFilter
			Return Me
		End Function

		Protected Friend Overrides Function IsResolved() As Boolean
			Return True
		End Function

		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			If table Is Nothing Then
				Throw New ArgumentNullException("table")
			End If
			' Every key column must belong to the given table, with names compared after invariant
			' upper-casing; for example, a column on "Orders" matches table "orders". A key with
			' no columns counts as a match.
			For Each col As BaseColumn In Me.Key.Columns
				If Not StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
					Return False
				End If
			Next
			Return True
		End Function

		''' <summary>
		''' Deserializes a ForeignKeyValueFilter
		''' </summary>
		''' <param name="myElementStr"></param>
		''' <returns></returns>
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ForeignKeyValueFilter
			Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
			Dim enabled As Boolean
			Dim op As String
			Dim caseStr As String

			' just for fun the value is first.
			Dim fkValStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_FK_VALUE)
			' An empty value element, which SerializeToXml writes when Value is Nothing, leaves
			' fkVal as Nothing.
			Dim fkVal As KeyValue = Nothing
			If Len(fkValStr) > 0 Then
				fkVal = KeyValue.XmlToKey(fkValStr)
			End If
			enabled = CBool(myElement.GetAttribute("enabled"))

			Dim foreignKeyName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_FK_NAME)
			Dim tUt As BaseTable = XmlDataObjectDefinition.DeserializeBaseTableFromXmlElement(myElement, "tUt")
			' The key is found by name on the table definition of the deserialized "tUt" base
			' table, so that key name must still exist there.
			Dim key As ForeignKey = tUt.TableDefinition.GetForeignKeyByKeyName(foreignKeyName)
			Dim CurrentColumnAliasStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_KEY_ALIAS)

			op = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
			caseStr = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)
			Dim filt As New ForeignKeyValueFilter(key, fkVal)
			' Enabled and the operator go straight to the backing fields, so no change events fire
			' for them. The operator is parsed case-sensitively from the name written by ToString.
			filt._Enabled = enabled
			filt._ComparisonOperator = CType(System.Enum.Parse(GetType(BaseFilter.ComparisonOperator), op, False), BaseFilter.ComparisonOperator)
			' Only the column alias is restored. The table alias is not written to XML, so a
			' deserialized filter has none until SetTableAlias runs.
			Dim aliasInfo As New IdentifierAliasInfo
			aliasInfo.CurrentColumnAlias = CurrentColumnAliasStr
			filt.AliasInfo = aliasInfo
			filt.IsCaseSensitive = Boolean.Parse(caseStr)

			Return filt
		End Function

		''' <summary>
		''' Creates an XmlElement to serialize a ForeignKeyValueFilter
		''' </summary>
		''' <param name="name"></param>
		''' <returns></returns>
		Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
			Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_FOREIGN_KEY_VALUE)

			'write the enabled value
			myElement.SetAttribute("enabled", CStr(Me._Enabled))

			' A Nothing value is written as an empty element, which DeSerializeFromXml reads back
			' as Nothing.
			Dim fkVal As String = ""
			If Not IsNothing(Me.Value) Then
				fkVal = Me.Value.ToXmlString()
			End If
			Dim fkValEl As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FK_VALUE, fkVal)
			myElement.AppendChild(fkValEl)

			Dim fkAlias As String = ""
			If Not Me.AliasInfo Is Nothing Then
				fkAlias = Me.AliasInfo.CurrentColumnAlias
			End If
			Dim fkAliasEl As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_KEY_ALIAS, fkAlias)
			myElement.AppendChild(fkAliasEl)
			Dim fkName As String = Me.Key.Name
			Dim fkNameEl As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FK_NAME, fkName)
			myElement.AppendChild(fkNameEl)

			' The key's table is written as a base table under "tUt" so that deserialization can
			' look the key up by name.
			Dim tUt As System.Xml.XmlElement = XmlDataObjectDefinition.SerializeBaseTableToXmlElement(Me._Key.TableDefinition.CreateBaseTable(), "tUt")
			myElement.AppendChild(tUt)

			Dim op As String = Me._ComparisonOperator.ToString()
			Dim opEl As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, op)
			myElement.AppendChild(opEl)

			Dim caseEl As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _
							Me._IsCaseSensitive.ToString())
			myElement.AppendChild(caseEl)

			Return myElement
		End Function

		''' <summary>
		''' Sets the table alias of the filter
		''' </summary>
		''' <param name="tableALias"></param>
		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			' The alias info is created on first use, and assigning it through the AliasInfo
			' setter raises the change event; updating the table alias of existing alias info does
			' not.
			If Not Me.AliasInfo Is Nothing Then
				Me.AliasInfo.CurrentTableAlias = tableALias
			Else
				Me.AliasInfo = New IdentifierAliasInfo
				Me.AliasInfo.CurrentTableAlias = tableALias
			End If
		End Sub

#End Region

	End Class

End Namespace
