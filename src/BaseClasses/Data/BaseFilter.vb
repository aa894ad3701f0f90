Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports BaseClasses.Utils

Imports BaseClasses.Data.OrderByItem.OrderDir
Imports BaseClasses.Resources
Imports System.Data.OleDb
Imports System.Text
Imports System.Xml
Imports System.Data.Common
Imports System.Globalization

Imports Newtonsoft.Json

Namespace BaseClasses.Data

  <Serializable()> _
  Public MustInherit Class BaseFilter
    Implements System.ICloneable

#Region "Constants"

    ''' <summary>
    ''' Each FILTER_TYPE_* value is written as the filter-type attribute of a serialized filter.
    ''' DeSerializeFromXml picks the subclass by comparing that attribute with these constants, so
    ''' the values must stay distinct. Changing one stops XML written with the old value from
    ''' deserializing, and that includes the XML round trip inside Clone.
    ''' </summary>
    Public Const FILTER_TYPE_COMPOUND As String = "myDRCF"
    Public Const FILTER_TYPE_COLUMN_VALUE As String = "myDRCVF"
    Public Const FILTER_TYPE_DRILL_DOWN As String = "myDRDDF"
    Public Const FILTER_TYPE_SQL As String = "myDRF"
    Public Const FILTER_TYPE_SEARCH As String = "myDRSF"
    Public Const FILTER_TYPE_FOREIGN_KEY_VALUE As String = "myDRFKVF"
    Public Const FILTER_TYPE_PRIMARY_KEY_VALUE As String = "myDRPKVF"
    Public Const FILTER_TYPE_NOT As String = "myDRNF"
    Public Const FILTER_TYPE_SIGNED_ID_USER As String = "myDRSIUF"
    Public Const FILTER_TYPE_COLUMN_JOIN As String = "myDRCJF"
    Public Const FILTER_TYPE_PARAMETER_VALUE As String = "myDRPVF"

    ''' <summary>
    ''' Names of XML attributes and tags used in serialized filters. Only IML_ATTRIBUTE_FILTER_TYPE
    ''' is read in this class, by DeSerializeFromXml.
    ''' </summary>
    Public Const IML_ATTRIBUTE_FILTER_TYPE As String = "FilTyp"
    Public Const IML_TAG_OPERATOR As String = "Op"
    Public Const IML_TAG_COLUMN_ALIAS As String = "Ca"
    Public Const IML_TAG_COLUMN_TABLE_ALIAS As String = "Cta"
    Public Const IML_TAG_CASE_SENSITIVE As String = "Cs"

#End Region

#Region "ComparisonOperator enum"

    ''' <summary>
    ''' ToComparisonOperator turns text into these values. Like_ carries an underscore because Like
    ''' is a Visual Basic keyword, so text "like" is mapped to it explicitly.
    ''' </summary>
    <Serializable()> _
    Public Enum ComparisonOperator
      EqualsTo
      Not_Equals

      Less_Than
      Less_Than_Or_Equal

      Greater_Than
      Greater_Than_Or_Equal

      Starts_With
      Contains
      Ends_With

      Not_Starts_With
      Not_Contains
      Not_Ends_With

      Like_
      Not_Like
    End Enum

#End Region

#Region "FilterChanged Event"

    ''' <summary>
    ''' Raised through RaiseFilterChanged, which stays silent while the filter is disabled, and
    ''' directly by the Enabled setter whenever the value changes.
    ''' </summary>
    Public Event FilterChanged(ByVal source As Object, ByVal args As System.EventArgs)

#End Region

#Region "Join Type Enum"

    <Serializable()> _
    Public Enum JoinType
      Inner
      LeftOuter
      RightOuter
      Cross
      None
    End Enum

    ''' <summary>
    ''' Indexed by CInt(JoinType): Inner=0, LeftOuter=1, RightOuter=2, Cross=3. None (4) has no
    ''' entry, so it must never be used as an index; the column-join ToSqlClause checks for None
    ''' first.
    ''' </summary>
    Public Shared ReadOnly joinStrConversion() As String = New String() {"INNER JOIN", "LEFT OUTER JOIN", "RIGHT OUTER JOIN", "CROSS JOIN"}

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Lower-cases the input with the invariant culture and first checks symbol and word aliases,
    ''' so "&lt;=", "lessorequal" and "LessThanOrEqual" all give Less_Than_Or_Equal. Any other text
    ''' has its spaces replaced by underscores and goes to a case-insensitive Enum.Parse, so "not
    ''' contains" gives Not_Contains. Enum.Parse also accepts numeric text, so "2" gives Less_Than.
    ''' Text that still does not parse is rethrown as an ArgumentException on "s", with the parse
    ''' error as the inner exception.
    ''' </summary>
    Public Shared Function ToComparisonOperator(ByVal s As String) As ComparisonOperator
      Dim sLower As String = StringUtils.InvariantLCase(s)

      Select Case sLower
        Case "=", "==", "equal"
          Return ComparisonOperator.EqualsTo
        Case ">", "greater", "greaterthan"
          Return ComparisonOperator.Greater_Than
        Case ">=", "greaterorequal", "greaterthanorequal"
          Return ComparisonOperator.Greater_Than_Or_Equal
        Case "<", "less", "lessthan"
          Return ComparisonOperator.Less_Than
        Case "<=", "lessorequal", "lessthanorequal"
          Return ComparisonOperator.Less_Than_Or_Equal
        Case "<>", "!=", "notequal"
          Return ComparisonOperator.Not_Equals
        Case "like"
          Return ComparisonOperator.Like_
        Case "not_like"
          Return ComparisonOperator.Not_Like
        Case Else
          Try
            Return [Enum].Parse(GetType(ComparisonOperator), s.Replace(" ", "_"), True)
          Catch e As Exception
            Throw New ArgumentException(BaseClasses.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(ComparisonOperator)), "s", e)
          End Try
      End Select
    End Function

    ''' <summary>
    ''' Removes spaces and underscores before a case-insensitive parse, so "left outer",
    ''' "LEFT_OUTER" and "leftouter" all give LeftOuter. "left outer join" fails because no member
    ''' is named LeftOuterJoin, and the failure is rethrown as an ArgumentException.
    ''' </summary>
    Public Shared Function ToJoinType(ByVal s As String) As JoinType
      Try
        Return [Enum].Parse(GetType(JoinType), s.Replace(" ", "").Replace("_", ""), True)
      Catch e As Exception
        Throw New ArgumentException(BaseClasses.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(JoinType)), "s", e)
      End Try
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Protected, so only subclasses can create a filter.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Each subclass builds its SQL condition here. It may also add join statements to joinList,
    ''' which is passed ByRef; the column-join ToSqlClause overload below does this.
    ''' </summary>
    Protected Friend MustOverride Function ToSql(ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As BaseClasses.Data.TableJoinList) As FilterExpression

    Protected Friend MustOverride Function Resolve() As BaseFilter

    Protected Friend MustOverride Function IsResolved() As Boolean

    Protected Friend MustOverride Function IsFilterForTable(ByVal table As TableDefinition) As Boolean

    Protected Friend MustOverride Sub SetTableAlias(ByVal tableALias As String)

    ''' <summary>
    ''' Shortcut that raises FilterChanged with empty event args, again only while Enabled.
    ''' </summary>
    Protected Sub RaiseFilterChanged()
      RaiseFilterChanged(System.EventArgs.Empty)
    End Sub

    Protected Sub RaiseFilterChanged(ByVal args As System.EventArgs)
      ' Subclasses use this path for change notices, so a disabled filter produces no
      ' FilterChanged events from it.
      If Enabled Then
        RaiseEvent FilterChanged(Me, args)
      End If
    End Sub

    ''' <summary>
    ''' Lowest-level clause builder; the other overloads funnel into it. When bSqlEncode*Operand is
    ''' True, that operand is a literal value to be encoded here; when False, it is already SQL text
    ''' such as a column identifier. Pattern operators yield LIKE / NOT LIKE, or CONTAINS for
    ''' full-text columns. The other operators yield =, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;= or IS
    ''' [NOT]. An empty FilterExpression means no condition.
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As String, ByVal bSqlEncodeLeftOperand As Boolean, ByVal isLeftOperandColumnIdentifier As Boolean, ByVal isLeftOperandFullTextSearchable As Boolean,
        ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean, ByVal rightOperand As String,
        ByVal bSqlEncodeRightOperand As Boolean, ByVal isRightOperandColumnIdentifier As Boolean, ByVal encodeAsUnicode As Boolean, ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      ' An operand that is already SQL text must not be empty. A literal that will be encoded may
      ' be empty.
      If (False = bSqlEncodeLeftOperand) AndAlso (Len(leftOperand) < 1) Then
        Throw New ArgumentNullException("leftOperand")
      End If

      Dim bFullTextSpecialCase As Boolean = False
      ' Full-text handling applies only to the Contains and Starts_With families on a full-text
      ' searchable left operand. Ends_With and Like always go through LIKE.
      If isLeftOperandFullTextSearchable AndAlso (clauseOperator = ComparisonOperator.Contains Or clauseOperator = ComparisonOperator.Not_Contains _
              Or clauseOperator = ComparisonOperator.Starts_With Or clauseOperator = ComparisonOperator.Not_Starts_With) Then
        bFullTextSpecialCase = True
      End If

      If (False = bSqlEncodeRightOperand) AndAlso (Len(rightOperand) < 1) Then
        Throw New ArgumentNullException("rightOperand")
      End If

      ' For Like_ and Not_Like the right operand is already a pattern with its own wildcards. It
      ' is therefore neither escaped nor wrapped in '%' below.
      Dim bHasWildCard As Boolean = False
      Select Case clauseOperator
        Case ComparisonOperator.Like_, ComparisonOperator.Not_Like
          bHasWildCard = True
      End Select

      Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder

      Select Case clauseOperator
        Case ComparisonOperator.Like_, ComparisonOperator.Not_Like, _
            ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With, _
            ComparisonOperator.Contains, ComparisonOperator.Not_Contains, _
            ComparisonOperator.Ends_With, ComparisonOperator.Not_Ends_With

          ' The ESCAPE clause is added only when escaping actually changed the right operand.
          ' MySQL gets a doubled backslash because it treats backslash as an escape character
          ' inside string literals by default.
          Dim formatExtension As String = "{0} ESCAPE '\'"
          If (adapter.AdapterMetaData.AdapterType = SqlProvider.AdapterMetaData.SQLAdapterType.MySQL) Then
            formatExtension = "{0} ESCAPE '\\'"
          End If

          If (bSqlEncodeLeftOperand) Then
            leftOperand = encoder.Encode(leftOperand, encodeAsUnicode, adapter)
          End If

          ' Full-text columns are never case-folded, because the fold would stop CONTAINS from
          ' being applied to the raw column.
          If (Not bCaseSensitive) AndAlso (Not bFullTextSpecialCase) Then
            leftOperand = encoder.ToCaseInsensitiveSql(leftOperand, adapter)
          End If
          Dim bEscapeSpecialCharsInJoin As Boolean = False

          ' For a literal right operand, the text is upper-cased in .NET rather than wrapped in
          ' SQL, and then LIKE-escaped. If the escaped text differs from the input (ignoring
          ' case), a wildcard character was escaped. For example, "50%" differs once its '%' is
          ' escaped, and bEscapeSpecialCharsInJoin tells the code below to append the ESCAPE
          ' clause.
          If Not bHasWildCard Then
            If (bSqlEncodeRightOperand) AndAlso (Not bFullTextSpecialCase) Then
              If (Not bCaseSensitive) Then
                rightOperand = rightOperand.ToUpper(CultureInfo.InvariantCulture)
              End If
              Dim Esc_UCUSString As String = encoder.EscapeLikeExpression(rightOperand, True, adapter)
              If Not StringUtils.InvariantUCase(Esc_UCUSString).Equals(StringUtils.InvariantUCase(rightOperand)) Then
                bEscapeSpecialCharsInJoin = True
                rightOperand = Esc_UCUSString
              End If
              rightOperand = encoder.Encode(rightOperand, encodeAsUnicode, adapter)
            ElseIf Not bFullTextSpecialCase Then
              If isRightOperandColumnIdentifier Then
                rightOperand = encoder.ExplicitlyCastExpression(rightOperand, System.Data.OleDb.OleDbType.VarWChar, adapter)
              End If
              If (Not bCaseSensitive) AndAlso (Not bFullTextSpecialCase) Then
                rightOperand = encoder.ToCaseInsensitiveSql(rightOperand, adapter)
              End If

              Dim Esc_ColumnNameString As String = encoder.EscapeLikeExpression(rightOperand, False, adapter)
              If Not StringUtils.InvariantUCase(Esc_ColumnNameString).Equals(rightOperand) Then
                rightOperand = Esc_ColumnNameString
                bEscapeSpecialCharsInJoin = True
              Else
                rightOperand = encoder.Encode(rightOperand, encodeAsUnicode, adapter)
              End If
            End If
          End If

          If bFullTextSpecialCase Then
            ' A full-text search with a blank term adds no condition at all instead of producing
            ' an invalid CONTAINS.
            If String.IsNullOrEmpty(rightOperand) Or String.IsNullOrEmpty(rightOperand.Trim) Then
              Return New FilterExpression()
            End If

            ' A prefix search appends "*" unless it is already there, so "abc" becomes "abc*".
            If clauseOperator = ComparisonOperator.Starts_With Or clauseOperator = ComparisonOperator.Not_Starts_With Then
              If Not rightOperand.EndsWith("*") Then
                rightOperand = rightOperand + "*"
              End If
            Else
              ' For Contains, a leading bracketed part is cut off, so "[x]abc" becomes "abc".
              If rightOperand.StartsWith("[") AndAlso rightOperand.IndexOf("]") > 0 Then
                If rightOperand.Length > rightOperand.IndexOf("]") Then
                  rightOperand = rightOperand.Substring(rightOperand.IndexOf("]") + 1)
                End If
              End If
            End If
            Dim fullTextExpr As New FullTextExpression
            Dim FullTextItem As String = fullTextExpr.ToFullTextExpression(rightOperand)

            ' When no full-text term can be built, the method calls itself again with full-text
            ' turned off and the right operand marked as a literal to encode. The clause then
            ' falls back to an ordinary LIKE.
            If String.IsNullOrEmpty(FullTextItem) Then
              Return ToSqlClause(leftOperand, bSqlEncodeLeftOperand, isLeftOperandColumnIdentifier, False, clauseOperator, bCaseSensitive, rightOperand, True, isRightOperandColumnIdentifier, encodeAsUnicode, generationArgs)
            End If
            ' A term that starts with "NOT" has those three characters removed, and the operator
            ' is flipped to its negated form. For example, Contains becomes Not_Contains and then
            ' produces NOT CONTAINS.
            If FullTextItem IsNot Nothing AndAlso FullTextItem.StartsWith("NOT") Then
              FullTextItem = FullTextItem.Substring("NOT".Length)
              If clauseOperator = ComparisonOperator.Contains Then
                clauseOperator = ComparisonOperator.Not_Contains
              ElseIf clauseOperator = ComparisonOperator.Starts_With Then
                clauseOperator = ComparisonOperator.Not_Starts_With
              ElseIf clauseOperator = ComparisonOperator.Like_ Then
                clauseOperator = ComparisonOperator.Not_Like
              End If
            End If

            Select Case clauseOperator
              Case ComparisonOperator.Contains, ComparisonOperator.Starts_With
                ' The term is quoted with padding spaces inside CONTAINS, and the result is marked
                ' Indexed.
                Return New FilterExpression(String.Format("CONTAINS({0}, ' {1} ')", leftOperand, FullTextItem), FilterExpression.ExpressionProperties.Indexed)
              Case ComparisonOperator.Not_Contains, ComparisonOperator.Not_Starts_With
                Return New FilterExpression(String.Format("NOT CONTAINS({0}, ' {1} ')", leftOperand, FullTextItem), FilterExpression.ExpressionProperties.Indexed)
              Case Else
                Return New FilterExpression()
            End Select
          End If

          ' Add wild cards and concatenation operator as necessary...

          Dim ConcatOp As String = generationArgs.Encoder.GetConcatOperator(generationArgs.Adapter)

          ' A concatenation operator ending in "()" is used as a function. If the encoder returns
          ' "CONCAT()", Contains on 'abc' becomes CONCAT('%',  'abc',  '%'). Otherwise it is used
          ' infix: with "+", Contains becomes ('%' + 'abc' + '%'), Starts_With becomes ('abc' +
          ' '%') and Ends_With becomes ('%' + 'abc'). Like_ and Not_Like have no case here, so
          ' they stay unwrapped.
          If Not IsNothing(ConcatOp) And ConcatOp.EndsWith("()", StringComparison.InvariantCulture) Then
            ConcatOp = ConcatOp.Substring(0, ConcatOp.Length - 2)

            Select Case clauseOperator
              Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With
                rightOperand = String.Format("{0}({1},  '%')", ConcatOp, rightOperand)
              Case ComparisonOperator.Contains, ComparisonOperator.Not_Contains
                rightOperand = String.Format("{0}('%',  {1},  '%')", ConcatOp, rightOperand)
              Case ComparisonOperator.Ends_With, ComparisonOperator.Not_Ends_With
                rightOperand = String.Format("{0}('%',  {1})", ConcatOp, rightOperand)
            End Select
          Else

            Select Case clauseOperator
              Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With
                rightOperand = String.Format("({0} " & ConcatOp & " '%')", rightOperand)
              Case ComparisonOperator.Contains, ComparisonOperator.Not_Contains
                rightOperand = String.Format("('%' " & ConcatOp & " {0} " & ConcatOp & " '%')", rightOperand)
              Case ComparisonOperator.Ends_With, ComparisonOperator.Not_Ends_With
                rightOperand = String.Format("('%' " & ConcatOp & " {0})", rightOperand)
            End Select
          End If

          If bEscapeSpecialCharsInJoin Then
            ' Access gets no ESCAPE clause, even when escaping changed the operand.
            If Not (adapter.AdapterMetaData.AdapterType = SqlProvider.AdapterMetaData.SQLAdapterType.Access) Then
              rightOperand = String.Format(formatExtension, rightOperand)
            End If
          End If

          ' Speed hint attached to the expression: a case-insensitive LIKE is marked very slow and
          ' a case-sensitive one slow.
          Dim comparisonSpeed As FilterExpression.ExpressionProperties
          If bCaseSensitive Then
            comparisonSpeed = FilterExpression.ExpressionProperties.SlowExecutionSpeed
          Else
            comparisonSpeed = FilterExpression.ExpressionProperties.VerySlowExecutionSpeed
          End If

          Select Case clauseOperator
            Case ComparisonOperator.Starts_With, ComparisonOperator.Contains, ComparisonOperator.Ends_With, ComparisonOperator.Like_
              Return New FilterExpression(String.Format("({0} LIKE {1})", leftOperand, rightOperand), comparisonSpeed)
            Case ComparisonOperator.Not_Starts_With, ComparisonOperator.Not_Contains, ComparisonOperator.Not_Ends_With, ComparisonOperator.Not_Like
              Return New FilterExpression(String.Format("({0} NOT LIKE {1})", leftOperand, rightOperand), comparisonSpeed)
          End Select

        Case Else

          ' Plain comparisons: literal sides are upper-cased and encoded when case-insensitive,
          ' while SQL-text sides are wrapped with the encoder's case-insensitive form instead.
          If (bSqlEncodeLeftOperand) Then
            If Not bCaseSensitive Then
              leftOperand = leftOperand.ToUpper(CultureInfo.InvariantCulture)
            End If
            leftOperand = encoder.Encode(leftOperand, encodeAsUnicode, adapter)
          Else
            If Not bCaseSensitive Then
              leftOperand = encoder.ToCaseInsensitiveSql(leftOperand, adapter)
            End If
          End If

          If bSqlEncodeRightOperand Then
            If Not bCaseSensitive Then
              rightOperand = rightOperand.ToUpper(CultureInfo.InvariantCulture)
            End If
            rightOperand = encoder.Encode(rightOperand, encodeAsUnicode, adapter)
          Else
            If Not bCaseSensitive Then
              rightOperand = encoder.ToCaseInsensitiveSql(rightOperand, adapter)
            End If
          End If

          ' Case-sensitive comparisons are marked fast and case-insensitive ones slow, because the
          ' fold wraps the column in an expression.
          Dim comparisonSpeed As FilterExpression.ExpressionProperties
          If bCaseSensitive Then
            comparisonSpeed = FilterExpression.ExpressionProperties.FastExecutionSpeed
          Else
            comparisonSpeed = FilterExpression.ExpressionProperties.SlowExecutionSpeed
          End If

          Select Case clauseOperator
            Case ComparisonOperator.EqualsTo
              ' A right operand reading NULL in any letter case becomes "(x IS NULL)" instead of
              ' "(x = NULL)". The Not_Equals case below does the same with IS NOT.
              If (StringUtils.InvariantUCase(rightOperand) = "NULL") Then
                Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "IS", rightOperand)

                Return New FilterExpression(sql, comparisonSpeed)
              Else
                Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "=", rightOperand)

                Return New FilterExpression(sql, comparisonSpeed)
              End If

            Case ComparisonOperator.Not_Equals
              If (StringUtils.InvariantUCase(rightOperand) = "NULL") Then
                Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "IS NOT", rightOperand)

                Return New FilterExpression(sql, comparisonSpeed)
              Else
                Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "<>", rightOperand)

                Return New FilterExpression(sql, comparisonSpeed)
              End If

            Case ComparisonOperator.Greater_Than
              Dim sql As String = String.Format("({0} {1} {2})", leftOperand, ">", rightOperand)

              Return New FilterExpression(sql, comparisonSpeed)

            Case ComparisonOperator.Greater_Than_Or_Equal
              Dim sql As String = String.Format("({0} {1} {2})", leftOperand, ">=", rightOperand)

              Return New FilterExpression(sql, comparisonSpeed)

            Case ComparisonOperator.Less_Than
              Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "<", rightOperand)

              Return New FilterExpression(sql, comparisonSpeed)

            Case ComparisonOperator.Less_Than_Or_Equal
              Dim sql As String = String.Format("({0} {1} {2})", leftOperand, "<=", rightOperand)

              Return New FilterExpression(sql, comparisonSpeed)
          End Select
      End Select

      ' Reached only when no branch above returned; the caller then gets an empty expression,
      ' meaning no condition.
      Return New FilterExpression()
    End Function

    ''' <summary>
    ''' "(0 = 1)" never matches a row, so the query returns nothing; it is flagged Indexed and fast.
    ''' generationArgs is unused here but is there for overrides.
    ''' </summary>
    Protected Overridable Function ToSqlFalseClause(ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      Dim properties As FilterExpression.ExpressionProperties = FilterExpression.ExpressionProperties.Indexed Or FilterExpression.ExpressionProperties.FastExecutionSpeed
      Return New FilterExpression("(0 = 1)", properties)
    End Function

    ''' <summary>
    ''' The opposite of ToSqlFalseClause: an empty expression adds no restriction, so every row
    ''' passes.
    ''' </summary>
    Protected Overridable Function ToSqlTrueClause(ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      Return New FilterExpression()
    End Function

    ''' <summary>
    ''' Builds a clause from a column and a string value. rho is a working copy used only to decide
    ''' case sensitivity and to detect NULL. The untouched rightOperand is what gets passed on to
    ''' the string-level overload, together with the column's SQL identifier.
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As BaseColumn, ByVal leftOperandAliasInfo As IdentifierAliasInfo, ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean,
        ByVal rightOperand As String, ByVal bSqlEncodeRightOperand As Boolean, ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
      Dim bFullTextSpecialCase As Boolean = False
      If leftOperand.IsFullTextSearchable AndAlso (clauseOperator = ComparisonOperator.Contains Or clauseOperator = ComparisonOperator.Not_Contains _
              Or clauseOperator = ComparisonOperator.Starts_With Or clauseOperator = ComparisonOperator.Not_Starts_With) Then
        bFullTextSpecialCase = True
      End If

      If bFullTextSpecialCase Then
        ' The full-text stop word list is loaded for this column before any full-text term is
        ' built.
        FullTextExpression.InitStopWordList(leftOperand)
      End If

      Dim lho As String = leftOperand.ToSQLIdentifier(leftOperandAliasInfo, generationArgs)
      Dim rho As String = rightOperand

      ' For LIKE, every leading and trailing single quote is stripped and exactly one pair is put
      ' back, so "'%ab%'" and "%ab%" both become "'%ab%'".
      If clauseOperator = ComparisonOperator.Like_ Or clauseOperator = ComparisonOperator.Not_Like Then
        While rho.StartsWith("'") AndAlso rho.Length > 0
          rho = rho.Substring(1)
        End While
        While rho.EndsWith("'") AndAlso rho.Length > 0
          rho = rho.Substring(0, rho.Length - 1)
        End While
        rho = "'" & rho & "'"
      Else
        If bSqlEncodeRightOperand Then
          rho = encoder.Encode(rightOperand, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), adapter)
        End If
      End If

      ' A case-insensitive request is turned into case-sensitive, meaning no folding, in two
      ' cases. The first is when the column's database values are not case sensitive. The second
      ' is when folding would not change the value, because ToCaseInsensitiveSql returns it
      ' unchanged. Both cases avoid a needless and slower fold.
      If Not bCaseSensitive Then
        If Not bCaseSensitive AndAlso Not leftOperand.IsDbValuesCaseSensitive Then
          bCaseSensitive = True
        End If
        If Not bCaseSensitive AndAlso rho.Equals(encoder.ToCaseInsensitiveSql(rho, adapter)) Then
          bCaseSensitive = True
        End If
      End If

      Dim bRightOperandValueValid As Boolean = False

      ' The value is run through the column's own parser and validator. Any exception simply
      ' counts as an invalid value.
      If bSqlEncodeRightOperand Then
        Try
          Dim columnValue As ColumnValue = leftOperand.ParseValue(rightOperand)
          If (Not IsNothing(columnValue)) AndAlso leftOperand.IsValidValue(columnValue) Then
            bRightOperandValueValid = True
          End If
        Catch e As Exception
          bRightOperandValueValid = False
        End Try
      End If

      If bSqlEncodeRightOperand AndAlso Not bRightOperandValueValid Then
        Dim dbType As TypeCode = leftOperand.DbDataSystemType

        If DataTypes.IsTypeCodeNumeric(dbType) Then

          ' Only minus sign, dot, comma, space and digits are allowed. If the helper returns a
          ' string whose length differs from the input, the value is treated as not numeric. For
          ' example, with "12a", EqualsTo and the containment operators return (0 = 1), the
          ' negated ones return no condition, and the range operators throw. Like_ has no case and
          ' carries on to normal SQL.
          Dim sRemove As String = StringUtils.RemoveInvalidCharsFromString("-., 0123456789".ToCharArray(), rightOperand)

          If Len(sRemove) <> Len(rightOperand) Then
            Select Case clauseOperator
              Case ComparisonOperator.EqualsTo, ComparisonOperator.Starts_With, ComparisonOperator.Contains, ComparisonOperator.Ends_With
                Return ToSqlFalseClause(generationArgs)
              Case ComparisonOperator.Not_Equals, ComparisonOperator.Not_Starts_With, ComparisonOperator.Not_Contains, ComparisonOperator.Not_Ends_With
                Return ToSqlTrueClause(generationArgs)
              Case ComparisonOperator.Greater_Than, ComparisonOperator.Greater_Than_Or_Equal, ComparisonOperator.Less_Than, ComparisonOperator.Less_Than_Or_Equal
                Throw New InvalidOperationException(String.Format("Invalid comparison:  ""{3}"" is an invalid value for Column ""{0}"" from Table ""{1}"", so the ""{2}"" operator cannot be used.", leftOperand.UniqueName, leftOperand.TableDefinition.Name, clauseOperator.ToString(), rightOperand))
            End Select
          End If
        ElseIf DataTypes.IsTypeCodeString(dbType) AndAlso TypeOf (leftOperand) Is StringColumn Then
          ' A literal longer than the column's size can never be stored in it, so equality and
          ' containment become a false clause and their negations a true clause. For example, a
          ' 12-character value on a size-10 column does this. Range operators fall through to
          ' normal SQL generation.
          Dim maxLen As Integer = DirectCast(leftOperand, StringColumn).GetSize()
          If maxLen < Len(rightOperand) Then
            Select Case clauseOperator
              Case ComparisonOperator.EqualsTo, ComparisonOperator.Starts_With, ComparisonOperator.Contains, ComparisonOperator.Ends_With
                Return ToSqlFalseClause(generationArgs)
              Case ComparisonOperator.Not_Equals, ComparisonOperator.Not_Starts_With, ComparisonOperator.Not_Contains, ComparisonOperator.Not_Ends_With
                Return ToSqlTrueClause(generationArgs)
              Case ComparisonOperator.Greater_Than, ComparisonOperator.Greater_Than_Or_Equal, ComparisonOperator.Less_Than, ComparisonOperator.Less_Than_Or_Equal
            End Select
          End If
        End If
      End If

      Select Case clauseOperator
        Case ComparisonOperator.Starts_With, ComparisonOperator.Contains, ComparisonOperator.Ends_With, ComparisonOperator.Not_Starts_With, ComparisonOperator.Not_Contains, ComparisonOperator.Not_Ends_With
          ' Pattern operators on a non-string column compare the column converted to NVARCHAR, so
          ' LIKE can be applied to it. Full-text columns keep their plain identifier.
          If Not (DataTypes.IsTypeCodeString(DataTypes.DbTypeToSystemTypeCode(leftOperand.DbDataType, generationArgs.Adapter.AdapterMetaData.AdapterType)) OrElse bFullTextSpecialCase) Then
            lho = leftOperand.SQLIdentifierToSQLNVarchar(leftOperandAliasInfo, generationArgs)
          End If
      End Select

      ' The left operand is passed as an already-built column identifier, so it is not encoded.
      ' The right operand is the original string with the caller's encode flag. Unicode encoding
      ' follows the column's database type.
      Dim expr As FilterExpression = ToSqlClause(lho, False, True, leftOperand.IsFullTextSearchable, clauseOperator, bCaseSensitive, rightOperand, bSqlEncodeRightOperand, False, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), generationArgs)

      Select Case clauseOperator
        Case ComparisonOperator.EqualsTo, ComparisonOperator.Not_Equals
          ' When comparing with NULL on a string-valued column and encoder(adapter) is True, the
          ' clause is ORed with the same comparison against '', so empty strings are handled
          ' together with NULL.
          If (StringUtils.InvariantUCase(rho) = "NULL") Then
            If leftOperand.IsColumnValueTypeString Then
              If encoder(adapter) Then
                Dim emptyString As FilterExpression = ToSqlClause(lho, False, True, leftOperand.IsFullTextSearchable, clauseOperator, bCaseSensitive, "''", False, False, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), generationArgs)
                expr = CompoundFilter.CreateCompoundFilterExpression(New FilterExpression() {expr, emptyString}, CompoundFilter.CompoundingOperators.Or_Operator)
              End If
            End If
          End If
      End Select

      ' The Indexed hint is added for indexed columns under plain comparisons and under prefix
      ' patterns (Starts_With, Not_Starts_With). Contains, Ends_With and Like never get it.
      Select Case clauseOperator
        Case ComparisonOperator.Less_Than, ComparisonOperator.Less_Than_Or_Equal, ComparisonOperator.Not_Equals, _
        ComparisonOperator.Greater_Than, ComparisonOperator.Greater_Than_Or_Equal, ComparisonOperator.EqualsTo
          If leftOperand.IsIndexed Then
            expr.Properties = expr.Properties Or FilterExpression.ExpressionProperties.Indexed
          End If
        Case Else
          If leftOperand.IsIndexed Then
            Select Case clauseOperator
              Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With
                expr.Properties = expr.Properties Or FilterExpression.ExpressionProperties.Indexed
            End Select
          End If
      End Select

      Return expr
    End Function

    ''' <summary>
    ''' Compares two columns. With join set to None, it returns the comparison for a WHERE clause.
    ''' Otherwise it registers "&lt;JOIN&gt; &lt;right table&gt; &lt;alias&gt;" in joinList with the
    ''' comparison as the join condition (no condition for Cross), and returns an empty expression,
    ''' so the comparison is not repeated outside the join.
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As BaseColumn, ByVal leftOperandAliasInfo As IdentifierAliasInfo, ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean,
        ByVal rightOperand As BaseColumn, ByVal rightOperandAliasInfo As IdentifierAliasInfo, ByVal join As JoinType, ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As BaseClasses.Data.TableJoinList) As FilterExpression

      If leftOperand Is Nothing Then
        Throw New ArgumentNullException("leftOperand")
      End If

      If rightOperand Is Nothing Then
        Throw New ArgumentNullException("rightOperand")
      End If

      If Not bCaseSensitive Then
        ' A case-insensitive request is kept only when both columns hold case-sensitive values in
        ' the database; otherwise no folding is done.
        If Not (leftOperand.IsDbValuesCaseSensitive AndAlso rightOperand.IsDbValuesCaseSensitive) Then
          bCaseSensitive = True
        End If
      End If

      Dim lho As String = leftOperand.ToSQLIdentifier(leftOperandAliasInfo, generationArgs)
      Dim rho As String = rightOperand.ToSQLIdentifier(rightOperandAliasInfo, generationArgs)

      ' isRightOperandColumnIdentifier is True, so in the LIKE path the right column is cast to
      ' VarWChar before it is folded and escaped.
      Dim expr As FilterExpression = ToSqlClause(lho, False, True, leftOperand.IsFullTextSearchable, clauseOperator, bCaseSensitive, rho, False, True, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), generationArgs)

      If Not (join = JoinType.None) Then
        Dim sb As New StringBuilder(100)
        sb.Append(joinStrConversion(CInt(join)))
        sb.Append(" ")
        sb.Append(rightOperand.PhysicalTableDefinition.ToSQLIdentifier(generationArgs))
        sb.Append(" ")
        ' The alias after the joined table comes from the first match in this order: the right
        ' table's alias, then the left column's alias, then the left column's internal name. For
        ' example, LeftOuter with table alias "t2" gives "LEFT OUTER JOIN <table> <encoded t2>".
        If (Not rightOperandAliasInfo Is Nothing) AndAlso (Not rightOperandAliasInfo.CurrentTableAlias Is Nothing) AndAlso (Not rightOperandAliasInfo.CurrentTableAlias.Trim() = "") Then
          sb.Append(generationArgs.Encoder.EncodeIdentifier(rightOperandAliasInfo.CurrentTableAlias, DataTypes.IsDbTypeUnicodeString(rightOperand.DbDataType), generationArgs.Adapter))
        ElseIf (Not leftOperandAliasInfo Is Nothing) AndAlso (Not leftOperandAliasInfo.CurrentColumnAlias Is Nothing) AndAlso (Not leftOperandAliasInfo.CurrentColumnAlias.Trim() = "") Then
          sb.Append(generationArgs.Encoder.EncodeIdentifier(leftOperandAliasInfo.CurrentColumnAlias, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), generationArgs.Adapter))
        Else
          sb.Append(generationArgs.Encoder.EncodeIdentifier(leftOperand.InternalName, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), generationArgs.Adapter))
        End If

        If join = JoinType.Cross Then
          joinList.AddJoinStatment(sb.ToString(), "")
        Else
          joinList.AddJoinStatment(sb.ToString(), expr.Expression)
        End If
        Return New FilterExpression()
      End If

      Return expr
    End Function

    ''' <summary>
    ''' Turns a typed ColumnValue into SQL text. Full-text terms only get their quotes doubled. LIKE
    ''' patterns are normalised and re-quoted. Other values go through the column's
    ''' ToDatabaseString, and if any step throws, the fallback is the quoted text value.
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As BaseColumn, ByVal leftOperandAliasInfo As IdentifierAliasInfo, ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean, ByVal rightOperand As ColumnValue, ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
      Dim bFullTextSpecialCase As Boolean = False
      If leftOperand.IsFullTextSearchable AndAlso (clauseOperator = ComparisonOperator.Contains Or clauseOperator = ComparisonOperator.Not_Contains _
                     Or clauseOperator = ComparisonOperator.Starts_With Or clauseOperator = ComparisonOperator.Not_Starts_With) Then
        bFullTextSpecialCase = True
      End If

      If bFullTextSpecialCase Then
        FullTextExpression.InitStopWordList(leftOperand)
      End If

      Dim rho As String
      Try
        If bFullTextSpecialCase Then
          rho = rightOperand.ToString().Replace("'", "''")
        ElseIf clauseOperator = ComparisonOperator.Like_ Or clauseOperator = ComparisonOperator.Not_Like Then
          rho = rightOperand.ToString()
          While rho.StartsWith("'") AndAlso rho.Length > 0
            rho = rho.Substring(1)
          End While
          While rho.EndsWith("'") AndAlso rho.Length > 0
            rho = rho.Substring(0, rho.Length - 1)
          End While
          ' Doubled quotes are first collapsed and then every quote is doubled, so single and
          ' already-doubled quotes end up the same. For example, "O''Brien%" becomes "O'Brien%"
          ' and then "'O''Brien%'".
          rho = "'" & rho.ToString.Replace("''", "'").Replace("'", "''") & "'"
        Else
          rho = leftOperand.ToDatabaseString(rightOperand, generationArgs)
        End If
      Catch e As Exception
        rho = "'" & rightOperand.ToString().Replace("'", "''") & "'"
      End Try
      Dim UCES_ROS As String = ""

      ' For Like_ and Not_Like, UCES_ROS stays empty.
      If Not IsNothing(rightOperand) AndAlso (clauseOperator <> ComparisonOperator.Like_) AndAlso (clauseOperator <> ComparisonOperator.Not_Like) Then
        UCES_ROS = rightOperand.ToString()
      End If

      ' If the column's SQL text equals the encoder's encoding of the raw text, the raw text is
      ' passed with encode set to True, so the string overload can validate and encode it itself.
      ' Otherwise rho is passed as ready-made SQL with encode set to False.
      If rho = encoder.Encode(UCES_ROS, DataTypes.IsDbTypeUnicodeString(leftOperand.DbDataType), adapter) Then
        Return ToSqlClause(leftOperand, leftOperandAliasInfo, clauseOperator, bCaseSensitive, UCES_ROS, True, generationArgs)
      Else
        Return ToSqlClause(leftOperand, leftOperandAliasInfo, clauseOperator, bCaseSensitive, rho, False, generationArgs)
      End If
    End Function

    ''' <summary>
    ''' A missing key value gives a false clause, so nothing matches. Otherwise each foreign key
    ''' column is compared with the key value of its parent column, and the pieces are ANDed. For
    ''' example, a two-column key gives roughly ((A = 1) AND (B = 2)).
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As ForeignKey, ByVal leftOperandAliasInfo As IdentifierAliasInfo, ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean, ByVal rightOperand As KeyValue, ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      If IsNothing(rightOperand) Then
        Return ToSqlFalseClause(generationArgs)
      End If

      Dim expressionList As ArrayList = New ArrayList(leftOperand.Columns.Count)
      For Each column As BaseColumn In leftOperand.Columns
        Dim parentColumn As BaseColumn = leftOperand.GetParentColumn(column)
        Dim columnValue As ColumnValue = rightOperand.GetColumnValue(parentColumn)

        Dim expr As FilterExpression = ToSqlClause(column, leftOperandAliasInfo, clauseOperator, bCaseSensitive, columnValue, generationArgs)
        expressionList.Add(expr)
      Next column

      Dim compoundExpression As FilterExpression = CompoundFilter.CreateCompoundFilterExpression(expressionList, CompoundFilter.CompoundingOperators.And_Operator)

      Return compoundExpression
    End Function

    ''' <summary>
    ''' Same as the foreign key overload, except that each primary key column looks up its own value
    ''' in the key directly.
    ''' </summary>
    Protected Overridable Function ToSqlClause(ByVal leftOperand As PrimaryKey, ByVal leftOperandAliasInfo As IdentifierAliasInfo, ByVal clauseOperator As ComparisonOperator, ByVal bCaseSensitive As Boolean, ByVal rightOperand As KeyValue, ByRef generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As FilterExpression
      If IsNothing(rightOperand) Then
        Return ToSqlFalseClause(generationArgs)
      End If

      Dim expressionList As ArrayList = New ArrayList(leftOperand.Columns.Count)
      For Each column As BaseColumn In leftOperand.Columns
        Dim columnValue As ColumnValue = rightOperand.GetColumnValue(column)

        Dim expr As FilterExpression = ToSqlClause(column, leftOperandAliasInfo, clauseOperator, bCaseSensitive, columnValue, generationArgs)
        expressionList.Add(expr)
      Next column

      Dim compoundExpression As FilterExpression = CompoundFilter.CreateCompoundFilterExpression(expressionList, CompoundFilter.CompoundingOperators.And_Operator)

      Return compoundExpression
    End Function

    ''' <summary>
    ''' This method will make a deep copy of this filter.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
      ' The copy is made by serializing under the element name "IS" and parsing the result back.
      ' It therefore holds only what the subclass's SerializeToXml writes, and handlers attached
      ' to FilterChanged are not carried over to the new object.
      Return DeSerializeFromXml(SerializeToXml("IS").OuterXml)
    End Function

    ''' <summary>
    ''' Parses the string into an element and dispatches to the subclass whose FILTER_TYPE constant
    ''' matches the filter-type attribute. Each subclass receives the element's full XML. An
    ''' attribute value matching no constant, including a missing attribute, ends in
    ''' ArgumentOutOfRangeException with the whole input as the reported value.
    ''' </summary>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As BaseFilter
      Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
      Dim filterType As String = myElement.GetAttribute(IML_ATTRIBUTE_FILTER_TYPE)
      If filterType = FILTER_TYPE_COMPOUND Then
        Return CompoundFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_COLUMN_VALUE Then
        Return ColumnValueFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_DRILL_DOWN Then
        Return DrillDownFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_SQL Then
        Return SqlFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_SEARCH Then
        Return SearchFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_FOREIGN_KEY_VALUE Then
        Return ForeignKeyValueFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_PRIMARY_KEY_VALUE Then
        Return PrimaryKeyValueFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_NOT Then
        Return NotFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_SIGNED_ID_USER Then
        Return SignedInUserFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_COLUMN_JOIN Then
        Return ColumnJoinFilter.DeSerializeFromXml(myElement.OuterXml)
      ElseIf filterType = FILTER_TYPE_PARAMETER_VALUE Then
        Return ParameterValueFilter.DeSerializeFromXml(myElement.OuterXml)
      Else
        Throw New ArgumentOutOfRangeException("myElementStr", myElementStr, Nothing)
      End If
    End Function

    Public MustOverride Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
#End Region ' methods

#Region "Fields"

    ''' <summary>
    ''' Writing this field directly skips the FilterChanged notice raised by the Enabled setter.
    ''' </summary>
    <CLSCompliant(False)> _
    Protected _Enabled As Boolean = True

    ''' <summary>
    ''' Only stored here, through the Friend property below; nothing in this class reads it.
    ''' </summary>
    Private _IgnoreGlobalWhereClause As Boolean = False

    Friend Property IgnoreGlobalWhereClause() As Boolean
      Get
        Return _IgnoreGlobalWhereClause
      End Get
      Set(ByVal value As Boolean)
        _IgnoreGlobalWhereClause = value
      End Set
    End Property

#End Region ' fields

#Region "Properties"

    ''' <summary>
    ''' The setter raises FilterChanged only on an actual change. It raises the event directly, so
    ''' disabling a filter is still announced, unlike changes sent through RaiseFilterChanged.
    ''' </summary>
    Public Property Enabled() As Boolean
      Get
        Return _Enabled
      End Get
      Set(ByVal value As Boolean)
        If Not (_Enabled = value) Then
          _Enabled = value
          RaiseEvent FilterChanged(Me, System.EventArgs.Empty)
        End If
      End Set
    End Property

#End Region ' properties

#Region "Static Methods To Create Common Filters"

    ''' <summary>
    ''' A Nothing argument yields the other filter unchanged, and two Nothing arguments yield
    ''' Nothing. Only when both are present is a new CompoundFilter built with op.
    ''' </summary>
    Public Shared Function CombineFilters(ByVal op As CompoundFilter.CompoundingOperators, ByVal f1 As BaseFilter, ByVal f2 As BaseFilter) As BaseFilter
      If IsNothing(f1) Then
        Return f2
      End If

      If IsNothing(f2) Then
        Return f1
      End If

      Dim f As BaseFilter = New CompoundFilter(op, f1, f2)

      Return f
    End Function

    ''' <summary>
    ''' A Nothing user id yields Nothing rather than a filter, and CombineFilters then simply leaves
    ''' it out.
    ''' </summary>
    Public Shared Function CreateUserIdFilter(ByVal userTable As IUserTable, ByVal userId As String) As ColumnValueFilter
      If IsNothing(userId) Then
        Return Nothing
      End If

      Dim filter As New ColumnValueFilter(userTable.UserIdColumn, userId, ComparisonOperator.EqualsTo, False)
      Return filter
    End Function

    ''' <summary>
    ''' Equality filter on the table's user name column; a Nothing name yields Nothing.
    ''' </summary>
    Public Shared Function CreateUserNameFilter(ByVal userTable As IUserIdentityTable, ByVal userName As String) As ColumnValueFilter
      If IsNothing(userName) Then
        Return Nothing
      End If

      Dim filter As New ColumnValueFilter(userTable.UserNameColumn, userName, ComparisonOperator.EqualsTo, False)
      Return filter
    End Function

    ''' <summary>
    ''' Equality filter on the table's password column, comparing against the value exactly as
    ''' given; a Nothing password yields Nothing.
    ''' </summary>
    Public Shared Function CreateUserPasswordFilter(ByVal userTable As IUserIdentityTable, ByVal userPassword As String) As ColumnValueFilter
      If IsNothing(userPassword) Then
        Return Nothing
      End If

      Dim filter As New ColumnValueFilter(userTable.UserPasswordColumn, userPassword, ComparisonOperator.EqualsTo, False)
      Return filter
    End Function

    ''' <summary>
    ''' Both parts go through CombineFilters, so if either the name or the password is Nothing, the
    ''' result filters on the other alone. If both are Nothing, the result is Nothing.
    ''' </summary>
    Public Shared Function CreateUserAuthenticationFilter(ByVal userTable As IUserIdentityTable, ByVal userName As String, ByVal userPassword As String) As BaseFilter
      Dim userNameFilter As BaseFilter = CreateUserNameFilter(userTable, userName)
      Dim userPasswordFilter As BaseFilter = CreateUserPasswordFilter(userTable, userPassword)

      Return CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, userNameFilter, userPasswordFilter)
    End Function

#End Region ' Static Methods

  End Class

End Namespace
