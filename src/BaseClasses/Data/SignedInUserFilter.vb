Imports System.Collections.Generic
Imports System.Text
Imports System.Xml

Namespace BaseClasses.Data
''' <Summary>
''' Implementation of a signed in user filter.
''' Signed in user filter is a filter available in the list of filters in the simple and advanced search controls when column of type PrincipalId is selected
''' </Summary>
''' <remarks></remarks>
<Serializable()> _
Public Class SignedInUserFilter
    Inherits BaseFilter
    ''' <summary>
    ''' Compares a PrincipalId column with the signed-in user's id. It becomes a ColumnValueFilter
    ''' only when resolved.
    ''' </summary>
    Private _Column As BaseColumn
    Private _AliasInfo As IdentifierAliasInfo

    Private _ComparisonOperator As BaseFilter.ComparisonOperator = BaseFilter.ComparisonOperator.EqualsTo
    Private _IsCaseSensitive As Boolean = False

    ''' <Summary>
    ''' Gets or sets a principal id column, that will be used to filter on the current signed in user's user id when the filter is resolved.
    ''' </Summary>
    ''' <value>Type: <see cref="BaseColumn"/></value>
    Public Property Column() As BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal value As BaseColumn)

            ' IsSubclassOf is false for ClobColumn itself, so only types derived from it are
            ' rejected.
            If Not IsNothing(value) AndAlso value.GetType().IsSubclassOf(GetType(ClobColumn)) Then
                Throw New ArgumentOutOfRangeException("value", value, Nothing)
            End If

            ' While no column is held, any assignment raises FilterChanged, even when the new
            ' value is also Nothing.
            If IsNothing(Me._Column) OrElse Not Me._Column.Equals(value) Then
                Me._Column = value
                Me.RaiseFilterChanged()
            End If
        End Set
    End Property

    ''' <Summary>
    ''' Gets or sets the <see cref="IdentifierAliasInfo"/> for the PrincipalId column
    ''' </Summary>
    ''' <value>Type: <see cref="IdentifierAliasInfo"/></value>
    Public Property AliasInfo() As IdentifierAliasInfo
        Get
            Return _AliasInfo
        End Get
        Set(ByVal value As IdentifierAliasInfo)

            ' Going from Nothing to Nothing is not a change. Any other switch to or from Nothing
            ' raises FilterChanged.
            If IsNothing(Me._AliasInfo) AndAlso IsNothing(value) Then
                Return
            End If

            If Me._AliasInfo Is Nothing OrElse value Is Nothing OrElse Not Me._AliasInfo.Equals(value) Then
                Me._AliasInfo = value
                Me.RaiseFilterChanged()
            End If
        End Set

    End Property

    ''' <Summary>
    ''' Gets or sets the <see cref="BaseFilter.ComparisonOperator"/> to be used to filter on the current signed in user's userid when this filter is resolved.
    ''' </Summary>
    ''' <value>Type: <see cref="ComparisonOperator"/></value>
    Public Property FilterOperator() As BaseFilter.ComparisonOperator
        Get
            Return _ComparisonOperator
        End Get
        Set(ByVal value As BaseFilter.ComparisonOperator)
            If Me._ComparisonOperator <> value Then
                Me._ComparisonOperator = value
                Me.RaiseFilterChanged()
            End If
        End Set
    End Property
    ''' <Summary>
    ''' Gets or sets the property, IsCaseSensitive
    ''' </Summary>
    ''' <value>Type: Boolean</value>
    ''' <remarks></remarks>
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

    ''' <Summary>
    ''' Creates a new instance of the SignedInUserFilter
    ''' </Summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <Summary>
    ''' Creates a new instance of the SignedInUserFilter with the specified params.
    ''' </Summary>
    ''' <param name="column">the column to filter on.</param>
    ''' <param name="columnTableAlias">the string value specifying the table alias to use for the column in the resultant sql.</param>
    ''' <param name="op">the enumerated value specifying the operator to use to filter the column.</param>
    ''' <param name="bIsCaseSensitive">the boolean value specifying whether the filter should be case sensitive or not.</param>
    ''' <remarks></remarks>
    <[Obsolete]("This constructor will be removed from future versions. Use an overloaded version instead.")> _
    Public Sub New(ByVal column As BaseColumn, ByVal columnTableAlias As String, ByVal op As BaseFilter.ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
        ' The cast selects the IdentifierAliasInfo overload, because a bare Nothing would also
        ' match this String overload. A Nothing table alias leaves AliasInfo unset.
        Me.New(column, CType(Nothing, IdentifierAliasInfo), op, bIsCaseSensitive)
        If IsNothing(columnTableAlias) = False Then
            Me.AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
        End If
    End Sub

    ''' <Summary>
    ''' Creates a new instance of the SignedInUserFilter with the specified params.
    ''' </Summary>
    ''' <param name="column">the column to filter on.</param>
    ''' <param name="aliasInfo">the instance of <see cref="IdentifierAliasInfo"/> for the column to be filtered on.</param>
    ''' <param name="op">the enumerated value specifying the operator to use to filter the column.</param>
    ''' <param name="bIsCaseSensitive">the boolean value specifying whether the filter should be case sensitive or not.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal column As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal op As BaseFilter.ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
        ' Each value goes through its property setter. FilterChanged fires for every value that
        ' differs from the defaults, e.g. any operator other than EqualsTo.
        MyClass.New()
        Me.Column = column
        Me.AliasInfo = aliasInfo
        Me.FilterOperator = op
        Me.IsCaseSensitive = bIsCaseSensitive
    End Sub

    ''' <Summary>
    ''' Generates the sql where clause to evaluate the user id of the current signed in user.
    ''' <seealso cref="BaseFilter.ToSql"/>
    ''' </Summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Function ToSql(ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression

        ' A disabled filter yields an empty expression and adds no condition.
        If Not Me.Enabled Then
            Return New FilterExpression
        End If

        Dim resolvedFilter As BaseFilter = Me.Resolve
        Return resolvedFilter.ToSql(generationArgs, joinList)
    End Function

    ''' <Summary>
    ''' Resolves the SignedInUserFilter to a ColumnValueFilter.
    ''' <seealso cref="BaseFilter.Resolve"/>
    ''' <seealso cref="ColumnValueFilter"/>
    ''' </Summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Function Resolve() As BaseFilter

        If Not Me.Enabled Then
            Return Me
        End If

        ' The user id is read from the current settings on every call, so the result holds whoever
        ' is signed in when it is resolved.
        Dim da As DataAccessSettings = DataAccessSettings.Current
        Dim userId As String = da.SignedInUserId
        Dim orCF As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
        Dim cvf As New ColumnValueFilter(Me.Column, userId, Me.FilterOperator, False, Me.AliasInfo)
        cvf.IsCaseSensitive = Me.IsCaseSensitive
        orCF.AddFilter(cvf)
        Return orCF.Resolve
    End Function

    ''' <summary>
    ''' Always False, so this filter is never treated as already resolved.
    ''' </summary>
    Protected Friend Overrides Function IsResolved() As Boolean
        Return False
    End Function

    Protected Friend Overrides Function IsFilterForTable(ByVal table As BaseClasses.Data.TableDefinition) As Boolean
        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        If Not BaseClasses.Utils.StringUtils.InvariantUCase(Me.Column.TableDefinition.Name).Equals(BaseClasses.Utils.StringUtils.InvariantUCase(table.Name)) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Constructs a SignedInUserFilter instance from the XML representation of the object. 
    ''' </summary>
    ''' <param name="myElementStr">String containing XML encoding from which to reconstruct the object</param>
    ''' <remarks>This is a factory method, which returns a SignedInUserFilter instance</remarks>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SignedInUserFilter
        Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

        Dim identAliasInfo As IdentifierAliasInfo
        Dim col As BaseColumn
        Dim colAlias As String
        Dim tblAlias As String
        Dim enabled As Boolean
        Dim op As String
        Dim cs As String

        col = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))
        colAlias = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
        tblAlias = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
        enabled = myElement.GetAttribute("enabled")
        op = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
        cs = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)
        ' An IdentifierAliasInfo is always created here. A filter serialized without AliasInfo
        ' therefore comes back with one rather than Nothing.
        identAliasInfo = New IdentifierAliasInfo()
        identAliasInfo.CurrentColumnAlias = colAlias
        identAliasInfo.CurrentTableAlias = tblAlias


        ' Enum.Parse is called with ignoreCase False, so the operator text must match the enum
        ' name as ToString writes it in SerializeToXml. The case flag must parse as a Boolean.
        Dim resFilter As SignedInUserFilter = New SignedInUserFilter(col, identAliasInfo, CType(System.Enum.Parse(GetType(BaseFilter.ComparisonOperator), op, False), BaseFilter.ComparisonOperator), Boolean.Parse(cs))
        resFilter._Enabled = enabled

        Return resFilter
    End Function

    ''' <summary>
    ''' Returns the XML representation of a SignedInUserFilter object. 
    ''' </summary>
    ''' <param name="name">The name of the node name</param>
    ''' <returns>XML string containing the serialized object</returns>
    ''' <remarks></remarks>
    Overloads Overrides Function SerializeToXml(ByVal name As String) As XmlElement

        Dim ret As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
        ret.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SIGNED_ID_USER)
        ret.SetAttribute("enabled", _Enabled)

        ' A missing AliasInfo is written as empty alias elements, so both alias tags are always
        ' present.
        Dim colAlias As String = ""
        Dim tblAlias As String = ""
        If Not AliasInfo Is Nothing Then
            colAlias = AliasInfo.CurrentColumnAlias
            tblAlias = AliasInfo.CurrentTableAlias
        End If

        Dim col As XmlElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(_Column)
        Dim columnAlias As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, colAlias)
        Dim tableAlias As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, tblAlias)

        Dim o As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _ComparisonOperator.ToString)
        Dim cs As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString)

        ret.AppendChild(col)
        ret.AppendChild(columnAlias)
        ret.AppendChild(tableAlias)
        ret.AppendChild(o)
        ret.AppendChild(cs)

        Return ret

    End Function
    Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
        ' Creating AliasInfo goes through the property setter and raises FilterChanged. Changing
        ' the table alias on an existing AliasInfo raises nothing.
        If AliasInfo IsNot Nothing Then
            AliasInfo.CurrentTableAlias = tableALias
        Else
            AliasInfo = New IdentifierAliasInfo
            AliasInfo.CurrentTableAlias = tableALias
        End If

    End Sub
End Class
End Namespace
