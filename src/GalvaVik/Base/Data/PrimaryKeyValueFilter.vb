' Filters on a table's primary key against a KeyValue, using a chosen operator and case
' sensitivity, and leaves building the SQL to ToSqlClause. No resolution step is needed, so ToSql
' passes the key, alias, operator, case flag and value straight through. Serialization records the
' key's table as a table access under "tUt", and DeSerializeFromXml recovers the primary key from
' that table's definition. The value travels as KeyValue XML, and only the table alias is kept.
Imports System.Xml

Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data
	<Serializable()> _
	Public Class PrimaryKeyValueFilter
		Inherits BaseFilter

#Region "IML Tags"

        Public Const IML_TAG_PK_VALUE As String = "PkVal"
        Public Const IML_TAG_PK_NAME As String = "PkN"
        Public Const IML_TAG_PK_APPID As String = "PkAppId"
        Public Const IML_TAG_PK_TABLE_NAME As String = "PkTN"
        Public Const IML_TAG_KEY_ALIAS As String = "FkA"

#End Region

#Region "Private variables"

        Private _Key As PrimaryKey
        Private _AliasInfo As IdentifierAliasInfo
        Private _Value As KeyValue
        Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
        ''' <summary>
        ''' Case-sensitive by default, unlike ParameterValueFilter, whose default is False.
        ''' </summary>
        Private _IsCaseSensitive As Boolean = True

#End Region

#Region "Public Properties"

        Public Property Key() As PrimaryKey
            Get
                Return _Key
            End Get
            Set(ByVal Value As PrimaryKey)
                ' With no key set yet, the value is always stored and a change raised; otherwise
                ' PrimaryKey.Equals decides whether anything changed.
                If IsNothing(_Key) OrElse Not _Key.Equals(Value) Then
                    _Key = Value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal Value As IdentifierAliasInfo)
                If (IsNothing(_AliasInfo) AndAlso IsNothing(Value)) Then
                    Return
                End If

                ' Nothing over Nothing is ignored, a Nothing on one side counts as a change, and
                ' otherwise all three aliases are compared through IdentifierAliasInfo.Equals.
                If (_AliasInfo Is Nothing OrElse Value Is Nothing OrElse Not (_AliasInfo.Equals(Value))) Then
                    _AliasInfo = Value
                    Me.RaiseFilterChanged()
                End If
            End Set
        End Property

        Public Property Value() As KeyValue
            Get
                Return _Value
            End Get
            Set(ByVal Value As KeyValue)
                ' A change is raised only when the stored value actually changes. Over an existing
                ' value, KeyValue.Equals decides; over Nothing, only a non-Nothing value is
                ' stored.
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

#End Region

#Region "Constructors"

		''' <summary>
		''' Values go through the setters, so FilterChanged fires for each one that differs from the
		''' field defaults. With no parameterless constructor, key and value arguments are required.
		''' </summary>
		Public Sub New(ByVal primaryKey As PrimaryKey, ByVal pkValue As KeyValue, ByVal op As ComparisonOperator)
            MyBase.New()

            Me.Key = primaryKey
            Me.Value = pkValue
            Me.Operator = op
        End Sub

		Public Sub New(ByVal primaryKey As PrimaryKey, ByVal pkValue As KeyValue)
			Me.New(primaryKey, pkValue, ComparisonOperator.Equals)
        End Sub

#End Region

#Region "Public and Protected methods"

        ''' <summary>
        ''' A disabled filter gives an empty expression; otherwise the whole condition comes from
        ''' ToSqlClause, using this filter's current settings.
        ''' </summary>
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            If Not (Me.Enabled) Then
                Return New FilterExpression()
            End If

            Return Me.ToSqlClause(Me.Key, Me.AliasInfo, Me.Operator, IsCaseSensitive, Me.Value, generationArgs)
		End Function

        Protected Friend Overrides Function Resolve() As BaseFilter
            Return Me
        End Function

        ''' <summary>
        ''' The filter holds concrete values, so it can be used without Resolve, which simply
        ''' returns the filter itself.
        ''' </summary>
        Protected Friend Overrides Function IsResolved() As Boolean
            Return True
        End Function

        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If (table Is Nothing) Then
                Throw New ArgumentNullException("table")
            End If

            Dim pkColumn As BaseColumn
            ' Every key column must belong to the given table, matched by invariant upper-case
            ' name, so one column from another table makes the result False. A key with no columns
            ' gives True.
            For Each pkColumn In Me.Key.Columns
                If Not (StringUtils.InvariantUCase(pkColumn.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name))) Then
                    Return False
                End If
            Next

            Return True
        End Function

        'This method deserializes IML to generate PrimaryKeyValueFilter
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As PrimaryKeyValueFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

            Dim pkValue As KeyValue
            Dim strValue As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_PK_VALUE)
            ' Len of a missing or empty string is 0, so pkValue stays Nothing and the filter is
            ' built with no value.
            If (Len(strValue) > 0) Then
                pkValue = KeyValue.XmlToKey(strValue)
            End If

            Dim enabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim strPkName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_PK_NAME)
            Dim t As TableAccess = XmlDataObjectDefinition.DeserializeTableAccessFromXmlElement(myElement, "tUt")
            ' The key is taken from the table definition stored under "tUt", not from the PkN
            ' element.
            Dim primaryKey As PrimaryKey = t.TableDefinition.PrimaryKey
            Dim outputtedFkAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_KEY_ALIAS)
            ' Only the table alias is restored for this filter; the column and output aliases stay
            ' Nothing.
            Dim outputtedPkInfo As New IdentifierAliasInfo()
            outputtedPkInfo.CurrentTableAlias = outputtedFkAlias
            Dim strComparisonOperator As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
            Dim strIsCaseSensitive As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

            Dim obj As New PrimaryKeyValueFilter(primaryKey, pkValue)
            obj._Enabled = enabled

            obj._ComparisonOperator = CType(System.Enum.Parse(GetType(ComparisonOperator), strComparisonOperator, False), ComparisonOperator)
            obj.AliasInfo = outputtedPkInfo
            ' Unlike ParameterValueFilter, no default applies here: the case-sensitivity element
            ' must hold a Boolean string for Boolean.Parse.
            obj.IsCaseSensitive = Boolean.Parse(strIsCaseSensitive)
            Return obj
        End Function

        'This method serializes self to XML 
        Public Overrides Overloads Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_PRIMARY_KEY_VALUE)
            myElement.SetAttribute("enabled", CType(_Enabled, String))

            Dim strValue As String
            ' strValue stays Nothing when there is no value; on the way back, deserialization
            ' treats an empty PkVal as no value.
            If Not IsNothing(Me.Value) Then
                strValue = Me.Value.ToXmlString()
            End If
            Dim xmlValue As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_PK_VALUE, strValue)
            myElement.AppendChild(xmlValue)

            Dim strPkName As String = Me.Key.Name
            Dim xmlPkName As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_PK_NAME, strPkName)
            myElement.AppendChild(xmlPkName)

            Dim strPkAlias As String = ""
            If Not (Me.AliasInfo Is Nothing) Then
                strPkAlias = Me.AliasInfo.CurrentTableAlias
            End If
            Dim xmlPkAlias As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_KEY_ALIAS, strPkAlias)
            myElement.AppendChild(xmlPkAlias)

            ' Deserialization uses this table access to find the primary key again, so the key
            ' must have a TableDefinition.
            Dim t As TableAccess = Me._Key.TableDefinition.CreateTableAccess()
            Dim xmlTableAccess As XmlElement = XmlDataObjectDefinition.SerializeTableAccessToXmlElement(t, "tUt")
            myElement.AppendChild(xmlTableAccess)

            Dim strComparisonOperator As String = Me._ComparisonOperator.ToString()
            Dim xmlComparisonOperator As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, strComparisonOperator)
            myElement.AppendChild(xmlComparisonOperator)

            Dim xmlIsCaseSensitive As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString())
            myElement.AppendChild(xmlIsCaseSensitive)

            Return myElement
        End Function

        ''' <summary>
        ''' An existing alias object is edited in place without going through the AliasInfo setter,
        ''' so no FilterChanged is raised in that branch.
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
