' Builds dialect-specific SQL text and ADO.NET command parameters from the framework's table,
' column, filter and value objects, switching on the adapter type for Access, SQL Server and
' Oracle, with a few branches for MySQL and Other. Identifier quoting and escaping sit at the
' bottom: the column, table and FROM encoders wrap names through EncodeIdentifier, and the count,
' export, delete and joined-FROM builders assemble those pieces. EncodeSQLInsert and
' EncodeSQLUpdate fill an IDbCommand with parameters named by GetSqlParameterPrefix and
' GetSqlParameterName, so the WHERE text from GetPrimaryKeyString lines up with the values from
' SetPrimaryKeyParameters only because both derive names the same way. Other helpers turn literal
' values into SQL, copy reader rows into RecordValue objects, and wrap provider exceptions in
' messages for the user. All members are Shared and keep no state between calls; the only state a
' caller holds is the counter passed ByRef to GetColumnAlias.
Imports System
Imports System.Collections
Imports System.Globalization
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports System.Text
Imports System.Text.RegularExpressions

Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data.SqlProvider

''' <summary>
''' Shared-only helper class: every method derives its output from its arguments, and many methods
''' throw NotImplementedException or ArgumentException for an adapter type they do not handle.
''' </summary>
Public Class RDbAdapterUtils
    ''' <summary>
    ''' EncodeIdentifier fills this with the adapter's opening quote, the escaped name and the
    ''' closing quote, giving [Order] on SQL Server or Order between double quotes on Oracle.
    ''' </summary>
    Friend Const SQLIdentifier As String = "{0}{1}{2}" ' {prepend}{identifier}{append}
    Friend Const SQLQualifiedIdentifier As String = "{0}.{1}"   ' {qualifier}.{identifier}
    ''' <summary>
    ''' With an operator from Encode(operation) this gives, for example, UPPER([c].[Name]), or -1 *
    ''' ([c].[Name]) for Negate, because that encoding ends in a multiplication.
    ''' </summary>
    Friend Const SQLQualifiedIdentifierWithOperator As String = "{0}({1}.{2})" ' {operator}({qualifier}.{identifier})
    ''' <summary>
    ''' {0} receives IIF and the qualified column is used twice, giving IIF([c].[Name] = '', null,
    ''' [c].[Name]) so an empty string reads as null.
    ''' </summary>
    Friend Const SQLQualifiedIdentifierWithAccessCaseOperator As String = "{0}({1}.{2} = '', null, {1}.{2})" ' Empty String/Decimal Op for Access with IIF
    ''' <summary>
    ''' {0} receives CASE, giving (CASE When [c].[Name] = '' Then null Else [c].[Name] End), with
    ''' the column referenced in both the test and the else branch.
    ''' </summary>
    Friend Const SQLQualifiedIdentifierWithStandardCaseOperator As String = "({0} When {1}.{2} = '' Then null Else {1}.{2} End)" ' Empty String/Decimal Op for Oracle, SQL Server using CASE
    Friend Const SQLIdentifierAliased As String = "{0} AS {1}"      ' {identifier} AS {alias}
    Friend Const SQLExpressionWithOperator As String = "{0}({1})"   ' {operator}({expression})
    ''' <summary>
    ''' EncodeFromClause fills this with the encoded table and its encoded alias, separated by one
    ''' space.
    ''' </summary>
    Friend Const SQLFromExpression As String = "{0} {1}"           '{table} {tableAlias}
    ''' <summary>
    ''' Marker value for a table alias. When an IdentifierAliasInfo carries it as CurrentTableAlias,
    ''' Encode returns the column without a table qualifier. EncodeDeleteQuery hands this marker to
    ''' the filter before generating its WHERE text, and the DELETE it builds names the table
    ''' without an alias.
    ''' </summary>
    Friend Const SQLDoNotUseTableAlias As String = "_ISD_DO_NOT_USE_TABLE_ALIAS_"

    ''' <summary>
    ''' Pattern for generated column aliases: GetColumnAlias fills {0} with the caller's running
    ''' index, so index 0 gives ISD_UK_COLUMN_ALIAS_0.
    ''' </summary>
    Protected Const SQLUniqueColumnAlias As String = "ISD_UK_COLUMN_ALIAS_{0}"


    ' SqlQueryStr is of the form:
    '   FROM_PART [ WHERE_PART ] [ ORDER_BY_PART ]
    '
    '   1: INSERT INTO TABLE_NAME (COLUMN_NAMES) VALUES (COLUMN_VALUES) [ SQL_IDENTITY ]
    '   String.Format("SqlQueryStr", New Object() {TABLE_NAME, "COLUMN_NAMES", "COLUMN_VALUES", SQL_IDENTITY})
    Friend Const SQLInsertExpression As String = "INSERT INTO {0} ({1}) VALUES({2}) {3}"

    '   2: UPDATE TABLE_NAME SET (COLUMN_NAMES) WHERE [[FILTERS][JOIN_COUNTERS]] [ORDER_BY_PART]
    '   String.Format("SqlQueryStr", New Object() {TABLE_NAME, "COLUMN_NAMES", [FILTER] [ORDER_BY_CLAUSE]})
    Friend Const SQLUpdateExpression As String = "UPDATE {0} SET {1} WHERE {2}"

    '   3: DELETE FROM TABLE_NAME WHERE [[FILTERS][JOIN_COUNTERS]]
    '   String.Format("SqlQueryStr", New Object() {TABLE_NAME, [FILTER] [ORDER_BY_CLAUSE]})
    Friend Const SQLDeleteExpression As String = "DELETE FROM {0} {1}"


    '   4: SELECT COUNT(number of fields) FROM TABLE_NAME WHERE [[FILTERS][JOIN_COUNTERS]]
    '   String.Format("SqlQueryStr", New Object() {TABLE_NAME, [FILTER]})
    Friend Const SQLCountQueryExpression As String = "  SELECT COUNT(*) FROM {0} {1} "
    ''' <summary>
    ''' Distinct rows are counted through a derived table. {3} is the name that derived table
    ''' receives, passed in by EncodeCountQuery as subQueryAlias, because SQL Server requires a
    ''' derived table in FROM to be named.
    ''' </summary>
    Friend Const SQLDistinctCountQueryExpression As String = " SELECT COUNT(*) FROM ( SELECT DISTINCT {0} FROM {1} {2} ) {3} "


    '   5: SELECT Column List {0} FROM TableList {1} WHERE JoinLogic {2} Filter Logic {3} ORDER BY ORDER BY clause {4}
    Friend Const SQLGeneralOnePassRecordValuesQueryExpression As String = "SELECT {0} {1} FROM {2} {3} {4} "


    Friend Const SQLGeneralRecordValuesUnionQuery As String = "SELECT {0} FROM ( {1} UNION {2} )" ' SELECT {column list} FROM ( {subFirstQuery} UNION {subSecondQuery} )
    Friend Const SQLGeneralSubRecordValuesQuery As String = "SELECT {0} {1} FROM ( {2} ) {3} {4} {5}" '  SELECT {distinct} {tableAlias}.* FROM ( {innerSqlQuery} ) {tableAlias} {joinClause} {orderByClause}


    ' Currently has the same encoding for SQL as for Access
    Public Shared Function GetAppend(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' Closing quote paired with GetPrepend: SQL Server and Access close with ']' and Oracle
        ' with a double quote. MySQL and Other throw NotImplementedException, so EncodeIdentifier
        ' cannot be used for them.
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
                Return "]"
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return """"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Opening quote matching GetAppend; both must agree for every adapter, or the quoted
    ''' identifier is left unbalanced.
    ''' </summary>
    Public Shared Function GetPrepend(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access, AdapterMetaData.SQLAdapterType.SQLServer
                Return "["
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return """"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Maps an operation to the SQL function name that goes in front of a parenthesised column.
    ''' Only Lower, Upper and EmptyStrToNull vary by adapter: LCASE, UCASE and IIF on Access, and
    ''' LOWER, UPPER and CASE elsewhere. None gives an empty string, and Negate gives -1 * followed
    ''' by a space, which reads as a multiplication once the parentheses follow.
    ''' </summary>
    Public Shared Function Encode(ByVal operation As SqlBuilderColumnOperation.OperationType, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case operation
            Case SqlBuilderColumnOperation.OperationType.Average
                Return "AVG"
            Case SqlBuilderColumnOperation.OperationType.Count
                Return "COUNT"
            Case SqlBuilderColumnOperation.OperationType.Lower
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        Return "LCASE"
                    Case Else
                        Return "LOWER"
                End Select
            Case SqlBuilderColumnOperation.OperationType.Max
                Return "MAX"
            Case SqlBuilderColumnOperation.OperationType.Min
                Return "MIN"
            Case SqlBuilderColumnOperation.OperationType.None
                Return ""
            Case SqlBuilderColumnOperation.OperationType.Sum
                Return "SUM"
            Case SqlBuilderColumnOperation.OperationType.Upper
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        Return "UCASE"
                    Case Else
                        Return "UPPER"
                End Select
            Case SqlBuilderColumnOperation.OperationType.Negate
                Return "-1 * "
            Case SqlBuilderColumnOperation.OperationType.EmptyStrToNull
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        Return "IIF"
                    Case Else
                        Return "CASE"
                End Select
            ' Any enum value not listed raises ArgumentException rather than producing SQL with a
            ' missing operator.
            Case Else
                Throw New System.ArgumentException("operation")
        End Select
    End Function

    ''' <summary>
    ''' Returns True for Sum, Count, Average, Min and Max, and also for Upper and Lower; None,
    ''' Negate, EmptyStrToNull and any other value return False.
    ''' </summary>
    Shared Function IsGroupOpertaion(ByVal operation As SqlBuilderColumnOperation.OperationType) As Boolean
        Select Case operation
            Case SqlBuilderColumnOperation.OperationType.Sum, _
                SqlBuilderColumnOperation.OperationType.Count, _
                SqlBuilderColumnOperation.OperationType.Average, _
                SqlBuilderColumnOperation.OperationType.Min, _
                SqlBuilderColumnOperation.OperationType.Max, _
                SqlBuilderColumnOperation.OperationType.Upper, _
                SqlBuilderColumnOperation.OperationType.Lower
                Return True
        End Select
        Return False
    End Function

    Public Shared Function EncodeIdentifier(ByVal name As String, _
                                         ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' Escaping happens before the quotes are added, so on SQL Server the name a]b becomes
        ' [a]]b], while on Oracle the name is placed between double quotes unchanged.
        Return String.Format(SQLIdentifier, GetPrepend(adapterType), CleanSQLIdentifier(name, adapterType), GetAppend(adapterType))
    End Function

    Public Shared Function CleanSQLIdentifier(ByVal name As String, _
                                          ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access, AdapterMetaData.SQLAdapterType.SQLServer
                ' Doubling ']' keeps a closing bracket inside the name from ending the bracketed
                ' identifier early.
                Return name.Replace("]", "]]")
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return name
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    Public Shared Function CleanSQLIdentifierForStoredProcedure(ByVal name As String, _
                                          ByVal adapterType As AdapterMetaData.SQLAdapterType) As String

        ' Bracket escaping is applied first, then single quotes are doubled for Access and SQL
        ' Server, so O'Brien] becomes O''Brien]]. The result can therefore sit inside a quoted
        ' string literal as well as inside brackets.
        Dim cleaned As String = CleanSQLIdentifier(name, adapterType)
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access, AdapterMetaData.SQLAdapterType.SQLServer
                Return cleaned.Replace("'", "''")
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return cleaned
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    Public Shared Function EncodeIdentifierForStoredProcedure(ByVal name As String, _
                                         ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Return String.Format(SQLIdentifier, GetPrepend(adapterType), CleanSQLIdentifierForStoredProcedure(name, adapterType), GetAppend(adapterType))
    End Function

    ''' <summary>
    ''' Builds the SELECT-list text for one column. The name is the alias-info column alias when
    ''' that is non-blank, otherwise the column's InternalName. The qualifier is the alias-info
    ''' table alias when non-blank, otherwise the column's PhysicalTableAlias. An operation wraps
    ''' the qualified name, and an output alias adds AS. For example, on SQL Server, InternalName
    ''' Name, PhysicalTableAlias c, operation Upper and output alias N give UPPER([c].[Name]) AS
    ''' [N].
    ''' </summary>
    Public Shared Function Encode(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal operation As SqlBuilderColumnOperation.OperationType, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim str As String = ""
        Dim columnIdentifier As String
        ' In all three alias checks, a blank or whitespace-only alias counts as absent.
        If aliasInfo IsNot Nothing AndAlso aliasInfo.CurrentColumnAlias IsNot Nothing AndAlso aliasInfo.CurrentColumnAlias.Trim() <> "" Then
            columnIdentifier = EncodeIdentifier(aliasInfo.CurrentColumnAlias, adapterType)
        Else
            columnIdentifier = EncodeIdentifier(col.InternalName, adapterType)
        End If
        str = columnIdentifier

        ' Include ALIAS in front of the column name only if SQLDoNotUseTableAlias is not specified
        If aliasInfo Is Nothing OrElse aliasInfo.CurrentTableAlias <> SQLDoNotUseTableAlias Then

            Dim physicalTableAlias As String
            If aliasInfo IsNot Nothing AndAlso aliasInfo.CurrentTableAlias IsNot Nothing AndAlso aliasInfo.CurrentTableAlias.Trim <> "" Then
                physicalTableAlias = EncodeIdentifier(aliasInfo.CurrentTableAlias, adapterType)
            Else
                physicalTableAlias = EncodeIdentifier(col.PhysicalTableAlias, adapterType)
            End If

            If operation = SqlBuilderColumnOperation.OperationType.None Then
                ' SELECT COLUMN.ImageCode FROM (Image as COLUMN LEFT JOIN ImageCategory ON ...)
                str = String.Format(SQLQualifiedIdentifier, physicalTableAlias, columnIdentifier)
            Else
                Dim operationStr As String = Encode(operation, adapterType)
                Dim sqlQualifiedIdentifierFormatString As String
                ' The template is chosen from the encoded operator name rather than from the enum;
                ' see GetSQLQualifiedIdentifierWithOperator.
                sqlQualifiedIdentifierFormatString = GetSQLQualifiedIdentifierWithOperator(operationStr)
                str = String.Format(sqlQualifiedIdentifierFormatString, operationStr, physicalTableAlias, columnIdentifier)
            End If
        End If

        ' Include AS in front of the column name only if an Alias was explicitly provided
        If aliasInfo IsNot Nothing AndAlso aliasInfo.ColumnOutputAlias IsNot Nothing AndAlso aliasInfo.ColumnOutputAlias.Trim() <> "" Then
            str = String.Format(SQLIdentifierAliased, str, EncodeIdentifier(aliasInfo.ColumnOutputAlias, adapterType))
        End If

        Return str
    End Function

    ''' <summary>
    ''' Returns owner.table when both owner and name are non-blank, and just the table when only the
    ''' name is set. It returns an empty string when the name is blank or tableDef is Nothing, even
    ''' if an owner is present. For example, on SQL Server, owner dbo and name Orders give
    ''' [dbo].[Orders].
    ''' </summary>
    Public Shared Function Encode(ByVal tableDef As TableDefinition, _
                                   ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim str As String = ""

        Dim owner As String = Nothing
        If (tableDef IsNot Nothing) AndAlso (tableDef.Owner IsNot Nothing) AndAlso (tableDef.Owner.Trim <> "") Then
            owner = EncodeIdentifier(tableDef.Owner, adapterType)
        End If

        Dim table As String
        If (tableDef IsNot Nothing) AndAlso (tableDef.Name IsNot Nothing) AndAlso (tableDef.Name.Trim <> "") Then
            table = EncodeIdentifier(tableDef.Name, adapterType)
        End If

        If IsNothing(owner) AndAlso Not IsNothing(table) Then
            'SELECT ImageCategory.ImageCode FROM ImageCategory
            'SELECT * FROM ImageCategory
            str = table
        ElseIf Not IsNothing(owner) AndAlso Not IsNothing(table) Then
            str = String.Format(SQLQualifiedIdentifier, owner, table)
        End If

        Return str
    End Function


#Region "DateTime Methods"

    ''' <summary>
    ''' Name of the function that formats a date as text. Oracle returns an empty string, and MySQL
    ''' and Other throw NotImplementedException.
    ''' </summary>
    Public Shared Function GetDateToStringFunction(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return "FORMAT"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return "CONVERT"
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ""
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Name of the text-to-date function. ConvertStringToDateSQL uses it to build the call and
    ''' IsDateConversionExpression uses it to detect that call, so the two stay in step.
    ''' </summary>
    Public Shared Function GetStringToDateFunction(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return "CDATE"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return "CONVERT"
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ""
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Wraps an already formatted date string in the adapter's conversion call: Access gives
    ''' CDATE('value') and SQL Server gives CONVERT(DateTime, 'value', 21). Style 21 matches the
    ''' yyyy-MM-dd HH:mm:ss.fff text from GetOdbcCanonicalDateFormatSpecifier. Oracle yields an
    ''' empty string. The value is not quoted any further, so it must not contain a single quote.
    ''' </summary>
    Public Shared Function ConvertStringToDateSQL(ByVal finalValue As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return String.Format("{0}('{1}')", GetStringToDateFunction(adapterType), finalValue)
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return String.Format("{0}(DateTime, '{1}', {2})", GetStringToDateFunction(adapterType), finalValue, GetSQLFormatSpecifier(adapterType))
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ""
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Recognises text produced by ConvertStringToDateSQL with a case-insensitive prefix test for
    ''' the function name plus '('. On SQL Server any CONVERT( call matches, and on Oracle the name
    ''' is empty, so the test is only whether the text starts with '('. Nothing or blank input
    ''' returns False.
    ''' </summary>
    Public Shared Function IsDateConversionExpression(ByVal sqlExpression As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
        If sqlExpression Is Nothing OrElse sqlExpression.Trim = "" Then Return False
        Dim pattern As String = GetStringToDateFunction(adapterType) + "("
        Return StringUtils.InvariantUCase(sqlExpression).StartsWith( _
            StringUtils.InvariantUCase(pattern))
    End Function

    ''' <summary>
    ''' Format strings for Date.ToString that match what the adapter's conversion call expects. SQL
    ''' Server keeps milliseconds and Access does not; MySQL, Oracle and Other get an empty format.
    ''' </summary>
    Public Shared Function GetOdbcCanonicalDateFormatSpecifier(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim adapterDateFormat As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return "yyyy-MM-dd HH:mm:ss"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return "yyyy-MM-dd HH:mm:ss.fff"
            Case AdapterMetaData.SQLAdapterType.MySQL
                Return ""
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ""
            Case AdapterMetaData.SQLAdapterType.Other
                Return ""
        End Select
        Return adapterDateFormat
    End Function

    ''' <summary>
    ''' SQL Server returns the CONVERT style number 21 rather than a .NET pattern. The Access
    ''' pattern is not read by ConvertStringToDateSQL, whose Access branch passes no style argument.
    ''' </summary>
    Public Shared Function GetSQLFormatSpecifier(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim formatStr As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                'YYYY-MM-DD hh:mm:ss
                Return "yyyy-MM-dd HH:mm:ss"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return "21"
            Case AdapterMetaData.SQLAdapterType.MySQL
                Return ""
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ""
            Case AdapterMetaData.SQLAdapterType.Other
                Return ""
        End Select
        Return formatStr
    End Function

#End Region

    ''' <summary>
    ''' Wraps a SQL expression in the adapter's upper-case function so that comparisons ignore case,
    ''' unless case cannot matter for that expression. The tests run on a copy with one outer pair
    ''' of parentheses removed, but the result always uses the original text. Examples on SQL
    ''' Server: [c].[Name] becomes UPPER([c].[Name]) and N'abc' becomes UPPER(N'abc'), while N'123',
    ''' 42, NULL and a CONVERT(...) call come back unchanged.
    ''' </summary>
    Public Shared Function ToCaseInsensitiveSql(ByVal sqlExpression As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' Nothing throws ArgumentNullException and an empty string throws
        ' ArgumentOutOfRangeException, so callers must always pass some text.
        If IsNothing(sqlExpression) Then
            Throw New System.ArgumentNullException("sqlExpression")
        ElseIf Len(sqlExpression) < 1 Then
            Throw New System.ArgumentOutOfRangeException("sqlExpression", sqlExpression, Nothing)
        End If

        Dim value As String = sqlExpression
        ' Only a single outer pair is removed, so ((x)) is tested as (x).
        If value.StartsWith("(") AndAlso value.EndsWith(")") Then
            value = value.Substring(1, value.Length - 2)
        End If

        ' 1     'NULL'      NULL    UCase(sqlExpression = 'NULL')
        ' ''    'N'''''     N''''    "N'" & var & "'"
        'Else   'VALUE'     UCase('VALUE')                     "UCase(" & var & ")" &

        If StringUtils.InvariantUCase(value) = "NULL" Then
            Return sqlExpression
        ElseIf value.Equals("N''") OrElse value.Equals("''") Then
            Return sqlExpression
        ElseIf IsNumeric(value) Then
            Return sqlExpression
        ElseIf RDbAdapterUtils.IsDateConversionExpression(value, adapterType) Then
            Return sqlExpression
        ElseIf value.StartsWith("N'") AndAlso value.EndsWith("'") Then
            ' Strips the leading N' and the trailing quote, so N'a1' is tested as a1. If the
            ' lower- and upper-case forms of that text match, it has no cased letters and is
            ' returned as is; otherwise control falls through to the wrapping at the end.
            Dim literalString As String = value.Substring(2, value.Length - 3)
            If String.Equals(StringUtils.InvariantLCase(literalString), StringUtils.InvariantUCase(literalString)) Then
                Return sqlExpression
            End If
        ElseIf value.StartsWith("0x") Then
            ' Binary column checking
            Return sqlExpression
        ElseIf value.StartsWith("'") AndAlso sqlExpression.EndsWith("'") Then
            ' Here the whole quoted text, quotes included, is compared in both cases; quotes have
            ' no case, so the outcome matches testing only the inner text.
            If String.Equals(StringUtils.InvariantLCase(value), StringUtils.InvariantUCase(value)) Then
                ' The string has no letters that change case.
                Return sqlExpression
            End If
        End If

        ' Upper is encoded per adapter, so the wrapper is UCASE(...) on Access and UPPER(...)
        ' everywhere else.
        Dim op As String = Encode(SqlBuilderColumnOperation.OperationType.Upper, adapterType)
        Return String.Format(SQLExpressionWithOperator, op, sqlExpression)
    End Function

    ''' <summary>
    ''' Turns a string into a quoted SQL literal by doubling embedded single quotes; Nothing or an
    ''' empty string becomes the keyword NULL instead of ''. For example, it's becomes 'it''s', and
    ''' on SQL Server N'it''s'. Access, Oracle, MySQL and Other keep the plain quoted form.
    ''' </summary>
    Public Shared Function Encode(ByVal operand As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        If Len(operand) < 1 Then Return "NULL"

        Const quote As Char = "'"

        Dim str As String = quote & operand.Replace(quote, quote & quote) & quote

        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.SQLServer
                ' N
                '     This is defined as Nvarchar
                '     Values passed will be unicode in database
                str = "N" + str


                ' Line breaks are moved out of the literal into CHAR calls joined with +. CRLF
                ' pairs are replaced first, so the lone CR and LF passes see only unpaired
                ' characters. For example, a CRLF b gives N'a'+CHAR(13)+CHAR(10)+N'b'.
                If str.IndexOfAny(vbCrLf.ToCharArray) >= 0 Then
                    str = str.Replace(vbCrLf, "'+CHAR(13)+CHAR(10)+N'")
                    str = str.Replace(vbCr, "'+CHAR(13)+N'")
                    str = str.Replace(vbLf, "'+CHAR(10)+N'")
                    ' A break at either end leaves an empty N'' piece, which is trimmed here. So
                    ' CRLF b gives CHAR(13)+CHAR(10)+N'b' rather than an expression starting with
                    ' N''+.
                    If str.StartsWith("N''+") Then str = str.Substring("N''+".Length)
                    If str.EndsWith("+N''") Then str = str.Substring(0, str.Length - "+N''".Length)
                End If


            Case AdapterMetaData.SQLAdapterType.Access
            Case AdapterMetaData.SQLAdapterType.Oracle
            Case AdapterMetaData.SQLAdapterType.MySQL
            Case AdapterMetaData.SQLAdapterType.Other
            ' The adapters listed above keep the plain literal; any other value raises
            ' ArgumentException.
            Case Else
                Throw New System.ArgumentException("adapterType")
        End Select
        Return str
    End Function

    ''' <summary>
    ''' Formats the date with the adapter's canonical pattern in the invariant culture and hands the
    ''' text to ConvertStringToDateSQL. Date.MinValue is replaced by the first day of year 9999, in
    ''' whichever of the two formats matched. Oracle always ends as an empty string, because
    ''' ConvertStringToDateSQL returns one.
    ''' </summary>
    Public Shared Function Encode(ByVal operand As Date, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim finalValue As String
        ' For Oracle, MySQL and Other the format is empty, which Date.ToString treats as its
        ' general format.
        Dim formatSpecifier As String = GetOdbcCanonicalDateFormatSpecifier(adapterType)
        ' Microsoft Access uses OLE automation where the baseDay =>  12/30/1899
        ' So, when the date is '1/1/0001 ' in .Net, if we convert it into OLEDate
        ' the result will be invalid null date. To avoid this error we set the base
        ' day to '1/1/9999'. If it is less than '1/1/1001' then Access database
        ' does not play well; because Access does the reference date from 1899 and
        ' to convert current date to OLEDate, Access will convert (current date - 1899) 
        ' to OLEDate. So if base date is less than 1001 then the result of (current date - 1899) 
        ' turns out to be greater than 999999.9999999 which is illegal. So, '01/01/0001' 
        ' is changed to '01/01/9999' not less than 1001 but as high as it will affect 
        ' nobody in GalvaVik application
        finalValue = operand.ToString(formatSpecifier, CultureInfo.InvariantCulture)
        ' If a Date has no Date value then the value returned by String.Format above
        ' will be 0001-01-01 00:00:00.000 which is an invalid value for SQL Server
        ' hence, change it to valid '9999-01-01 00:00:00.000'
        If finalValue = "0001-01-01 00:00:00.000" Then
            ' Only the SQL Server format has milliseconds, so the Access form of Date.MinValue is
            ' matched separately below. The SQL Server datetime type starts
            ' in 1753, so year 1 cannot be stored.
            finalValue = "9999-01-01 00:00:00.000"
        ElseIf finalValue = "0001-01-01 00:00:00" Then
            finalValue = "9999-01-01 00:00:00"
        End If
        Return ConvertStringToDateSQL(finalValue, adapterType)
    End Function

    Public Shared Function Encode(ByVal operand As Long, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' The invariant culture keeps digit grouping and culture-specific signs out of the
        ' literal.
        Return operand.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Encode(ByVal operand As Double, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' NaN has no SQL literal, so it becomes NULL. The R format round-trips other values, so
        ' 0.1 is written as 0.1.
        If Double.IsNaN(operand) Then
            Return "NULL"
        End If
        Return operand.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Encode(ByVal operand As Decimal, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' Up to 30 optional decimal places keep every stored digit while dropping trailing zeros,
        ' so 1.50 gives 1.5 and 2.00 gives 2. The invariant culture makes the decimal separator a
        ' period.
        Return operand.ToString("0.##############################", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Encode(ByVal operand() As Byte, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Return BinaryColumn.ToHexString(operand)
    End Function

    Public Shared Function Encode(ByVal operand As Guid, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' A Guid goes through the same path as a byte array, in the byte order produced by
        ' Guid.ToByteArray.
        Return Encode(operand.ToByteArray, adapterType)
    End Function

#Region "Explicit Casting Expressions"
    ''' <summary>
    ''' Prepares a LIKE operand so its wildcards match literally, using backslash as the escape
    ''' character. With bEncodeOperand set, the operand is a plain value and is escaped here.
    ''' Without it, the operand is a SQL expression, and nested REPLACE calls do the escaping when
    ''' the query runs. On Access, a plain value with special characters throws, and an expression
    ''' passes through unchanged.
    ''' </summary>
    Public Shared Function EscapeLikeExpression(ByVal operand As String, ByVal bEncodeOperand As Boolean, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim value As String
        value = operand
        If bEncodeOperand Then
            Dim needsEscape As Boolean = False
            ' '[' counts as special only on SQL Server, where it opens a character class in LIKE
            ' patterns; '\', '_' and '%' count for every adapter.
            If operand.IndexOfAny("\_%".ToCharArray) >= 0 OrElse (adapterType = AdapterMetaData.SQLAdapterType.SQLServer AndAlso operand.IndexOf("["c) >= 0) Then
                needsEscape = True
            End If

            If needsEscape Then
                ' Asumming operand does not have any escape characters, convert the operand appropriately
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        Throw New System.ArgumentOutOfRangeException("Cannot used escape characters in search string in Access database.")
                    Case AdapterMetaData.SQLAdapterType.Other, AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
                        ' Backslashes are doubled first; otherwise the backslashes added for the
                        ' other characters would be doubled too. For example, 50%_off becomes
                        ' 50\%\_off.
                        value = operand.Replace("\", "\\")
                        If adapterType = AdapterMetaData.SQLAdapterType.SQLServer Then value = value.Replace("[", "\[")
                        value = value.Replace("_", "\_")
                        value = value.Replace("%", "\%")
                    Case Else
                        Throw New System.ArgumentException("adapterType")
                End Select
            End If
        Else
            Select Case adapterType
                Case AdapterMetaData.SQLAdapterType.Access
                    ' Skipping escape characters for Access
                Case AdapterMetaData.SQLAdapterType.Other, AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
                    ' This SQL version escapes '[' for every non-Access adapter, unlike the value
                    ' branch. It applies the replacements in the same order, with backslash first.
                    value = String.Format("Replace(Replace(Replace(Replace({0}, '\', '\\'), '[', '\['), '_', '\_'), '%', '\%')", operand)
                Case Else
                    Throw New System.ArgumentException("adapterType")
            End Select
        End If
        Return value
    End Function

    ''' <summary>
    ''' Only OleDbType.LongVarChar is accepted; any other type throws ArgumentOutOfRangeException.
    ''' SQL Server, MySQL and Other wrap the operand as Cast(x As nvarchar(4000)), while Access and
    ''' Oracle return it unchanged.
    ''' </summary>
    Public Shared Function ExplicitlyCastExpression(ByVal operand As String, ByVal toType As OleDbType, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim value As String
        value = operand
        Select Case toType
            Case OleDbType.LongVarChar
                ' Convert the database query result to string datatype (CAST(expression AS nvarchar))
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                    Case AdapterMetaData.SQLAdapterType.Other, AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.MySQL
                        value = String.Format("Cast({0} As nvarchar(4000))", operand)
                    Case AdapterMetaData.SQLAdapterType.Oracle
                        ' Skipping this, need to figure out how to do this on Oracle.
                    Case Else
                        Throw New System.ArgumentException("adapterType")
                End Select
            Case Else
                Throw New System.ArgumentOutOfRangeException("Operation not supported.")
        End Select
        Return value
    End Function
#End Region


    Public Shared Function IsEmptyStringEqualsNull(ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
        ' Note that the empty string tert is actually equal to NULL in some relational database.
        ' SqlServer:
        '   creates table mytable (myvalue nvarchar(10))
        '   insert into mytable (myvalue)
        '   values (N'')
        '   select * from mytable where myvalue is null 
        ' In Access, the '' string comparison to NULL always return NO when using equal to (=),
        ' We need to use the IIF(something="", IsNULL, something) operator instead
        ' In Oralce and SqlServer, we use CASE operator to evaluate the empty string.
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
                Return True
            Case AdapterMetaData.SQLAdapterType.Other, AdapterMetaData.SQLAdapterType.Oracle, AdapterMetaData.SQLAdapterType.MySQL
                Return False
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Value parameters start with p_ and key parameters with pk_. This lets UPDATE bind a changed
    ''' key column in SET and its old value in WHERE under different names. SQL Server and Access
    ''' use @ and Oracle uses :. Any other adapter type reaches End Function and gets Nothing.
    ''' </summary>
    Public Shared Function GetSqlParameterPrefix(ByVal adapterType As AdapterMetaData.SQLAdapterType, ByVal isPkParameter As Boolean) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
                Return CStr(IIf(isPkParameter, "@pk_", "@p_"))
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return CStr(IIf(isPkParameter, ":pk_", ":p_"))
        End Select
    End Function

    ''' <summary>
    ''' Access and SQL Server share the SQL Server naming rules, Oracle adds a length cap, and any
    ''' other adapter type reaches End Function and gets Nothing.
    ''' </summary>
    Public Shared Function GetSqlParameterName(ByVal name As String, ByVal paramIndex As Integer, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.SQLAdapterType.Access
                Return GetSQLServerParameterName(name, paramIndex)
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return GetOracleParameterName(name, paramIndex)
        End Select
    End Function

    ''' <summary>
    ''' Turns a column name into a legal parameter name. The name is trimmed, every character other
    ''' than a letter, digit or underscore becomes an underscore, a leading digit gets an underscore
    ''' in front, and runs of underscores collapse to one. If anything was replaced or collapsed,
    ''' the column index is appended, so names that collapse alike stay distinct. For example, Order
    ''' Date at index 3 gives Order_Date_p3_.
    ''' </summary>
    Private Shared Function GetSQLServerParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
        If IsNothing(name) Then
            Throw New System.ArgumentNullException("name")
        End If

        Dim converted As Boolean = False
        ' A name that is blank after trimming leaves an empty array, and the Chars(0) read below
        ' then throws.
        Dim chars() As Char = name.Trim.ToCharArray
        For index As Integer = 0 To chars.Length - 1
            If Not Char.IsLetterOrDigit(chars(index)) AndAlso chars(index) <> "_" Then
                chars(index) = "_"c
                converted = True
            End If
        Next
        Dim paramName As String = New String(chars)

        ' Prepending the underscore does not set converted, so 2nd becomes _2nd with no index
        ' suffix.
        If Char.IsDigit(paramName.Chars(0)) Then
            paramName = "_" & paramName
        End If

        ' Replace runs until no double underscore remains; a__b is reduced to a_b and marked as
        ' converted.
        While paramName.IndexOf("__") >= 0
            converted = True
            paramName = paramName.Replace("__", "_") ' Replace all __ with _
        End While

        ' A name made only of underscores gets Field appended. A lone - first becomes _, then
        ' _Field, and at index 0 it ends as _Field_p0_.
        If paramName.Replace("_", "").Length < 1 Then
            ' String has 0 languages (empty) or non-latin language alphabets
            paramName = paramName & "Field"
        End If

        If converted Then
            If Not paramName.EndsWith("_") Then
                paramName = paramName & "_"
            End If
            paramName = paramName & "p" & paramIndex & "_"
        Else
            ' An unconverted name ending in a digit and an underscore gets a second underscore. So
            ' Qty1_ becomes Qty1__, which does not end the way a generated p<index>_ suffix does.
            If paramName.EndsWith("_") AndAlso Char.IsDigit(paramName.Chars(paramName.Length - 2)) Then
                paramName = paramName & "_"
            End If
        End If

        Return paramName
    End Function

    ''' <summary>
    ''' Applies the SQL Server rules, then shortens any name over 28 characters to 28 by cutting it
    ''' and appending the column index. A 35-character name at index 12 keeps 26 characters and ends
    ''' in 12. The : and p_ or pk_ prefix added by callers is not part of this count.
    ''' </summary>
    Private Shared Function GetOracleParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
        Dim paramName As String = GetSQLServerParameterName(name, paramIndex)

        Const MAX_PARAMETER_LENGTH As Integer = 28 ' Actually 30
        If paramName.Length > MAX_PARAMETER_LENGTH Then
            paramName = paramName.Substring(0, MAX_PARAMETER_LENGTH - paramIndex.ToString.Length)
            paramName = paramName & paramIndex.ToString
        End If
        Return paramName
    End Function


    ''' <summary>
    ''' Fills myCommand with an INSERT for one record and its parameters. recVal.ColumnValues and
    ''' columnsChanged are read by each column's position in table.ColumnList, so both must be laid
    ''' out in that order. hasIdentityColumn is only ever set to True here, so the caller must start
    ''' it at False. A column is left out when it is read-only or when it is empty and only the
    ''' database supplies a default. Sequence-driven identity columns are always included.
    ''' </summary>
    Public Shared Sub EncodeSQLInsert(ByVal myCommand As IDbCommand, _
                               ByVal myConnection As IDbConnection, _
                     ByVal table As TableDefinition, _
                     ByVal recVal As RecordValue, _
                     ByVal columnsChanged() As Boolean, _
                     ByVal generationArgs As SqlGenerationArgs, _
                     ByRef hasIdentityColumn As Boolean)
        If generationArgs Is Nothing Then
            Throw New System.ArgumentNullException("generationArgs")
        End If

        Dim adapterType As AdapterMetaData.SQLAdapterType = generationArgs.Adapter.AdapterMetaData.AdapterType


        Dim column As BaseColumn

        Dim builder As New StringBuilder
        Dim value As Object
        Dim p As IDataParameter
        Dim paramName As String
        Dim paramType As Object      ' Microsoft strongly typed constants
        Dim valueStr As New StringBuilder
        Dim identityGetter As New StringBuilder
        Dim columnCounter As Integer

        For Each column In table.ColumnList
            If column.IsIdentity Then
                hasIdentityColumn = True
            End If

            ' IndexOf returns the first matching position, and that same position also feeds the
            ' suffix of the parameter name.
            columnCounter = table.ColumnList.IndexOf(column)

            value = recVal.ColumnValues(columnCounter)
            If value IsNot Nothing Then
                value = column.ToDatabaseValue(value)
            End If

            Dim columnChanged As Boolean = columnsChanged(columnCounter)

            ' A key column of the unique-identifier type whose database default calls NEWID() or
            ' GENGUID() gets a client-side Guid when empty. The Guid is written back into recVal,
            ' so the caller holds the new key after the insert. Read-only columns are skipped by
            ' this step.
            If column.IsPrimaryKeyElement AndAlso _
                       column.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier AndAlso _
                       Not IsNothing(column.DatabaseDefaultValue) AndAlso _
                       ((StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("NEWID()") >= 0) Or
                        (StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("GENGUID()") >= 0)) AndAlso _
                                       Not column.IsValuesReadOnly Then
                If IsNothing(value) OrElse value.ToString = "" Then
                    value = Guid.NewGuid
                    recVal.ColumnValues(columnCounter) = column.ParseDatabaseValue(value)
                End If
            End If
            ' Skip columns without values that have a default on the database

            Dim bAutonumber As Boolean = False
            ' A column counts as an autonumber only when it is an identity column and its database
            ' default ends with .nextval, compared case-insensitively, as in SEQ.nextval. That
            ' default text is later written into the VALUES list as is.
            If column.IsIdentity Then
                If Not IsNothing(column.DatabaseDefaultValue) AndAlso _
                    StringUtils.InvariantLCase(column.DatabaseDefaultValue).EndsWith(".nextval") Then
                    bAutonumber = True
                End If
            End If

            ' An empty value is left to the database default only when the column has a database
            ' default and no application default; when an application default exists, it is
            ' applied below instead.
            Dim bDefaultStr As Boolean = False
            If IsNothing(value) OrElse value.ToString = "" Then
                If Len(column.DatabaseDefaultValue) > 0 AndAlso Len(column.DefaultValue) < 1 Then
                    bDefaultStr = True
                End If
            End If
            ' readonly columns have their values set by MiscUtils.SetDBValue.
            ' Don't add parameter, letting the database use the default value specified there.
            If Not column.IsValuesReadOnly AndAlso Not bDefaultStr _
                    OrElse bAutonumber Then
                ' Always add parameters when generating auto-numbers

                paramName = GetSqlParameterPrefix(adapterType, False) & GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), adapterType)
                ' AndAlso binds tighter than OrElse, so the test above reads as (not read-only and
                ' not left to the default) or autonumber. The parameter name joins the p_ prefix
                ' to the position-based column name, for example @p_Name on SQL Server.
                paramType = SqlProvider.GetParameterType(column.DbDataType, myConnection)
                p = SqlProvider.GetParameter(paramName, paramType, myConnection)

                ' An autonumber key becomes an output parameter with no value, filled by the
                ' RETURNING ... INTO clause built below. An autonumber column that is not a key
                ' gets no parameter at all, only its sequence expression in VALUES.
                If column.IsPrimaryKeyElement AndAlso bAutonumber Then
                    ' Do not set the value of the parameter initially, we will get the value of the
                    ' parameter returned from the insert
                    p.Direction = ParameterDirection.Output
                    myCommand.Parameters.Add(p)
                ElseIf Not bAutonumber Then
                    ' Not an AutoNumber column
                    If Not columnChanged AndAlso IsNothing(value) Then
                        ' An untouched Nothing value is replaced when formatting an empty
                        ' ColumnValue yields text. In that case the parameter receives
                        ' column.ToDatabaseValue of that empty ColumnValue, so the column's own
                        ' default is written rather than NULL.
                        Dim cv As New ColumnValue(Nothing)
                        If Len(column.FormatValue(cv)) > 0 Then
                            value = column.ToDatabaseValue(cv)
                        End If
                    End If
                    SqlProvider.SetParameterValue(p, paramType, value, myConnection)
                    myCommand.Parameters.Add(p)
                End If

                If builder.Length > 0 Then builder.Append(",")

                Dim identifier As String = ""
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        ' On Access, a column name containing a period is written unquoted, with
                        ' only ']' doubled. Every other case, and any blank result, falls back to
                        ' the quoted EncodeIdentifier form.
                        If column.InternalName.IndexOf(".") >= 0 Then
                            ' This indicates that the database design has changed outside
                            ' of IIfD. Whether or not the designed changed gets reflected
                            ' will depend on the server being refreshed.
                            identifier = String.Format(SQLIdentifier, "", CleanSQLIdentifier(column.InternalName, adapterType), "")
                        End If
                End Select
                If identifier.Trim = "" Then
                    identifier = EncodeIdentifier(column.InternalName, adapterType)
                End If
                builder.Append(identifier)

                If valueStr.Length > 0 Then valueStr.Append(",")
                ' VALUES receives the parameter name, or, for an autonumber, its database default
                ' text such as SEQ.nextval.
                If bAutonumber Then
                    valueStr.Append(column.DatabaseDefaultValue)
                    If column.IsPrimaryKeyElement Then
                        ' Each autonumber key adds identifier INTO parameter to a single RETURNING
                        ' clause, comma-separated, for example RETURNING "ID" INTO :p_ID on
                        ' Oracle.
                        If identityGetter.Length = 0 Then
                            identityGetter.Append("RETURNING ")
                        Else
                            identityGetter.Append(",")
                        End If
                        identityGetter.Append(identifier)
                        identityGetter.Append(" INTO ")
                        identityGetter.Append(paramName)
                    End If
                Else
                    ' With two ordinary columns on SQL Server, the finished command reads INSERT
                    ' INTO <table> ([A],[B]) VALUES(@p_A,@p_B), followed by any RETURNING clause.
                    valueStr.Append(paramName)
                End If
            End If
        Next

        ' Continue with this and setup the SQL query for insert and the parameters for excution
        myCommand.CommandText = String.Format(SQLInsertExpression, table.ToSQLIdentifier(generationArgs), builder.ToString, valueStr.ToString, identityGetter.ToString)
    End Sub

    Public Shared Sub EncodeSQLUpdate(ByVal myCommand As IDbCommand, _
                                     ByVal myConnection As IDbConnection, _
                      ByVal table As TableDefinition, _
                      ByVal recordId As KeyValue, _
                      ByVal recValue As RecordValue, _
                      ByVal columnsChanged() As Boolean, _
                      ByVal generationArgs As SqlGenerationArgs)
        If generationArgs Is Nothing Then
            Throw New System.ArgumentNullException("generationArgs")
        End If
        Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
        Dim column As BaseColumn
        Dim value As Object
        Dim p As IDataParameter
        Dim paramName As String
        Dim paramType As Object

        Dim sqlColumnListStr As New StringBuilder
        Dim columnChanged As Boolean
        Dim columnCounter As Integer

        For Each column In table.ColumnList
            columnCounter = table.ColumnList.IndexOf(column)
            columnChanged = columnsChanged(columnCounter)
            If column.IsIdentity Then
                ' Don't try to update a primary key
                Continue For
            ElseIf column.IsValuesReadOnly Then
                ' Don't update a non-user updatable column
                Continue For
            Else
                If columnChanged Then
                    value = recValue.ColumnValues(columnCounter)
                    If value IsNot Nothing Then
                        value = column.ToDatabaseValue(value)
                    End If

                    paramName = GetSqlParameterPrefix(adapter.AdapterMetaData.AdapterType, False) & GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), adapter.AdapterMetaData.AdapterType)
                    paramType = SqlProvider.GetParameterType(column.DbDataType, myConnection)
                    p = SqlProvider.GetParameter(paramName, paramType, myConnection)
                    SqlProvider.SetParameterValue(p, paramType, value, myConnection)
                    myCommand.Parameters.Add(p)

                    If sqlColumnListStr.Length > 0 Then
                        sqlColumnListStr.Append(", ")
                    End If

                    sqlColumnListStr.Append(EncodeIdentifier(column.InternalName, adapter.AdapterMetaData.AdapterType))
                    sqlColumnListStr.Append(" = ")
                    sqlColumnListStr.Append(paramName)
                End If
            End If
        Next

        sqlColumnListStr.Append(" ")

        ' The WHERE text comes from table.DefaultKey, while the key parameters come from
        ' table.PrimaryKey. Their names match only when both list the same columns, since each
        ' side derives names from the column's ColumnList position.
        Dim outPKStr As String = GetPrimaryKeyString(table, adapter)
        myCommand.CommandText = String.Format(SQLUpdateExpression, table.ToSQLIdentifier(generationArgs), sqlColumnListStr.ToString(), outPKStr)
        SetPrimaryKeyParameters(table, recordId, myCommand, myConnection, adapter.AdapterMetaData.AdapterType)
    End Sub


    Private Shared Function GetPrimaryKeyString(ByVal table As TableDefinition, ByVal adapter As IRelationalDataAdapter) As String
        Dim column As BaseColumn
        Dim pk As PrimaryKey = table.DefaultKey
        Dim paramName As String
        Dim sqlColumnListStr As String = Nothing
        For Each column In pk.Columns
            paramName = GetSqlParameterPrefix(adapter.AdapterMetaData.AdapterType, True) & GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), adapter.AdapterMetaData.AdapterType)
            ' The accumulator starts as Nothing, so the first pair is added without a leading AND.
            If Not IsNothing(sqlColumnListStr) AndAlso sqlColumnListStr.Length > 0 Then
                sqlColumnListStr = sqlColumnListStr & " AND "
            End If

            sqlColumnListStr = sqlColumnListStr & EncodeIdentifier(column.InternalName, adapter.AdapterMetaData.AdapterType)
            sqlColumnListStr = sqlColumnListStr & " = "
            sqlColumnListStr = sqlColumnListStr & paramName
        Next
        Return sqlColumnListStr
    End Function

    ''' <summary>
    ''' Adds one input parameter per key column, named exactly as GetPrimaryKeyString names it, with
    ''' the value taken from keyVal by InternalName. Nothing entries in the key's column list are
    ''' skipped.
    ''' </summary>
    Public Shared Sub SetPrimaryKeyParameters(ByVal table As TableDefinition, _
                                                ByVal keyVal As KeyValue, _
                                                ByVal myCommand As IDbCommand, _
                                                ByVal myConnection As IDbConnection, _
                                                ByVal adapterType As AdapterMetaData.SQLAdapterType)

        Dim column As BaseColumn
        Dim pk As PrimaryKey = table.PrimaryKey
        Dim p As IDataParameter
        Dim paramName As String
        Dim paramType As Object
        For Each column In pk.Columns
            If Not IsNothing(column) Then
                paramName = GetSqlParameterPrefix(adapterType, True) & GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), adapterType)
                paramType = SqlProvider.GetParameterType(column.DbDataType, myConnection)
                p = SqlProvider.GetParameter(paramName, paramType, myConnection)
                SqlProvider.SetParameterValue(p, paramType, keyVal.ColumnValueByName(column.InternalName), myConnection)
                myCommand.Parameters.Add(p)
            End If
        Next
    End Sub

    Public Shared Function EncodeGetSQLIdentity(ByVal adapterType As AdapterMetaData.SQLAdapterType, ByVal con As IDbConnection) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return "SELECT @@IDENTITY"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                ' CType throws InvalidCastException when a SQL Server adapter is given a
                ' connection of another class.
                Dim sqlcon As SqlConnection = CType(con, SqlConnection)
                If sqlcon.ServerVersion.StartsWith("07.") Then
                    'dblib 
                    'In dblib driver, there is a bug on this command when compute triggers exists on the current table.
                    'We need to change the current command to the @@IDENTITY
                    Return "SELECT @@IDENTITY"
                Else
                    'DotNet nativeclient driver support SCOPE_IDENTITY() function
                    'This function return the accurate INSERT identity is current scope
                    Return "SELECT SCOPE_IDENTITY()"
                End If
            Case Else
                Throw New ArgumentException("Identity not supported.")
        End Select
    End Function

    ''' <summary>
    ''' Wraps a provider exception in a new Exception whose message suits the adapter, keeping the
    ''' original as InnerException. A Nothing exception returns Nothing, and MySQL or Other throw
    ''' ArgumentException.
    ''' </summary>
    Public Shared Function ConvertDBException(ByVal con As IDbConnection, ByVal e As Exception, ByVal msg As String, _
        ByVal adapterType As AdapterMetaData.SQLAdapterType) As Exception
        If IsNothing(e) Then Return Nothing
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return ConvertAccessDBException(con, e, msg)
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return ConvertSQLServerDBException(con, e, msg)
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return ConvertOracleDBException(e, msg)
            Case Else
                Throw New ArgumentException("Database not supported.")
        End Select
    End Function

    ''' <summary>
    ''' Prefixes msg, makes sure the text ends with a period, and adds an MDAC hint when the stack
    ''' trace mentions connection and the message does not already mention MDAC.
    ''' </summary>
    Private Shared Function ConvertAccessDBException(ByVal con As IDbConnection, ByVal e As Exception, ByVal msg As String) As Exception
        If IsNothing(e) Then Return Nothing
        Dim ex As Exception = Nothing
        Dim errorMsg As String = e.Message
        ' RFC # 467  if exception message is blank then check for inner exception and if 
        'inner exception is there then pick up the message from that
        If (errorMsg IsNot Nothing AndAlso errorMsg.Trim = "") AndAlso Not IsNothing(e.InnerException) Then
            errorMsg = e.InnerException.Message
        End If
        Dim errorMsgDetail As String = msg & errorMsg
        If Not errorMsgDetail.EndsWith(".") Then errorMsgDetail = errorMsgDetail + "."


        ' Access occurs a problem when connection it by OLE DB provider, need to indicate MDAC 2.8 installed to resolve this error
        If StringUtils.InvariantUCase(e.StackTrace).IndexOf(StringUtils.InvariantUCase("connection")) >= 0 AndAlso _
            StringUtils.InvariantUCase(errorMsgDetail).IndexOf(StringUtils.InvariantUCase("MDAC")) < 0 Then
            errorMsgDetail = errorMsgDetail & " Ensure that MDAC 2.8 is installed in the machine."
        End If

        ex = New Exception(errorMsgDetail, e)

        Return ex
    End Function

    ''' <summary>
    ''' Classifies the error by lower-cased substrings of the message, and the first match wins.
    ''' Most branches build the message from resource text through RU. Login failures and
    ''' unrecognised errors keep msg followed by the original message. Order matters: a message
    ''' containing both unique constraint and check constraint is treated as a unique violation.
    ''' </summary>
    Private Shared Function ConvertSQLServerDBException(ByVal con As IDbConnection, ByVal e As Exception, ByVal msg As String) As Exception
        If IsNothing(e) Then Return Nothing

        Dim ex As Exception = Nothing

        Dim errorMsg As String = e.Message
        If errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("login fail") >= 0 Then
            ex = New Exception(msg & e.Message, e)
        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("unique constraint") >= 0 Or _
                errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("key constraint") >= 0) Then
            'Violation of KEY constraint 'fk_productlines'. Cannot delete or update a parent row: a foreign key constraint conflict occurred when checking table 'productlines'
            ' The INSERT statement conflicted with the FOREIGN KEY constraint "prodlinesspecialtie_no_action1". 
            ' Cannot insert the value NULL into column 'productlinesspecialtie', table 'production.dbo.productlines'; column does not allow nulls. 
            ' UPDATE fails.
            If (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf(".uk") >= 0 Or
                    errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("unique key") >= 0) Then
                ' Within a constraint error, .uk or unique key selects the unique-key text, and
                ' .pk or primary key selects the primary-key text. Anything else, such as a
                ' FOREIGN KEY conflict that matched key constraint, gets the general text with the
                ' original message appended.
                ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_Unique) & " " & _
                RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)
            ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf(".pk") >= 0 Or
                    errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("primary key") >= 0) Then
                ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_PK) & " " & _
                RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)
            Else
                ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated) & " " & e.Message & " " & _
                RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)
            End If

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("check constraint") >= 0) Then
            ' Check constraint "constraintName" was violated in insert/update/delete that conflicted 
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_Custom) & " " & e.Message & " " & _
            RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("integrity constraint") >= 0) Then
            ' The statement conflicted with the COLUMN FOREIGN KEY constraint "productlines_no_action"
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_FK) & " " & _
            RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("reference constraint") >= 0) Then
            ' The DELETE statement conflicted with the REFERENCE constraint "investment_planning 
            ' Restrict deleting of referenced records.
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_PKInUse) & " " & _
            RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)
            'example constraint in sqlerver 2000 "FK_investment_all__75EE1901"

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("disallowed implicit conversion") >= 0) Then
            ' Disallowed implicit conversion from data type sql_variant to data type nvarchar, 
            ' table 'iswoss.dbo.survey_detail_7c3a517bce4f4240a31f3b6cc76e9573'; 
            ' using this data type in the search condition might result in incorrect evaluation of 
            ' the condition. Change data type in the search condition to nvarchar to match up with 
            ' data type in the table.
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.InvalidDbOperation_ImplicitConversion) & " " & _
            RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("data would be truncated") >= 0) Then
            ' Unlike the other resource messages, the null-violation branch below has no contact
            ' line, and the concurrency branches build their text through the table-specific RU
            ' helpers.
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.InvalidDbOperation_ImplicitTruncation) & " " & _
            RU.GetStdMsg(RU.StdMsg.ContactDbAdministrator), e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).IndexOf("not allow nulls") >= 0) Then
            ' Cannot insert the value NULL into column 'productline', table '
            ex = New Exception(RU.GetErrMsg(RU.ErrRes.DbConstraintViolated_Null), e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith( _
            "Concurrency Error: The record has been updated by another user.".ToLower(Globalization.CultureInfo.InvariantCulture))) Then
            'Concurrency Error: The record has been updated by another user.
            'Concurrency violation: transaction failed after start of writer UPDATE on Table[customers].

            ' Is erro message ends with Table[xyz], if yes then get the table name, This table name is referring 
            ' to table that has a conflict

            Dim childIndex As Integer = errorMsg.IndexOf("Table[")
            ' Locates the table name from the first Table[ to the last ]. So a message ending in
            ' Table[customers]. yields Table[customers, keeping the prefix and dropping the
            ' bracket. Without both markers, in that order, the generic concurrency text is used.
            Dim childLastIndex As Integer = errorMsg.LastIndexOf("]")

            Dim errMsg As String

            If childIndex >= 0 AndAlso childIndex < childLastIndex Then
                Dim errTable As String = errorMsg.Substring(childIndex, childLastIndex - childIndex)
                errMsg = RU.GetErrMsg_DbConcurrency_Table(errTable)
            Else
                'no extra information
                errMsg = RU.GetErrMsg(RU.ErrRes.DbConcurrency)
            End If

            'DbConcurrency
            ex = New Exception(errMsg, e)

        ElseIf (errorMsg.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith( _
                        "Concurrency Error: The record has been deleted by another user.".ToLower(Globalization.CultureInfo.InvariantCulture))) Then
            'Concurrency Violation: Record has been deleted by another user.

            Dim childIndex As Integer = errorMsg.IndexOf("Table[")
            ' Same extraction as the update case, feeding the record-deleted messages instead.
            Dim childLastIndex As Integer = errorMsg.LastIndexOf("]")

            Dim errMsg As String

            If childIndex >= 0 AndAlso childIndex < childLastIndex Then
                Dim errTable As String = errorMsg.Substring(childIndex, childLastIndex - childIndex)
                errMsg = RU.GetErrMsg_DbConcurrency_RecordDeleted_Table(errTable)
            Else
                'no extra information
                errMsg = RU.GetErrMsg(RU.ErrRes.DbConcurrency_RecordDeleted)
            End If

            'DbConcurrency
            ex = New Exception(errMsg, e)

        Else
            ex = New Exception(msg & e.Message, e)
        End If
        ' Example constraint in sql server 2000
        '    "ChEK_child_parent"
        '    "CK_orde_total__3B75D760"
        '    "DU_actuals__291DD280"
        '    "FK_investmen__109A658B__75EE1901"
        '    "FK_investmen__fundi__762A1D3A"
        '    "FK_spending_goals_"
        '    "investment_pk","

        Dim logOption As String = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.LogDatabaseExceptions)
        ' Only the setting value all turns on logging through MiscUtils.LogGalvaVikEvent as a
        ' warning; the returned exception is the same either way.
        If logOption = "all" Then
            Dim sqlExceptionDetails As String

            ' SqlException details are read from e itself or from its direct inner exception;
            ' deeper nesting falls back to e.ToString.
            If TypeOf e Is SqlException Then
                Dim sqlEx As SqlException = CType(e, SqlException)
                sqlExceptionDetails = Join(New String() { _
                    sqlEx.ToString, _
                    "Exception Details:", _
                    "SqlException.Class: " & sqlEx.Class, _
                    "SqlException.LineNumber: " & sqlEx.LineNumber, _
                    "SqlException.Number: " & sqlEx.Number, _
                    "SqlException.Procedure: " & sqlEx.Procedure, _
                    "SqlException.Server: " & sqlEx.Server, _
                    "SqlException.Source: " & sqlEx.Source, _
                    "SqlException.State: " & sqlEx.State}, vbCrLf)
            ElseIf Not IsNothing(e.InnerException) AndAlso TypeOf e.InnerException Is SqlException Then
                Dim sqlInnerEx As SqlException = CType(e.InnerException, SqlException)
                sqlExceptionDetails = Join(New String() { _
                    e.ToString, _
                    "InnerException Details:", _
                    "SqlException.Class: " & sqlInnerEx.Class, _
                    "SqlException.LineNumber: " & sqlInnerEx.LineNumber, _
                    "SqlException.Number: " & sqlInnerEx.Number, _
                    "SqlException.Procedure: " & sqlInnerEx.Procedure, _
                    "SqlException.Server: " & sqlInnerEx.Server, _
                    "SqlException.Source: " & sqlInnerEx.Source, _
                    "SqlException.State: " & sqlInnerEx.State}, vbCrLf)
            Else
                sqlExceptionDetails = e.ToString
            End If

            If Not IsNothing(ex) Then
                Dim logErrorMessage As String = String.Format( _
                    "A database error occurred.{0}{0}" & _
                    "Exception details:{0}" & _
                    "{1}{0}{0}" & _
                    "Inner exception details:{0}" & _
                    "{2}", _
                    vbCrLf, ex.ToString, sqlExceptionDetails)
                MiscUtils.LogGalvaVikEvent( _
                    logErrorMessage, _
                    EventLogEntryType.Warning)
            Else
                Dim logDetailsMessage As String = String.Format( _
                    "A database error occurred.{0}{0}" & _
                    "Exception details:{0}" & _
                    "{1}", _
                    vbCrLf, sqlExceptionDetails)
                MiscUtils.LogGalvaVikEvent( _
                    logDetailsMessage, _
                    EventLogEntryType.Warning)
            End If
        End If

        Return ex
    End Function

    ''' <summary>
    ''' Builds the message the same way as the Access path, without the MDAC hint, and trims the
    ''' text and normalises its line breaks first.
    ''' </summary>
    Private Shared Function ConvertOracleDBException(ByVal e As Exception, ByVal msg As String) As Exception
        If IsNothing(e) Then Return Nothing
        Dim ex As Exception = Nothing

        Dim errorMsg As String = e.Message
        ' RFC # 467  if exception message is blank then check for inner exception and if 
        'inner exception is there then pick up the message from that
        If (errorMsg IsNot Nothing AndAlso errorMsg.Trim = "") AndAlso Not IsNothing(e.InnerException) Then
            errorMsg = e.InnerException.Message
        End If

        errorMsg = errorMsg.Trim
        ' Every CRLF and lone CR is turned into LF first, then every LF into CRLF, which gives
        ' uniform CRLF breaks without doubling: a CR b CRLF c becomes a CRLF b CRLF c.
        errorMsg = errorMsg.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)


        Dim errorMsgDetail As String = msg & errorMsg
        If Not errorMsgDetail.EndsWith(".") Then errorMsgDetail = errorMsgDetail + "."

        ex = New Exception(errorMsgDetail, e)

        Return ex
    End Function

    ''' <summary>
    ''' Produces a table followed by its alias for a FROM list. A real table uses ToSQLIdentifier
    ''' and its TableAliasName. A virtual table uses the name and alias of its
    ''' VirtualFromClauseTable, both quoted with EncodeIdentifier. Example on SQL Server with alias
    ''' o: &lt;table identifier&gt; [o].
    ''' </summary>
    Public Shared Function EncodeFromClause(ByVal generationArgs As SqlGenerationArgs, ByVal table As TableDefinition) As String
        If generationArgs Is Nothing Then
            Throw New System.ArgumentNullException("generationArgs")
        End If
        If table Is Nothing Then
            Throw New System.ArgumentNullException("table")
        End If


        Dim fromClause As String = ""


        Dim tableIdentifier As String = ""
        Dim tableAliaseIdentifier As String = ""

        ' Table, Values and Subquery Update
        Dim adapterType As AdapterMetaData.SQLAdapterType = generationArgs.Adapter.AdapterMetaData.AdapterType
        If table.TableType <> TableDefinition.TableTypes.Virtual Then
            ' Real table
            tableIdentifier = table.ToSQLIdentifier(generationArgs)
            ' SELECT table_name as table_alias_name FROM table_name, table_name2 as table_alias_name
            tableAliaseIdentifier = EncodeIdentifier(table.TableAliasName, adapterType) ' table.aliasName
        Else
            ' Virtual table
            tableIdentifier = EncodeIdentifier(table.VirtualFromClauseTable.Name, adapterType)
            ' SELECT table_name as table_alias_name FROM (SELECT ...) as tableAliaseIdentifier1
            tableAliaseIdentifier = EncodeIdentifier(table.VirtualFromClauseTableAlias, adapterType)
        End If

        '{table} {tableAlias}
        fromClause = String.Format(SQLFromExpression, tableIdentifier, tableAliaseIdentifier)

        Return fromClause
    End Function

    ''' <summary>
    ''' Returns the alias to place after a derived table: TableAliasName for a real table and
    ''' TableCodeName for a virtual one. The alias is returned unquoted.
    ''' </summary>
    Public Shared Function GetSubQueryAlias(ByVal table As TableDefinition, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        If table Is Nothing Then
            Throw New System.ArgumentNullException("table")
        End If

        Dim aliasName As String = table.TableCodeName
        If table.TableType <> TableDefinition.TableTypes.Virtual Then
            aliasName = table.TableAliasName
        End If
        Return aliasName
    End Function

    ''' <summary>
    ''' Builds a COUNT(*) query. A non-blank whereClause gets the WHERE keyword added here, so
    ''' callers pass only the condition. Without isDistinct the result is SELECT COUNT(*) FROM
    ''' fromClause WHERE condition. With isDistinct, the distinct selectClause, or * when it is
    ''' blank, is counted inside a derived table named subQueryAlias.
    ''' </summary>
    Public Shared Function EncodeCountQuery(ByVal isDistinct As Boolean, ByVal selectClause As String, ByVal fromClause As String, ByVal whereClause As String, ByVal subQueryAlias As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' A blank fromClause throws ArgumentNullException too, not only Nothing.
        If fromClause Is Nothing OrElse fromClause.Trim = "" Then
            Throw New System.ArgumentNullException("fromClause")
        End If

        Dim whereStr As String = ""
        If Not IsNothing(whereClause) AndAlso whereClause.Trim <> "" Then
            whereStr = "WHERE " & whereClause
        End If

        If Not isDistinct Then
            Return String.Format( _
                SQLCountQueryExpression, _
                fromClause, _
                whereStr)
        Else
            Dim selectStr As String = selectClause
            If selectStr Is Nothing OrElse selectStr.Trim = "" Then
                selectStr = "*"
            End If

            Return String.Format( _
                SQLDistinctCountQueryExpression, _
                selectStr, _
                fromClause, _
                whereStr, _
                subQueryAlias)
        End If

    End Function

    ''' <summary>
    ''' Reads up to count rows from the reader into RecordValue objects appended to resultList,
    ''' mapping field i to selection item i by position. A count of zero reads nothing and a
    ''' negative count throws, so count is an upper bound: count 3 over 10 rows adds 3 records, and
    ''' over 2 rows adds 2.
    ''' </summary>
    Public Shared Sub MakeObjects(ByVal selection As SqlBuilderColumnSelection, ByVal reader As IDataReader, ByVal resultList As ArrayList, ByVal count As Integer)
        If count < 0 Then
            Throw New System.ArgumentOutOfRangeException("count")
        End If

        ' Don't rely on the checksum columns being in any particular order; just look at the last column
        ' The last column has the checkSumValue
        If count = 0 Then Return

        Dim i As Integer
        Dim loopCount As Integer
        Dim value As Object
        Dim columns() As SqlBuilderColumnOperation = selection.Items()

        Dim hasCheckSum As Boolean = False
        ' A field beyond the selected columns is taken to be the checksum and is expected to be
        ' the last field.
        If reader.FieldCount > columns.Length Then
            ' The last column has the checkSumValue
            hasCheckSum = True
        End If

        ' One buffer sized to FieldCount is reused for every row and overwritten by GetValues.
        ' Each RecordValue is also sized to FieldCount, so with a checksum its last slot is not
        ' written here.
        Dim valueArray(reader.FieldCount - 1) As Object
        Do While reader.Read
            Dim recValue As New RecordValue(valueArray.Length)
            ' 1. Get ALL values
            loopCount = reader.GetValues(valueArray)

            ' 2. Construct RecordValue objects from values
            For i = 0 To loopCount - 1 - MiscUtils.IIff(hasCheckSum, 1, 0)
                ' The loop stops one field early when a checksum is present, and DBNull becomes
                ' Nothing before ParseDatabaseValue. With 4 fields and a checksum, fields 0 to 2
                ' are parsed as columns.
                value = valueArray(i)
                If IsDBNull(value) Then
                    value = Nothing
                End If

                Dim column As BaseColumn = columns(i).Column


                recValue.ColumnValues(i) = column.ParseDatabaseValue(value)
            Next
            If hasCheckSum Then
                ' The checksum is read from the last field GetValues filled and stored as text; a
                ' DBNull checksum becomes a Nothing string.
                value = valueArray(loopCount - 1)
                If IsDBNull(value) Then
                    value = Nothing
                End If
                Dim checkSumValue As String = CStr(value)
                recValue.CheckSumValue = New CheckSumValue(checkSumValue)
            End If

            ' 3. Append RecordValue to arrayList
            resultList.Add(recValue)

            ' 4. WHILE
            count -= 1
            ' Counting down the local copy ends the loop after count rows, even if the reader has
            ' more.
            If (count = 0) Then Exit Do
        Loop
    End Sub


    ''' <summary>
    ''' True only when the adapter supports checksums and the table defines one.
    ''' </summary>
    Public Shared Function IsChecksumEnabled(ByVal table As TableDefinition, ByVal supportsCheckSum As Boolean) As Boolean
        Dim enabled As Boolean = False
        If supportsCheckSum = True Then
            enabled = (Not IsNothing(table.CheckSum))
        End If
        Return enabled
    End Function

    ''' <summary>
    ''' Decides whether the selected columns alone make each row unique. A virtual table, or a
    ''' filter containing a column join, always gives False. Otherwise the result is True when every
    ''' primary-key column is selected, or when the table has unique columns and every one of them
    ''' is selected. Names are compared case-insensitively by UniqueName.
    ''' </summary>
    Public Shared Function SelectedColumnsDistinct(ByVal table As TableDefinition, ByVal selection As SqlBuilderColumnSelection, ByVal filter As BaseFilter) As Boolean
        ' Returns true if each row of the select statement is contained in the select is globally unique.
        ' This returns true if:
        '   The PK was selected
        '   An Unique key was selected
        '   An Unique columns were selected which comprise a unique key


        If selection Is Nothing OrElse selection.Items.Length = 0 Then
            ' There are no columns selected
            Return False
        End If

        ' Joining tables which is reverse one-many relationship could cause duplicate result
        If table.TableType = TableDefinition.TableTypes.Virtual Then
            Return False
        ElseIf RDbAdapterUtils.ContainsJoinFilter(filter) Then
            Return False
        End If

        ' A table without a primary key starts as False here, so only the unique-column test can
        ' return True for it.
        Dim isAllPKIncluded As Boolean = table.IsHasPrimaryKey
        If isAllPKIncluded Then
            ' Check if the selected columns include all the PK columns
            Dim pk As PrimaryKey = table.PrimaryKey
            Dim pkCol As BaseColumn
            For Each pkCol In pk.Columns
                Dim isPKIncluded As Boolean = False
                Dim item As SqlBuilderColumnOperation
                For Each item In selection.Items
                    If StringUtils.InvariantUCase(item.Column.UniqueName).Equals(StringUtils.InvariantUCase(pkCol.UniqueName)) Then
                        isPKIncluded = True
                        Exit For
                    End If
                Next
                If Not isPKIncluded Then
                    isAllPKIncluded = False
                    Exit For
                End If
            Next
        End If
        If isAllPKIncluded Then
            Return True
        End If

        ' Unlike the key test, all IsUnique columns must be selected together. With unique columns
        ' A and B, selecting A alone returns False, and a table with no unique columns returns
        ' False.
        Dim isAllUniqueIncluded As Boolean = False
        Dim col As BaseColumn
        For Each col In table.ColumnList
            If col.IsUnique Then
                ' Check if the unique column was selected
                isAllUniqueIncluded = True
                Dim isUniqueIncluded As Boolean = False
                Dim item As SqlBuilderColumnOperation
                For Each item In selection.Items
                    If StringUtils.InvariantUCase(item.Column.UniqueName).Equals(StringUtils.InvariantUCase(col.UniqueName)) Then
                        isUniqueIncluded = True
                        Exit For
                    End If
                Next
                If Not isUniqueIncluded Then
                    isAllUniqueIncluded = False
                    Exit For
                End If
            End If
        Next

        Return isAllUniqueIncluded
    End Function

    ''' <summary>
    ''' Searches a filter tree depth-first for a ColumnJoinFilter, descending into CompoundFilter
    ''' children by ID. Nothing and other filter types return False.
    ''' </summary>
    Public Shared Function ContainsJoinFilter(ByVal filter As BaseFilter) As Boolean
        ' Check if this filter joins two tables
        If TypeOf filter Is ColumnJoinFilter Then
            Return True
        ElseIf TypeOf filter Is CompoundFilter Then
            Dim compound As CompoundFilter = CType(filter, CompoundFilter)
            For Each filterID As String In compound.GetFilterIDs
                If ContainsJoinFilter(compound.GetFilter(filterID)) Then
                    ' One of the child filters is a ColumnJoinFilter
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the table has a primary key or at least one IsUnique column.
    ''' </summary>
    Public Shared Function TableHasUniqueColumns(ByVal table As TableDefinition, ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
        'Does this table have any sort of unique key/
        If table.IsHasPrimaryKey Then
            Return True
        Else
            Dim col As BaseColumn
            For Each col In table.ColumnList
                If col.IsUnique Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the alias for the current index and advances the caller's counter. Successive calls
    ''' with the same variable give ISD_UK_COLUMN_ALIAS_0, then ISD_UK_COLUMN_ALIAS_1, and so on.
    ''' </summary>
    Public Shared Function GetColumnAlias(ByRef index As Integer) As String
        Dim s As String = String.Format(SQLUniqueColumnAlias, index)
        index = index + 1
        Return s
    End Function

    ''' <summary>
    ''' Builds a CSV header line of quoted column names after resolving the selection against
    ''' joinList, doubling any embedded double quotes. For example, columns Id and Name give
    ''' "xId","Name".
    ''' </summary>
    Public Shared Function GenerateExportTitle(ByVal selection As SqlBuilderColumnSelection, ByVal joinList As TableJoinList, ByVal generationSql As SqlGenerationArgs) As String
        If selection Is Nothing Then
            Throw New System.ArgumentNullException("selection")
        End If
        selection = selection.Resolve(generationSql, joinList)

        Dim column As SqlBuilderColumnOperation
        Dim value As New StringBuilder(1000)

        For Each column In selection.Items
            If value.Length > 0 Then
                value.Append(",")
                value.Append("""")
                value.Append(column.Column.Name.Replace("""", """"""))
                value.Append("""")
            Else
                'First column, the name start with ID will get the # error in excel
                value.Append("""")
                ' The test is case-insensitive, so Id, ID and Identifier all get the x prefix, but
                ' only in the first position.
                If StringUtils.InvariantUCase(column.Column.Name).StartsWith("ID") Then
                    value.Append(("x" & column.Column.Name).Replace("""", """"""))
                Else
                    value.Append(column.Column.Name.Replace("""", """"""))
                End If
                value.Append("""")
            End If
        Next

        Return value.ToString()
    End Function

    ''' <summary>
    ''' Builds one SQL expression that joins each exportable column's export text with ',' literals,
    ''' giving a single CSV data column per row. On SQL Server, two columns produce expr1 + ',' +
    ''' expr2, each followed by a space. Columns failing IsValuesExportable are left out.
    ''' </summary>
    Public Shared Function GenerateExportSelect(ByVal selection As SqlBuilderColumnSelection, ByVal joinList As TableJoinList, ByVal generationSql As SqlGenerationArgs) As String
        If selection Is Nothing Then
            Throw New System.ArgumentNullException("selection")
        End If
        Dim concatStr As String
        concatStr = GetConcatOperator(generationSql.Adapter.AdapterMetaData.AdapterType)

        selection = selection.Resolve(generationSql, joinList)


        Dim column As SqlBuilderColumnOperation
        Dim value As New StringBuilder(100)
        Dim columnCounter As Integer = 1

        Dim encodedColumn As String


        For Each column In selection.Items
            If column.Column.IsValuesExportable(generationSql.Adapter.AdapterMetaData) Then
                ' ignore password and binary columns
                If value.Length > 0 Then
                    value.Append(concatStr)
                    value.Append(" ',' ")
                    value.Append(concatStr)
                End If

                ' Each column is first encoded with its alias info and operation, then wrapped by
                ' ConstructColumnExportExpression for text conversion and quoting.
                encodedColumn = ConstructColumnExportExpression(column.Column, Encode(column.Column, column.AliasInfo, column.Operation, generationSql.Adapter.AdapterMetaData.AdapterType), generationSql.Adapter.AdapterMetaData.AdapterType)

                value.Append(encodedColumn)
                value.Append(" ")
            End If

        Next

        Return value.ToString()
    End Function

    ''' <summary>
    ''' Wraps an encoded column in SQL that turns it into CSV text. Strings are quoted with inner
    ''' double quotes doubled, and NULL becomes an empty string on SQL Server and Oracle. Dates use
    ''' style 21 on SQL Server and mm/dd/yyyy hh24:mi on Oracle. The type test uses the type-code
    ''' mapping that matches the adapter.
    ''' </summary>
    Friend Shared Function ConstructColumnExportExpression(ByVal col As BaseColumn, ByVal colIdentifier As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim value As String = colIdentifier
        Dim convertExpression As String
        Dim columnTypeCode As TypeCode

        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access

                columnTypeCode = DataTypes.OleDbTypeToSystemTypeCode(col.DbDataType)
                If DataTypes.IsTypeCodeString(columnTypeCode) Then
                    ' Access only quotes string columns; other types are emitted as the bare
                    ' column, so a null value is not replaced here.
                    convertExpression = "'""' & STRREP({0}, '""', '""""') & '""' "
                Else
                    convertExpression = "{0}"
                End If

            Case AdapterMetaData.SQLAdapterType.SQLServer

                columnTypeCode = DataTypes.SqlDbTypeToSystemTypeCode(col.DbDataType)
                If DataTypes.IsTypeCodeDateTime(columnTypeCode) Then
                    convertExpression = "IsNULL(Convert(nvarchar, {0}, 21), '')"
                ElseIf DataTypes.IsTypeCodeString(columnTypeCode) Then
                    convertExpression = "'""' + REPLACE(IsNULL({0}, ''), '""', '""""') + '""' "
                ElseIf DataTypes.IsTypeCodeNumeric(columnTypeCode) Then
                    convertExpression = "IsNULL(Convert(nvarchar, {0}), '')"
                ElseIf DataTypes.IsDbTypeGuid(col.DbDataType) Then
                    ' A Guid is 36 characters in its text form, so varchar(36) holds it, and it is
                    ' left unquoted.
                    convertExpression = "IsNULL(Convert(varchar(36), {0}), '')"
                Else
                    ' Types that match none of the tests above are converted to nvarchar and
                    ' quoted.
                    convertExpression = "'""' + IsNULL(Convert(nvarchar, {0}), '') + '""'"
                End If

            Case AdapterMetaData.SQLAdapterType.Oracle

                columnTypeCode = DataTypes.OracleDbTypeToSystemTypeCode(col.DbDataType)
                If DataTypes.IsTypeCodeDateTime(columnTypeCode) Then
                    convertExpression = "NVL(TO_NCHAR({0}, 'mm/dd/yyyy hh24:mi'), '')"
                ElseIf DataTypes.IsTypeCodeString(columnTypeCode) Then
                    convertExpression = "'""' || REPLACE(NVL(TO_NCHAR({0}), ''), '""', '""""') || '""' "
                ElseIf DataTypes.IsTypeCodeNumeric(columnTypeCode) Then
                    convertExpression = "NVL({0}, '')"
                Else
                    convertExpression = "'""' || NVL({0}, '') || '""'"
                End If

        End Select

        value = String.Format(convertExpression, colIdentifier)

        Return value

    End Function

    ''' <summary>
    ''' Builds DELETE FROM table, with an optional WHERE taken from the filter. A Nothing filter, or
    ''' one whose SQL is blank, gives a DELETE without WHERE, which matches every row. A filter that
    ''' touches any other table throws InvalidOperationException.
    ''' </summary>
    Public Shared Function EncodeDeleteQuery(ByVal table As TableDefinition, ByVal filter As BaseFilter, ByVal generationSql As SqlGenerationArgs) As String
        Dim queryFilter As BaseFilter = filter
        If Not queryFilter Is Nothing Then
            ' Resolve and SetTableAlias below act on the object returned by Clone, not on the
            ' variable the caller passed in.
            queryFilter = DirectCast(filter.Clone, BaseFilter)
            queryFilter = queryFilter.Resolve
        End If
        If Not queryFilter Is Nothing AndAlso Not queryFilter.IsFilterForTable(table) Then
            Throw New System.InvalidOperationException("Filtering multiple tables is not supported in DeleteRecords")
        End If
        Dim whereStr As String = "" ' e.g. WHERE...
        ' SetTableAlias receives the SQLDoNotUseTableAlias marker, the value Encode checks to drop
        ' table qualifiers, because the DELETE below names its table with no alias.
        If queryFilter IsNot Nothing Then
            ' Reset table joins for each delete
            queryFilter.SetTableAlias(SQLDoNotUseTableAlias)
            Dim tableJoinList As New TableJoinList
            Dim fe As FilterExpression = queryFilter.ToSql(generationSql, tableJoinList)
            Dim selectionLogic As String = fe.Expression
            whereStr = selectionLogic
            If whereStr IsNot Nothing AndAlso whereStr.Trim <> "" Then
                whereStr = "WHERE " & whereStr
            End If
        End If

        ' Add the database name into the table identifier
        Dim tableIdentifier As String = table.ToSQLIdentifier(generationSql)

        Dim sqlQueryStr As String = String.Empty
        sqlQueryStr = String.Format(SQLDeleteExpression, tableIdentifier, whereStr)
        Return sqlQueryStr
    End Function

    ''' <summary>
    ''' String concatenation operators used by GenerateExportSelect: &amp; for Access, + for SQL
    ''' Server and || for Oracle.
    ''' </summary>
    Public Shared Function GetConcatOperator(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                Return "&"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                Return "+"
            Case AdapterMetaData.SQLAdapterType.Oracle
                Return "||"
            Case Else
                Throw New Exception("GetConcatOperator: Only Access, SQL Server, and Oracle supported.")
        End Select
    End Function

    ''' <summary>
    ''' Boolean literals: Access uses the True and False keywords, while SQL Server and Oracle use 1
    ''' and 0.
    ''' </summary>
    Public Shared Function GetTrueValue(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim trueVal As String = ""
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                trueVal = "True"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                trueVal = "1"
            Case AdapterMetaData.SQLAdapterType.Oracle
                trueVal = "1"
            Case Else
                Throw New Exception("GetTrueValue: Only Access, SQL Server, and Oracle supported.")
        End Select
        Return trueVal
    End Function

    Public Shared Function GetFalseValue(ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        Dim falseVal As String = ""
        Select Case adapterType
            Case AdapterMetaData.SQLAdapterType.Access
                falseVal = "False"
            Case AdapterMetaData.SQLAdapterType.SQLServer
                falseVal = "0"
            Case AdapterMetaData.SQLAdapterType.Oracle
                falseVal = "0"
            Case Else
                Throw New Exception("GetFalseValue: Only Access, SQL Server, and Oracle supported.")
        End Select
        Return falseVal
    End Function

    ''' <summary>
    ''' Appends each join-list key followed by ON and its join conditions, each condition
    ''' parenthesised and joined with AND. Blank conditions are skipped, and a key with no
    ''' conditions gets no ON. A Nothing fromClause throws; an empty join list returns fromClause
    ''' unchanged.
    ''' </summary>
    Public Shared Function GenerateJoinedFromClause(ByVal fromClause As String, ByVal joinList As TableJoinList, ByVal adapterType As AdapterMetaData.SQLAdapterType) As String
        ' Note: This only adds left join tables

        If IsNothing(fromClause) Then
            Throw New System.ArgumentNullException("fromClause")
        End If
        Dim fromBuf As New StringBuilder(100)
        fromBuf.Append(fromClause)

        If joinList IsNot Nothing AndAlso joinList.Count() > 0 Then
            Dim tableAliasName As String
            Dim tableJoinList As ArrayList
            Dim joinStatmentBuf As StringBuilder
            Dim joinStatment As String
            For Each tableAliasName In joinList.GetTableAliasStatmentKeys
                ' A space is added only when something precedes the key, so an empty fromClause
                ' does not produce a leading space.
                If fromBuf.Length > 0 Then
                    fromBuf.Append(" ")
                End If
                joinStatmentBuf = New StringBuilder(100)
                tableJoinList = joinList.GetJoinStatmentsList(tableAliasName)
                If tableJoinList IsNot Nothing Then
                    For Each joinStatment In tableJoinList
                        If Len(Trim(joinStatment)) > 0 Then
                            If joinStatmentBuf.Length > 0 Then joinStatmentBuf.Append(" AND ")
                            joinStatmentBuf.Append("(")
                            joinStatmentBuf.Append(joinStatment)
                            joinStatmentBuf.Append(")")
                        End If
                    Next
                End If
                fromBuf.Append(tableAliasName)
                If Len(Trim(joinStatmentBuf.ToString)) > 0 Then
                    fromBuf.Append(" ON ")
                    fromBuf.Append("(")
                    fromBuf.Append(joinStatmentBuf.ToString())
                    fromBuf.Append(")")
                End If
                ' Access needs nested parentheses when several joins are chained, so the whole
                ' buffer is wrapped after each join. A, then J1 ON (c1), then J2 ON (c2) gives ((A
                ' J1 ON ((c1))) J2 ON ((c2))).
                Select Case adapterType
                    Case AdapterMetaData.SQLAdapterType.Access
                        fromBuf.Insert(0, "(")
                        fromBuf.Append(")")
                    Case Else ' No parentheses needed.
                End Select
            Next
        End If

        Return fromBuf.ToString()
    End Function

    ''' <summary>
    ''' Picks the template by the encoded operator name. IIF and CASE need templates that repeat the
    ''' column reference; every other name, including the empty one, uses
    ''' operator(qualifier.identifier).
    ''' </summary>
    Public Shared Function GetSQLQualifiedIdentifierWithOperator(ByVal operationStr As String) As String
        Select Case operationStr
            Case "IIF"
                Return SQLQualifiedIdentifierWithAccessCaseOperator
            Case "CASE"
                Return SQLQualifiedIdentifierWithStandardCaseOperator
            Case Else
                Return SQLQualifiedIdentifierWithOperator
        End Select
    End Function
End Class

End Namespace
