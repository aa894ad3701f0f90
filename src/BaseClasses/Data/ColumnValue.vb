Namespace BaseClasses.Data


    ''' <summary>
    ''' ColumnValue object represents a column and its value.
    ''' </summary>
    ''' <remarks>Similar to KeyValuePair.</remarks>

    Public Class ColumnValue

        ''' <summary>
        ''' Value as a generic object.
        ''' </summary>
        Public Property Value() As Object


        ''' <summary>
        ''' The underlying data type of the Value
        ''' </summary>
        Public ReadOnly Property ValueType() As TypeCode

            Get
                ' Nothing maps to TypeCode.Empty, while a stored DBNull.Value maps to
                ' TypeCode.DBNull, so the two are kept apart here.
                If IsNothing(_Value) Then
                    Return TypeCode.Empty
                End If

                Return Type.GetTypeCode(_Value.GetType)
            End Get
        End Property


        '''<summary>
        ''' Test for DB Null value
        '''</summary>
        Public ReadOnly Property IsNull() As Boolean
            Get
                ' This is True when Value is Nothing or a stored DBNull.Value.
                Return IsNothing(Value) OrElse Convert.IsDBNull(Value)
            End Get
        End Property

        '''<summary>
        ''' Test for empty string value
        '''</summary>
        Public ReadOnly Property IsEmptyString() As Boolean
            Get
                ' This is True only for a String of length zero. Nothing and DBNull both give
                ' False.
                Return String.Empty.Equals(Value)
            End Get
        End Property

        ''' <summary>
        ''' Constructs a ColumnValue with a NULL value.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Constructs a ColumnValue with a value.
        ''' </summary>
        ''' <param name="o">Any object to be used as the value.</param>
        Public Sub New(ByVal o As Object)
            If Not IsNothing(o) Then
                _Value = o
            Else
                _Value = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Constructs a ColumnValue with a value of a specific type.
        ''' </summary>
        ''' <param name="o">Any object to be used as the value.</param>
        ''' <param name="valueType">The intended data type of the value.</param>
        Public Sub New(ByVal o As Object, ByVal valueType As TypeCode)
            ' When the runtime type differs from valueType, the value goes through
            ' Convert.ChangeType. A failed conversion, e.g. "abc" to Int32, leaves the value as
            ' Nothing rather than throwing.
            If Not IsNothing(o) Then
                If valueType <> Type.GetTypeCode(o.GetType) Then
                    Try
                        _Value = Convert.ChangeType(o, valueType)
                    Catch
                        _Value = Nothing
                    End Try
                Else
                    Value = o
                End If
            Else
                _Value = Nothing
            End If
        End Sub

        Public Shared Overloads Function Equals(ByVal obj1 As BaseColumn, ByVal obj2 As BaseColumn) As Boolean

            ' Two Nothing columns compare equal. Otherwise the result comes from obj1.Equals, so
            ' it follows BaseColumn's own Equals.
            If (IsNothing(obj1) AndAlso IsNothing(obj2)) Then
                Return True
            End If

            If IsNothing(obj1) Then
                Return False
            End If

            Return obj1.Equals(obj2)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then
                    Return False
                End If

                If Not TypeOf obj Is ColumnValue Then
                    Return False
                End If

                Dim other As ColumnValue = CType(obj, ColumnValue)

                ' Values of different runtime types never compare equal, e.g. Int32 5 and Int64 5.
                If (ValueType <> other.ValueType) Then
                    Return False
                End If

                If (Not Object.Equals(Value, other.Value)) Then
                    Return False
                End If

                Return True
            Catch
                Return False
            End Try

        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Nothing hashes to -1, so two null values give the same hash, as Equals requires.
                If IsNothing(Value) Then
                    Return -1
                End If

                Return Value.GetHashCode
            Catch
                Return -1
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a byte array, or Nothing if the value is a DBNull.
        ''' The underlying value can be a Guid or an actual byte array.
        ''' If the underlying value is a string it is interpreted as hex numbers.
        '''</summary>
        Public Function ToBinary() As Byte()
            If (IsNull) Then
                Return Nothing
            End If

            Try
                ' TypeCode.Object covers Guid, byte arrays and any other non-primitive value. A
                ' value that is not a Guid, a SqlHierarchyId or a Byte() fails the cast, and the
                ' Catch returns Nothing.
                If (Me.ValueType = TypeCode.Object) Then
                    If TypeOf (Value) Is System.Guid Then
                        Return CType(CType(Value, Guid), Guid).ToByteArray()
                    End If
                    ' This matches by type name, not by type, and returns the text form of the
                    ' value as UTF-8 bytes.
                    If Value.GetType().Name = "SqlHierarchyId" Then
                        Return System.Text.Encoding.UTF8.GetBytes(Value.ToString)
                    End If
                    Return CType(Value, Byte())
                End If

                Dim s As String = Me.ToString()
                ' Only an empty string or one starting with lowercase "0x" is parsed as hex, so
                ' "0X1F" or "1F" is taken as text. Text becomes its UTF-8 bytes, e.g. "abc" gives
                ' 97, 98, 99.
                If (Len(s) = 0) OrElse (s.StartsWith("0x", StringComparison.InvariantCulture)) Then
                    Return BinaryColumn.ParseHexString(s)
                End If

                Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
                Return enc.GetBytes(s)

            Catch
                Return Nothing
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Guid, or an empty Guid if the value is DBNull.
        ''' If the underlying value is a string, it will be interpreted as a Guid.
        ''' If the underlying value is a byte array, it will be interpreted as a Guid.
        '''</summary>
        Public Function ToGuid() As Guid
            If IsNull Then
                ' Nothing converted to Guid is Guid.Empty.
                Return Nothing
            End If

            Try
                If TypeOf (Value) Is System.Guid Then
                    Return CType(CType(Value, Guid), Guid)
                End If

                If Me.ValueType = TypeCode.Object Then
                    ' The Guid constructor needs exactly 16 bytes. Any other length, or a Nothing
                    ' buffer, throws, and the Catch returns Guid.Empty.
                    Dim buffer() As Byte = ToBinary()
                    Dim g As New Guid(buffer)
                    Return g
                End If

                Dim str As String = Me.ToString()
                ' An unparsable string gives Guid.Empty, the same as a null value.
                Return New Guid(str)
            Catch
                Return Nothing
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Boolean, or False if the value is DBNull.
        '''</summary>
        Public Function ToBoolean() As Boolean
            If (IsNull) Then
                Return False
            End If
            Try
                ' A failed conversion, such as text other than "True" or "False", returns False,
                ' the same as a null value.
                Return Convert.ToBoolean(Value)
            Catch
                Return False
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Byte, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToByte() As Byte
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToByte(Value)
            Catch
                ' Nothing converted to Byte is 0, so failures and nulls both give 0.
                Return Nothing
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Char, or Nothing if the value is DBNull.
        '''</summary>
        Public Function ToChar() As Char
            If (IsNull) Then
                Return Chr(0)
            End If
            Try
                Return Convert.ToChar(Value)
            Catch
                Return Chr(0)
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a DateTime, or minimum date time value if the value is DBNull.
        '''</summary>
        Public Function ToDateTime() As DateTime
            If (IsNull) Then
                Return DateTime.MinValue
            End If
            Try
                ' A value that cannot be converted returns DateTime.MinValue, which cannot be told
                ' apart from a null.
                Return Convert.ToDateTime(Value)
            Catch
                Return DateTime.MinValue
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Decimal, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToDecimal() As Decimal
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToDecimal(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Double, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToDouble() As Double
            If (IsNull) Then
                Return 0D
            End If
            Try
                Return Convert.ToDouble(Value)
            Catch
                Return 0D
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Int16, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToInt16() As System.Int16
            If (IsNull) Then
                Return 0
            End If
            Try
                ' An out-of-range value, e.g. 40000 for Int16, fails the conversion and returns 0
                ' rather than throwing.
                Return Convert.ToInt16(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Int32, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToInt32() As Int32
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToInt32(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Int64, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToInt64() As Int64
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToInt64(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Sbyte, or 0 if the value is DBNull.
        '''</summary>
        <CLSCompliant(False)> Public Function ToSByte() As SByte
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToSByte(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a Single, or 0 if the value is DBNull.
        '''</summary>
        Public Function ToSingle() As Single
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToSingle(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a String, or Nothing if the value is DBNull.
        '''</summary>
        Public Overrides Function ToString() As String
            If (IsNull) Then
                Return Nothing
            End If
            Try
                ' Convert.ToString formats numbers and dates in the current culture, so 1.5 may
                ' come back as "1,5".
                Return Convert.ToString(Value)
            Catch
                Return Nothing
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a UInt16, or 0 if the value is DBNull.
        '''</summary>
        <CLSCompliant(False)> Public Function ToUInt16() As UInt16
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToUInt16(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a UInt32, or 0 if the value is DBNull.
        '''</summary>
        <CLSCompliant(False)> Public Function ToUInt32() As UInt32
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToUInt32(Value)
            Catch
                Return 0
            End Try
        End Function

        '''<summary>
        ''' Returns the value as a UInt64, or 0 if the value is DBNull.
        '''</summary>
        <CLSCompliant(False)> Public Function ToUInt64() As UInt64
            If (IsNull) Then
                Return 0
            End If
            Try
                Return Convert.ToUInt64(Value)
            Catch
                Return 0
            End Try
        End Function

        Public Function IsValueTypeBoolean() As Boolean
            Return ValueType = TypeCode.Boolean
        End Function

        Public Function IsValueTypeBinary() As Boolean
            ' TypeCode.Object applies to any non-primitive value, including Guid, so True here
            ' does not mean the value is a byte array.
            Return ValueType = TypeCode.Object
        End Function

        Public Function IsValueTypeNumeric() As Boolean
            ' Boolean and Char are not counted as numeric.
            If ValueType = TypeCode.Byte Or
                ValueType = TypeCode.Decimal Or
                ValueType = TypeCode.Double Or
                ValueType = TypeCode.Int16 Or
                ValueType = TypeCode.Int32 Or
                ValueType = TypeCode.Int64 Or
                ValueType = TypeCode.SByte Or
                ValueType = TypeCode.Single Or
                ValueType = TypeCode.UInt16 Or
                ValueType = TypeCode.UInt32 Or
                ValueType = TypeCode.UInt64 Then
                Return True
            End If
            Return False
        End Function

        Public Function IsValueTypeDateTime() As Boolean
            Return ValueType = TypeCode.DateTime
        End Function

        Public Function IsValueTypeString() As Boolean
            If ValueType = TypeCode.Char Or ValueType = TypeCode.String Then
                Return True
            End If
            Return False
        End Function


    End Class

End Namespace
