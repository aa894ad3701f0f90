Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data
	<Serializable()> _
	Public MustInherit Class BaseSqlBuilder
#Region " Constants "
		Public Const IML_ATTRIBUTE_SELECT_TYPE As String = "SelctType"
		Public Const SELECT_TYPE_ORDER_BY_COLUMNS As String = "OrdByCols"
		Public Const SELECT_TYPE_GROUP_BY_COLUMNS As String = "GroupByCols"
		Public Const SELECT_TYPE_SELECT_COLUMNS As String = "SelctCols"
#End Region

#Region "Constructors"
		Protected Sub New()
		End Sub
#End Region

#Region "ToSQL, Resolve - Derived Class Contracts"
		Protected Friend MustOverride Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList) As String
		Protected Friend MustOverride Function Resolve(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
		Public MustOverride Function SerializeToXml(ByVal name As String) As Xml.XmlElement
#End Region

		''' <summary>
		''' Builds the join text from the list, one entry per table alias statement in the list's
		''' key order, separated by a single space. A Nothing or empty list gives "". Example: key
		''' "T2" with statements "a=b" and "c=d" gives "T2 on ((a=b) AND (c=d))".
		''' </summary>
		Protected Friend Shared Function ToJoinSql(ByRef joinList As TableJoinList) As String

			Dim joinSql As New System.Text.StringBuilder(100)

			If joinList IsNot Nothing AndAlso joinList.Count() > 0 Then

				' iterate through the tables in the join list in order to create the join sql
				Dim tableAliasStmt As String
				For Each tableAliasStmt In joinList.GetTableAliasStatmentKeys()

					If joinSql.Length > 0 Then
						' first, always add a space between the table links
						joinSql.Append(" ")
					End If

					' start with a new string builder for each table join:
					Dim joinExpression As New System.Text.StringBuilder(100)
					' now get the list of joins for the current table
					Dim joinStmtList As ArrayList = joinList.GetJoinStatmentsList(tableAliasStmt)

					If joinStmtList IsNot Nothing Then
						Dim joinStmt As String
						For Each joinStmt In joinStmtList
							' Blank statements are skipped so no empty "()" enters the AND chain.
							If Len(Trim(joinStmt)) > 0 Then
								If joinExpression.Length > 0 Then
									' add an "and" between every join statement:
									joinExpression.Append(" AND ")
								End If

								joinExpression.Append("(")	' append opening brackets
								joinExpression.Append(joinStmt)
								joinExpression.Append(")")	' append closing brackets
							End If
						Next joinStmt
					End If

					' now add the table and, if necessary, the join condition to the sql string:
					joinSql.Append(tableAliasStmt)

					' A table with no non-blank statements is written without an ON clause.
					If Len(Trim(joinExpression.ToString())) > 0 Then
						joinSql.Append(" on ")
						joinSql.Append("(")
						joinSql.Append(joinExpression.ToString())
						joinSql.Append(")")
					End If

				Next tableAliasStmt

			End If

			Return joinSql.ToString()
		End Function

		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As BaseSqlBuilder
			Dim myElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim selType As String = myElement.GetAttribute(IML_ATTRIBUTE_SELECT_TYPE)
			' Only order-by and select-column definitions are dispatched; any other value,
			' including SELECT_TYPE_GROUP_BY_COLUMNS or a missing attribute, throws.
			Select Case selType
				Case SELECT_TYPE_ORDER_BY_COLUMNS
					Return OrderBy.DeSerializeFromXml(myElement.OuterXml)
				Case SELECT_TYPE_SELECT_COLUMNS
					Return SqlBuilderColumnSelection.DeSerializeFromXml(myElement.OuterXml)
				Case Else
					Throw New ArgumentOutOfRangeException("myElementStr", myElementStr, Nothing)
			End Select

		End Function

	End Class
End Namespace
