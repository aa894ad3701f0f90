Option Strict On
Option Explicit On

Imports System.Xml
Imports BaseClasses.Data
Imports BaseClasses.Resources


Namespace BaseClasses.Data

	<Serializable()> _
	Public Class [CheckSum]

#Region "Parsing of the underlying enum"

		''' <summary>
		''' Used to convert the string to the enum.
		''' </summary>
        ''' <param name="s"></param>
		''' <returns></returns>
		Friend Shared Function ToCheckSumMethod(ByVal s As String) As CheckSumMethods

            If Len(s) < 1 Then

                ' Len returns 0 for Nothing, so both Nothing and "" reach this throw as
                ' ArgumentNullException.
                Throw New ArgumentNullException("s", RU.GetErrMsg_InvalidEnumValueString(GetType(CheckSumMethods)))

            End If

			Try
				' The parse ignores case, so "timestamp" and "TIMESTAMP" both give Timestamp.
				' Enum.Parse also takes numbers, so "2" gives BinaryChecksum by position.
				Dim lVal As CheckSumMethods = CType([System].Enum.Parse(GetType(CheckSumMethods), s, True), CheckSumMethods)
				Return lVal
			Catch e As System.Exception
                ' An unknown name or a malformed string comes out as ArgumentException, with the
                ' original exception kept as the inner exception.
                Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(CheckSumMethods)), "s", e)
			End Try

		End Function

#End Region

		Public Sub New(ByVal tableDef As TableDefinition, ByVal checkSumMethod As CheckSumMethods, ByVal isReadonly As Boolean)
			Me.TableDefinition = tableDef
			Me.CheckSumMethod = checkSumMethod
            ' Has to run after the two property sets, because both setters throw once the object
            ' is read-only.
            SetReadOnly(isReadonly)
		End Sub

		''' <summary>
		''' Checks to see if objects are the same, 
		''' </summary>
		''' <param name="obj1"></param>
		''' <param name="obj2"></param>
		''' <returns>True if both values are null or rferences are identical, otherwise uses the .Equals() method to do a 
		''' structural compare.</returns>
		''' <remarks> Structurally compares two objects for equality using the .Equals method.
		''' Does not modify any internal state that might be cached for performance.
		''' </remarks>
		Public Overloads Shared Function Equals(ByVal obj1 As CheckSum, ByVal obj2 As CheckSum) As Boolean
		
			' Two Nothing values are equal, and Nothing is never equal to an instance. When obj1
			' exists, the instance Equals handles a Nothing obj2.
			If [IsNothing](obj1) AndAlso [IsNothing](obj2) Then
				Return True
			ElseIf [IsNothing](obj1) Then
				Return False
			End If

			Return obj1.Equals(obj2)

		End Function


		''' <summary>
		''' Does a structural compare for value equality. Cannot fail.
		''' </summary>
		''' <param name="obj"></param>
		''' <returns></returns>
		''' <remarks>Does not modify any internal state that might be cached for performance.</remarks>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Try
				If [IsNothing](obj) Then
					Return False
				End If
				' A subclass instance passes this check when Me is the base type, but not the
				' other way round, so a.Equals(b) can differ from b.Equals(a).
				If Not Me.GetType().IsInstanceOfType(obj) Then
					Return False
				End If

                Dim objt As CheckSum = CType(obj, CheckSum)
				If Not (Me.CheckSumMethod = objt.CheckSumMethod) Then
					Return False
				End If

				' Equality looks only at the method and the table definition. IsReadOnly is not
				' compared.
				If Not (TableDefinition.[Equals](Me.TableDefinition, objt.TableDefinition)) Then
					Return False
				End If

				Return True
			Catch
				Return False
			End Try

		End Function

		''' <summary>
		''' Generates the hash code for this object. Cannot fail.
		''' </summary>
		''' <returns></returns>
		''' <remarks>Does not modify any internal state that might be cached for performance.</remarks>
		Public Overrides Function GetHashCode() As Integer
			Try 
				' The hash uses only the table definition, so checksums that differ only in method
				' share a hash. A Nothing TableDefinition throws here and falls to -1.
				Return Me.TableDefinition.GetHashCode()

			Catch 
				Return - 1
			End Try

		End Function

#Region "virtual methods used to create and validate"
		''' <summary>
		''' Returns True if this is a valid value, false if not.
		''' </summary>
		''' <param name="val"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overridable Function IsValidValue(ByVal val As CheckSumValue) As Boolean

			' No value at all counts as valid for every method.
			If [IsNothing](val) Then
				Return True
			End If

			Select Case Me.CheckSumMethod

				Case CheckSumMethods.BinaryChecksum
					' IsNumeric accepts strings such as "12.5" or "1e3" that Long.Parse rejects,
					' so those come out invalid here.
					If IsNumeric(val.Value) Then
                        Try
                            ParseDatabaseBinaryChecksum(val.Value)
                        Catch
                            Return False
                        End Try
                    End If

                Case CheckSumMethods.Checksum
                    If IsNumeric(val.Value) Then
                        Try
                            ParseDatabaseChecksum(val.Value)
                        Catch
                            Return False
                        End Try
                    End If

                Case CheckSumMethods.Timestamp
                    If IsDate(val.Value) Then
                        Try
                            ParseDatabaseTimestamp(val.Value)
                        Catch
                            Return False
                        End Try
                    End If

                Case CheckSumMethods.Custom
                    ' Len of an empty value is 0, so empty custom values pass.
                    If Len(val.Value) > StringColumn.MAX_SIZE Then
                        Return False

                    End If

            End Select
            ' All other CheckSum types are assumed to be always valid.
            Return True

        End Function

        ''' <summary>
        ''' Parses the xml string representing the checksum value object.
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function ParseValue(ByVal s As String) As CheckSumValue

			' Nothing and "" both give Nothing, not a CheckSumValue with an empty value.
			If Len(s) < 1 Then
				Return Nothing
			End If

            ' Throws when the string does not start with "<checksum".
            Dim val As CheckSumValue = CheckSumValue.ParseXMLString(s)
            Return val

        End Function

        ''' <summary>
        ''' Formats the CheckSum object to a string.
        ''' </summary>
        ''' <param name="val"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Used to save the values to a string for storage in the database table and
        ''' to view the value on a web page (if not internationalized)
        ''' </remarks>
        Public Overridable Function FormatValue(ByVal val As CheckSumValue) As String

            If [IsNothing](val) Then
                Return Nothing
            End If

            ' Returns the XML form, not the raw value: a value of 123 becomes <checksum
            ' value="123" />.
            Dim s As String = val.ToString()
            Return s
        End Function

        ''' <summary>
        ''' Returns the localized string for display.
        ''' </summary>
        ''' <param name="val"></param>
        ''' <returns></returns>
        ''' <remarks>Should be used to display the CheckSum value locally or for internationalized webpages.</remarks>
        Public Overridable Function ToDisplayString(ByVal val As CheckSumValue) As String

            If IsNothing(val) Then
                Return Nothing
            Else
                Select Case Me.CheckSumMethod

                    ' Both binary and plain checksums are displayed through ParseDatabaseChecksum,
                    ' so an override of ParseDatabaseBinaryChecksum does not change how they are
                    ' displayed.
                    Case CheckSumMethods.BinaryChecksum, CheckSumMethods.Checksum
                        If IsNumeric(val.Value) Then
                            Try
                                Dim num As Long = Me.ParseDatabaseChecksum(val.Value)
                                Return num.ToString(NumberColumn.DEFAULT_FORMAT)
                            Catch
                            End Try
                        End If

                    Case CheckSumMethods.Timestamp
                        If IsDate(val.Value) Then
                            Try
                                Dim dt As DateTime = Me.ParseDatabaseTimestamp(val.Value)
                                ' "O" is the culture-independent round-trip format, so the text
                                ' looks the same whatever the current culture.
                                Return dt.ToString("O")
                            Catch
                            End Try
                        End If

                End Select
                ' Reached for Custom values and whenever parsing failed, so the raw stored text is
                ' shown.
                Return val.Value()
            End If

        End Function

#End Region

#Region "Parsing of binary checksum, checksum and timestamp"

        Protected Overridable Function ParseDatabaseBinaryChecksum(ByVal s As String) As Long
            ' Converts the string back to a number
            Return Long.Parse(s)

        End Function

        ''' <summary>
        ''' SQL 2000 and Sql 2005 code
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function ParseDatabaseChecksum(ByVal s As String) As Long


                ' Converts the string back to a number
                Return Long.Parse(s)

        End Function

		''' <summary>
        ''' Translates a string that's stored in the db into a timestamp
		''' </summary>
		''' <param name="s"></param>
		''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function ParseDatabaseTimestamp(ByVal s As String) As DateTime

            ' DateTime.Parse uses the current thread culture, as does Long.Parse above, so the
            ' same string can parse differently under another culture.
            Return DateTime.Parse(s)

        End Function

#End Region

#Region "Member properties"

        ''' <summary>
        ''' Returns true if this object is ReadOnly.
        ''' ReadOnly objects cannot be modified.
        ''' </summary>
        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return _IsReadOnly
            End Get
        End Property
        Private _IsReadOnly As Boolean = False

        ''' <summary>
        ''' Set to true to make this object read only.
        ''' </summary>
        ''' <param name="b"></param>
        Protected Sub SetReadOnly(ByVal b As Boolean)
			_IsReadOnly = b
		End Sub


        ''' <summary>
        ''' Can be set only while the object is not read-only.
        ''' </summary>
        Public Property CheckSumMethod() As CheckSumMethods
            Get
                Return _CheckSumMethod
            End Get
            Set(ByVal value As CheckSumMethods)
                If Me.IsReadOnly Then
                     Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                _CheckSumMethod = value
            End Set
        End Property
        Private _CheckSumMethod As CheckSumMethods

        Public Property TableDefinition() As TableDefinition
            Get
                Return _TableDefinition
            End Get

            Set(ByVal value As TableDefinition)
                If Me.IsReadOnly Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                _TableDefinition = value
            End Set
        End Property
        Private _TableDefinition As TableDefinition

#End Region

		<Serializable()> _
		Public Enum CheckSumMethods
			''' <summary>
			''' Values run 0 to 3 in declaration order. Reordering changes what numeric strings
			''' parse to, and renaming breaks stored names in ToCheckSumMethod.
			''' </summary>
			Custom
			Timestamp
			BinaryChecksum 'SQL 2000 and sql 2005 use this.
			Checksum
		End Enum

    End Class

End Namespace
