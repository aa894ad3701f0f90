Imports BaseClasses.Utils

Namespace BaseClasses.Data.SqlProvider

	Public Class RDbAdapterUtils

		' Constants
		Friend Const SQLIdentifier As String = "{0}{1}{2}"
		Friend Const SQLIdentifierWithOwner As String = "{0}{1}{2}.{3}{4}{5}"
		Friend Const SQLQualifiedIdentifier As String = "{0}.{1}"
		Friend Const SQLQualifiedIdentifierWithOperator As String = "{0}({1})"
		Friend Const SQLQualifiedIdentifierWithAccessCaseOperator As String = "{0}({1} = '', null, {1})"
		Friend Const SQLQualifiedIdentifierWithStandardCaseOperator As String = "({0} When {1} = '' Then null Else {1} End)"
		Friend Const SQLIdentifierAliased As String = "{0} AS {1}"
		Friend Const SQLExpressionWithOperator As String = "{0}({1})"
		Friend Const SQLFromExpression As String = "{0} {1}"
		''' <summary>
		''' This marker value tells Encode to write column names without any table qualifier.
		''' </summary>
		Friend Const SQLDoNotUseTableAlias As String = "_ISD_DO_NOT_USE_TABLE_ALIAS_"

		''' <summary>
		''' This is filled by GetColumnAlias. For example, index 3 gives COL_3.
		''' </summary>
		Protected Const SQLUniqueColumnAlias As String = "COL_{0}"


		' Queries
		Friend Const SQLInsertExpression As String = "INSERT INTO {0} ({1}) {2} VALUES({3}) {4}"
		''' <summary>
		''' In both INSERT templates, the slot before VALUES or DEFAULT VALUES takes an OUTPUT
		''' INSERTED clause. The last slot takes a RETURNING ... INTO suffix. Either may be empty.
		''' </summary>
		Friend Const SQLInsertDefaultsExpression As String = "INSERT INTO {0} {1} DEFAULT VALUES {2}"
		Friend Const SQLUpdateExpression As String = "UPDATE {0} SET {1} WHERE {2}"
		Friend Const SQLDeleteExpression As String = "DELETE FROM {0} {1}"

		Friend Const SQLCountQueryExpression As String = "  SELECT COUNT(*) FROM {0} {1} "
		Friend Const SQLDistinctCountQueryExpression As String = " SELECT COUNT(*) FROM ( SELECT DISTINCT {0} FROM {1} {2} ) {3} "


		' {0} - Select clause
		' {1} - SQL Hints
		' {2} - From clause
		' {3} Where clause
		' {4} Stored Procedure Input Parameters
		' {5} Order by clause
		Friend Const SQLGeneralOnePassRecordValuesQueryExpression As String = "SELECT {0} {1} FROM {2} {3} {4} {5}"

		' {0} - select clause
		' {1} - sql query 1
		' {2} - sql query 2
		' {3} - order by
		Friend Const SQLGeneralRecordValuesUnionQuery As String = "SELECT {0} FROM ( {1} UNION {2} ) {3}"


		' {0} - select clause
		' {1} - hints
		' {2} - column list
		' {3} - one pass select query
		' {4} - order by
		Friend Const SQLGeneralSubRecordValuesQuery As String = "SELECT {0} {1} FROM ( {2} ) {3} {4} {5}"

		' {0} top
		' {1} hints
		' {2} column list
		' {3} one pass select query
		' {4} distinct sub query alias
		' {5} order by
		' {6} pagability sub query alias
		Friend Const SQLCEGeneralSubRecordValuesQuery As String = "SELECT TOP ({0}){1} {2} FROM ( {3} ) {4} {5} {6}"


		' Constants related to overflow of the result list prior to paging
		Public Shared ReadOnly MAX_INITIAL_RESULTLIST_ALLOCATION As Integer = 10000
		'Create max initial object limit. Ex. 10,000. 
		'We set this limit when creating _resultList object.
		'When User requests more records than the following maximum, we then pass the requested value.


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the string that appends the column or table name prior to issuing the SQL statement
		''' </summary>
		Public Shared Function GetAppend(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' The append and prepend characters must stay paired with CleanSQLIdentifier, which
			' doubles the append character. SQLCE and any unlisted type throw here.
			Select Case adapterType

				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					Return "]"
					' SQLCE does not support escaping reserved words

				Case AdapterMetaData.SQLAdapterType.Oracle
					Return """"

				Case AdapterMetaData.SQLAdapterType.MySQL
					Return "`"

				Case Else
					' not implemented
					Throw New System.NotImplementedException()

			End Select
		End Function

		''' <summary>
		''' This is True only when the working selection has statistics, the requested selection has
		''' none, and every non-statistics column appears in the group by.
		''' </summary>
		Public Shared Function IsFromDataSource(ByVal finalWorkingSelection As SqlBuilderColumnSelection,
																	 ByVal finalRequestedSelection As SqlBuilderColumnSelection,
																	 ByVal gBy As GroupBy) As Boolean
			' When there are no statistical operations there is no 
			' source and the result is from the DB directly
			If Not finalWorkingSelection.IsHasStatisticsOperations() Then
				Return False
			End If

			' The requested result does not need statiscs operations
			' The result is not from the data source because we calculate statistics on the web server
			If finalRequestedSelection.IsHasStatisticsOperations() Then
				Return False
			End If

			' Now we make sure that there is a group by when there are none statistics columns in the select
			Dim nonStatisticsColumns As List(Of SqlBuilderColumnOperation) = New List(Of SqlBuilderColumnOperation)()
			For Each colOp As SqlBuilderColumnOperation In finalWorkingSelection.Items
				If colOp.Operation = SqlBuilderColumnOperation.OperationType.None Then
					nonStatisticsColumns.Add(colOp)
				End If
			Next

			If nonStatisticsColumns.Count > 0 Then
				If gBy Is Nothing OrElse gBy.Items Is Nothing OrElse gBy.Items.Length = 0 Then
					Return False
				End If

				For Each nonStatCol As SqlBuilderColumnOperation In nonStatisticsColumns
					Dim found As Boolean = False
					If gBy.GetColumn(nonStatCol.Column) Is Nothing Then
						' This column must be in the group by
						Return False
					End If
				Next
			End If

			Return True
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the string that prepends the column or table name prior to issuing the SQL statement
		''' </summary>
		Public Shared Function GetPrepend(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType

				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					Return "["
					' SQLCE does not support escaping reserved words

				Case AdapterMetaData.SQLAdapterType.Oracle
					Return """"

				Case AdapterMetaData.SQLAdapterType.MySQL
					Return "`"

				Case Else
					' not implemented
					Throw New System.NotImplementedException()

			End Select
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Converts an SqlBuilderColumnOperation into a database fragment 
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Shared Function Encode(ByVal operation As SqlBuilderColumnOperation.OperationType,
							 ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim sqlOperator As String
			' Negate yields "-1 * " and None yields "". Both are written where a function name
			' normally goes, in front of the parenthesised operand.
			Select Case operation
				Case SqlBuilderColumnOperation.OperationType.Average
					sqlOperator = "AVG"

				Case SqlBuilderColumnOperation.OperationType.Count
					sqlOperator = "COUNT"

				Case SqlBuilderColumnOperation.OperationType.Lower
					sqlOperator = If(adapterType = AdapterMetaData.SQLAdapterType.Access, "LCASE", "LOWER")

				Case SqlBuilderColumnOperation.OperationType.Maximum
					sqlOperator = "MAX"

				Case SqlBuilderColumnOperation.OperationType.Minimum
					sqlOperator = "MIN"

				Case SqlBuilderColumnOperation.OperationType.None
					sqlOperator = ""

				Case SqlBuilderColumnOperation.OperationType.Sum
					sqlOperator = "SUM"

				Case SqlBuilderColumnOperation.OperationType.Upper
					sqlOperator = If(adapterType = AdapterMetaData.SQLAdapterType.Access, "UCASE", "UPPER")

				Case SqlBuilderColumnOperation.OperationType.Negate
					sqlOperator = "-1 * "

				Case SqlBuilderColumnOperation.OperationType.Condition, SqlBuilderColumnOperation.OperationType.EmptyStrToNull
					sqlOperator = If(adapterType = AdapterMetaData.SQLAdapterType.Access, "IIF", "CASE")

				Case Else
					Throw New System.ArgumentException("operation")
			End Select

			Return sqlOperator
		End Function


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Returns true if the operation is representable as a group, false otherwise.
		''' </summary>
		''' <param name="operation">Operation</param>
		''' -----------------------------------------------------------------------------
		Public Shared Function IsGroupOpertaion(ByVal operation As SqlBuilderColumnOperation.OperationType) As Boolean
			' Lower and Upper count as group operations here. None, Negate and Condition do not.
			Select Case operation
				Case SqlBuilderColumnOperation.OperationType.Average,
					 SqlBuilderColumnOperation.OperationType.Count,
					 SqlBuilderColumnOperation.OperationType.Lower,
					 SqlBuilderColumnOperation.OperationType.Maximum,
					 SqlBuilderColumnOperation.OperationType.Minimum,
					 SqlBuilderColumnOperation.OperationType.Sum,
					 SqlBuilderColumnOperation.OperationType.Upper
					Return True
				Case Else
					Return False
			End Select

		End Function


		Public Shared Function EncodeIdentifier(ByVal name As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Return String.Format(SQLIdentifier, RDbAdapterUtils.GetPrepend(adapterType), RDbAdapterUtils.CleanSQLIdentifier(name, adapterType), RDbAdapterUtils.GetAppend(adapterType))
		End Function


		Public Shared Function EncodeIdentifier(ByVal owner As String, ByVal name As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' A Nothing or empty owner gives the unqualified form. Otherwise the result is, for
			' example, [dbo].[Orders] on SQL Server.
			If IsNothing(owner) OrElse (owner.Length <= 0) Then Return EncodeIdentifier(name, adapterType)

			Return String.Format(SQLIdentifierWithOwner, RDbAdapterUtils.GetPrepend(adapterType), RDbAdapterUtils.CleanSQLIdentifier(owner, adapterType), RDbAdapterUtils.GetAppend(adapterType), GetPrepend(adapterType), _
					RDbAdapterUtils.CleanSQLIdentifier(name, adapterType), RDbAdapterUtils.GetAppend(adapterType))
		End Function


		' Clean the passed SQL expression based on the database type.
		Public Shared Function CleanSQLIdentifier(ByVal name As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType
				' For example, "a]b" becomes "[a]]b]". Oracle and MySQL names pass through with no
				' escaping, so their quote characters must not appear in the name.
				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					' The close bracket is the character that must be escaped if used in the name.
					' Any occurrence of this character must be duplicated.
					Return name.Replace(GetAppend(adapterType), GetAppend(adapterType) & GetAppend(adapterType))

					' SQLCE does not support escaping reserved words
				Case AdapterMetaData.SQLAdapterType.Oracle
					' No escape characters are supported in Oracle. 
					' Quotes, if used, must be enclosed in the name.
					Return name

				Case AdapterMetaData.SQLAdapterType.MySQL
					' No escape characters are supported in MySql. 
					' The escapeCharacter (`) if used, must be enclosed in the name.
					Return name

				Case Else
					' not implemented
					Throw New System.NotImplementedException()
			End Select
		End Function

		' Clean the passed SQL expression based on the database type.
		Public Shared Function CleanSQLIdentifierForStoredProcedure(ByVal name As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' The name is bracket-escaped first, then single quotes are doubled so it can sit
			' inside a string literal. For example, "O'N]" becomes "O''N]]".
			Dim result As String = RDbAdapterUtils.CleanSQLIdentifier(name, adapterType)
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					' The escaper is "'".
					' If used as part of a literal within the SQL string, the quote must be escaped as "''"
					Return result.Replace("'", "''")

					' SQLCE does not support escaping reserved words
				Case AdapterMetaData.SQLAdapterType.Oracle
					' No escape characters are supported in Oracle. 
					' Quotes, if used, must be enclosed in the name.
					Return result

				Case AdapterMetaData.SQLAdapterType.MySQL
					' No escape characters are supported in MySql. 
					' The escapeCharacter (`) if used, must be enclosed in the name.
					Return result

				Case Else
					' not implemented
					Throw New System.NotImplementedException()
			End Select
		End Function

		Public Shared Function EncodeIdentifierForStoredProcedure(ByVal name As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Return String.Format(SQLIdentifier, RDbAdapterUtils.GetPrepend(adapterType), RDbAdapterUtils.CleanSQLIdentifierForStoredProcedure(name, adapterType), RDbAdapterUtils.GetAppend(adapterType))
		End Function


		Public Shared Function Encode(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal operation As SqlBuilderColumnOperation.OperationType, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim result As String = ""

			' Get the column alias name, 
			Dim columnIdent As String
			If (Not aliasInfo Is Nothing) AndAlso (Not aliasInfo.CurrentColumnAlias Is Nothing) AndAlso (aliasInfo.CurrentColumnAlias.Trim() <> "") Then
				columnIdent = RDbAdapterUtils.EncodeIdentifier(aliasInfo.CurrentColumnAlias, adapterType)
			Else
				columnIdent = RDbAdapterUtils.EncodeIdentifier(col.InternalName, adapterType)
			End If

			' The column alias wins over InternalName. When the table alias is
			' SQLDoNotUseTableAlias, the bare column identifier is returned with no table name, no
			' type cast and no operation applied.
			result = columnIdent

			' Check for derived column
			If Not ((Not aliasInfo Is Nothing) AndAlso (aliasInfo.CurrentTableAlias = SQLDoNotUseTableAlias)) Then
				' start with the tablename 
				Dim tableIdent As String
				If (Not aliasInfo Is Nothing) AndAlso (Not aliasInfo.CurrentTableAlias Is Nothing) AndAlso (aliasInfo.CurrentTableAlias.Trim() <> "") Then
					tableIdent = RDbAdapterUtils.EncodeIdentifier(aliasInfo.CurrentTableAlias, adapterType)
				Else
					tableIdent = RDbAdapterUtils.EncodeIdentifier(col.PhysicalTableAlias, adapterType)
				End If

				Dim tableColumnIdent As String = Nothing
				Dim tableColumnIdentWithoutTypeCast As String = Nothing

				' COUNT on a Star column always becomes COUNT(*), whatever the table and column
				' identifiers are.
				If ((col.ColumnType = BaseColumn.ColumnTypes.Star) AndAlso (operation = SqlBuilderColumnOperation.OperationType.Count)) Then
					tableColumnIdentWithoutTypeCast = String.Format("*", tableIdent, columnIdent)
					Dim sqlOperator As String = Encode(operation, adapterType)
					Dim funcName As String = GetSQLQualifiedIdentifierWithOperator(sqlOperator)
					If Not IsNothing(tableColumnIdent) Then
						result = tableColumnIdent
					Else
						result = tableColumnIdentWithoutTypeCast
					End If
					result = String.Format(funcName, sqlOperator, result)
				Else
					' On Oracle, BINARY_FLOAT, BINARY_DOUBLE and XMLTYPE columns get a CAST
					' wrapper. For example, CAST("t"."c" AS NUMBER). Every other type uses the
					' plain "t.c" form.
					Dim typeCast As String = RDbAdapterUtils.GetColumnTypeConversionFormatString(col.DbDataType, True, True, adapterType)
					If Not IsNothing(typeCast) Then
						tableColumnIdent = String.Format(typeCast, tableIdent, columnIdent)
					End If
					tableColumnIdentWithoutTypeCast = String.Format(SQLQualifiedIdentifier, tableIdent, columnIdent)
					If (operation = SqlBuilderColumnOperation.OperationType.None) Then
						' With an explicit column alias, the uncast identifier is used even when a
						' cast format exists.
						If ((Not aliasInfo Is Nothing) AndAlso (Not aliasInfo.CurrentColumnAlias Is Nothing) AndAlso (aliasInfo.CurrentColumnAlias.Trim() <> "")) Then
							' we have an explicit alias, use the identifier without the type cast.
							result = tableColumnIdentWithoutTypeCast
						Else
							' no alias, just use the type cast
							If Not IsNothing(tableColumnIdent) Then
								result = tableColumnIdent
							Else
								result = tableColumnIdentWithoutTypeCast
							End If
						End If
					Else
						Dim sqlOperator As String = Encode(operation, adapterType)
						Dim funcName As String = GetSQLQualifiedIdentifierWithOperator(sqlOperator)
						If Not IsNothing(tableColumnIdent) Then
							result = tableColumnIdent
						Else
							result = tableColumnIdentWithoutTypeCast
						End If
						' For example, SUM with SetDistinct gives SUM(DISTINCT [t].[c]). Negate
						' gives "-1 * ([t].[c])", because its operator text is a prefix, not a
						' function name.
						If col.SetDistinct Then
							result = "DISTINCT " & result
						End If
						result = String.Format(funcName, sqlOperator, result)
					End If
				End If
			End If

			' Now check for alias name
			If (Not aliasInfo Is Nothing) AndAlso (Not aliasInfo.ColumnOutputAlias Is Nothing) AndAlso (aliasInfo.ColumnOutputAlias.Trim() <> "") Then
				' The output alias is applied last, so it wraps the whole expression. For example,
				' SUM([t].[c]) AS [Total].
				result = String.Format(SQLIdentifierAliased, result, RDbAdapterUtils.EncodeIdentifier(aliasInfo.ColumnOutputAlias, adapterType))
			End If

			Return result
		End Function

		''' <summary>
		''' A Nothing tableDef, or one with no name, gives "". With an owner, the form is, for
		''' example, [dbo].[Orders].
		''' </summary>
		Public Shared Function Encode(ByVal tableDef As TableDefinition, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim tableQualId As String = ""

			Dim owner As String = Nothing
			If Not tableDef Is Nothing AndAlso Not tableDef.Owner Is Nothing AndAlso tableDef.Owner.Trim() <> "" Then
				owner = RDbAdapterUtils.EncodeIdentifier(tableDef.Owner, adapterType)
			End If

			Dim name As String = ""
			If Not tableDef Is Nothing AndAlso Not tableDef.Name Is Nothing AndAlso tableDef.Name.Trim() <> "" Then
				name = RDbAdapterUtils.EncodeIdentifier(tableDef.Name, adapterType)
			End If

			If IsNothing(owner) AndAlso (Not IsNothing(name)) Then
				tableQualId = name
			ElseIf (Not IsNothing(owner)) AndAlso (Not IsNothing(name)) Then
				' If both are available, make them qualified
				tableQualId = String.Format(SQLQualifiedIdentifier, owner, name)
			End If

			Return tableQualId
		End Function
		Public Shared Function Encode(ByVal owner As String, ByVal tableName As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim tableQualId As String = ""

			Dim ownerstring As String = Nothing
			' In Visual Basic, Nothing compares equal to "", so a Nothing owner or table name
			' fails this test before Trim is called.
			If owner <> "" AndAlso owner.Trim() <> "" Then
				ownerstring = RDbAdapterUtils.EncodeIdentifier(owner, adapterType)
			End If

			Dim name As String = ""
			If tableName <> "" AndAlso tableName.Trim() <> "" Then
				name = RDbAdapterUtils.EncodeIdentifier(tableName, adapterType)
			End If

			If IsNothing(ownerstring) AndAlso (Not IsNothing(name)) Then
				tableQualId = name
			ElseIf (Not IsNothing(ownerstring)) AndAlso (Not IsNothing(name)) Then
				' If both are available, make them qualified
				tableQualId = String.Format(SQLQualifiedIdentifier, ownerstring, name)
			End If

			Return tableQualId
		End Function

		Public Shared Function GetDateToStringFunction(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return "FORMAT"
				Case AdapterMetaData.SQLAdapterType.SQLServer
					' See Encode(Date)
					Return "CONVERT"
				Case AdapterMetaData.SQLAdapterType.Oracle
					Return ""
				Case AdapterMetaData.SQLAdapterType.MySQL
					Return ""
				Case Else
					' not implemented
					Throw New System.NotImplementedException()
			End Select
		End Function

		Public Shared Function GetStringToDateFunction(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return "CDATE"
				Case AdapterMetaData.SQLAdapterType.SQLServer
					' See Encode(Date)
					Return "CONVERT"
				Case AdapterMetaData.SQLAdapterType.Oracle
					Return "TO_DATE"
				Case AdapterMetaData.SQLAdapterType.MySQL
					Return "STR_TO_DATE"
				Case Else
					' not implemented
					Throw New System.NotImplementedException()
			End Select
		End Function

		Public Shared Function ConvertStringToDateSQL(ByVal finalValue As String,
																	  ByVal adapterType As AdapterMetaData.SQLAdapterType,
																	 ByVal timeOnly As Boolean) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return String.Format("{0}('{1}')", GetStringToDateFunction(adapterType), finalValue)
				' SQL Server style 21 accepts the canonical string with or without milliseconds.
				' timeOnly switches the target type from DateTime to Time.
				Case AdapterMetaData.SQLAdapterType.SQLServer
					' Note: this convert statement works with or w/o milliseconds and for local and UTC time.
					If timeOnly Then
						Return String.Format("{0}(Time, '{1}', {2})", GetStringToDateFunction(adapterType), finalValue, GetSQLFormatSpecifier(adapterType))
					Else
						Return String.Format("{0}(DateTime, '{1}', {2})", GetStringToDateFunction(adapterType), finalValue, GetSQLFormatSpecifier(adapterType))
					End If
				Case AdapterMetaData.SQLAdapterType.Oracle
					' Oracle and MySQL take the format mask as a second quoted argument. For
					' example, TO_DATE('<value>','YYYY-MM-DD HH24:MI:SS').
					Return String.Format("{0}('{1}','{2}')", GetStringToDateFunction(adapterType), finalValue, GetSQLFormatSpecifier(adapterType))
				Case AdapterMetaData.SQLAdapterType.MySQL
					Return String.Format("{0}('{1}','{2}')", GetStringToDateFunction(adapterType), finalValue, GetSQLFormatSpecifier(adapterType))
				Case Else
					' not implemented
					Throw New System.NotImplementedException()
			End Select
		End Function

		Public Shared Function IsDateConversionExpression(ByVal sqlExpression As String,
										 ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
			If IsNothing(sqlExpression) OrElse sqlExpression.Trim() = "" Then Return False

			' The test is a case-insensitive prefix match on the function name followed by "(".
			' For example, "TO_DATE(" on Oracle.
			Dim testString As String = GetStringToDateFunction(adapterType) & "("
			Return sqlExpression.StartsWith(testString, StringComparison.InvariantCultureIgnoreCase)

		End Function

		Public Shared Function GetOdbcCanonicalDateFormatSpecifier(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
					' These masks must produce exactly the text the database format in
					' GetSQLFormatSpecifier expects. Only SQL Server carries milliseconds.
					Return "yyyy-MM-dd HH:mm:ss"
				Case AdapterMetaData.SQLAdapterType.SQLServer
					Return "yyyy-MM-dd HH:mm:ss.fff"
				Case Else
					Return ""
			End Select
		End Function

		Public Shared Function GetSQLFormatSpecifier(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return "yyyy-MM-dd HH:mm:ss"
				Case AdapterMetaData.SQLAdapterType.SQLServer
					Return "21"
				Case AdapterMetaData.SQLAdapterType.MySQL
					' In MySQL format strings, %i is minutes and %s is seconds.
					Return "%Y-%m-%d %H:%i:%s"
				Case AdapterMetaData.SQLAdapterType.Oracle
					Return "YYYY-MM-DD HH24:MI:SS"
				Case Else
					Return ""
			End Select
		End Function
		Public Shared Function ToCaseInsensitiveSql(ByVal sqlExpression As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			If IsNothing(sqlExpression) Then Throw New System.ArgumentNullException("sqlExpression")
			If Len(sqlExpression) < 1 Then Throw New System.ArgumentOutOfRangeException("sqlExpression", sqlExpression, Nothing)

			Dim value As String = sqlExpression
			' One outer pair of parentheses is removed only for the tests below. The text
			' returned, wrapped or not, is always the original sqlExpression.
			If value.StartsWith("(", StringComparison.InvariantCulture) AndAlso value.EndsWith(")", StringComparison.InvariantCulture) Then
				value = value.Substring(1, value.Length - 2)
			End If

			If BaseClasses.Utils.StringUtils.InvariantUCase(value) = "NULL" Then
				Return sqlExpression
			End If

			' If this is an empty string, no need to transform
			If value.Equals("N''") OrElse value.Equals("''") Then
				Return sqlExpression
			End If

			' if the value is numeric, no need to transform
			If IsNumeric(value) Then
				Return sqlExpression
			End If

			' if the value is a date conversion, no need to transform
			If IsDateConversionExpression(value, adapterType) Then
				Return sqlExpression
			End If

			If value.StartsWith("N'", StringComparison.InvariantCulture) AndAlso value.EndsWith("'", StringComparison.InvariantCulture) Then
				Dim strippedVal As String = value.Substring(2, value.Length - 3)
				' See if the expression has already been forced as case insensitive
				If String.Equals(BaseClasses.Utils.StringUtils.InvariantLCase(strippedVal), BaseClasses.Utils.StringUtils.InvariantUCase(strippedVal)) Then
					Return sqlExpression
				End If
			Else
				' Check to handle binary value
				If value.StartsWith("0x", StringComparison.InvariantCulture) Then
					Return sqlExpression
				End If

				' Check to handle Access values
				If value.StartsWith("'", StringComparison.InvariantCulture) AndAlso sqlExpression.EndsWith("'") Then
					' See if the expression has already been forced as case insensitive
					If String.Equals(BaseClasses.Utils.StringUtils.InvariantLCase(value), BaseClasses.Utils.StringUtils.InvariantUCase(value)) Then
						Return sqlExpression
					Else
						' fall through
					End If
				Else
					' fall through
				End If
			End If

			' Anything not recognised as NULL, an empty string, a number, a date conversion, a
			' binary 0x value or a letterless literal is wrapped. For example, [t].[c] becomes
			' UPPER([t].[c]), or UCASE([t].[c]) on Access.
			Return String.Format("{0}({1})", Encode(SqlBuilderColumnOperation.OperationType.Upper, adapterType), sqlExpression)
		End Function

		Public Shared Function Encode(ByVal operand As String,
																		ByVal encodeAsUnicode As Boolean,
																		ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Both Nothing and "" have length 0 in Visual Basic, so an empty string is written as
			' NULL, never as ''.
			If Len(operand) < 1 Then Return "NULL"

			' Single quotes are doubled before any prefix is added. For example, O'Neil becomes
			' 'O''Neil', or N'O''Neil' on SQL Server with the Unicode flag.
			Dim result As String = "'" & operand.Replace("'", "''") & "'"
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.SQLServer
					' unicode flag set, prepend the "N"
					If encodeAsUnicode Then
						result = "N" & result
					End If
					' A literal newline inside a quoted value is split out into CHAR() pieces. For
					' example, "a" CRLF "b" with the Unicode flag becomes
					' N'a'+CHAR(13)+CHAR(10)+N'b'.
					If result.IndexOfAny(vbCr & vbLf) >= 0 Then
						If encodeAsUnicode Then
							' CRLF is replaced before lone CR and lone LF, so a CRLF pair becomes
							' CHAR(13)+CHAR(10) rather than two separate splits.
							result = result.Replace(vbCrLf, "'+CHAR(13)+CHAR(10)+N'")
							result = result.Replace(vbCr, "'+CHAR(13)+N'")
							result = result.Replace(vbLf, "'+CHAR(10)+N'")
						Else
							result = result.Replace(vbCrLf, "'+CHAR(13)+CHAR(10)+'")
							result = result.Replace(vbCr, "'+CHAR(13)+'")
							result = result.Replace(vbLf, "'+CHAR(10)+'")
						End If
						' A value that starts with a newline would begin with an empty N'' piece.
						' That piece and its "+" are dropped here, and the trailing case below is
						' handled the same way.
						If result.StartsWith("N''+", StringComparison.InvariantCulture) Then
							result = result.Substring("N''+".Length)
						End If
						If result.EndsWith("+N''", StringComparison.InvariantCulture) Then
							result = result.Substring(0, result.Length - "+N''".Length)
						End If
					End If

				Case AdapterMetaData.SQLAdapterType.Access, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
					' unicode does not apply to Access

				Case AdapterMetaData.SQLAdapterType.SQLCE
					' unicode does not apply to SQLCE

				Case Else
					Throw New System.ArgumentException("adapterType")
			End Select

			Return result
		End Function

		Public Shared Function Encode(ByVal operand As DateTime,
												ByVal adapterType As AdapterMetaData.SQLAdapterType,
												Optional ByVal timeOnly As Boolean = False) As String
			' Get the format string needed for this database type
			Dim formatSpecifier As String = GetOdbcCanonicalDateFormatSpecifier(adapterType)
			' Converts the value to a string that is in the lower common denominator format.
			' We don't use .Net's roundtrip date format as the start date causes incorrect values to occur on sql server.
			Dim legalDateString As String = operand.ToString(formatSpecifier, System.Globalization.CultureInfo.InvariantCulture)

			' Only the SQL Server format includes ".fff", so only SQL Server output can equal this
			' string. DateTime.MinValue is sent as a year-9999 value because the SQL Server
			' datetime type cannot hold year 1.
			If legalDateString = "0001-01-01 00:00:00.000" Then
				legalDateString = "9999-01-01 00:00:00.000"
			End If

			' Now convert the normalized string into a date value behind the relational data provider
			Return ConvertStringToDateSQL(legalDateString, adapterType, timeOnly)
		End Function

		Public Shared Function Encode(ByVal operand As Int64, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Invariant culture keeps group separators and local digit symbols out of the literal.
			Return operand.ToString(System.Globalization.CultureInfo.InvariantCulture)
		End Function

		Public Shared Function Encode(ByVal operand As Double, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			If Double.IsNaN(operand) Then Return "NULL"

			' "R" gives text that parses back to the same Double, such as 0.1 or 1E+20. NaN
			' becomes NULL.
			Return operand.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
		End Function

		Public Shared Function Encode(ByVal operand As Decimal, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' The 30 optional digits cover every Decimal scale without exponent notation or
			' trailing zeros. For example, 1.50 gives "1.5".
			Return operand.ToString("0.##############################", System.Globalization.CultureInfo.InvariantCulture)
		End Function
		Public Shared Function Encode(ByVal operand As Byte(), ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Return BinaryColumn.ToHexString(operand)
		End Function
		Public Shared Function Encode(ByVal operand As Guid, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Guid.ToByteArray stores the first three groups little-endian, so the hex text
			' differs from the Guid's string form.
			Return Encode(operand.ToByteArray(), adapterType)
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	 In a sql like expression with wildcards, the reserved escape characters
		'''   must be escaped.
		'''   This function encodes or escapes the reserved escape character.
		'''   When calling this function, make sure that the values passed in has only one 
		'''   level of escaping.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Shared Function EscapeLikeExpression(ByVal operand As String,
																									ByVal bEncodeOperand As Boolean,
																									ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim value As String = operand
			Dim bNeedsEscapedEncoding As Boolean = False

			' bEncodeOperand True means the operand is literal text and is escaped here. False
			' means it is an SQL expression, so nested Replace() calls are built for the database
			' to run.
			If bEncodeOperand Then
				If adapterType = AdapterMetaData.SQLAdapterType.Access Then
					If operand.IndexOfAny("\_%[".ToCharArray) >= 0 Then
						bNeedsEscapedEncoding = True
					End If
				Else
					If operand.IndexOfAny("\_%".ToCharArray) >= 0 OrElse (adapterType = AdapterMetaData.SQLAdapterType.SQLServer AndAlso operand.IndexOf("["c) >= 0) Then
						bNeedsEscapedEncoding = True
					End If
				End If

				If bNeedsEscapedEncoding Then
					Select Case adapterType
						' The "[" replacement runs first. Otherwise the brackets added by the
						' later replacements would be escaped again. For example, "a_b" becomes
						' "a[_]b" and "5%" becomes "5[%]".
						Case AdapterMetaData.SQLAdapterType.Access ' [
							' Access requires the square bracket character be escaped.
							' This method is for use in Like statements. (They support brackets to represent ranges.)
							value = operand.Replace("[", "[[]")
							value = value.Replace("\", "[\]")
							value = value.Replace("_", "[_]")
							value = value.Replace("%", "[%]")

						Case AdapterMetaData.SQLAdapterType.SQLCE, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL, AdapterMetaData.SQLAdapterType.SQLServer  ' \\ \_ \%
							' Oracle does not support brackets in LIKE queries, so we will never want to escap them
							value = operand.Replace("\", "\\")
							' The backslash is doubled before "_" and "%" get their backslash, so
							' the added escapes are not doubled again. For example, "5%" becomes
							' "5\%". SQL Server has no default LIKE escape character, so this form
							' needs a LIKE clause that names "\" as its escape.
							value = value.Replace("_", "\_")
							value = value.Replace("%", "\%")
							If adapterType = AdapterMetaData.SQLAdapterType.SQLServer Then value = value.Replace("[", "\[")
						Case Else
							Throw New System.ArgumentException("adapterType")
					End Select
				End If
			Else
				If operand.IndexOfAny("\[_%".ToCharArray) >= 0 Then
					bNeedsEscapedEncoding = True
				End If

				If bNeedsEscapedEncoding Then
					Dim tmpString As String = operand
					Select Case adapterType
						Case AdapterMetaData.SQLAdapterType.Access ' [

						' The Replace() calls are added only for characters found in the operand
						' text itself. For example, a column expression containing "_" becomes
						' Replace(expr, '_', '\_').
						Case AdapterMetaData.SQLAdapterType.SQLCE, AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Oracle  ' \\ \_ \%
							If operand.IndexOf("\") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'\'", "'\\'")
							End If
							If operand.IndexOf("[") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'['", "'\['")
							End If
							If operand.IndexOf("_") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'_'", "'\_'")
							End If
							If operand.IndexOf("%") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'%'", "'\%'")
							End If
							value = tmpString
						' MySQL string literals treat the backslash as an escape, so the search
						' and replacement literals are written doubled here.
						Case AdapterMetaData.SQLAdapterType.MySQL ' \\ \_
							If operand.IndexOf("\") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'\\'", "'\\\\'")
							End If
							If operand.IndexOf("[") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'['", "'\['")
							End If
							If operand.IndexOf("_") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'_'", "'\_'")
							End If
							If operand.IndexOf("%") >= 0 Then
								tmpString = String.Format("Replace({0}, {1}, {2})", tmpString, "'%'", "'\%'")
							End If
							value = tmpString

						Case Else
							Throw New System.ArgumentException("adapterType")
					End Select
				End If
			End If

			Return value

		End Function


		Public Shared Function ExplicitlyCastExpression(ByVal operand As String, ByVal toType As OleDb.OleDbType, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim value As String = operand

			' Only LongVarChar is accepted. Any other type throws. On Access and Oracle, the
			' operand is returned unchanged.
			Select Case toType
				Case OleDb.OleDbType.LongVarChar
					Select Case adapterType
						Case AdapterMetaData.SQLAdapterType.Access ' SQL

						Case AdapterMetaData.SQLAdapterType.SQLCE, AdapterMetaData.SQLAdapterType.SQLServer ' cast to nvarchar(4000)
							value = String.Format("Cast({0} As nvarchar(4000))", operand)

						Case AdapterMetaData.SQLAdapterType.Oracle ' SQL

						Case AdapterMetaData.SQLAdapterType.MySQL ' cast to CHAR(4000)
							value = String.Format("CAST({0} As CHAR(4000))", operand)

						Case Else
							Throw New System.ArgumentException("adapterType")
					End Select

				Case Else
					Throw New System.ArgumentOutOfRangeException("Operation not supported.")

			End Select

			Return value
		End Function

		Public Shared Function IsEmptyStringEqualsNull(ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					Return True

				Case AdapterMetaData.SQLAdapterType.SQLCE, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
					Return False

				Case Else
					' not implemented
					Throw New System.NotImplementedException()

			End Select

		End Function

		''' <summary>
		''' Returns the parameter name prefix to use when creating a parameter that is a key value or not.
		''' </summary>
		''' <param name="adapterType"></param>
		''' <param name="isPkParameter"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetSqlParameterPrefix(ByVal adapterType As AdapterMetaData.SQLAdapterType, ByVal isPkParameter As Boolean) As String

			' Unlisted adapter types get an empty prefix.
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					Return CStr(IIf(isPkParameter, "@pk_", "@p_"))

				Case AdapterMetaData.SQLAdapterType.Oracle
					Return CStr(IIf(isPkParameter, ":pk_", ":p_"))

				Case AdapterMetaData.SQLAdapterType.MySQL
					Return CStr(IIf(isPkParameter, "?pk_", "?p_"))

				Case Else
			End Select

			Return ""

		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Returns an unqualified field name that can be used as a parameter name in the current database.
		''' </summary>
		''' <param name="name"></param>
		''' <param name="paramIndex"></param>
		''' <param name="adapterType"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetSqlParameterName(ByVal name As String, ByVal paramIndex As Integer, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Access uses the same naming rules as SQL Server. Unlisted types get "".
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
					Return GetSQLServerParameterName(name, paramIndex)

				Case AdapterMetaData.SQLAdapterType.Oracle
					Return GetOracleParameterName(name, paramIndex)

				Case AdapterMetaData.SQLAdapterType.MySQL
					Return GetMySqlParameterName(name, paramIndex)

				Case Else
			End Select

			Return ""
		End Function

		''' <summary>
		''' The name is trimmed, and each character that is not a letter, digit or "_" becomes "_".
		''' For example, "Order Id" at index 3 becomes "Order_Id_p3_".
		''' </summary>
		Private Shared Function GetSQLServerParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
			' SQLServer maximum length is 128
			If IsNothing(name) Then Throw New System.ArgumentNullException("name")

			Dim result As String

			Dim hasInvalidCharacters As Boolean = False

			' SQLCeMaximum length is less than SQLServer and is in bytes...
			'    Maximum length of Unicode strings in bytes
			'       Microsoft® SQL Server™ 2000 Compact Edition 1024 bytes (512 characters)
			'       SQL Server Mobile Edition 128 bytes 

			' Unclear if SqlCE uses the same character restrictions as SQL Server (names must
			' start with a letter and only use @,_,#, etc when leading the name of compound characters)
			' Should not be a problem since column names are 40 characters or less...

			' Access maximum length is 64

			Dim name_chars As Char() = name.Trim().ToCharArray()

			For i As Integer = 0 To (name_chars.Length() - 1)
				If Not (Char.IsLetterOrDigit(name_chars(i)) OrElse
						  name_chars(i) = "_"c) Then
					name_chars(i) = "_"c
					hasInvalidCharacters = True
				End If
			Next

			result = New String(name_chars)

			' A leading digit gets a "_" prefix. For example, "2nd" becomes "_2nd".
			If Char.IsDigit(result.Chars(0)) Then
				result = "_" & result
			End If

			' Repeat steps until all multiple underscores are removed
			Do Until (result.IndexOf("__", StringComparison.InvariantCulture) < 0)
				' Collapsing a double underscore also counts as an invalid character, so "a__b" at
				' index 4 becomes "a_b_p4_".
				hasInvalidCharacters = True
				result = result.Replace("__", "_")
			Loop

			' A name left with only underscores gets "Field" appended, so "##" becomes "_Field",
			' and with the index suffix, "_Field_p0_".
			If result.Replace("_", "").Length() < 1 Then
				result = result & "Field"
			End If

			' The "p" plus index suffix makes sanitized names unique even when two different names
			' clean up to the same text.
			If hasInvalidCharacters Then
				If Not result.EndsWith("_", StringComparison.InvariantCulture) Then
					result &= "_"
				End If
				result = result & "p" & paramIndex & "_"
			Else
				' A valid name ending in a digit and "_" gets one more "_". For example, "item_1_"
				' becomes "item_1__".
				If result.EndsWith("_", StringComparison.InvariantCulture) AndAlso Char.IsDigit(result.Chars(result.Length() - 2)) Then
					' This will cause an incorrect parameter name (e.g. @p_pk_field_id_) if the field_name ends with "_id" and 
					' also if there are two parameters with the same name in a single stored procedure call (e.g. search proc).
					' Postfixing another underscore if the name ends with an underscore and a digit.
					result &= "_"
				End If
			End If

			' Long names are cut so that, with the index appended, the result is exactly 120
			' characters. For example, index 7 keeps 119 characters plus "7".
			If result.Length() > 120 Then
				result = result.Substring(0, 120 - paramIndex.ToString().Length)
				result &= paramIndex.ToString()
			End If

			Return result

		End Function

		Private Shared Function GetOracleParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
			Dim result As String = GetSQLServerParameterName(name, paramIndex)

			' The same cut is applied at 23 characters. For example, index 12 keeps 21 characters
			' plus "12".
			If result.Length() > 23 Then
				result = result.Substring(0, 23 - paramIndex.ToString().Length)
				result &= paramIndex.ToString()
			End If

			Return result

		End Function

		Private Shared Function GetMySqlParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
			Dim result As String = GetSQLServerParameterName(name, paramIndex)

			Return result
		End Function
		Public Shared Sub EncodeSQLInsert(ByVal myCommand As System.Data.IDbCommand,
																				 ByVal myConnection As System.Data.IDbConnection,
																				 ByVal table As TableDefinition,
																				 ByVal recVal As RecordValue,
																				 ByVal columnsChanged() As Boolean,
																				 ByVal generationArgs As SqlGenerationArgs,
																		 ByRef hasIdentityColumn As Boolean)
			If generationArgs Is Nothing Then Throw New System.ArgumentNullException("generationArgs")

			Dim adapterType As AdapterMetaData.SQLAdapterType = generationArgs.Adapter.AdapterMetaData.AdapterType

			Dim columnNameList As New System.Text.StringBuilder()
			Dim returnedOutput As New System.Text.StringBuilder
			Dim columnValueList As New System.Text.StringBuilder
			Dim parameterListSuffix As New System.Text.StringBuilder


			' hasIdentityColumn is only ever set to True here and never reset. The caller must
			' pass it in as False.
			For Each col As BaseColumn In table.ColumnList()

				If col.IsIdentity Then
					hasIdentityColumn = True
				End If

				' The index from ColumnList.IndexOf is used for recVal.ColumnValues, for
				' columnsChanged and for the parameter name. All three must follow the same column
				' order as table.ColumnList.
				Dim colIndex As Integer = table.ColumnList.IndexOf(col)
				Dim mappedColVal As Object = recVal.ColumnValues(colIndex)
				If Not mappedColVal Is Nothing Then mappedColVal = col.ToDatabaseValue(mappedColVal)
				Dim bColumnChanged As Boolean = columnsChanged(colIndex)
				Dim bSetToNewGuidValue As Boolean = False
				Dim bSetToNewSequentialGuidValue As Boolean = False

				' If the column is a unique identifier primary key, then let us generate a Guid and pass it as a parameter.
				' We need to explicitly pass the new guid returned back by sql server to the client.

				If col.IsPrimaryKeyElement() AndAlso col.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier AndAlso
					((SqlProvider.GetConnectionType(myConnection) = BaseClasses.Configuration.DatabaseConnection.ConnectionType.SQLCECLIENT AndAlso col.IsValuesComputed) OrElse
					 (Not IsNothing(col.DatabaseDefaultValue) AndAlso
					  ((StringUtils.InvariantUCase(col.DatabaseDefaultValue).IndexOf("NEWID()", StringComparison.InvariantCulture) >= 0) Or
					   (StringUtils.InvariantUCase(col.DatabaseDefaultValue).IndexOf("NEWSEQUENTIALID()", StringComparison.InvariantCulture) >= 0) Or
					   (StringUtils.InvariantUCase(col.DatabaseDefaultValue).IndexOf("GENGUID()", StringComparison.InvariantCulture) >= 0)))) Then

					' With a NEWSEQUENTIALID default, no Guid is made here. The column is dropped
					' from the column list and read back through OUTPUT INSERTED. Any other Guid
					' default gets a client-side Guid only when the record has none, and that Guid
					' is written back into recVal so the caller holds the new key.
					If StringUtils.InvariantUCase(col.DatabaseDefaultValue).IndexOf("NEWSEQUENTIALID()", StringComparison.InvariantCulture) >= 0 Then
						bSetToNewSequentialGuidValue = True
					Else
						If IsNothing(mappedColVal) OrElse mappedColVal.ToString() = "" Then
							mappedColVal = System.Guid.NewGuid()
							recVal.ColumnValues(colIndex) = col.ParseDatabaseValue(mappedColVal)
							bSetToNewGuidValue = True
						End If
					End If
				End If

				Dim hasDbDefaultValue As Boolean = False
				' hasDbDefaultValue is set only for identity columns whose default ends in
				' ".nextval". It makes the default expression go verbatim into the VALUES list.
				If col.IsIdentity AndAlso Not IsNothing(col.DatabaseDefaultValue) AndAlso StringUtils.InvariantLCase(col.DatabaseDefaultValue).EndsWith(".nextval", StringComparison.InvariantCulture) Then
					hasDbDefaultValue = True
				End If

				Dim isDefaultValueNeeded As Boolean = False
				' A column with no value, a database default and no application default is left
				' out of the INSERT entirely, so the database default applies. Supplying a value,
				' even an empty string, turns this off.
				If (IsNothing(mappedColVal) OrElse mappedColVal.ToString() = "") AndAlso Len(col.DatabaseDefaultValue) > 0 AndAlso Len(col.DefaultValue) < 1 Then
					isDefaultValueNeeded = True
				End If

				If (Not col.IsValuesReadOnly AndAlso Not isDefaultValueNeeded) Or
						hasDbDefaultValue Or
						bSetToNewGuidValue Or bSetToNewSequentialGuidValue Then
					' Add parameters as necessary and set their values
					Dim portableParamName As String = RDbAdapterUtils.GetSqlParameterPrefix(adapterType, False) &
																				RDbAdapterUtils.GetSqlParameterName(col.InternalName, table.ColumnList.IndexOf(col), adapterType)
					Dim paramDbType As System.Object = SqlProvider.GetParameterType(col.DbDataType, myConnection)
					Dim paramColVal As System.Data.IDataParameter = SqlProvider.GetParameter(portableParamName, paramDbType, myConnection)
					' Set the direction if it is an identity column.

					If col.IsPrimaryKeyElement AndAlso hasDbDefaultValue Then
						paramColVal.Direction = System.Data.ParameterDirection.Output
						myCommand.Parameters.Add(paramColVal)
					Else
						' Database-default columns and NEWSEQUENTIALID columns get no input
						' parameter. Their value comes from the database expression or the OUTPUT
						' clause instead.
						If Not (hasDbDefaultValue OrElse bSetToNewSequentialGuidValue) Then
							If (Not bColumnChanged AndAlso IsNothing(mappedColVal)) Then
								Dim colValue As New ColumnValue(Nothing)
								If Len(col.FormatValue(colValue)) > 0 Then
									mappedColVal = col.ToDatabaseValue(colValue)
								End If
							End If
							SqlProvider.SetParameterValue(paramColVal, paramDbType, mappedColVal, myConnection)
							myCommand.Parameters.Add(paramColVal)
						End If
					End If

					' The comma is added only for columns that will really appear in the column
					' list. A skipped sequential-Guid column must not leave a stray separator.
					If Not bSetToNewSequentialGuidValue Then
						If columnNameList.Length > 0 Then columnNameList.Append(",")
					End If

					Dim columnIdentifier As String = ""
					Select Case adapterType
						Case AdapterMetaData.SQLAdapterType.Access
							' On Access, a column name containing a dot is written without
							' brackets, so the dotted name is not treated as one bracketed
							' identifier.
							If col.InternalName.IndexOf(".", StringComparison.InvariantCulture) >= 0 Then
								columnIdentifier = String.Format(SQLIdentifier, "", CleanSQLIdentifier(col.InternalName, adapterType), "")
							End If
					End Select

					If columnIdentifier.Trim() = "" Then
						columnIdentifier = RDbAdapterUtils.EncodeIdentifier(col.InternalName, adapterType)
					End If

					If Not bSetToNewSequentialGuidValue Then
						columnNameList.Append(columnIdentifier)
					End If

					If hasDbDefaultValue Then
						If columnValueList.Length > 0 Then columnValueList.Append(",")
						columnValueList.Append(col.DatabaseDefaultValue)
						If col.IsPrimaryKeyElement() Then
							If parameterListSuffix.Length = 0 Then
								parameterListSuffix.Append("RETURNING ")
							Else
								parameterListSuffix.Append(",")
							End If
							parameterListSuffix.Append(columnIdentifier)
							parameterListSuffix.Append(" INTO ")
							parameterListSuffix.Append(portableParamName)
						End If
					Else
						If bSetToNewSequentialGuidValue Then
							If col.IsPrimaryKeyElement() Then
								returnedOutput.Append("OUTPUT INSERTED.")
								returnedOutput.Append(columnIdentifier)
							End If
						Else
							If columnValueList.Length > 0 Then columnValueList.Append(",")
							' An ODBC command binds "?" placeholders by position. Each parameter
							' is added in the same loop pass that appends its placeholder, so
							' parameter order matches placeholder order. Any reordering here must
							' keep the two in step.
							If TypeOf myCommand Is Odbc.OdbcCommand Then
								columnValueList.Append("?")
							Else
								columnValueList.Append(portableParamName)
							End If
						End If
					End If
				End If
			Next

			' When no column qualifies on SQL Server, the statement becomes "INSERT INTO t DEFAULT
			' VALUES", still carrying the OUTPUT and RETURNING fragments.
			If columnNameList.Length() = 0 And adapterType = AdapterMetaData.SQLAdapterType.SQLServer Then
				myCommand.CommandText = String.Format(SQLInsertDefaultsExpression, table.ToSQLIdentifier(generationArgs), returnedOutput.ToString, parameterListSuffix.ToString())
			Else
				' The INSERT template takes the table, then the column list, then the OUTPUT
				' clause, then the value list, then the RETURNING suffix. An OUTPUT INSERTED
				' clause therefore lands between the column list and VALUES, and a RETURNING ...
				' INTO clause lands after the closing parenthesis.
				myCommand.CommandText = String.Format(SQLInsertExpression, table.ToSQLIdentifier(generationArgs), columnNameList.ToString(), returnedOutput.ToString, columnValueList.ToString(), parameterListSuffix.ToString())
			End If
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This encodes the Sql string for an update statment on a table.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Shared Sub EncodeSQLUpdate(ByVal myCommand As System.Data.IDbCommand,
																			 ByVal myConnection As System.Data.IDbConnection,
																				 ByVal table As TableDefinition,
																				 ByVal recordId As KeyValue,
																				 ByVal recValue As RecordValue,
																				 ByVal columnsChanged() As Boolean,
																				 ByVal generationArgs As SqlGenerationArgs)

			If generationArgs Is Nothing Then Throw New System.ArgumentNullException("generationArgs")

			Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
			Dim setStatement As New System.Text.StringBuilder


			For Each col As BaseColumn In table.ColumnList()
				Dim changedColIndex As Integer = table.ColumnList.IndexOf(col)
				Dim bColumnChanged As Boolean = columnsChanged(changedColIndex)

				' Only changed columns that are neither identity nor read-only go into SET.
				' Unchanged columns keep their stored values.
				If Not col.IsIdentity AndAlso Not col.IsValuesReadOnly AndAlso bColumnChanged Then
					Dim mappedColVal As Object = recValue.ColumnValues(changedColIndex)
					If Not mappedColVal Is Nothing Then mappedColVal = col.ToDatabaseValue(mappedColVal)

					' The "p_" prefix here and the "pk_" prefix for key parameters let a key
					' column appear in both SET and WHERE without a parameter name clash.
					Dim portableParamName As String = RDbAdapterUtils.GetSqlParameterPrefix(adapter.AdapterMetaData.AdapterType, False) &
																			RDbAdapterUtils.GetSqlParameterName(col.InternalName, table.ColumnList.IndexOf(col), adapter.AdapterMetaData.AdapterType)
					Dim paramDbType As System.Object = SqlProvider.GetParameterType(col.DbDataType, myConnection)
					Dim paramColVal As System.Data.IDataParameter = SqlProvider.GetParameter(portableParamName, paramDbType, myConnection)

					SqlProvider.SetParameterValue(paramColVal, paramDbType, mappedColVal, myConnection)
					myCommand.Parameters.Add(paramColVal)
					If setStatement.Length > 0 Then
						setStatement.Append(", ")
					End If
					setStatement.Append(EncodeIdentifier(col.InternalName, adapter.AdapterMetaData.AdapterType))
					setStatement.Append(" = ")
					If TypeOf myCommand Is Odbc.OdbcCommand Then
						setStatement.Append("?")
					Else
						setStatement.Append(portableParamName)
					End If
				End If
			Next

			setStatement.Append(" ")
			' The WHERE text is built from table.DefaultKey, while SetPrimaryKeyParameters uses
			' table.PrimaryKey. For ODBC, both must give the same columns in the same order.
			Dim primaryKeyString As String = GetPrimaryKeyString(table, adapter, myCommand)
			myCommand.CommandText = String.Format(SQLUpdateExpression, table.ToSQLIdentifier(generationArgs), setStatement.ToString(), primaryKeyString)
			' The key parameters are added after every SET parameter. This matches the order of
			' the "?" placeholders on ODBC, where the SET list comes before the WHERE clause.
			Call SetPrimaryKeyParameters(table, recordId, myCommand, myConnection, adapter.AdapterMetaData.AdapterType)
		End Sub

		Private Shared Function GetPrimaryKeyString(ByVal table As TableDefinition, ByVal adapter As IRelationalDataAdapter, ByVal myCommand As System.Data.IDbCommand) As String
			Dim portableParamName As String
			Dim primaryKeyString As String = Nothing

			For Each col As BaseColumn In table.DefaultKey.Columns()
				portableParamName = RDbAdapterUtils.GetSqlParameterPrefix(adapter.AdapterMetaData.AdapterType, True) & _
						RDbAdapterUtils.GetSqlParameterName(col.InternalName, table.ColumnList.IndexOf(col), adapter.AdapterMetaData.AdapterType)
				If primaryKeyString IsNot Nothing AndAlso primaryKeyString.Length > 0 Then
					primaryKeyString &= " AND "
				End If
				primaryKeyString &= RDbAdapterUtils.EncodeIdentifier(col.InternalName, adapter.AdapterMetaData.AdapterType)
				If TypeOf myCommand Is Odbc.OdbcCommand Then
					primaryKeyString &= " = ?"
				Else
					primaryKeyString = primaryKeyString & " = " & portableParamName
				End If
			Next
			Return primaryKeyString
		End Function
		Public Shared Sub SetPrimaryKeyParameters(ByVal table As TableDefinition, ByVal keyVal As KeyValue, ByVal myCommand As System.Data.IDbCommand, ByVal myConnection As System.Data.IDbConnection, ByVal adapterType As AdapterMetaData.SQLAdapterType)
			' Iterate over the primary key columns and add a parameter
			' holding the key value for each of them.

			Dim pk As PrimaryKey
			Dim col As BaseColumn
			pk = table.PrimaryKey
			For Each col In pk.Columns()
				Dim portableParamName As String
				If Not IsNothing(col) Then
					' The name must match the one GetPrimaryKeyString builds: the same "pk" prefix
					' and the same ColumnList index. Otherwise the WHERE clause refers to a
					' parameter that does not exist.
					portableParamName = RDbAdapterUtils.GetSqlParameterPrefix(adapterType, True) & _
						RDbAdapterUtils.GetSqlParameterName(col.InternalName, table.ColumnList.IndexOf(col), adapterType)
					Dim paramDbType As System.Object = SqlProvider.GetParameterType(col.DbDataType, myConnection)
					Dim paramColVal As System.Data.IDataParameter = SqlProvider.GetParameter(portableParamName, paramDbType, myConnection)
					SqlProvider.SetParameterValue(paramColVal, paramDbType, col.ToDatabaseValue(keyVal.GetColumnValue(col)), myConnection)
					myCommand.Parameters.Add(paramColVal)
				End If
			Next
		End Sub


		Public Shared Function EncodeGetSQLIdentity(ByVal adapterType As AdapterMetaData.SQLAdapterType, ByVal con As System.Data.IDbConnection) As String
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return "SELECT @@IDENTITY"

				Case AdapterMetaData.SQLAdapterType.SQLServer
					Dim myDbConnection As System.Data.SqlClient.SqlConnection
					Dim myOdbcConnection As System.Data.Odbc.OdbcConnection

					Dim version As String = ""

					If TypeOf con Is System.Data.SqlClient.SqlConnection Then
						myDbConnection = CType(con, System.Data.SqlClient.SqlConnection)
						version = myDbConnection.ServerVersion
					ElseIf TypeOf con Is System.Data.Odbc.OdbcConnection Then
						myOdbcConnection = CType(con, System.Data.Odbc.OdbcConnection)
						version = myOdbcConnection.ServerVersion
					End If

					' An empty version means neither a SqlConnection nor an OdbcConnection.
					' @@IDENTITY is returned here only for SQLCE. Other connections fall through
					' to the version test.
					If (version = "") Then
						If SqlCEProvider.IsSqlCEConnection(con) Then
							Return "SELECT @@IDENTITY"
						End If
					Else
						' Mostly we don't hit this in SQLAnywhere, but when we do, use @@IDENTITY
						' Note - we will not hit this code
						'
						' if we are using the odbc to sql anywhere, and
						'    if we have a query for a table with no identity column and no
						'       GetSqlIdentity is called (such as an insert) 
						'    or if we attempt to write to the table - when we call 
						'       GetSqlIdentity the underlying odbc dll will make a direct
						'       connection to the database (linked from CCL53dbxx.dll)
						'       so that it can query the database without locking the cursor.
						' So in those cases the odbc driver bypasses our query and executes
						'    it's own.  So never mind.
					End If

					' This is what happens when connecting to iAnywhere.
					If version.StartsWith("07.", StringComparison.InvariantCulture) Or version.StartsWith("3.5.", StringComparison.InvariantCulture) Then
						' SQL Anywhere (iAnywhere and Sybase) natively does not support SCOPE_IDENTITY()
						Return "SELECT @@IDENTITY"
					Else
						' Versions starting "07." or "3.5." get @@IDENTITY instead.
						Return "SELECT SCOPE_IDENTITY()"
					End If

				Case AdapterMetaData.SQLAdapterType.MySQL
					Return "SELECT @@IDENTITY"

				' Oracle is not handled here. Its insert returns the key through RETURNING ...
				' INTO.
				Case Else
					Throw New System.ArgumentException("Identity not supported.")
			End Select

		End Function

		''' <summary>
		''' A Nothing exception gives Nothing. SQLCE and any other unlisted type throw
		''' ArgumentException.
		''' </summary>
		Public Shared Function ConvertDBException(ByVal con As System.Data.IDbConnection, ByVal e As System.Exception, ByVal msg As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As System.Exception
			If IsNothing(e) Then Return Nothing

			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return ConvertAccessDBException(con, e, msg)
				Case AdapterMetaData.SQLAdapterType.SQLServer
					Return ConvertSQLServerDBException(con, e, msg)
				Case AdapterMetaData.SQLAdapterType.Oracle
					Return ConvertOracleDBException(e, msg)
				Case AdapterMetaData.SQLAdapterType.MySQL
					Return ConvertMySqlDBException(e, msg)
				Case Else
					Throw New System.ArgumentException("Unable to process database exception. Database not supported.")
			End Select

		End Function


		Private Shared Function ConvertAccessDBException(ByVal con As System.Data.IDbConnection, ByVal e As System.Exception, ByVal msg As String) As System.Exception

			' Deal with all messages in the inner exception.

			If IsNothing(e) Then Return Nothing

			Dim result As System.Exception = Nothing

			Dim newMessage As String = e.Message

			' An all-blank message is replaced by the inner exception's message. A Nothing message
			' is not replaced.
			If newMessage IsNot Nothing AndAlso newMessage.Trim() = "" AndAlso e.InnerException IsNot Nothing Then
				newMessage = e.InnerException.Message
			End If

			Dim errorMessage As String = msg & newMessage
			If Not errorMessage.EndsWith(".", StringComparison.InvariantCulture) Then
				errorMessage &= "."
			End If

			' Help text is added only when the failure passed through OleDbConnection.Open.
			If StringUtils.InvariantUCase(e.StackTrace).IndexOf(StringUtils.InvariantUCase("OleDbConnection.Open"), StringComparison.InvariantCulture) >= 0 Then
				Dim helpMessage As String = vbCrLf & vbCrLf & "Please also:"
				helpMessage &= vbCrLf & "Search online help for"
				helpMessage &= vbCrLf & "Configure an application with Microsoft Access database for IIS 7"
				' The Contains test keeps the help text from being appended twice when an already
				' converted message is converted again.
				If Not errorMessage.Contains(helpMessage) Then
					errorMessage &= helpMessage
				End If
			End If

			result = New System.Exception(errorMessage, e)

			Return result
		End Function

		Private Shared Function ConvertSQLServerDBException(ByVal con As System.Data.IDbConnection, ByVal e As System.Exception, ByVal msg As String) As System.Exception

			' Deal with all messages in the inner exception.

			If IsNothing(e) Then Return Nothing

			Dim result As System.Exception = Nothing

			' The tests run in order and the first match wins. Any message containing "key
			' constraint", including FOREIGN KEY wording, is handled in that branch and never
			' reaches the integrity or reference branches below.
			Dim newMessage As String = e.Message

			'Catching login failures
			If newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("login fail", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(msg & e.Message, e)

			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("unique constraint", StringComparison.InvariantCulture) >= 0 Or
			   newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("key constraint", StringComparison.InvariantCulture) >= 0 Then
				' Unique-key wording is tested before primary-key wording, so a message mentioning
				' both is reported as a unique-key violation.
				If newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf(".uk", StringComparison.InvariantCulture) >= 0 Or
					  newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("unique key", StringComparison.InvariantCulture) >= 0 Then
					result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_Unique) & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
				ElseIf (newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf(".pk", StringComparison.InvariantCulture) >= 0 Or
					  newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("primary key", StringComparison.InvariantCulture) >= 0) Then
					result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_PK) & " " &
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
				Else
					result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated) & " " & e.Message & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
				End If
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("check constraint", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_Custom) & " " & e.Message & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("integrity constraint", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_FK) & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("reference constraint", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_PKInUse) & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("disallowed implicit conversion", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.InvalidDbOperation_ImplicitConversion) & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("data would be truncated", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.InvalidDbOperation_ImplicitTruncation) & " " & _
			   Global.BaseClasses.Resources.RU.GetStdMsg(Global.BaseClasses.Resources.RU.StdMsg.ContactDbAdministrator), e)
			ElseIf newMessage.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("not allow nulls", StringComparison.InvariantCulture) >= 0 Then
				result = New System.Exception(Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConstraintViolated_Null), e)
			ElseIf newMessage.StartsWith("Concurrency Error: The record has been updated by another user.", StringComparison.InvariantCultureIgnoreCase) Then
				' The text taken runs from "Table[" up to, but not including, the last "]". For
				' example, "...Table[Orders]" yields "Table[Orders".
				Dim tableNameStart As Integer = newMessage.IndexOf("Table[", StringComparison.InvariantCulture)
				Dim tableNameEnd As Integer = newMessage.LastIndexOf("]", StringComparison.InvariantCulture)
				Dim concurrencyMessage As String
				If tableNameStart >= 0 AndAlso tableNameStart < tableNameEnd Then
					Dim tableName As String = newMessage.Substring(tableNameStart, tableNameEnd - tableNameStart)
					concurrencyMessage = Global.BaseClasses.Resources.RU.GetErrMsg_DbConcurrency_Table(tableName)
				Else
					concurrencyMessage = Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConcurrency)
				End If

				result = New System.Exception(concurrencyMessage, e)

			ElseIf newMessage.StartsWith("Concurrency Error: The record has been deleted by another user.", StringComparison.InvariantCultureIgnoreCase) Then

				Dim tableNameStart As Integer = newMessage.IndexOf("Table[", StringComparison.InvariantCulture)
				Dim tableNameEnd As Integer = newMessage.LastIndexOf("]", StringComparison.InvariantCulture)
				Dim concurrencyMessage As String
				If tableNameStart >= 0 AndAlso tableNameStart < tableNameEnd Then
					Dim tableName As String = newMessage.Substring(tableNameStart, tableNameEnd - tableNameStart)
					concurrencyMessage = Global.BaseClasses.Resources.RU.GetErrMsg_DbConcurrency_RecordDeleted_Table(tableName)
				Else
					concurrencyMessage = Global.BaseClasses.Resources.RU.GetErrMsg(Global.BaseClasses.Resources.RU.ErrRes.DbConcurrency_RecordDeleted)
				End If

				result = New System.Exception(concurrencyMessage, e)

			Else
				result = New System.Exception(msg & e.Message, e)
			End If

			' Log SqlException occurred if necessary.
			Dim logSqlException As String = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.LogDatabaseExceptions)

			' Logging happens only when the setting is exactly "all". The comparison is
			' case-sensitive.
			If logSqlException = "all" Then
				Dim exceptionDetails As String
				Dim sqlEx As System.Data.SqlClient.SqlException

				If TypeOf e Is System.Data.SqlClient.SqlException Then
					sqlEx = CType(e, System.Data.SqlClient.SqlException)
					exceptionDetails = Join(New String() {sqlEx.ToString(), "Exception Details:",
																		 "SqlException.Class: " & sqlEx.Class,
																		 "SqlException.LineNumber: " & sqlEx.LineNumber,
																		 "SqlException.Number: " & sqlEx.Number,
																		 "SqlException.Procedure: " & sqlEx.Procedure,
																		 "SqlException.Server: " & sqlEx.Server,
																		 "SqlException.Source: " & sqlEx.Source,
																		 "SqlException.State: " & sqlEx.State}, vbCrLf)
				ElseIf Not IsNothing(e.InnerException) AndAlso TypeOf (e.InnerException) Is System.Data.SqlClient.SqlException Then
					sqlEx = CType(e.InnerException, System.Data.SqlClient.SqlException)
					exceptionDetails = Join(New String() {e.ToString(), "InnerException Details:",
																		 "SqlException.Class: " & sqlEx.Class,
																		 "SqlException.LineNumber: " & sqlEx.LineNumber,
																		 "SqlException.Number: " & sqlEx.Number,
																		 "SqlException.Procedure: " & sqlEx.Procedure,
																		 "SqlException.Server: " & sqlEx.Server,
																		 "SqlException.Source: " & sqlEx.Source,
																		 "SqlException.State: " & sqlEx.State}, vbCrLf)
				Else
					exceptionDetails = e.ToString()
				End If

				If Not IsNothing(result) Then
					Dim encodedExceptionDetails As String = String.Format("A database error occurred.{0}{0}Exception details:{0}{1}{0}{0}Inner exception details:{0}{2}", vbCrLf, result.ToString(), exceptionDetails)
					Call MiscUtils.LogApplicationEvent(encodedExceptionDetails, Diagnostics.EventLogEntryType.Warning, False)
				Else
					Dim encodedExceptionDetails As String = String.Format("A database error occurred.{0}{0}Exception details:{0}{1}", vbCrLf, exceptionDetails)
					Call MiscUtils.LogApplicationEvent(encodedExceptionDetails, Diagnostics.EventLogEntryType.Warning, False)
				End If
			End If

			Return result
		End Function

		Private Shared Function ConvertOracleDBException(ByVal e As System.Exception, ByVal msg As String) As System.Exception

			' Deal with all messages in the inner exception.

			If IsNothing(e) Then Return Nothing

			Dim result As System.Exception = Nothing

			Dim newMessage As String = e.Message

			If newMessage IsNot Nothing AndAlso newMessage.Trim() = "" AndAlso e.InnerException IsNot Nothing Then
				newMessage = e.InnerException.Message
			End If

			newMessage = newMessage.Trim()
			newMessage = newMessage.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)

			Dim errorMessage As String = msg & newMessage
			If Not errorMessage.EndsWith(".", StringComparison.InvariantCulture) Then
				errorMessage &= "."
			End If

			result = New System.Exception(errorMessage, e)

			Return result

		End Function

		Private Shared Function ConvertMySqlDBException(ByVal e As System.Exception, ByVal msg As String) As System.Exception

			' Deal with all messages in the inner exception.

			If IsNothing(e) Then Return Nothing

			Dim result As System.Exception = Nothing

			Dim newMessage As String = e.Message

			If newMessage IsNot Nothing AndAlso newMessage.Trim() = "" AndAlso e.InnerException IsNot Nothing Then
				newMessage = e.InnerException.Message
			End If


			newMessage = newMessage.Trim()
			newMessage = newMessage.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)

			Dim errorMessage As String = msg & newMessage
			If Not errorMessage.EndsWith(".", StringComparison.InvariantCulture) Then
				errorMessage &= "."
			End If

			result = New System.Exception(errorMessage, e)

			Return result

		End Function

		Public Shared Function EncodeFromClause(ByVal generationArgs As SqlGenerationArgs, ByVal table As TableDefinition) As String
			If generationArgs Is Nothing Then Throw New System.ArgumentNullException("generationArgs")
			If table Is Nothing Then Throw New System.ArgumentNullException("table")

			Dim result As String = ""
			Dim tableStr As String = ""
			Dim aliasStr As String = ""
			Dim adapterType As AdapterMetaData.SQLAdapterType

			adapterType = generationArgs.Adapter.AdapterMetaData.AdapterType

			' A virtual table is read through its VirtualFromClauseTable under that table's own
			' alias. The result has the form "table alias".
			If table.TableType <> TableDefinition.TableTypes.Virtual Then
				tableStr = table.ToSQLIdentifier(generationArgs)
				aliasStr = EncodeIdentifier(table.TableAliasName, adapterType)
			Else
				tableStr = table.VirtualFromClauseTable.ToSQLIdentifier(generationArgs)
				aliasStr = EncodeIdentifier(table.VirtualFromClauseTableAlias, adapterType)
			End If

			Return String.Format(SQLFromExpression, tableStr, aliasStr)
		End Function

		''' <summary>
		''' The alias comes back unencoded: TableCodeName for virtual tables, TableAliasName for the
		''' rest.
		''' </summary>
		Public Shared Function GetSubQueryAlias(ByVal table As TableDefinition, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			If table Is Nothing Then Throw New System.ArgumentNullException("table")

			Dim result As String = table.TableCodeName

			If table.TableType <> TableDefinition.TableTypes.Virtual Then
				result = table.TableAliasName
			End If


			Return result
		End Function

		''' <summary>
		''' The distinct form counts rows of a derived table. SQL Server and MySQL require such a
		''' table to have an alias, so subQueryAlias must not be empty there.
		''' </summary>
		Public Shared Function EncodeCountQuery(ByVal isDistinct As Boolean, ByVal selectClause As String, ByVal fromClause As String, ByVal whereClause As String, ByVal subQueryAlias As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Only a missing or blank from clause is rejected. A blank where clause simply drops
			' the WHERE keyword.
			If fromClause Is Nothing OrElse fromClause.Trim() = "" Then Throw New System.ArgumentNullException("fromClause")
			Dim whereFragment As String = ""
			If Not whereClause Is Nothing AndAlso whereClause.Trim() <> "" Then
				whereFragment = "WHERE " & whereClause
			End If

			If Not isDistinct Then
				Return String.Format(SQLCountQueryExpression, fromClause, whereFragment)
			Else
				If selectClause Is Nothing OrElse selectClause.Trim() = "" Then
					selectClause = "*"
				End If
				' An empty select list becomes "*", giving SELECT COUNT(*) FROM ( SELECT DISTINCT
				' * FROM ... ) alias.
				Return String.Format(SQLDistinctCountQueryExpression, selectClause, fromClause, whereFragment, subQueryAlias)
			End If
		End Function


		''' <summary>
		''' This simply creates the record value objects and inserts them into the resultslist.
		''' </summary>
		''' <param name="selection"></param>
		''' <param name="reader"></param>
		''' <param name="resultList"></param>
		''' <param name="count"></param>
		''' <remarks></remarks>
		Public Shared Sub MakeObjects(ByVal selection As SqlBuilderColumnSelection, ByVal reader As IDataReader, ByVal resultList As ArrayList, ByVal count As Integer)
			' A negative count is rejected, and 0 means no limit (see the end of the loop).
			If count < 0 Then Throw New System.ArgumentOutOfRangeException("count")

			Dim resultItems() As SqlBuilderColumnOperation
			Dim dt As DataTable
			Dim firstColumnName As String
			Dim lastColumnName As String
			Dim rawValue As Object
			Dim hasRowNum As Boolean
			Dim hasCheckSum As Boolean
			Dim fieldValues() As Object
			Dim numColsRead As Integer
			Dim colIndx As Integer
			Dim recVal As RecordValue
			Dim colIndxStart As Integer
			Dim colIndxEnd As Integer
			Dim checksumstr As String
			Dim col As BaseColumn


			resultItems = selection.Items

			' filters on columns that rely on an alias instead of the actual column name may throw an exception
			' when dt.Columns is accessed. Using GetSchemaTable to access columns by index instead.
			dt = reader.GetSchemaTable()
			' Column names are read from GetSchemaTable, whose first field is the column name. The
			' row-number and checksum columns are found only by their name prefixes.
			firstColumnName = dt.Rows.Item(0).Item(0).ToString()
			lastColumnName = dt.Rows.Item(dt.Rows.Count - 1).Item(0).ToString()

			hasRowNum = firstColumnName.StartsWith("IS_ROWNUM_COL")
			hasCheckSum = lastColumnName.StartsWith("IS_CHECKSUM_COL")

			' One buffer is reused for every row, so each value is parsed into recVal before the
			' next Read overwrites it.
			fieldValues = CType(System.Array.CreateInstance(GetType(Object), reader.FieldCount), Object())
			Do While reader.Read()
				colIndxStart = BaseClasses.Utils.MiscUtils.IIff(hasRowNum, 1, 0)
				recVal = New RecordValue(fieldValues.Length - colIndxStart)
				numColsRead = reader.GetValues(fieldValues)

				' The loop skips a leading row-number column and a trailing checksum column. For
				' example, with FieldCount 5 and both present, columns 1 to 3 are read into recVal
				' slots 0 to 2.
				For colIndx = colIndxStart To numColsRead - 1 - BaseClasses.Utils.MiscUtils.IIff(hasCheckSum, 1, 0)   ' Ignore the first column if it contains the row number.  Ignore checksum (last col) if specified.
					rawValue = fieldValues(colIndx)
					If IsDBNull(rawValue) Then rawValue = Nothing
					' selection.Items must list the columns in the same order as the reader
					' returns them, after any row-number column.
					col = resultItems(colIndx - colIndxStart).Column
					recVal.ColumnValues(colIndx - colIndxStart) = col.ParseDatabaseValue(rawValue)
				Next

				' A NULL checksum becomes a CheckSumValue built from Nothing.
				If hasCheckSum Then
					rawValue = fieldValues(numColsRead - 1)
					If IsDBNull(rawValue) Then rawValue = Nothing
					checksumstr = CType(rawValue, String)
					recVal.CheckSumValue = New CheckSumValue(checksumstr)
				End If

				resultList.Add(recVal)

				' count is decremented before the zero test. A count of 0 on entry never reaches
				' zero, so every row is read, while a count of n stops after n rows.
				count = count - 1
				If count = 0 Then
					Exit Do
				End If
			Loop
		End Sub

		''' <summary>
		''' This is False whenever the adapter does not support checksums, even if the table defines
		''' one.
		''' </summary>
		Public Shared Function IsChecksumEnabled(ByVal table As TableDefinition, ByVal supportsCheckSum As Boolean) As Boolean
			Dim checkSumEnabled As Boolean = False
			If supportsCheckSum Then
				checkSumEnabled = Not IsNothing(table.CheckSum)
			End If

			Return checkSumEnabled

		End Function


		''' <summary>
		''' This method is used whether or not all the columns selected are distinct.
		'''  In other words, if all of the columns are distinctless of the table it true.
		''' </summary>
		''' <param name="selection"></param>
		''' <returns></returns>
		''' <remarks>
		''' </remarks>
		Public Shared Function SelectedColumnsDistinct(ByVal table As TableDefinition,
																										ByVal selection As SqlBuilderColumnSelection,
																										ByVal filter As BaseFilter) As Boolean
			' Selecting every primary key column is enough for distinct rows. Columns are matched
			' by UniqueName, ignoring case.
			If table.IsHasPrimaryKey() AndAlso selection IsNot Nothing Then
				' If all the primary keys are selected, then we are done, no need to check any further
				Dim isPkSelected As Boolean = True
				For Each col As BaseColumn In table.PrimaryKey.Columns()
					Dim isSelected As Boolean = False
					For Each selectionColOper As SqlBuilderColumnOperation In selection.Items()
						If (StringUtils.InvariantUCase(selectionColOper.Column.UniqueName).Equals(StringUtils.InvariantUCase(col.UniqueName))) Then
							isSelected = True
							Exit For
						End If
					Next
					If Not isSelected Then
						isPkSelected = False
						Exit For
					End If
				Next
				If isPkSelected Then
					Return True
				End If
			End If

			' Are all the selected columns from a single simple table.
			If selection Is Nothing OrElse selection.Items.Length = 0 OrElse table.TableType = TableDefinition.TableTypes.Virtual Then
				' Without a key match, empty selections, virtual tables and join filters all count
				' as possibly duplicated.
				Return False
			End If

			' Look for filters on joins because these result in duplicate records as well
			If ContainsJoinFilter(filter) Then
				Return False
			End If

			' are any of the unique columns left out of the selected columns.
			' If so, then the query result may contain some duplicates.
			Dim isUniqueAndSelected As Boolean = False
			For Each col As BaseColumn In table.ColumnList()
				If col.IsUnique Then

					isUniqueAndSelected = True
					Dim isSelected As Boolean = False
					For Each selectionColOper As SqlBuilderColumnOperation In selection.Items()
						If (StringUtils.InvariantUCase(selectionColOper.Column.UniqueName).Equals(StringUtils.InvariantUCase(col.UniqueName))) Then
							isSelected = True
							Exit For
						End If
					Next
					If Not isSelected Then
						isUniqueAndSelected = False
						Exit For
					End If
				End If
			Next

			' This is True only when the table has at least one unique column and all of them are
			' selected. For example, with unique columns A and B and only A selected, it is False.
			Return isUniqueAndSelected
		End Function

		''' <summary>
		''' Compound filters are searched recursively. Any ColumnJoinFilter at any depth gives True.
		''' </summary>
		Public Shared Function ContainsJoinFilter(ByVal filter As BaseFilter) As Boolean
			If IsNothing(filter) Then Return False
			If TypeOf filter Is ColumnJoinFilter Then
				Return True
			ElseIf TypeOf filter Is CompoundFilter Then
				Dim compound As CompoundFilter = CType(filter, CompoundFilter)
				Dim ids() As String = compound.GetFilterIDs
				For Each filterID As String In ids
					Dim containsFilter As Boolean = ContainsJoinFilter(compound.GetFilter(filterID))
					If containsFilter Then
						Return True
					End If
				Next
			End If
			Return False
		End Function
		''' <summary>
		''' This method checks for Unique columns.
		''' True is always returned when records are guaranteed to be distinct.
		''' </summary>
		''' <returns></returns>
		''' <remarks>
		''' </remarks>
		Public Shared Function TableHasUniqueColumns(ByVal table As TableDefinition, ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
			If table.IsHasPrimaryKey() Then
				Return True
			End If

			' Are any of the columns marked as unique?
			For Each col As BaseColumn In table.ColumnList()
				If col.IsUnique Then

					Return True
				End If
			Next

			Return False
		End Function

		''' <summary>
		''' Increments the index by 1 and returns the generated column alias.
		''' </summary>
		''' <param name="index"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetColumnAlias(ByRef index As Integer) As String
			' The alias uses the current value and then advances it. For example, 3 gives "COL_3"
			' and leaves index at 4.
			Dim result As String = String.Format(SQLUniqueColumnAlias, index)
			index += 1
			Return result
		End Function

		''' <summary>
		''' Creates a valid excel column name/title from the passed selection.
		''' The excel column name must be diffrernt from all other column titlees in the dataset.
		''' </summary>
		''' <param name="selection">The selection for which the columns are to be exported.</param>
		''' <returns>A comma separated list of column titles/names</returns>
		''' <remarks>Added for Enterprise 3.8.</remarks>
		Public Shared Function GenerateExportTitle(ByVal selection As SqlBuilderColumnSelection, ByVal joinList As TableJoinList, ByVal generationSql As SqlGenerationArgs) As String
			If selection Is Nothing Then Throw New System.ArgumentNullException("selection")

			Dim workingSelection As SqlBuilderColumnSelection = CType(selection.Resolve(generationSql, joinList), SqlBuilderColumnSelection)

			Dim result As System.Text.StringBuilder = New System.Text.StringBuilder(1000)

			For Each selectionColOper As SqlBuilderColumnOperation In workingSelection.Items
				If result.Length() > 0 Then
					' The separator is the list separator of the current thread culture, such as
					' ";" where the comma is the decimal mark.
					result.Append(Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator)
					result.Append(Chr(34))
					' Titles are double-quoted with inner quotes doubled. For example, He said
					' "hi" becomes "He said ""hi""".
					result.Append(selectionColOper.Column.Name.Replace(Chr(34), Chr(34) & Chr(34)))
					result.Append(Chr(34))
				Else
					result.Append(Chr(34))
					' Excel reads a text file whose first field starts with "ID" as a SYLK file,
					' so the first title alone gets an "x" prefix. For example, "ID" becomes
					' "xID".
					If StringUtils.InvariantUCase(selectionColOper.Column.Name).StartsWith("ID", StringComparison.InvariantCulture) Then
						result.Append(("x" & selectionColOper.Column.Name).Replace(Chr(34), Chr(34) & Chr(34)))
					Else
						result.Append(selectionColOper.Column.Name.Replace(Chr(34), Chr(34) & Chr(34)))
					End If
					result.Append(Chr(34))
				End If
			Next

			Return result.ToString()
		End Function

		''' <summary>
		''' Creates the select for the Excel Export page.
		''' </summary>
		''' <param name="selection">The selection for which the columns are to be exported.</param>
		''' <returns>A select clause with selectColumn expressions wrapped in an exportColumn expression that prevent value truncation.</returns>
		''' <remarks>Added for Enterprise 3.8.</remarks>
		Public Shared Function GenerateExportSelect(ByVal selection As SqlBuilderColumnSelection, ByVal joinList As TableJoinList, ByVal generationSql As SqlGenerationArgs) As String
			If selection Is Nothing Then Throw New System.ArgumentNullException("selection")

			Dim concatOperator As String = GetConcatOperator(generationSql.Adapter.AdapterMetaData.AdapterType)
			Dim workingSelection As SqlBuilderColumnSelection = CType(selection.Resolve(generationSql, joinList), SqlBuilderColumnSelection)

			Dim result As System.Text.StringBuilder = New System.Text.StringBuilder(100)
			Dim columnVisibleIndex As Integer = 1
			For Each selectionColOper As SqlBuilderColumnOperation In workingSelection.Items
				If selectionColOper.Column.IsValuesExportable(generationSql.Adapter.AdapterMetaData) = True Then
					' The result is one concatenated expression per row. For example, on SQL
					' Server: expr1 + ';' + expr2. Columns that are not exportable are skipped.
					If result.Length() > 0 Then
						result.Append(concatOperator)
						result.Append(" '" & Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator & "' ")
						result.Append(concatOperator)
					End If
					Dim exportColumn As String = ConstructColumnExportExpression(selectionColOper.Column, _
																																Encode(selectionColOper.Column, selectionColOper.AliasInfo, selectionColOper.Operation, generationSql.Adapter.AdapterMetaData.AdapterType), _
																																 generationSql.Adapter.AdapterMetaData.AdapterType)
					result.Append(exportColumn)
					result.Append(" ")
				End If
			Next

			Return result.ToString()
		End Function


		''' <summary>
		''' Defines the expression for exporting values of the column so that values are not truncated.
		''' </summary>
		''' <param name="col">The column for which the expression is to be genreated.</param> 
		''' <param name="colIdentifier">The column identifier that is included in the expression.</param>
		''' <param name="adapterType"></param>
		''' <returns>The expression that will return the values of the column as string in a fashion that does not
		''' trucate the values. Strings are double quoted to ensure they respect line breaks and trailing or leading spaces.</returns>
		''' <remarks></remarks>
		Friend Shared Function ConstructColumnExportExpression(ByVal col As BaseColumn, ByVal colIdentifier As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String

			Dim exportColumnFormat As String = ""
			Dim resultExpression As String = colIdentifier

			' Only Access, SQL Server and Oracle set a format. For any other type the format stays
			' "" and so does the result.
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Dim baseType As System.TypeCode = DataTypes.OleDbTypeToSystemTypeCode(col.DbDataType)
					If DataTypes.IsTypeCodeString(baseType) Then
						' for the string type: replace existing double quotes and double quote the result
						' keep the double quote sign as that is used to export the result
						exportColumnFormat = "'""' & STRREP({0}, '""', '""""') & '""' "
					Else
						' text to column
						exportColumnFormat = "{0}"
					End If

				Case AdapterMetaData.SQLAdapterType.SQLServer
					Dim baseType As System.TypeCode = DataTypes.SqlDbTypeToSystemTypeCode(col.DbDataType)
					' Style 21 gives yyyy-mm-dd hh:mi:ss.mmm. This is the same style used for date
					' literals in GetSQLFormatSpecifier.
					If DataTypes.IsTypeCodeDateTime(baseType) Then
						' for the datetime type, convert into text expression
						exportColumnFormat = "IsNULL(Convert(nvarchar, {0}, 21), '')"
					Else
						' For example, a string column becomes '"' + REPLACE(IsNULL([t].[c], ''),
						' '"', '""') + '"'. Quotes are doubled and the value is enclosed, so line
						' breaks and outer spaces survive.
						If DataTypes.IsTypeCodeString(baseType) Then
							' for the string type: replace existing double quotes and double quote the result
							' keep the double quote sign as that is used to export the result
							exportColumnFormat = "'""' + REPLACE(IsNULL({0}, ''), '""', '""""') + '""' "
						Else
							If DataTypes.IsTypeCodeNumeric(baseType) Then
								' for the numeric types, convert into text expression
								exportColumnFormat = "IsNULL(Convert(nvarchar, {0}), '')"
							Else
								If DataTypes.IsDbTypeGuid(col.DbDataType) Then
									' for the guid type, convert into varchar expression in order to avoid byte sorting
									exportColumnFormat = "IsNULL(Convert(varchar(36), {0}), '')"
								Else
									' for other types, preserve the original syntax
									exportColumnFormat = "'""' + IsNULL(Convert(nvarchar, {0}), '') + '""'"
								End If
							End If
						End If
					End If

				Case AdapterMetaData.SQLAdapterType.Oracle
					Dim typeCode As TypeCode = DataTypes.OracleDbTypeToSystemTypeCode(col.DbDataType)
					If DataTypes.IsTypeCodeDateTime(typeCode) Then
						' for the datetime type, convert into text expression
						exportColumnFormat = "NVL(TO_NCHAR({0}, 'mm/dd/yyyy hh24:mi'), '')"
					Else
						If DataTypes.IsTypeCodeString(typeCode) Then
							' for the string type: replace existing double quotes and double quote the result
							' keep the double quote sign as that is used to export the result
							exportColumnFormat = "'""' || REPLACE(NVL(TO_NCHAR({0}), ''), '""', '""""') || '""' " ' for texts
						Else
							' for numberic and other types, preserver the original syntax
							' Exporting the date in default format at times gives value overflow error.
							If DataTypes.IsTypeCodeNumeric(typeCode) Then
								exportColumnFormat = "NVL({0}, '')" 'for numbers and dates
							Else
								exportColumnFormat = "'""' || NVL({0}, '') || '""'" ' for text and guid
							End If
						End If
					End If

			End Select

			resultExpression = String.Format(exportColumnFormat, colIdentifier)

			Return resultExpression
		End Function

		Public Shared Function EncodeDeleteQuery(ByVal table As TableDefinition, ByVal filter As BaseFilter, ByVal generationSql As SqlGenerationArgs) As String
			' Resolve any placeholders in the filter.
			Dim workingfilter As BaseFilter = filter
			If Not workingfilter Is Nothing Then
				' Resolve and SetTableAlias act on the object returned by Clone, not on the filter
				' reference passed in.
				workingfilter = CType(filter.Clone(), BaseFilter)
				workingfilter = workingfilter.Resolve()
			End If

			' A filter that touches any other table throws, because DELETE here names a single
			' table.
			If Not workingfilter Is Nothing AndAlso Not workingfilter.IsFilterForTable(table) Then Throw New System.InvalidOperationException("Filtering multiple tables is not supported in DeleteRecords")
			Dim whereFragment As String = ""
			If Not workingfilter Is Nothing Then
				' The DELETE template has no table alias, so column references in the filter must
				' stay unqualified. This marker makes Encode omit the table name.
				workingfilter.SetTableAlias(SQLDoNotUseTableAlias)
				Dim joinList As New TableJoinList()
				Dim sqlExpr As FilterExpression = workingfilter.ToSql(generationSql, joinList)
				whereFragment = sqlExpr.Expression
				If Not whereFragment Is Nothing AndAlso whereFragment.Trim() <> "" Then
					whereFragment = "WHERE " & whereFragment
				End If
			End If


			Dim tableStr As String = table.ToSQLIdentifier(generationSql)
			Dim exprRaw As String = ""

			' With no filter, or a filter that yields no SQL, the statement has no WHERE clause
			' and removes every row of the table.
			exprRaw = String.Format(SQLDeleteExpression, tableStr, whereFragment)

			Return exprRaw
		End Function

		' From SQL Server 2012 BOL
		' concatenate operator is "+". Concatenate non-character fields as below:
		' SELECT Field01 + FALSE_VALUE + TRUE_VALUE + CONVERT(varchar, [Active]) AS ConvertedField,*
		Public Shared Function GetConcatOperator(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Access uses "&", SQL Server "+" and Oracle "||". SQLCE and other types throw.
			Select Case adapterType
				Case AdapterMetaData.SQLAdapterType.Access
					Return "&"
				Case AdapterMetaData.SQLAdapterType.SQLServer
					Return "+"
				Case AdapterMetaData.SQLAdapterType.Oracle
					Return "||"
				Case AdapterMetaData.SQLAdapterType.MySQL
					Return "CONCAT()"
				Case Else
					Throw New System.Exception("GetConcatOperator usupported for database type.")
			End Select
		End Function

		''' <summary>
		''' Access uses its True and False keywords. The other listed databases use 1 and 0, and
		''' SQLCE throws.
		''' </summary>
		Public Shared Function GetTrueValue(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim retval As String = ""

			Select Case adapterType

				Case AdapterMetaData.SQLAdapterType.Access
					retval = "True"

				Case AdapterMetaData.SQLAdapterType.SQLServer
					retval = "1"

				Case AdapterMetaData.SQLAdapterType.Oracle
					retval = "1"
				Case AdapterMetaData.SQLAdapterType.MySQL
					retval = "1"
				Case Else
					Throw New System.Exception("GetTrueValue: Only Access, SQL Server, Oracle, and MySQL are supported.")
			End Select

			Return retval
		End Function

		Public Shared Function GetFalseValue(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			Dim retval As String = ""

			Select Case adapterType

				Case AdapterMetaData.SQLAdapterType.Access
					retval = "False"

				Case AdapterMetaData.SQLAdapterType.SQLServer
					retval = "0"
				Case AdapterMetaData.SQLAdapterType.Oracle
					retval = "0"
				Case AdapterMetaData.SQLAdapterType.MySQL
					retval = "0"
				Case Else
					Throw New System.Exception("GetFalseValue: Only Access, SQL Server, Oracle, and MySQL are supported.")
			End Select

			Return retval
		End Function

		Public Shared Function GenerateJoinedFromClause(ByVal fromClause As String, ByVal joinList As TableJoinList, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			If IsNothing(fromClause) Then Throw New System.ArgumentNullException("fromClause")

			Dim resultStr As New System.Text.StringBuilder(100)

			resultStr.Append(fromClause)

			Dim aliasStmt As String
			Dim joinStmts As System.Text.StringBuilder
			Dim joinStmtsList As ArrayList
			If Not IsNothing(joinList) AndAlso joinList.Count > 0 Then

				For Each aliasStmt In joinList.GetTableAliasStatmentKeys

					If resultStr.Length > 0 Then resultStr.Append(" ")

					joinStmts = New System.Text.StringBuilder(100)

					joinStmtsList = joinList.GetJoinStatmentsList(aliasStmt)

					If Not IsNothing(joinStmtsList) Then

						For Each joinStmt As String In joinStmtsList
							If Len(Trim(joinStmt)) > 0 Then

								' Several conditions for the same join are each put in parentheses
								' and joined with AND. A condition that already starts with "("
								' and ends with ")" is used as is.
								If joinStmts.Length > 0 Then joinStmts.Append(" AND ")

								If joinStmt.StartsWith("(", StringComparison.InvariantCulture) AndAlso joinStmt.EndsWith(")") Then
									joinStmts.Append(joinStmt)
								Else
									joinStmts.Append("(")
									joinStmts.Append(joinStmt)
									joinStmts.Append(")")
								End If
							End If
						Next
					End If

					resultStr.Append(aliasStmt)

					If Len(Trim(joinStmts.ToString())) > 0 Then

						resultStr.Append(" ON ")
						Dim joinStmtsStr As String = joinStmts.ToString()

						If joinStmtsStr.StartsWith("(", StringComparison.InvariantCulture) AndAlso joinStmtsStr.EndsWith(")") Then
							resultStr.Append(joinStmtsStr)
						Else
							resultStr.Append("(")
							resultStr.Append(joinStmtsStr)
							resultStr.Append(")")
						End If
					End If

					' On Access, every join wraps everything built so far in parentheses. Two
					' joins give "((from join1 ON (c1)) join2 ON (c2))".
					Select Case adapterType
						Case AdapterMetaData.SQLAdapterType.Access
							resultStr.Insert(0, "(")
							resultStr.Append(")")
					End Select
				Next
			End If

			Return resultStr.ToString()
		End Function

		''' <summary>
		''' returns a sql function call string. 
		''' For example. Count(TableName.ColumnName)
		''' </summary>
		''' <param name="operationStr">The function name... Count, Avg, etc..</param>
		''' <returns></returns>
		Public Shared Function GetSQLQualifiedIdentifierWithOperator(ByVal operationStr As String) As String

			' IIF and CASE get templates that repeat the operand. For example, (CASE When [t].[c]
			' = '' Then null Else [t].[c] End), or IIF([t].[c] = '', null, [t].[c]) on Access.
			Select Case operationStr
				Case "IIF"
					Return SQLQualifiedIdentifierWithAccessCaseOperator
				Case "CASE"
					Return SQLQualifiedIdentifierWithStandardCaseOperator
				Case Else
					Return SQLQualifiedIdentifierWithOperator
			End Select
		End Function

		''' <summary>
		''' This returns Nothing for every non-Oracle adapter and every other type. Callers then use
		''' the plain identifier.
		''' </summary>
		Public Shared Function GetColumnTypeConversionFormatString(ByVal dbType As String, ByVal includeTableName As Boolean, ByVal includeColumnName As Boolean, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
			' Currently, only casting native Oracle Float types to Number
			If adapterType = AdapterMetaData.SQLAdapterType.Oracle Then
				Select Case dbType
					Case "BINARY_FLOAT", "BINARY_DOUBLE"
						If includeTableName Then
							Return "CAST({0}.{1} AS NUMBER)"
						Else
							Return "CAST({0} AS NUMBER)"
						End If

					Case "XMLTYPE"
						If includeTableName Then
							Return "CAST({0}.{1} AS VARCHAR2(4000))"
						Else
							Return "CAST({0} AS VARCHAR2(4000))"
						End If
				End Select
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Unlisted types are returned unchanged.
		''' </summary>
		Public Shared Function GetOracleParameterType(ByVal dbType As String) As String
			' Currently, only casting native Oracle Float types to Number
			Select Case dbType
				Case "BINARY_FLOAT", "BINARY_DOUBLE"
					Return "NUMBER"
				Case "XMLTYPE"
					Return "VARCHAR2"
			End Select
			Return dbType
		End Function

	End Class
End Namespace
