Option Infer On
Imports System.Text
Imports GalvaVik.Base.Data.BinaryColumn

#Region " Using Directives "
#End Region

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' The ColumnValue class encapsulates a column value. This is a convenience class added
    ''' to generated entity class property setters and getters.
    ''' </summary>
    ''' <remarks>
    ''' WARNING: Instances of this type are expected to be lightweight and frequently 
    ''' constructed and collected. Do not add tables to this type.
    ''' </remarks>
    Public Class ColumnValue

#Region " Constructors "
#End Region

        
#Region " Instance Variables "
        Private _Value As Object
        ''' <summary>
        ''' Defaults to String, so a parameterless instance reports String with a Nothing value,
        ''' while New(Nothing) reports TypeCode.Empty.
        ''' </summary>
        Private _ValueType As System.TypeCode = System.TypeCode.String
#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets or sets the column value.
        ''' </summary>
        ''' <value>
        ''' The value of the column
        ''' </value>
        Public Property Value() As Object
            Get
                Return _Value
            End Get
            Set(ByVal Value As Object)
                _Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets the value type of the underlying columnvalue instance.
        ''' </summary>
        ''' <value>
        ''' Value type of a ColumnValue instance
        ''' </value>
        ''' <remarks>
        ''' A columnvalue instance may be of any valid column value type. 
        ''' The column value types, so far, are:
        ''' <list type="bullet">
        ''' <item>String</item>
        ''' <item>Numeric</item>
        ''' <item>DateTime</item>
        ''' <item>Boolean</item>
        ''' <item>Guid</item>
        ''' </list>
        ''' </remarks>
        Public ReadOnly Property ValueType() As System.TypeCode
            Get
                Return _ValueType
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the underlying column value is NULL.
        ''' </summary>
        Public ReadOnly Property IsNull() As Boolean
            Get
                ' Only Nothing counts as null; DBNull.Value is an object, so a ColumnValue holding
                ' it is not IsNull.
                Return IsNothing(Me.Value)
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the underlying column value is an empty string.
        ''' </summary>
        Public ReadOnly Property IsEmptyString() As Boolean
            Get
                ' True only for an actual empty string. Nothing and values of other types, such as
                ' 0, give False.
                Return String.Empty.Equals(Me.Value)
            End Get
        End Property

#End Region

#Region " Constructors (no arguments) "

        ''' <summary>
        ''' Creates a ColumnValue instance whose value is not yet set. 
        ''' The Value is null and ValueType is String.
        ''' </summary>
        Public Sub New()
            ' all properties are set with their initial values
        End Sub

#End Region

#Region " Constructors (non-default) "

        ''' <summary>
        ''' Creates a ColumnValue instance whose ValueType is taken from the
        ''' given object. 
        ''' </summary>
        Public Sub New(ByVal o As Object)
            ' validate input
            If (Not IsNothing(o)) Then
                ' sets value
                Me.Value = o

                ' update value type
                Me._ValueType = Type.GetTypeCode(o.GetType())
            Else
                ' sets value
                Me.Value = Nothing

                ' update value type
                Me._ValueType = TypeCode.Empty
            End If
        End Sub

        ''' <summary>
        ''' Creates a ColumnValue instance whose Value and ValueType are set
        ''' according to the provided arguments.
        ''' </summary>
        ''' <param name="o"></param>
        ''' <param name="valueType"></param>
        Public Sub New(ByVal o As Object, ByVal valueType As System.TypeCode)
            ' validate input
            If (Not IsNothing(o)) Then
                ' Conversion runs only when the requested type differs from the value's own type
                ' code. Matching types keep the instance as it was passed.
                If (valueType <> Type.GetTypeCode(o.GetType())) Then
                    ' sets the ColumnValue class' Value and ValueType 
                    ' properties
                    Try
                        ' A failed conversion does not throw. For example, "abc" to Int32 leaves
                        ' Value Nothing and ValueType Empty, the same as a null input.
                        Me.Value = Convert.ChangeType(o, valueType)
                        Me._ValueType = valueType
                    Catch
                        Me.Value = Nothing
                        Me._ValueType = TypeCode.Empty
                    End Try
                Else
                    ' sets the ColumnValue class' Value and ValueType 
                    ' properties
                    Me.Value = o
                    Me._ValueType = Type.GetTypeCode(o.GetType())
                End If

            Else
                ' sets value
                Me.Value = Nothing

                ' update value type
                Me._ValueType = TypeCode.Empty
            End If
        End Sub

#End Region

#Region " Operators "

#End Region

#Region " ColumnValue Methods "

        ''' <summary>
        ''' Determines whether all fields of the two columns are equal.
        ''' </summary>
        ''' <param name="obj1">The column object to compare to obj2</param>
        ''' <param name="obj2">The column object to compare to obj1</param>
        ''' <returns>true if columns are equal; false otherwise</returns>
        Public Overloads Shared Function Equals( _
            ByVal obj1 As BaseColumn, _
            ByVal obj2 As BaseColumn) As Boolean
            ' Two Nothing columns are equal. A Nothing obj1 against a non-Nothing obj2 is not, and
            ' every other case is decided by obj1.Equals.
            If (IsNothing(obj1) AndAlso IsNothing(obj2)) Then
                Return True
            End If
            If (IsNothing(obj1)) Then
                Return False
            End If
            Return obj1.Equals(obj2)
        End Function

        '
        ' members from System.Object
        '
        ''' <summary>
        ''' Determines whether the target object is equal to the given object.
        ''' </summary>
        ''' <param name="obj">An object to compare with the current object</param>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Both the type code and the value must match, so Int32 5 and Int64 5 are unequal. Two
            ' null instances are equal only if their ValueType also matches, so New() (String)
            ' differs from New(Nothing) (Empty).
            Try
                Return Not ((IsNothing(obj)) _
                            OrElse (Not (TypeOf (obj) Is ColumnValue)) _
                            OrElse (Not (ValueType = DirectCast(obj, _
                                        ColumnValue).ValueType)) _
                            OrElse (Not Object.Equals(Value, DirectCast( _
                                    obj, ColumnValue).Value)))
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gets the hash-code of the entire object.
        ''' </summary>
        ''' <returns>A hash-code of the current object</returns>
        Public Overrides Function GetHashCode() As Integer
            ' Null values hash to -1. Otherwise the hash is the value's own, which is consistent
            ' with Equals because equal instances hold values for which Object.Equals is True.
            Try
                If (IsNothing(Value)) Then
                    Return -1
                End If
                Return Value.GetHashCode()
            Catch
                Return -1
            End Try
        End Function

#End Region

#Region " ColumnValue To <native-type> Conversion Functions "

        ''' <summary>
        ''' Converts the underlying column value to a byte array if possible.
        ''' Returns Nothing() otherwise.
        ''' </summary>
        ''' <returns>A byte array representing the underlying column value</returns>
        ''' <remarks>
        ''' <para>
        ''' <ul>
        ''' <li>When a ColumnValue instance uses Object as its ValueType then
        ''' ToBinary() returns the underlying bytes, or the bytes of a Guid value.</li>
        ''' <li>Otherwise ToBinary() uses the string representation of the value:
        ''' an empty string or a string prefixed with 0x is parsed as a hexadecimal
        ''' string, any other string is encoded as UTF-8.</li>
        ''' </ul>
        ''' </para>
        ''' </remarks>
        Public Function ToBinary() As Byte()
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Callers cannot tell a null value from a failed conversion; both return Nothing.
                Return Nothing
            End If

            ' Every failure inside, including a cast of a non-Byte() object, ends in Nothing
            ' rather than an exception.
            Try
                ' checks if the underlying column value is already in binary
                ' form.
                If (Me.ValueType = TypeCode.Object) Then
                    ' function conversion. Check if the underlying value is a binary read 
                    ' from the database. 
                    If (TypeOf (Me.Value) Is Guid) Then
                        ' Guid must be tested before the Byte() cast because a Guid's type code is
                        ' also Object. ToByteArray gives 16 bytes.
                        Return DirectCast(Me.Value, Guid).ToByteArray()
                    Else
                        Return DirectCast(Me.Value, Byte())
                    End If
                End If

                ' Every non-Object type goes through its Convert.ToString text, so a number 12
                ' becomes the two UTF-8 bytes of "12", not a binary integer.
                Dim strValue As String = Me.ToString()
                ' The prefix test is case-sensitive: "0x1F" is parsed as hex, but "0X1F" falls
                ' through to UTF-8 encoding.
                If (Len(strValue) = 0 OrElse _
                    strValue.StartsWith("0x")) Then
                    Return BinaryColumn.ParseHexString(strValue)
                End If

                ' Otherwise convert the string representation of the value
                ' to bytes.
                Dim utf8Encoding As Encoding = System.Text.Encoding.UTF8
                ' One byte per ASCII character and more for others: "abc" gives 3 bytes, "é" gives
                ' 2.
                Return utf8Encoding.GetBytes(strValue)

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a guid if possible.
        ''' Returns Guid.Empty otherwise.
        ''' </summary>
        Public Function ToGuid() As Guid
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' New Guid() is Guid.Empty, the same result as a failed conversion.
                Dim empty As New Guid()

                Return empty
            End If

            Try
                ' check if the underlying column value is already in Guid form
                If (TypeOf (Me.Value) Is Guid) Then
                    ' function conversion
                    Return DirectCast(Me.Value, Guid)
                End If

                Dim bytes() As Byte
                Dim strValue As String

                ' If the underlying column value is binary then we can use
                ' the same binary representation of such value to build the 
                ' guid element.
                If (Me.ValueType = TypeCode.Object) Then
                    ' function conversion
                    bytes = Me.ToBinary()
                    ' The Guid constructor needs exactly 16 bytes. Any other length, or Nothing
                    ' from ToBinary, throws and is caught below as Guid.Empty.
                    Return New Guid(bytes)
                End If

                ' If the underlying column value is a string, use the string 
                ' representation of such value to build the guid element.
                strValue = Me.ToString()

                ' function conversion
                Return New Guid(strValue)

            Catch
                Dim empty As New Guid()

                Return empty
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a boolean if possible.
        ''' Returns false otherwise.
        ''' </summary>
        Public Function ToBoolean() As Boolean
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Nothing in a Boolean function returns False, so null, False and an unconvertible
                ' value all look the same. Check IsNull first when the difference matters.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToBoolean(Me.Value)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a single byte if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToByte() As Byte
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Nothing here is 0 for Byte. Out-of-range input such as 300 or -1 throws
                ' OverflowException, which is caught and also gives 0.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToByte(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a character if possible.
        ''' Returns Null otherwise.
        ''' </summary>
        Public Function ToChar() As Char
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Nothing here is Chr(0), for both null and failed conversions.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToChar(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a datetime instance if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToDateTime() As DateTime
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Nothing here is DateTime.MinValue. Strings are parsed with the current culture,
                ' so "03/04/2024" is read differently under different cultures.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToDateTime(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a decimal instance if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToDecimal() As Decimal
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Nothing here is 0D, for both null and failed conversions.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToDecimal(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a double precision floating point number if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToDouble() As Double
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Nothing here is 0.0, so null and unconvertible text cannot be told apart from a
            ' stored zero.
            Try
                ' function conversion
                Return Convert.ToDouble(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 16-bit integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToInt16() As Short
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Returns 0 for null, overflow (40000 exceeds Short) and unparsable text alike.
            Try
                ' function conversion
                Return Convert.ToInt16(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 32-bit integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToInt32() As Integer
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Convert rounds floating values half to even: 12.5 gives 12 and 13.5 gives 14. The
            ' string "12.5" is not parsed and yields 0.
            Try
                ' function conversion
                Return Convert.ToInt32(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 64-bit integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToInt64() As Long
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Returns 0 for null and for any value that cannot be converted.
            Try
                ' function conversion
                Return Convert.ToInt64(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a signed byte if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToSByte() As SByte
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Valid range is -128 to 127; anything outside returns 0.
            Try
                ' function conversion
                Return Convert.ToSByte(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a single precision floating point number if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToSingle() As Single
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Nothing here is 0.0F, for both null and failed conversions.
            Try
                ' function conversion
                Return Convert.ToSingle(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a string if possible.
        ''' Returns null string otherwise.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' check if object represents NULL
            If (Me.IsNull) Then
                ' Null gives Nothing rather than an empty string. Numbers and dates are formatted
                ' with the current culture.
                Return Nothing
            End If

            Try
                ' function conversion
                Return Convert.ToString(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 16-bit unsigned integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToUInt16() As UShort
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Negative input throws OverflowException and is returned as 0.
            Try
                ' function conversion
                Return Convert.ToUInt16(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 32-bit unsigned integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToUInt32() As UInteger
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Negative input throws OverflowException and is returned as 0.
            Try
                ' function conversion
                Return Convert.ToUInt32(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts the underlying column value to a 64-bit unsigned integer if possible.
        ''' Returns null otherwise.
        ''' </summary>
        Public Function ToUInt64() As ULong
            ' check if object represents NULL
            If (Me.IsNull) Then
                Return Nothing
            End If

            ' Negative input throws OverflowException and is returned as 0.
            Try
                ' function conversion
                Return Convert.ToUInt64(Me.Value)
            Catch
                Return Nothing
            End Try
        End Function

#End Region

        ' Less expensive implementation of IsInstanceOf is using ValueType and a switch statement. 
        ' This is good enough for the column types encountered in this framework. This is
        ' to avoid expensive type checking by the CLI everytime one of these functions is called.
#Region " Is Column Type Of  "
        ''' <summary>
        ''' These tests read only ValueType, not the runtime value. A null instance built with
        ''' New(Nothing) has type Empty and fails all of them.
        ''' </summary>
        Public Function IsValueTypeBoolean() As Boolean
            Return ValueType = TypeCode.Boolean
        End Function

        ''' <summary>
        ''' Any TypeCode.Object value counts as binary, including a Guid.
        ''' </summary>
        Public Function IsValueTypeBinary() As Boolean
            Return ValueType = TypeCode.Object
        End Function

        Public Function IsValueTypeNumeric() As Boolean
            ' Boolean, Char and DateTime are not numeric here. Or is not short-circuit, so every
            ' comparison is evaluated.
            If ValueType = TypeCode.Decimal Or ValueType = TypeCode.Byte Or ValueType = TypeCode.SByte Or ValueType = TypeCode.Int16 Or ValueType = TypeCode.Int32 Or ValueType = TypeCode.Int64 Or ValueType = TypeCode.UInt16 Or ValueType = TypeCode.UInt32 Or ValueType = TypeCode.UInt64 Or ValueType = TypeCode.Single Or ValueType = TypeCode.Double Then
                Return True
            End If

            Return False
        End Function

        Public Function IsValueTypeDateTime() As Boolean
            Return ValueType = TypeCode.DateTime
        End Function

        Public Function IsValueTypeString() As Boolean
            ' A parameterless instance passes this test, because ValueType defaults to String even
            ' though Value is Nothing.
            If ValueType = TypeCode.Char Or ValueType = TypeCode.String Then
                Return True
            End If

            Return False
        End Function

#End Region
    End Class                                'ColumnValue
End Namespace
