' Declares the operations a database-specific encoder offers for turning identifiers, column and
' table references, literal values of several types, LIKE patterns, casts, concatenation and
' boolean constants into String fragments. Every member takes an IRelationalDataAdapter, so one
' encoder can produce different text for each connection it is handed. The many Encode overloads
' are chosen by the operand's type at compile time.
Namespace BaseClasses.Data

  ''' <summary>
  '''   IAdapterSqlFragmentEncoder interface - sets the semantics for the
  '''   encoder for SQL fragments (like literal strings) that understand
  '''   the needs of a database connection.
  ''' </summary>
  Public Interface IAdapterSqlFragmentEncoder
    Function EncodeIdentifier(ByVal name As String, ByVal encodeAsUnicode As Boolean, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operation As Data.SqlBuilderColumnOperation.OperationType, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal col As Data.BaseColumn, ByVal aliasInfo As Data.IdentifierAliasInfo, ByVal operation As Data.SqlBuilderColumnOperation.OperationType, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal tableDef As Data.TableDefinition, ByVal adapter As IRelationalDataAdapter) As String
    Function ToCaseInsensitiveSql(ByVal sqlExpression As String, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operand As String, ByVal encodeAsUnicode As Boolean, ByVal adapter As IRelationalDataAdapter) As String
    ''' <summary>
    ''' timeOnly is optional; callers that omit it pass False, and both modes share this single
    ''' overload.
    ''' </summary>
    Function Encode(ByVal operand As DateTime, ByVal adapter As IRelationalDataAdapter, Optional ByVal timeOnly As Boolean = False) As String
    Function Encode(ByVal operand As Long, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operand As Double, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operand As Decimal, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operand() As Byte, ByVal adapter As IRelationalDataAdapter) As String
    Function Encode(ByVal operand As Guid, ByVal adapter As IRelationalDataAdapter) As String

    ''' <summary>
    ''' The isLiteral flag travels with the operand; how it changes the result is left to each
    ''' implementation.
    ''' </summary>
    Function EscapeLikeExpression(ByVal operand As String, ByVal isLiteral As Boolean, ByVal adapter As IRelationalDataAdapter) As String
    ''' <summary>
    ''' Target types are named with the OleDb type enumeration, whatever provider the adapter uses.
    ''' </summary>
    Function ExplicitlyCastExpression(ByVal operand As String, ByVal toType As System.Data.OleDb.OleDbType, ByVal adapter As IRelationalDataAdapter) As String
    ''' <summary>
    ''' Returns the converted exception instead of throwing it, so the caller decides whether and
    ''' where to throw.
    ''' </summary>
    Function ConvertDBException(ByVal e As Exception, ByVal msg As String, ByVal adapter As IRelationalDataAdapter) As Exception
    Function GetConcatOperator(ByVal adapter As IRelationalDataAdapter) As String
    Function GetTrueValue(ByVal adapter As IRelationalDataAdapter) As String
    Function GetFalseValue(ByVal adapter As IRelationalDataAdapter) As String
    ''' <summary>
    ''' True where the database stores an empty string as NULL. It is the default property, so
    ''' encoder(adapter) reads it.
    ''' </summary>
    Default ReadOnly Property IsEmptyStringEqualsNull(ByVal adapter As IRelationalDataAdapter) As Boolean
  End Interface

End Namespace
