' Implements the adapter SQL fragment encoder interface by forwarding each call to the shared
' RDbAdapterUtils helpers, adding the adapter's AdapterMetaData.AdapterType so the output follows
' that database's syntax. The class keeps no state of its own; the adapter argument is used only
' to supply that type, so every member needs an adapter whose AdapterMetaData is set. The many
' Encode overloads differ by operand type, and VB picks among them at compile time from the
' argument's static type. Literal values, identifiers, column operations, casts, LIKE escaping,
' concatenation and boolean literals all vary by database, which is why each call looks the type
' up again.
Namespace BaseClasses.Data.SqlProvider
    Public Class SqlFragmentEncoder
        Implements IAdapterSqlFragmentEncoder

        Public Function EncodeIdentifier(ByVal name As String, ByVal encodeAsUnicode As Boolean, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.EncodeIdentifier
            Return RDbAdapterUtils.EncodeIdentifier(name, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' Encodes an operation on its own, without a column; the four-argument overload below
        ''' combines it with a column.
        ''' </summary>
        Public Function Encode(ByVal operation As BaseClasses.Data.SqlBuilderColumnOperation.OperationType, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operation, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' Column, alias information and operation go to RDbAdapterUtils in one call, so the
        ''' operation is produced together with the column reference.
        ''' </summary>
        Public Function Encode(ByVal col As BaseClasses.Data.BaseColumn, ByVal aliasInfo As BaseClasses.Data.IdentifierAliasInfo, ByVal operation As BaseClasses.Data.SqlBuilderColumnOperation.OperationType, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(col, aliasInfo, operation, adapter.AdapterMetaData.AdapterType)
        End Function

        Public Function Encode(ByVal tableDef As BaseClasses.Data.TableDefinition, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(tableDef, adapter.AdapterMetaData.AdapterType)
        End Function

        Public Function ToCaseInsensitiveSql(ByVal sqlExpression As String, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.ToCaseInsensitiveSql
            Return RDbAdapterUtils.ToCaseInsensitiveSql(sqlExpression, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' encodeAsUnicode is passed on here, so the helper can choose a Unicode literal form where
        ''' the adapter type has one.
        ''' </summary>
        Public Function Encode(ByVal operand As String, ByVal encodeAsUnicode As Boolean, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, encodeAsUnicode, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' The default of False for timeOnly applies only to callers through this class; callers
        ''' through the interface get the interface's declared default.
        ''' </summary>
        Public Function Encode(ByVal operand As Date, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter, Optional ByVal timeOnly As Boolean = False) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType, timeOnly)
        End Function

        ''' <summary>
        ''' An Integer argument resolves to this Long overload, since Long is the narrowest widening
        ''' target among Long, Double and Decimal.
        ''' </summary>
        Public Function Encode(ByVal operand As Long, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' A Single argument widens to Double and lands here.
        ''' </summary>
        Public Function Encode(ByVal operand As Double, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType)
        End Function

        Public Function Encode(ByVal operand As Decimal, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' Binary data has its own overload because each database writes byte literals differently.
        ''' </summary>
        Public Function Encode(ByVal operand As Byte(), ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType)
        End Function

        Public Function Encode(ByVal operand As Guid, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.Encode
            Return RDbAdapterUtils.Encode(operand, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' isLiteral is passed through; the escape characters for LIKE wildcards come from
        ''' RDbAdapterUtils per adapter type.
        ''' </summary>
        Public Function EscapeLikeExpression(ByVal operand As String, ByVal isLiteral As Boolean, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.EscapeLikeExpression
            Return RDbAdapterUtils.EscapeLikeExpression(operand, isLiteral, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' toType is an OleDbType, used as a provider-neutral type name that RDbAdapterUtils turns
        ''' into the adapter's cast syntax.
        ''' </summary>
        Public Function ExplicitlyCastExpression(ByVal operand As String, ByVal toType As System.Data.OleDb.OleDbType, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.ExplicitlyCastExpression
            Return RDbAdapterUtils.ExplicitlyCastExpression(operand, toType, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' A parameterized read-only property, so callers write
        ''' encoder.IsEmptyStringEqualsNull(adapter).
        ''' </summary>
        Public ReadOnly Property IsEmptyStringEqualsNull(ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As Boolean Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.IsEmptyStringEqualsNull
            Get
                Return RDbAdapterUtils.IsEmptyStringEqualsNull(adapter.AdapterMetaData.AdapterType)
            End Get
        End Property

        Public Function ConvertDBException(ByVal e As Exception, ByVal msg As String, ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As Exception Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.ConvertDBException
            ' The first argument to RDbAdapterUtils.ConvertDBException is always Nothing here;
            ' only the exception, message and adapter type are supplied.
            Return RDbAdapterUtils.ConvertDBException(Nothing, e, msg, adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' The concatenation operator differs between databases, so it is looked up per adapter
        ''' type on each call.
        ''' </summary>
        Public Function GetConcatOperator(ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.GetConcatOperator
            Return RDbAdapterUtils.GetConcatOperator(adapter.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' True and false literals are also per adapter type and come from RDbAdapterUtils.
        ''' </summary>
        Public Function GetTrueValue(ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.GetTrueValue
            Return RDbAdapterUtils.GetTrueValue(adapter.AdapterMetaData.AdapterType)
        End Function

        Public Function GetFalseValue(ByVal adapter As BaseClasses.Data.IRelationalDataAdapter) As String Implements BaseClasses.Data.IAdapterSqlFragmentEncoder.GetFalseValue
            Return RDbAdapterUtils.GetFalseValue(adapter.AdapterMetaData.AdapterType)
        End Function
    End Class
End Namespace
