' Stores checksum-column values and describes how a table's checksum is checked, parsed and shown.
' CheckSumValue wraps a string that is never Nothing and converts to and from a single checksum
' XML element, caching the XML text until the value changes. CheckSum pairs a TableDefinition with
' a CheckSumMethods kind. ParseValue and FormatValue move values between XML text and
' CheckSumValue, while IsValidValue and ToDisplayString read the string according to the method
' through overridable parse hooks. A CheckSum can be made read-only at construction, after which
' its setters throw.
Imports System.Xml
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Data

	'Represents the valid value of a checksum column
	<Serializable()> Public Class CheckSumValue

		Private _CheckSumValue As String = ""

		'Value can't be null
		Public Property Value() As String
			Get
				Return _CheckSumValue
			End Get
			Set(ByVal Value As String)
				' Turning Nothing into "" keeps Value non-null for Equals and GetHashCode, and
				' clearing the cache makes ToXmlString rebuild its text for the new value.
				If IsNothing(Value) Then Value = ""
				_XmlStringCache = Nothing
				_CheckSumValue = Value
			End Set
		End Property

		Public Sub New(ByVal checkSumValue As String)
			Value = checkSumValue
		End Sub 'New

		Public Overrides Function ToString() As String
			Return ToXmlString()
		End Function

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Try
				If IsNothing(obj) Then Return False
				' IsInstanceOfType also accepts derived types, so any CheckSumValue with the same
				' string compares equal.
				If Not (GetType(CheckSumValue).IsInstanceOfType(obj)) Then Return False

				Dim that As CheckSumValue

				'type cast
				that = CType(obj, CheckSumValue)

				If Me.Value <> that.Value Then Return False

				Return True
			Catch
				Return False
			End Try
		End Function

		Public Overrides Function GetHashCode() As Integer
			Try
				Return Me.Value.GetHashCode

			Catch
				Return -1
			End Try
		End Function 'GetHashCode

		''' <summary>
		''' The cache is not serialized, so after deserialization it is Nothing and the first
		''' ToXmlString call rebuilds it.
		''' </summary>
		<NonSerialized()> Private _XmlStringCache As String
		Friend Function ToXmlString() As String
			If IsNothing(_XmlStringCache) Then
				' No document declaration is written, so for Value "123" the result is just
				' <checksum value="123" />, with the attribute text escaped by the writer.
				Dim sb As New System.IO.StringWriter
				Dim xw As New System.Xml.XmlTextWriter(sb)
				xw.WriteStartElement("checksum")
				xw.WriteAttributeString("value", Me.Value)
				xw.WriteEndElement()
				_XmlStringCache = sb.ToString
			End If

			Return _XmlStringCache
		End Function

		Friend Shared Function ParseXMLString(ByVal s As String) As CheckSumValue
			' Len returns 0 for Nothing, so both Nothing and "" give Nothing rather than an empty
			' CheckSumValue.
			If Len(s) < 1 Then Return Nothing

			' Only text that begins with the element name written by ToXmlString is parsed; any
			' other text raises ArgumentOutOfRangeException.
			If s.StartsWith("<checksum") Then
				Dim checkSumValue As CheckSumValue

				Dim attr As XmlAttribute
				Dim xmlDoc As New XmlDocument
				xmlDoc.XmlResolver = Nothing
				xmlDoc.LoadXml(s)

				' FirstChild is the checksum element because ToXmlString writes no declaration
				' before it.
				Dim node As XmlNode = xmlDoc.FirstChild

				Dim attribs As XmlAttributeCollection

				attribs = node.Attributes
				attr = CType(attribs.GetNamedItem("value"), XmlAttribute)
				checkSumValue = New CheckSumValue(attr.Value)
				Return checkSumValue
			Else
				Throw New ArgumentOutOfRangeException("s", s, Nothing)
			End If
		End Function 'ParseXMLString
	End Class

	<Serializable()> Public Class CheckSum
		'The exception message for modifying a readonly or deprecated object
		Protected Const NOT_WRITABLE_MSG As String = "This object's properties cannot be modified because it is ReadOnly."

		Private _IsReadOnly As Boolean = False
		''' <summary>
		''' The constructor calls this only after both properties are assigned, because the setters
		''' would throw if the object were already read-only.
		''' </summary>
		Protected Sub SetReadOnly(ByVal b As Boolean)
			_IsReadOnly = b
		End Sub 'SetReadOnly

		<Serializable()> Public Enum CheckSumMethods
			Custom
			Timestamp
			BinaryChecksum
			Checksum
		End Enum

		Friend Shared Function ToCheckSumMethod(ByVal s As String) As CheckSumMethods
			' Nothing and "" both raise ArgumentNullException, since Len treats them the same.
			If Len(s) < 1 Then Throw New ArgumentNullException("s", RU.GetErrMsg_InvalidEnumValueString(GetType(CheckSumMethods)))

			Try
				Dim csm As CheckSumMethods
				' Parsing ignores case and also accepts numeric strings, so "timestamp" gives
				' Timestamp and "2" gives BinaryChecksum.
				csm = CType([Enum].Parse(GetType(CheckSumMethods), s, True), CheckSumMethods)
				Return csm
			Catch ex As Exception
				Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(CheckSumMethods)), "s", ex)
			End Try
		End Function 'ToCheckSumMethod

		Public ReadOnly Property IsReadOnly() As Boolean
			Get
				Return Me._IsReadOnly
			End Get
		End Property

		'Can throw a InvalidOperationException if teh object is readonly
		Private _CheckSumMethod As CheckSumMethods
		Public Property CheckSumMethod() As CheckSumMethods
			Get
				Return _CheckSumMethod
			End Get
			Set(ByVal Value As CheckSumMethods)
				If Me.IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
				_CheckSumMethod = Value
			End Set
		End Property

		Private _TableDefinition As TableDefinition
		Public Property TableDefinition() As TableDefinition
			Get
				Return _TableDefinition
			End Get
			Set(ByVal Value As TableDefinition)
				If Me.IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
				_TableDefinition = Value
			End Set
		End Property

		Public Sub New(ByVal tableDef As TableDefinition, ByVal checkSumMethod As CheckSumMethods, ByVal isReadonly As Boolean)
			TableDefinition = tableDef
			Me.CheckSumMethod = checkSumMethod
			SetReadOnly(isReadonly)
		End Sub 'New

		Public Overloads Shared Function Equals(ByVal obj1 As CheckSum, ByVal obj2 As CheckSum) As Boolean
			' Two Nothing arguments are equal. Otherwise the comparison goes to the instance
			' Equals, which returns False when only obj2 is Nothing.
			If IsNothing(obj1) AndAlso IsNothing(obj2) Then Return True
			If IsNothing(obj1) Then Return False

			Return obj1.Equals(obj2)
		End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then Return False
                ' obj must be of this object's runtime type or derived from it.
                If Not (Me.GetType.IsInstanceOfType(obj)) Then Return False

                Dim that As CheckSum

                'type cast
                that = CType(obj, CheckSum)

                If Me.CheckSumMethod <> that.CheckSumMethod Then Return False

                Dim tableDefOK As Boolean = TableDefinition.Equals(Me.TableDefinition, that.TableDefinition)
                If Not tableDefOK Then Return False

                Return True
            Catch
                Return False
            End Try
        End Function

		Public Overrides Function GetHashCode() As Integer
			Try
				' The hash uses only TableDefinition. A Nothing definition throws inside the Try,
				' and every such object then hashes to -1.
				Return Me.TableDefinition.GetHashCode

			Catch
				Return -1
			End Try
		End Function 'GetHashCode

		Public Overridable Function IsValidValue(ByVal val As CheckSumValue) As Boolean
			' A missing value counts as valid.
			If IsNothing(val) Then Return True

			Select Case Me.CheckSumMethod
				Case CheckSumMethods.BinaryChecksum
					' Only numeric-looking strings are parsed. For example, "1e30" passes
					' IsNumeric but fails Long.Parse, so it returns False.
					If IsNumeric(val.Value) Then
						Try
							Me.ParseDatabaseBinaryChecksum(val.Value)
						Catch
							Return False
						End Try
					End If

				Case CheckSumMethods.Checksum
					If IsNumeric(val.Value) Then
						Try
							Me.ParseDatabaseChecksum(val.Value)
						Catch
							Return False
						End Try
					End If

				Case CheckSumMethods.Timestamp
					If IsDate(val.Value) Then
						Try
							Me.ParseDatabaseTimestamp(val.Value)
						Catch
							Return False
						End Try
					End If

				Case CheckSumMethods.Custom
					'Check for string size
					If Len(val.Value) > StringColumn.MAX_SIZE Then
						Return False
					End If
			End Select

			Return True
		End Function

		Public Overridable Function ParseValue(ByVal s As String) As CheckSumValue
			If Len(s) < 1 Then Return Nothing

			Dim val As CheckSumValue = CheckSumValue.ParseXMLString(s)
			Return val
		End Function 'ParseValue

		Public Overridable Function FormatValue(ByVal val As CheckSumValue) As String
			If IsNothing(val) Then Return Nothing

			Dim s As String = val.ToString
			Return s
		End Function 'FormatValue

		''' <summary>
		''' Returns a string suitable to be displayed on the UI for the given checksum value.
		''' </summary>
		Public Overridable Function ToDisplayString(ByVal val As CheckSumValue) As String
			If IsNothing(val) Then Return Nothing

			Select Case Me.CheckSumMethod
				' Both numeric kinds are formatted through ParseDatabaseChecksum with the default
				' number format. If parsing fails, the raw value string is returned.
				Case CheckSumMethods.BinaryChecksum, CheckSumMethods.Checksum
					If IsNumeric(val.Value) Then
						Try
							Return Me.ParseDatabaseChecksum(val.Value).ToString(NumberColumn.DEFAULT_FORMAT)
						Catch
						End Try
					End If

				Case CheckSumMethods.Timestamp
					If IsDate(val.Value) Then
						Try
                            Dim d As DateTime = Me.ParseDatabaseTimestamp(val.Value)
							' The fixed pattern gives month/day/year and 24-hour time to
							' milliseconds, whatever the current culture.
							Return d.ToString("M/d/yyyy H:mm:ss.fff")
						Catch
						End Try
					End If
			End Select

			'Just use the value string
			Return val.Value
		End Function 'ToDisplayString

		''' <summary>
		''' These overridable hooks let subclasses parse database-specific text. The base versions
		''' use the current culture and throw on text that does not fit.
		''' </summary>
		Protected Overridable Function ParseDatabaseBinaryChecksum(ByVal s As String) As Long
			Return Long.Parse(s)
		End Function

		Protected Overridable Function ParseDatabaseChecksum(ByVal s As String) As Long
			Return Long.Parse(s)
		End Function

        Protected Overridable Function ParseDatabaseTimestamp(ByVal s As String) As DateTime
            Return DateTime.Parse(s)
        End Function
    End Class

End Namespace
