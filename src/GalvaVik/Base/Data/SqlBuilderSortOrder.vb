Option Strict On
#Region " Imports "
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils
Imports System.Text

#End Region
Namespace GalvaVik.Base.Data
	''' <summary>This class encapsulates an order
	''' by clause that can be applied to SQL statements
	''' </summary>
	<Serializable()> Public Class SqlBuilderSortOrder
		Inherits BaseSqlBuilder
		Implements System.ICloneable

#Region " Declarations "

		Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsCaseInSensitive As Boolean)
			ExpandForeignKeyColums = bExpandForeignKeyColums
			IsCaseInSensitive = bIsCaseInSensitive
		End Sub

#End Region

#Region " Xml Serialization stuff "

	' XML Constants
	Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
	Public Const IML_TAG_IS_CASE_SENSITIVE As String = "CaseSens"

#End Region

#Region " Public Properties "

		Private bExpandForeignKeyColums As Boolean
    Public Property ExpandForeignKeyColums As Boolean
        Get
            Return Me.bExpandForeignKeyColums
        End Get
        Set(ByVal value As Boolean)
            Me.bExpandForeignKeyColums = value
        End Set
    End Property

    Private bIsCaseInSensitive As Boolean
    Public Property IsCaseInSensitive As Boolean
	
    Get
            Return Me.bIsCaseInSensitive
        End Get
        Set(ByVal value As Boolean)
            Me.bIsCaseInSensitive = value
        End Set
    End Property
    ''' <summary>
    ''' 	Gets the current collection of order by columns
    ''' </summary>
    Public ReadOnly Property Items() As SqlBuilderSortDirection()
        Get
            Return DirectCast(orderColumns.ToArray(GetType(SqlBuilderSortDirection)), SqlBuilderSortDirection())
        End Get
    End Property

#End Region


    Private orderColumns As New ArrayList
    Shared Sub New()
        Try
        Catch ex As Exception
        End Try
    End Sub
    Public Sub AddColumn(ByVal col As BaseColumn, ByVal orderDirection As SqlBuilderSortDirection.OrderDir)

        Dim cols As New SqlBuilderSortDirection(col, orderDirection)
        Me.orderColumns.Add(cols)

    End Sub
    Public Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As SqlBuilderSortDirection.OrderDir)

        ' PATH145: fix paging sort bug
        Dim cols As New SqlBuilderSortDirection(col, aliasInfo, orderDirection)
        Me.orderColumns.Add(cols)

    End Sub
    ''' <summary>
    ''' 	Get the SqlSortOrder object for the given column.
    ''' 	Returns the sort order object if found
    ''' 	Returns null if the column is not found in the list
    ''' </summary>
    Public Function GetColumn(ByVal col As BaseColumn) As SqlBuilderSortDirection
        If col Is Nothing Then
            Return Nothing
        End If

        For Each sortDir As SqlBuilderSortDirection In Me.orderColumns
            If BaseColumn.Equals(sortDir.Column, col) Then
                Return sortDir
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 	Reverses the order direction for each of the columns in this sort order by direction e.g., ASC -> DESC
    ''' </summary>
    Public Sub Reverse()
        Dim sd As SqlBuilderSortDirection
        For Each sd In Me.orderColumns
            sd.Reverse()
        Next
    End Sub
    Public Sub AddColumns(ByVal cols As SqlBuilderSortOrder)
        Dim d As SqlBuilderSortDirection
        For Each d In cols.orderColumns
            Me.orderColumns.Add(d)
        Next
    End Sub
    Public Sub RemoveAllColumns()
        Me.orderColumns.Clear()
    End Sub


    Protected Friend Overrides Function ToSql(ByVal generationArgs As Data.SqlProvider.SqlGenerationArgs, ByVal joinList As Data.TableJoinList) As String
        Return SqlBuilderSortOrder.GenSql(generationArgs, joinList, Me.orderColumns, Me.bExpandForeignKeyColums, Me.bIsCaseInSensitive)
    End Function


    Protected Friend Overrides Function Resolve(ByVal generationArgs As Data.SqlProvider.SqlGenerationArgs, ByVal joinList As Data.TableJoinList) As BaseSqlBuilder
        If Not ExpandForeignKeyColums Then
            Return Me
        End If

        Dim sortOrderResolvedMany As New SqlBuilderSortOrder(False, Me.IsCaseInSensitive)

        For Each sd As SqlBuilderSortDirection In Me.orderColumns
            Dim col As BaseColumn = sd.Column
            Dim isExpandable As Boolean = col.TableDefinition.IsExpandableNonCompositeForeignKey(col)
            If ExpandForeignKeyColums AndAlso isExpandable AndAlso Not joinList Is Nothing Then
                '----- If we are expanding all the foreign keys to display names then add a ColumnJoinFilter into the CurrentQueryTable.
                Dim fkey As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
                Dim parCol As BaseColumn = fkey.GetParentColumn(col)
                Dim tableAlias As String = TableAccess.GetUniqueTableAlias(col)
                Dim myAliasInfo As New IdentifierAliasInfo
                myAliasInfo.CurrentTableAlias = tableAlias
                Dim cojif As New ColumnJoinFilter(col, Nothing, parCol, myAliasInfo, BaseFilter.ComparisonOperator.Equals, True)
                cojif.JoinMode = BaseFilter.JoinType.LeftOuter
                cojif.ToSql(generationArgs, joinList)
                '----- PAT-304: Add these display columns (but not the fkey col when isExpandable = True)
                '----- to the columns (only if they are not duplicates), so that users can sort on them.

                Dim displayCols As BaseColumn() = fkey.GetPrimaryKeyDisplayColumns()
                For Each col2 As BaseColumn In displayCols
                    If col2(generationArgs.Adapter.AdapterMetaData) Then
                        myAliasInfo = New IdentifierAliasInfo
                        myAliasInfo.CurrentTableAlias = tableAlias
                        sortOrderResolvedMany.AddColumn(col2, myAliasInfo, sd.OrderDirection)
                    End If
                Next
            Else
                sortOrderResolvedMany.AddColumn(sd.Column, sd.AliasInfo, sd.OrderDirection)
            End If
        Next
        Return sortOrderResolvedMany

    End Function

#Region " Generation functions "

    Private Shared Function GenSql(ByVal generationArgs As Data.SqlProvider.SqlGenerationArgs, ByVal joinLIst As Data.TableJoinList, ByRef columns As ArrayList, ByRef bExpandForeignKeyColums As Boolean, ByRef bIsCaseInSensitive As Boolean) As String

        Dim sortStr As New StringBuilder("")
        '--- PAT-3025 Grid's Default Sorting causes Runtime error
        '--- Changed limit from MS_MAX_LISTCOLS to columns.Count().
        Dim columnsAdded As New ArrayList(columns.Count)
        Dim sd As SqlBuilderSortDirection
        For Each sd In columns
            Dim col As BaseColumn = sd.Column
            '----- Add the column if it is not already shared sorting on.
            Dim bAddCol As Boolean
            bAddCol = Not columnsAdded.Contains(col)
            If bAddCol Then
                columnsAdded.Add(col)
                Dim ordDir As String
                ordDir = SqlBuilderSortDirection.ToSqlOrderDir(sd.OrderDirection)
                If (sortStr.Length > 0) Then
                    sortStr.Append(", ")
                End If
                Dim colStr As String
                If (bIsCaseInSensitive) AndAlso TypeOf col Is StringColumn Then
                    colStr = generationArgs.Encoder.Encode(col, sd.AliasInfo, SqlBuilderColumnOperation.OperationType.Upper, _
                    generationArgs.Adapter)

                Else
                    colStr = generationArgs.Encoder.Encode(col, sd.AliasInfo, SqlBuilderColumnOperation.OperationType.None, _
                    generationArgs.Adapter)
                End If
                sortStr.Append(String.Format("{0} {1}", colStr, sd.OrderDirection.ToString()))
            End If
        Next
        Dim r As String = sortStr.ToString
        Return r
    End Function

#End Region


#Region " XML Send Deserialization - Start "

	Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderSortOrder
		Dim myCompFilterElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
		'----- Have an Xml filter element so now let's initialize a filter from it.
		Dim bExpandForeignKeyColums As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myCompFilterElement, IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS))
		Dim bIsCaseInSensitive As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myCompFilterElement, IML_TAG_IS_CASE_SENSITIVE))
		Dim sortOrd As New SqlBuilderSortOrder(bExpandForeignKeyColums, bIsCaseInSensitive)

		Dim sortColumns() As SqlBuilderSortDirection = _
		XmlDataObjectDefinition.DeserializeOrderColumnsFromXmlElement(myCompFilterElement("OrdCols"))

		For Each sd As SqlBuilderSortDirection In sortColumns
			If Not IsNothing(sd) Then
				sortOrd.AddColumn(sd.Column, sd.OrderDirection)
			End If
		Next

		Return sortOrd
	End Function

#End Region

#Region " XML serialization - begin "

	''' <summary>Serializes this sort order, its flags and its order by columns into an xml element.
	''' </summary>
	Public Overrides Function SerializeToXml(ByVal name As String) As Xml.XmlElement
		Dim ourTags_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
		ourTags_el.SetAttribute(BaseSqlBuilder.IML_ATTRIBUTE_SELECT_TYPE, _
		BaseSqlBuilder.SELECT_TYPE_ORDER_BY_COLUMNS)

		'----- Helper property serialization nodes.
		Dim expFkeyCols_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, CStr(bExpandForeignKeyColums))
		Dim isCaseSensitive_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_IS_CASE_SENSITIVE, CStr(bIsCaseInSensitive))

		'----- Order By Columns
		Dim orderCol_el As Xml.XmlElement = XmlDataObjectDefinition.SerializeOrderColumnsToXmlElement(DirectCast(orderColumns.ToArray(GetType(SqlBuilderSortDirection)), SqlBuilderSortDirection()))
		ourTags_el.AppendChild(expFkeyCols_el)
		ourTags_el.AppendChild(isCaseSensitive_el)
        ourTags_el.AppendChild(orderCol_el)
		Return ourTags_el
	End Function

	Public Function Clone() As Object Implements System.ICloneable.Clone

        ' create new sort order object 
        Dim sortOrd As New SqlBuilderSortOrder(Me.bExpandForeignKeyColums, Me.bIsCaseInSensitive)

        For Each sd As SqlBuilderSortDirection In Me.orderColumns
            sortOrd.AddColumn(sd.Column, sd.AliasInfo, sd.OrderDirection)
        Next

        ' return new sort order object
        Return sortOrd

	End Function

#End Region

End Class

	'=====================================================================================
	''' <summary>This class encapsulates an order
	''' by direction pair to be applied to SQL statements
	''' </summary>
	<Serializable()> Public Class SqlBuilderSortDirection

#Region " Enumerators "

		''' <summary>
		'''		An enumeration of the possible order direction for sorting in 
		'''		addition to the orderby column.	
		''' </summary>
		<Serializable()> Public Enum OrderDir
			Desc
			Asc
		End Enum

#End Region

		''' <summary>
		''' 	Reverses the order direction e.g., ASC -> DESC
		''' </summary>
    Public Sub Reverse()
        If (Me.OrderDirection = OrderDir.Asc) Then
            Me.OrderDirection = OrderDir.Desc
        ElseIf (Me.OrderDirection = OrderDir.Desc) Then
            Me.OrderDirection = OrderDir.Asc
        End If
    End Sub

#Region " Public Shared Methods "

		''' <summary>
		'''		Helper method to convert a string to a OrderDir value.
		''' </summary>
		Public Shared Function ToOrderDir(ByVal s As String) As OrderDir
			Try
				' Will throw if the string does not map to the enumeration values
            Dim parsedDir As OrderDir = DirectCast(System.Enum.Parse(GetType(OrderDir), s, True), OrderDir)
				Return parsedDir

			Catch iae As Exception
				Throw New ArgumentException(Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(OrderDir)), "s", iae)
			End Try
		End Function
		''' <summary>
		'''	Helper function to map the OrderDir to a sql string such as ASC, DESC.
		''' </summary>
		Public Shared Function ToSqlOrderDir(ByVal d As OrderDir) As String
			Select Case d
				Case OrderDir.Asc
					ToSqlOrderDir = "Asc"
				Case OrderDir.Desc
					ToSqlOrderDir = "Desc"
				Case Else
					Throw New ArgumentOutOfRangeException("d")
			End Select
		End Function

#End Region

#Region " Constructors "

		''' <summary>
		'''	Creates an order by column with the given name and direction.
		''' </summary>
		Public Sub New(ByVal col As BaseColumn, ByVal orderDirection As OrderDir)
			Me.New(col, Nothing, orderDirection)
		End Sub

		Public Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderDir)
			' Store the values
			' PATH145: fix paging sort bug
			Me.Column = col
			Me.AliasInfo = aliasInfo
			Me.OrderDirection = orderDirection
		End Sub

#End Region

#Region " Public Shared Methods "

		''' <summary>
		'''		This is the public static method responsible for creating a new object 
		'''		from its xml node representation.
		''' </summary>
		Public Overloads Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderSortDirection
			Dim myCompFilterElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim orderStr As String = XmlDataObjectDefinition.DeserializeElementNode(myCompFilterElement, IML_TAG_ORDER_DIR)

			Dim col As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myCompFilterElement("Col"))

			Dim sortOrd As New SqlBuilderSortDirection(col, SqlBuilderSortDirection.ToOrderDir(orderStr))

			Return sortOrd
		End Function

#End Region

#Region " Public Properties "

		Private _col As BaseColumn
		Public Property Column() As BaseColumn
			Get
				Return _col
			End Get
			Set(ByVal value As BaseColumn)
				_col = value
			End Set
		End Property

		' PATH145: Fix paging sort bug
		Public Property AliasInfo() As IdentifierAliasInfo

		Private _orderDir As OrderDir
		Public Property OrderDirection() As OrderDir
			Get
				Return _orderDir
			End Get
			Set(ByVal value As OrderDir)
				_orderDir = value
			End Set
		End Property

#End Region

#Region " XML serialization - begin "

	 Public Const IML_TAG_ORDER_DIR As String = "OrderDir"

		Public Function SerializeToXml(ByVal name As String) As Xml.XmlElement
			Dim ourTags_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)

			Dim orderStr As String = Me._orderDir.ToString

			Dim orderDir_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_ORDER_DIR, orderStr)
			Dim col_el As Xml.XmlElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(Me._col)

			ourTags_el.AppendChild(orderDir_el)
			ourTags_el.AppendChild(col_el)
			Return ourTags_el
		End Function

#End Region

	End Class
End Namespace
