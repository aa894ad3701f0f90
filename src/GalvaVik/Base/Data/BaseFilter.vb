Option Strict On
Option Explicit On

Imports System.Data.OleDb
Imports System.Text
Imports System.Xml

Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils


Namespace GalvaVik.Base.Data
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a filter.  A BaseFilter is a logical boolean expression, like used
    ''' in LoadAll, Count, Sum and Average statements.
    ''' Subclasses specialize the BaseFilter into different methods of creating
    ''' a boolean expression and sit on top of this superclass.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public MustInherit Class BaseFilter
        Implements ICloneable

        Public Enum ComparisonOperator
            Equals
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
        End Enum ' ComparisonOperator

        Public Enum JoinType
            Inner
            LeftOuter
            RightOuter
            Cross
            None
        End Enum

        ' Common IML Tags.
        ' This is only a list of IML Tag names, not attribute names, since they are
        ' likely to be common.  Attributes should be handled in a subclass to avoid
        ' aliases.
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

        Public Const IML_ATTRIBUTE_FILTER_TYPE As String = "FilTyp"
        Public Const IML_TAG_OPERATOR As String = "Op"
        Public Const IML_TAG_COLUMN_ALIAS As String = "Ca"
        Public Const IML_TAG_COLUMN_TABLE_ALIAS As String = "Cta"
        Public Const IML_TAG_CASE_SENSITIVE As String = "Cs"     ' Whether string filters should be case sensitive

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Event that gets signalled when the filter changes in some way.
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Event FilterChanged (ByVal source As Object, ByVal args As EventArgs)

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Underlying member for the Enabled property.
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected _Enabled As Boolean = True

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Main mechanism to utilize Filter.  All Filter subclasses must implement this.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Friend MustOverride Function ToSql _
                (ByVal generationArgs As SqlGenerationArgs, _
                  ByRef joinList As TableJoinList) as FilterExpression

        Private Shared ReadOnly joinStrConversion() As String = _
            New String () { _
                             "INNER JOIN", _
                             "LEFT OUTER JOIN", _
                             "RIGHT OUTER JOIN", _
                             "CROSS JOIN" _
            }

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' All filters must implement this.
        ''' </summary>
        ''' <returns>
        ''' This method will return the new filter, after it has been resolved.  It may
        ''' be itself if there were no BaseColumns that needed resolving, or a new filter.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Protected Friend MustOverride Function Resolve() As BaseFilter

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns true if this object is fully resolved, that is, it references no 
        ''' unresolved BaseColumns for its Filter Expressions.  Otherwise false.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Friend MustOverride Function IsResolved() As Boolean

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns true if this filter depends on the table.  If any filters
        ''' use the columns in the table we should return true.  
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Friend MustOverride Function IsFilterForTable _
            (ByVal table As TableDefinition) As Boolean

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Used in Outer Joins to set a table alias for this Column or Value Filter.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Friend MustOverride Sub SetTableAlias (ByVal tableAlias As String)

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Convert the filter into XML that can be parsed by the 
        ''' DeSerializeFromXml code.
        ''' </summary>
        ''' <param name="name"></param>
        ''' ----------------------------------------------------------------------------
        Public MustOverride Function SerializeToXml (ByVal name As String) As XmlElement

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' This function converts a string to a ComparisonOperator Enumeration value.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function ToComparisonOperator(ByVal s As String) As ComparisonOperator
            Dim str As String = StringUtils.InvariantLCase(s)
            If (str = "=") OrElse (str = "==") OrElse (str = "equal") Then
                Return BaseFilter.ComparisonOperator.Equals
            ElseIf (str = ">") OrElse (str = "greater") OrElse (str = "greaterthan") Then
                Return BaseFilter.ComparisonOperator.Greater_Than
            ElseIf (str = ">=") OrElse (str = "greaterorequal") OrElse (str = "greaterthanorequal") Then
                Return BaseFilter.ComparisonOperator.Greater_Than_Or_Equal
            ElseIf (str = "<") OrElse (str = "less") OrElse (str = "lessthan") Then
                Return BaseFilter.ComparisonOperator.Less_Than
            ElseIf (str = "<=") OrElse (str = "lessorequal") OrElse (str = "lessthanorequal") Then
                Return BaseFilter.ComparisonOperator.Less_Than_Or_Equal
            ElseIf (str = "<>") OrElse (str = "!=") OrElse (str = "notequal") Then
                Return BaseFilter.ComparisonOperator.Not_Equals
            End If

            ' Below accounts for the guarantee that the enumerated member names themselves are valid.
            Try
                Dim result As ComparisonOperator = CType(System.Enum.Parse(GetType(ComparisonOperator), s.Replace(" ", "_"), True), ComparisonOperator)
                Return result
            Catch ex As Exception
                Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(ComparisonOperator)), "s", ex)
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' This function converts a string to a JoinType Enumeration value.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function ToJoinType(ByVal s As String) As JoinType
            Try
                Dim result As JoinType = CType(System.Enum.Parse(GetType(JoinType), s.Replace(" ", "").Replace("_", ""), True), JoinType)
                Return result
            Catch ex As Exception
                Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(JoinType)), "s", ex)
            End Try
        End Function


        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Raise the FilterChanged event.  This method must be called from all 
        ''' subclasses after a change is made to the filter.
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected Sub RaiseFilterChanged ()
            RaiseFilterChanged(EventArgs.Empty)
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Raise the FilterChanged event.  This method must be called from all 
        ''' subclasses after a change is made to the filter.
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected Sub RaiseFilterChanged (ByVal args As EventArgs)
            If (Me.Enabled) Then
                RaiseEvent FilterChanged(Me, args)
            End If
        End Sub

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' If true, this filter will be enabled and processed for evaluation.  
        ''' Otherwise, it will be ignored.
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Property Enabled() As Boolean
            Get
                Return Me._Enabled
            End Get
            Set(ByVal Value As Boolean)
                If Me._Enabled = Value Then
                    Return
                End If
                Me._Enabled = Value
                RaiseEvent FilterChanged(Me, EventArgs.Empty)
            End Set
        End Property


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' This function will convert a pair of operands such as a literal value
        ''' or a column reference into a comparison expression string.  This is
        ''' the raw form
        ''' column_name <em>operator</em> comparison_value.  This expression string is
        ''' wrapped into a FilterExpression for use in the object's expression tree.
        ''' The resultant expression is not joined into the overall SQL where clause
        ''' by this function.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overridable Function ToSqlClause(ByVal leftOperand As String, _
                                        ByVal bSqlEncodeLeftOperand As Boolean, _
                                        ByVal isLeftOperandColumnIdentifier As Boolean, _
                                        ByVal [operator] As ComparisonOperator, _
                                        ByVal bCaseSensitive As Boolean, _
                                        ByVal rightOperand As String, _
                                        ByVal bSqlEncodeRightOperand As Boolean, _
                                        ByVal isRightOperandColumnIdentifier As Boolean, _
                                        ByVal generationArgs As SqlGenerationArgs) As FilterExpression

            If (Not bSqlEncodeLeftOperand AndAlso Len(leftOperand) < 1) Then
                Throw New ArgumentNullException("leftOperand")
            End If
            If (Not bSqlEncodeRightOperand AndAlso Len(rightOperand) < 1) Then
                Throw New ArgumentNullException("rightOperand")
            End If

            If (bSqlEncodeLeftOperand) Then
                If (isLeftOperandColumnIdentifier) Then
                End If
            End If
            If (bSqlEncodeRightOperand) Then
                If (isRightOperandColumnIdentifier) Then
                End If
            End If

            Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
            Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
            Select Case [operator]
                Case ComparisonOperator.Ends_With, _
                       ComparisonOperator.Not_Ends_With, _
                       ComparisonOperator.Contains, _
                       ComparisonOperator.Not_Contains, _
                       ComparisonOperator.Not_Starts_With, _
                       ComparisonOperator.Starts_With
                    '  Encode them so we can get rid of single tics,
                    '  but do not encode input that was already SQL-encoded.
                    If (bSqlEncodeLeftOperand) Then
                        leftOperand = encoder.Encode(leftOperand, adapter)
                    End If

                    '  For a case-insensitive search, convert the column expression
                    '  so that the comparison ignores case.
                    If (Not bCaseSensitive) Then
                        leftOperand = encoder.ToCaseInsensitiveSql(leftOperand, adapter)
                    End If

                    '  The user's LIKE wildcard characters are escaped, the % operators
                    '  are added, and an ESCAPE clause is appended if anything was escaped.
                    Dim addESCAPE_ClauseToLiteralLikeString_BooleanFlag As Boolean = False, _
                        alreadysqlEncodedLikeOperand As String, _
                        nonEncodedLikeOperand As String

                    If (bSqlEncodeRightOperand) Then
                        If (Not bCaseSensitive) Then
                            rightOperand = StringUtils.InvariantUCase(rightOperand)
                        End If

                        alreadysqlEncodedLikeOperand = encoder.EscapeLikeExpression(rightOperand, True, adapter) '2nd arg = is an sql-encoded string
                        If (Not StringUtils.InvariantUCase(alreadysqlEncodedLikeOperand).Equals(StringUtils.InvariantUCase(rightOperand))) Then
                            addESCAPE_ClauseToLiteralLikeString_BooleanFlag = True
                            rightOperand = alreadysqlEncodedLikeOperand
                        End If

                        rightOperand = encoder.Encode(rightOperand, adapter)
                    Else
                        If (isRightOperandColumnIdentifier) Then
                            'Explicitly Cast the Sql arg to an NVARCHAR string
                            rightOperand = encoder.ExplicitlyCastExpression(rightOperand, OleDbType.VarWChar, adapter)
                        End If

                        If (Not bCaseSensitive) Then
                            rightOperand = encoder.ToCaseInsensitiveSql(rightOperand, adapter)
                        End If

                        nonEncodedLikeOperand = encoder.EscapeLikeExpression(rightOperand, False, adapter) '2nd arg = is a nonencoded string
                        If (Not StringUtils.InvariantUCase(nonEncodedLikeOperand).Equals(rightOperand)) Then
                            rightOperand = nonEncodedLikeOperand
                            addESCAPE_ClauseToLiteralLikeString_BooleanFlag = True
                        End If
                    End If

                    Dim concatOperator As String = generationArgs.Encoder.GetConcatOperator(generationArgs.Adapter)
                    Select Case [operator]
                        Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With
                            rightOperand = String.Format("({0} " + concatOperator + " '%')", rightOperand)
                        Case ComparisonOperator.Contains, ComparisonOperator.Not_Contains
                            rightOperand = String.Format("('%' " + concatOperator + " {0} " + concatOperator + " '%')", rightOperand)
                        Case ComparisonOperator.Ends_With, ComparisonOperator.Not_Ends_With
                            rightOperand = String.Format("('%' " + concatOperator + " {0})", rightOperand)
                    End Select

                    If (addESCAPE_ClauseToLiteralLikeString_BooleanFlag) Then
                        rightOperand = String.Format("{0} ESCAPE '\'", rightOperand)
                    End If

                    Dim likePredicate_SpeedProps As FilterExpression.ExpressionProperties
                    If (bCaseSensitive) Then
                        'LIKE is always slow
                        likePredicate_SpeedProps = FilterExpression.ExpressionProperties.SlowExecutionSpeed
                    Else
                        likePredicate_SpeedProps = FilterExpression.ExpressionProperties.VerySlowExecutionSpeed
                    End If

                    Select Case ([operator])
                        Case ComparisonOperator.Starts_With, ComparisonOperator.Contains, ComparisonOperator.Ends_With
                            Dim likeClause As String = String.Format("({0} LIKE {1})", leftOperand, rightOperand)
                            Return New FilterExpression (likeClause, likePredicate_SpeedProps)

                        Case ComparisonOperator.Not_Starts_With, ComparisonOperator.Not_Contains, ComparisonOperator.Not_Ends_With
                            Return New FilterExpression(String.Format("({0} NOT LIKE {1})", leftOperand, rightOperand), _
                                    likePredicate_SpeedProps)
                    End Select


                Case Else
                    If (bSqlEncodeLeftOperand) Then
                        If (Not bCaseSensitive) Then
                            leftOperand = StringUtils.InvariantUCase(leftOperand)
                        End If
                        leftOperand = encoder.Encode(leftOperand, adapter)
                    ElseIf (Not bCaseSensitive) Then
                        leftOperand = encoder.ToCaseInsensitiveSql(leftOperand, adapter)
                    End If

                    If (bSqlEncodeRightOperand) Then
                        If (Not bCaseSensitive) Then
                            rightOperand = StringUtils.InvariantUCase(rightOperand)
                        End If
                        rightOperand = encoder.Encode(rightOperand, adapter)
                    ElseIf (Not bCaseSensitive) Then
                        rightOperand = encoder.ToCaseInsensitiveSql(rightOperand, adapter)
                    End If

                    Dim propTypeSpeed As FilterExpression.ExpressionProperties
                    If (bCaseSensitive) Then
                        propTypeSpeed = FilterExpression.ExpressionProperties.FastExecutionSpeed
                    Else
                        propTypeSpeed = FilterExpression.ExpressionProperties.SlowExecutionSpeed
                    End If

                    Select Case ([operator])
                        Case ComparisonOperator.Equals
                            If (StringUtils.InvariantUCase(rightOperand) = "NULL") Then
                                Dim str As String = String.Format("({0} {1} {2})", _
                                                       leftOperand, "IS", rightOperand)
                                Return New FilterExpression(str, propTypeSpeed)
                            Else
                                Dim str As String = String.Format("({0} {1} {2})", _
                                                       leftOperand, "=", rightOperand)
                                Return New FilterExpression(str, propTypeSpeed)
                            End If

                        Case ComparisonOperator.Not_Equals
                            If (StringUtils.InvariantUCase(rightOperand) = "NULL") Then
                                Dim str As String = String.Format("({0} {1} {2})", _
                                    leftOperand, "IS NOT", rightOperand)
                                Return New FilterExpression(str, propTypeSpeed)
                            Else
                                Dim str As String = String.Format("({0} {1} {2})", _
                                    leftOperand, "<>", rightOperand)
                                Return New FilterExpression(str, propTypeSpeed)
                            End If

                        Case ComparisonOperator.Greater_Than
                            Return New FilterExpression (String.Format("({0} {1} {2})", _
                                leftOperand, ">", rightOperand), _
                                propTypeSpeed)

                        Case ComparisonOperator.Greater_Than_Or_Equal
                            Return New FilterExpression (String.Format("({0} {1} {2})", _
                                leftOperand, ">=", rightOperand), _
                                propTypeSpeed)

                        Case ComparisonOperator.Less_Than
                            Return New FilterExpression (String.Format("({0} {1} {2})", _
                                leftOperand, "<", rightOperand), _
                                propTypeSpeed)

                        Case ComparisonOperator.Less_Than_Or_Equal
                            Return New FilterExpression (String.Format("({0} {1} {2})", _
                                leftOperand, "<=", rightOperand), _
                                propTypeSpeed)
                    End Select
            End Select
            Return New FilterExpression()
        End Function

        Protected Overridable Function ToSqlFalseClause(ByRef generationArgs As SqlGenerationArgs) As FilterExpression
            ' return sql clause that will make the SQL query return zero results.
            Return New FilterExpression("(0 = 1)", FilterExpression.ExpressionProperties.FastExecutionSpeed Or FilterExpression.ExpressionProperties.Indexed)
        End Function

        Protected Overridable Function ToSqlTrueClause(ByRef generationArgs As SqlGenerationArgs) As FilterExpression
            Return New FilterExpression()
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>Helper function to convert a filter expression into a string for
        '''          use in an SQL query.  Subclasses (ColumnValueFilter) will call this
        '''          function to assist
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overridable Function ToSqlClause(ByVal leftOperand As BaseColumn, _
                            ByVal leftOperandAliasInfo As IdentifierAliasInfo, _
                            ByVal [operator] As ComparisonOperator, _
                            ByVal bCaseSensitive As Boolean, _
                            ByVal rightOperand As String, _
                            ByVal bSqlEncodeRightOperand As Boolean, _
                            ByRef generationArgs As SqlGenerationArgs) As FilterExpression

            Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
            Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
            Dim leftOperandIdentifier As String = leftOperand.ToSQLIdentifier(leftOperandAliasInfo, generationArgs)

            Dim rightOperandToCheckIfCaseSensitive As String = rightOperand

            If (bSqlEncodeRightOperand) Then
                'First encode the given value
                rightOperandToCheckIfCaseSensitive = encoder.Encode(rightOperand, adapter)
            End If

            ' No case conversion is needed if the database column is not case sensitive,
            ' or if the conversion would not change the right operand.
            If (Not bCaseSensitive) Then
                If (Not bCaseSensitive AndAlso Not leftOperand.IsDbValuesCaseSensitive) Then
                    bCaseSensitive = True
                End If

                Dim rightOperandAddedInjection As String = encoder.ToCaseInsensitiveSql(rightOperandToCheckIfCaseSensitive, adapter)
                If (Not bCaseSensitive AndAlso rightOperandToCheckIfCaseSensitive.Equals(rightOperandAddedInjection)) Then
                    bCaseSensitive = True
                End If
            End If

            ' Determine if we can cast to proper column type.
            Dim bRightOperandIsValidForColumnType As Boolean = False
            If (bSqlEncodeRightOperand) Then
                Dim parsedValue As ColumnValue
                Try
                    ' Parse the passed in column value.
                    parsedValue = leftOperand.ParseValue(rightOperand)

                    ' See if the parsed value, that could possibly be null, refers to a valid value.
                    bRightOperandIsValidForColumnType = ( _
                        Not IsNothing(parsedValue) AndAlso leftOperand.IsValidValue(parsedValue))

                Catch e As Exception
                    ' Any errors are due to an incorrect rightOperand value.
                    bRightOperandIsValidForColumnType = False
                End Try
            End If

            ' Handle a right operand that does not match the column type.
            If (bSqlEncodeRightOperand AndAlso Not bRightOperandIsValidForColumnType) Then
                Dim dbDataSystemType As TypeCode = leftOperand.DbDataSystemType
                If (DataTypes.IsTypeCodeNumeric(dbDataSystemType)) Then
                    Dim validNumberChrs As String = "-., 0123456789"
                    Dim illegalChars As String = StringUtils.RemoveInvalidCharsFromString(validNumberChrs.ToCharArray(), rightOperand)
                    If (Len(illegalChars) = Len(rightOperand)) Then
                        ' Use the usual code path.
                    Else
                        ' Handle the different number cases.
                        Select Case ([operator])
                            Case ComparisonOperator.Equals, _
                                 ComparisonOperator.Starts_With, _
                                 ComparisonOperator.Contains, _
                                 ComparisonOperator.Ends_With
                                Return ToSqlFalseClause(generationArgs)

                            Case ComparisonOperator.Not_Equals, _
                                 ComparisonOperator.Not_Starts_With, _
                                 ComparisonOperator.Not_Contains, _
                                 ComparisonOperator.Not_Ends_With
                                Return ToSqlTrueClause(generationArgs)

                            Case ComparisonOperator.Less_Than, _
                                 ComparisonOperator.Less_Than_Or_Equal, _
                                 ComparisonOperator.Greater_Than, _
                                 ComparisonOperator.Greater_Than_Or_Equal
                                Dim errFmt As String = "Invalid comparison:  ""{3}"" is an invalid " & _
                                                       "value for Column ""{0}"" from Table ""{1}"", " & _
                                                       "so the ""{2}"" operator cannot be used."
                                Dim errMsg As String = String.Format(errFmt, _
                                                                      leftOperand.UniqueName, leftOperand.TableDefinition.Name, _
                                                                      [operator].ToString(), rightOperand)
                                Throw New InvalidOperationException(errMsg)
                        End Select
                    End If

                ElseIf (DataTypes.IsTypeCodeString(dbDataSystemType) AndAlso TypeOf leftOperand Is StringColumn) Then
                    ' Check the length of the right operand against the column length.
                    ' If larger, return the true or false clause.
                    Dim columnLength As Int16 = CType(leftOperand, StringColumn).GetSize()
                    If (columnLength < Len(rightOperand)) Then
                        Select Case ([operator])
                            Case ComparisonOperator.Equals, _
                                 ComparisonOperator.Starts_With, _
                                 ComparisonOperator.Contains, _
                                 ComparisonOperator.Ends_With
                                Return ToSqlFalseClause(generationArgs)

                            Case ComparisonOperator.Not_Equals, _
                                 ComparisonOperator.Not_Starts_With, _
                                 ComparisonOperator.Not_Contains, _
                                 ComparisonOperator.Not_Ends_With
                                Return ToSqlTrueClause(generationArgs)

                                ' Note that other operators "fall thru" to usual code path.
                        End Select
                    End If
                End If
            End If

            ' Determine if we have to take care of changing the Left operand 
            ' from a NTEXT column data type to an NVARCHAR data type.
            Select Case [operator]
                Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With, _
                     ComparisonOperator.Contains, ComparisonOperator.Not_Contains, _
                     ComparisonOperator.Ends_With, ComparisonOperator.Not_Ends_With
                ' Create the leftOperand
                leftOperandIdentifier = leftOperand.SQLIdentifierToSQLNVarchar(leftOperandAliasInfo, generationArgs)
            End Select

            Dim retVal As FilterExpression = ToSqlClause(leftOperandIdentifier, False, True, _
                        [operator], bCaseSensitive, _
                        rightOperand, bSqlEncodeRightOperand, False, generationArgs)

            ' Handle any null cases.
            Select Case [operator]
                Case ComparisonOperator.Equals, ComparisonOperator.Not_Equals
                    If (StringUtils.InvariantUCase(rightOperandToCheckIfCaseSensitive) = "NULL" AndAlso _
                        leftOperand.IsColumnValueTypeString() AndAlso _
                        RDbAdapterUtils.IsEmptyStringEqualsNull(adapter.AdapterMetaData.AdapterType)) Then

                        ' Also compare against the empty string.
                        Dim emptyStringExpr As FilterExpression = ToSqlClause(leftOperandIdentifier, False, True, _
                            [operator], bCaseSensitive, _
                            "''", False, False, generationArgs)

                        ' Join the two expressions with an OR.
                        retVal = CompoundFilter.CreateCompoundFilterExpression( _
                                New FilterExpression() {retVal, emptyStringExpr}, _
                                 CompoundFilter.CompoundingOperators.Or_Operator)
                    End If
            End Select

            ' Properly set the "Indexed" property of the filter.
            Select Case [operator]
                Case ComparisonOperator.Equals, ComparisonOperator.Not_Equals, _
                     ComparisonOperator.Less_Than, ComparisonOperator.Less_Than_Or_Equal, _
                     ComparisonOperator.Greater_Than, ComparisonOperator.Greater_Than_Or_Equal
                    If (leftOperand.IsIndexed) Then
                        retVal.Properties = (retVal.Properties Or FilterExpression.ExpressionProperties.Indexed)
                    End If

                Case Else
                    If (leftOperand.IsIndexed) Then
                        Select Case [operator]
                            Case ComparisonOperator.Starts_With, ComparisonOperator.Not_Starts_With
                                retVal.Properties = (retVal.Properties Or FilterExpression.ExpressionProperties.Indexed)
                        End Select
                    End If
            End Select

            Return retVal
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Helper functions.  Called to get real SQL, when we have to join or
        ''' combine another filter with this one.
        ''' </summary>
        ''' <param name="leftOperand"></param>
        ''' <param name="bCaseSensitive"></param>
        ''' <param name="rightOperand"></param>
        ''' <param name="generationArgs"></param>
        ''' ----------------------------------------------------------------------------
        Protected Overridable Function ToSqlClause(ByVal leftOperand As BaseColumn, _
                                        ByVal leftOperandAliasInfo As IdentifierAliasInfo, _
                                        ByVal [operator] As ComparisonOperator, _
                                        ByVal bCaseSensitive As Boolean, _
                                        ByVal rightOperand As BaseColumn, _
                                        ByVal rightOperandAliasInfo As IdentifierAliasInfo, _
                                        ByVal join As JoinType, _
                                        ByVal generationArgs As SqlGenerationArgs, _
                                        ByRef joinList As TableJoinList) As FilterExpression

            If (leftOperand Is Nothing) Then
                Throw New ArgumentNullException("leftOperand")
            End If
            If (rightOperand Is Nothing) Then
                Throw New ArgumentNullException("rightOperand")
            End If
            If (Not bCaseSensitive) Then
                ' No case conversion is done if either column is not case sensitive in the database.
                Dim isEitherColumnNotCaseSensitive As Boolean = _
                    Not leftOperand.IsDbValuesCaseSensitive OrElse Not rightOperand.IsDbValuesCaseSensitive
                If (isEitherColumnNotCaseSensitive) Then
                    bCaseSensitive = True
                End If
            End If

            ' Get the sql identifiers of both columns
            Dim leftOperandSql As String = leftOperand.ToSQLIdentifier(leftOperandAliasInfo, generationArgs)
            Dim rightOperandSql As String = rightOperand.ToSQLIdentifier(rightOperandAliasInfo, generationArgs)

            Dim toSQLExpressionResult As FilterExpression = ToSqlClause( _
                leftOperandSql, False, True, _
                [operator], bCaseSensitive, _
                rightOperandSql, False, True, _
                generationArgs)

            ' Determine join filterExpr.Expression.
            If (join <> JoinType.None) Then

                Dim outerJoinExpression As New StringBuilder(100)
                outerJoinExpression.Append(joinStrConversion(join))
                outerJoinExpression.Append(" ")

                ' Get right side table now.
                outerJoinExpression.Append(rightOperand.PhysicalTableDefinition.ToSQLIdentifier(generationArgs))
                outerJoinExpression.Append(" ")

                If (Not rightOperandAliasInfo Is Nothing AndAlso Not rightOperandAliasInfo.CurrentTableAlias Is Nothing AndAlso rightOperandAliasInfo.CurrentTableAlias.Trim() <> "") Then
                    outerJoinExpression.Append(generationArgs.Encoder.EncodeIdentifier(rightOperandAliasInfo.CurrentTableAlias, generationArgs.Adapter))
                ElseIf (Not leftOperandAliasInfo Is Nothing AndAlso Not leftOperandAliasInfo.CurrentColumnAlias Is Nothing AndAlso leftOperandAliasInfo.CurrentColumnAlias.Trim() <> "") Then
                    outerJoinExpression.Append(generationArgs.Encoder.EncodeIdentifier(leftOperandAliasInfo.CurrentColumnAlias, generationArgs.Adapter))
                Else
                    outerJoinExpression.Append(generationArgs.Encoder.EncodeIdentifier(leftOperand.InternalName, generationArgs.Adapter))
                End If

                If (join = JoinType.Cross) Then
                    ' A CROSS JOIN has no join condition.
                    joinList.AddJoinStatment(outerJoinExpression.ToString(), "")
                Else
                    joinList.AddJoinStatment(outerJoinExpression.ToString(), toSQLExpressionResult.Expression)
                End If

                ' The condition is part of the join, so the filter itself is empty.
                toSQLExpressionResult = New FilterExpression()
            End If

            Return toSQLExpressionResult
        End Function


        ''' ----------------------------------------------------------------------------
        ''' <summary></summary>
        ''' <param name="leftOperand"></param>
        ''' <param name="bCaseSensitive"></param>
        ''' <param name="rightOperand"></param>
        ''' <param name="generationArgs"></param>
        ''' ----------------------------------------------------------------------------
        Protected Overridable Function ToSqlClause (ByVal leftOperand As BaseColumn, _
                                        ByVal leftOperandAliasInfo As IdentifierAliasInfo, _
                                        ByVal [operator] As ComparisonOperator, _
                                        ByVal bCaseSensitive As Boolean, _
                                        ByVal rightOperand As ColumnValue, _
                                        ByRef generationArgs As SqlGenerationArgs) As FilterExpression

            Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
            Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder

            Dim formatedColumnValue As String
            Dim rightOperandNonSqlEncoded As String = leftOperand.ToDatabaseString(rightOperand, generationArgs)

            formatedColumnValue = ""
            If (Not IsNothing(rightOperand)) Then
                formatedColumnValue = rightOperand.ToString()
            End If

            If rightOperandNonSqlEncoded = encoder.Encode(formatedColumnValue, adapter) Then
                Return ToSqlClause(leftOperand, leftOperandAliasInfo, [operator], _
                    bCaseSensitive, formatedColumnValue, True, generationArgs)
            Else
                Return ToSqlClause(leftOperand, leftOperandAliasInfo, [operator], _
                    bCaseSensitive, rightOperandNonSqlEncoded, False, generationArgs)
            End If
        End Function

        Protected Overridable Function ToSqlClause(ByVal leftOperand As ForeignKey, _
                                        ByVal leftOperandAliasInfo As IdentifierAliasInfo, _
                                        ByVal [operator] As ComparisonOperator, _
                                        ByVal bCaseSensitive As Boolean, _
                                        ByVal rightOperand As KeyValue, _
                                        ByRef generationArgs As SqlGenerationArgs) As FilterExpression

            ' Handle the case that the key value is empty.
            ' Return a FilterExpression should return an empty result.
            If (IsNothing(rightOperand)) Then
                Return ToSqlFalseClause(generationArgs)
            End If

            ' Handle non empty KeyValue.
            Dim expressionList As New ArrayList(leftOperand.Columns.Count())

            For Each leftOperandColumn As BaseColumn In leftOperand.Columns()
                Dim parentColumn As BaseColumn = leftOperand.GetParentColumn(leftOperandColumn)
                Dim curColumnValue As ColumnValue = rightOperand.GetColumnValue(parentColumn)
                Dim expression As FilterExpression = ToSqlClause(leftOperandColumn, leftOperandAliasInfo, [operator], bCaseSensitive, curColumnValue, generationArgs)
                expressionList.Add(expression)
            Next

            Return CompoundFilter.CreateCompoundFilterExpression(expressionList, CompoundFilter.CompoundingOperators.And_Operator)
        End Function

        Protected Overridable Function ToSqlClause(ByVal leftOperand As PrimaryKey, _
                                        ByVal leftOperandAliasInfo As IdentifierAliasInfo, _
                                        ByVal [operator] As ComparisonOperator, _
                                        ByVal bCaseSensitive As Boolean, _
                                        ByVal rightOperand As KeyValue, _
                                        ByRef generationArgs As SqlGenerationArgs) As FilterExpression

            ' Handle the case that the key value is empty.
            ' Return a FilterExpression should return an empty result.
            If (IsNothing(rightOperand)) Then
                Return ToSqlFalseClause(generationArgs)
            End If

            ' Handle non empty KeyValue.
            Dim expressionList As New ArrayList(leftOperand.Columns.Count())

            For Each leftOperandColumn As BaseColumn In leftOperand.Columns()
                Dim curColumnValue As ColumnValue = rightOperand.GetColumnValue(leftOperandColumn)
                Dim expression As FilterExpression = ToSqlClause(leftOperandColumn, leftOperandAliasInfo, [operator], bCaseSensitive, curColumnValue, generationArgs)
                expressionList.Add(expression)
            Next

            Return CompoundFilter.CreateCompoundFilterExpression(expressionList, CompoundFilter.CompoundingOperators.And_Operator)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deep clone a Filter.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function Clone() As Object Implements ICloneable.Clone
            ' Serialize, then de-serialize to generate a deep clone.
            Dim element As XmlElement = SerializeToXml("IS")
            Dim s1 As String = element.OuterXml
            Dim filterDeepCopy As BaseFilter = BaseFilter.DeSerializeFromXml(s1)
            Return filterDeepCopy
        End Function ' Clone

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Converts from an XML Filter description to a filter.
        ''' </summary>
        ''' <param name="myElementStr"></param>
        ''' ----------------------------------------------------------------------------
        Public Shared Function DeSerializeFromXml (ByVal myElementStr As String) As BaseFilter

            Dim element As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

            Dim filterType As String = element.GetAttribute(IML_ATTRIBUTE_FILTER_TYPE)

            If filterType = FILTER_TYPE_COMPOUND Then
                Return CompoundFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_COLUMN_VALUE Then
                Return ColumnValueFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_DRILL_DOWN Then
                Return DrillDownFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_SQL Then
                Return SqlFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_SEARCH Then
                Return SearchFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_FOREIGN_KEY_VALUE Then
                Return ForeignKeyValueFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_PRIMARY_KEY_VALUE Then
                Return PrimaryKeyValueFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_NOT Then
                Return NotFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_SIGNED_ID_USER Then
                Return SignedInUserFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_COLUMN_JOIN Then
                Return ColumnJoinFilter.DeSerializeFromXml(element.OuterXml)
            ElseIf filterType = FILTER_TYPE_PARAMETER_VALUE Then
                Return ParameterValueFilter.DeSerializeFromXml(element.OuterXml)
            End If

            Throw New ArgumentOutOfRangeException("myElementStr", myElementStr, Nothing)
        End Function ' DeSerializeFromXml

        '-----------------------------------------------------------------------------
        ' Factory Methods for Filters
        '-----------------------------------------------------------------------------


        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Joins the given boolean filters together with an operator.  If either one
        ''' is Nothing, just return the other.
        ''' </summary>
        ''' <param name="op"></param>
        ''' <param name="f1"></param>
        ''' <param name="f2"></param>
        ''' ----------------------------------------------------------------------------
        Public Shared Function CombineFilters (ByVal op As CompoundFilter.CompoundingOperators, _
                ByVal f1 As BaseFilter, ByVal f2 As BaseFilter) As BaseFilter
            If Nothing Is f1 Then Return f2
            If Nothing Is f2 Then Return f1
            Return New CompoundFilter(op, f1, f2)
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to create the standard user id equals filter from a user table.
        ''' </summary>
        ''' <returns>null if the user is not logged in.</returns>
        ''' ----------------------------------------------------------------------------
        Public Shared Function CreateUserIdFilter (ByVal userTable As IUserTable, _
                                                    ByVal userId As String) As ColumnValueFilter
            If Nothing Is userId Then
                Return Nothing
            End If

            Dim c As New ColumnValueFilter(userTable.UserIdColumn, userId, ComparisonOperator.Equals, False)

            Return c
        End Function ' CreateUserIdFilter

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to create the standard username equals filter from a user table.
        ''' </summary>
        ''' <returns>The user name comparison, or Nothing if the user name is not logged in.</returns>
        ''' ----------------------------------------------------------------------------
        Public Shared Function CreateUserNameFilter (ByVal userTable As IUserIdentityTable, _
                ByVal userName As String) As ColumnValueFilter
            If Nothing Is userName Then
                Return Nothing
            End If
            Dim c As New ColumnValueFilter(userTable.UserNameColumn, _
                        userName, ComparisonOperator.Equals, False)

            Return c
        End Function ' CreateUserNameFilter

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to create the standard password equals filter from a user table.
        ''' </summary>
        ''' <returns>Nothing if the password is nothing.</returns>
        ''' ----------------------------------------------------------------------------
        Public Shared Function CreateUserPasswordFilter(ByVal userTable As IUserIdentityTable, _
                                                         ByVal userPassword As String) As ColumnValueFilter
            If Nothing Is userPassword Then
                Return Nothing
            End If
            Dim c As New ColumnValueFilter(userTable.UserPasswordColumn, _
                        userPassword, ComparisonOperator.Equals, True)

            Return c
        End Function 'CreateUserPasswordFilter

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns boolean filter for username and password of the user.
        ''' </summary>
        ''' <returns>
        ''' Just one of the filters depending on the state of the supplied
        ''' parameters or nothing if both username and password are NULL.
        ''' </returns>
        ''' ----------------------------------------------------------------------------
        Public Shared Function CreateUserAuthenticationFilter (ByVal userTable As IUserIdentityTable, _
                                                        ByVal userName As String, _
                                                        ByVal userPassword As String) As BaseFilter
            Dim filterForUsername As ColumnValueFilter = CreateUserNameFilter(userTable, userName)
            Dim filterForPassword As ColumnValueFilter = CreateUserPasswordFilter(userTable, userPassword)

            Return CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, filterForUsername, _
                                                        filterForPassword)
        End Function 'CreateUserAuthenticationFilter

    End Class
End Namespace
