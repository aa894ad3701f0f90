Option Strict On
Option Explicit On

Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports System.IO
Imports System.Xml

Namespace BaseClasses.Data

    ''' <summary>
    ''' Checksum value object to be set and returned by the ReadANewRow and WrieRowChanges 
    ''' generated methods of the DA. The object is intended to be a polymorphic class with
    ''' subclasses for each defined checksum type, i.e CheckSumTimestamp, CheckSumCustom, etc.
    ''' Holds the value of a CheckSum, the underlying type is governed by the database and the
    ''' implementation.
    ''' </summary>
    ''' <remarks>Currently when read from the DB, the value is an XMLString.</remarks>
    <Serializable()> _
	Public Class [CheckSumValue]

		''' <summary>
		''' Wraps the "Value" object
        ''' </summary>
        ''' <remarks>We use to wrap date time objects and string fields only. Now we just wrap an xml string</remarks>
		Public Property [Value]() As String
			Get
				Return _CheckSumValue
			End Get
			Set
                ' Value is never Nothing, so Equals, GetHashCode and the XML writer can use it
                ' without a null check.
                If [IsNothing](value) Then
                    value = ""
                End If
                ' Cleared on every set so that ToXmlString rebuilds its result from the new value.
                _XmlStringCache = Nothing
                _CheckSumValue = value
			End Set
		End Property
		Private _CheckSumValue As String = ""

        ''' <summary>
        ''' Not serialized; after deserialization it starts as Nothing and is rebuilt on the first
        ''' ToXmlString call.
        ''' </summary>
        <NonSerialized()> Private _XmlStringCache As String

        Public Sub New(ByVal checkSumValue As String)
            ' Goes through the property, so Nothing becomes "" here too.
            Me.Value = checkSumValue
        End Sub

        ''' <summary>
        ''' Synonomous with the ToXMLString() method.
        ''' </summary>
        ''' <returns>An XmlString describing this value</returns>
        Public Overrides Function ToString() As String
             Return Me.ToXmlString()
        End Function

#Region "Standard object methods"

        ''' <summary>
        ''' Checks to see if object is the same Value type and value
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks> Structurally compares two objects for equality using the .Equals method for the 
        ''' current CheckSumValue.Value property. 
        ''' Does not modify any internal state that might be cached for performance.
        ''' </remarks>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            Try
                If [IsNothing](obj) Then
                    Return False
                End If

                ' Any CheckSumValue, subclasses included, compares by Value alone.
                If Not GetType(CheckSumValue).IsInstanceOfType(obj) Then
                    Return False
                End If

                Dim objt As CheckSumValue = CType(obj, CheckSumValue)
                If Not (Me.Value = objt.[Value]) Then
                    Return False
                End If

                Return True
            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Creates the hashcode for this object's Value property. This object's identity is based upon its Value property only. Cannot fail.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>The value of the hashcode is the hashed value of its CheckSumValue.Value member.
        ''' HasCode value calculated on memory representation of the value must match that calculated on a different memory object.
        ''' Does not modify any internal state that might be cached for performance.</remarks>
        Public Overrides Function GetHashCode() As Integer

            Try
                ' Value is never Nothing, and the hash uses the same field Equals compares, so
                ' equal values hash equally.
                Return Me.Value.GetHashCode()

            Catch
                Return -1
            End Try
        End Function


#End Region


        'Note: This file is by design NOT translated. 
        'When the user translates their middle tier, each checksum type must be handled by the user, since 
        'we do not know how the checksum is implemented in their database tables.
        '''<summary>
        ''' Called by BaseDataAccess objects to store the value to db.
        ''' Creates an xml string.
        ''' </summary>
        ''' <returns>An XMLString</returns>
        ''' <remarks></remarks>
        Friend Function ToXmlString() As String
            ' Built lazily on first use and reused until Value changes.
            If IsNothing(_XmlStringCache) Then
                ' This is an example of how the method of storing to XML
                Dim s As New StringWriter()
                Dim Xmlw As New XmlTextWriter(s)
                Xmlw.WriteStartElement("checksum")
                ' The writer escapes quotes, ampersands and angle brackets, so a value a"b is
                ' written as value="a&quot;b" and reads back unchanged.
                Xmlw.WriteAttributeString("value", Me.Value)
                Xmlw.WriteEndElement()
                ' No XML declaration is written, so the string starts with "<checksum", which
                ' ParseXMLString requires.
                Dim sret As String = s.ToString()
                _XmlStringCache = sret
            End If
            Return _XmlStringCache
        End Function

        ''' <summary>
        ''' Called by BaseDataAccess objects to store the value to db.
        ''' Parses the xml string.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ParseXMLString(ByVal s As String) As CheckSumValue

            If Len(s) < 1 Then
                Return Nothing
            End If

            ' This is an example of how the method of parsing from XML
            If s.StartsWith("<checksum", System.StringComparison.InvariantCulture) Then
                Dim d As New XmlDocument
                ' With no resolver, loading fetches no external resources such as DTDs.
                d.XmlResolver = Nothing
                d.LoadXml(s)
                ' FirstChild is the checksum element only because nothing comes before it, as in
                ' the strings ToXmlString writes.
                Dim cs As XmlNode = d.FirstChild
                Dim attrs As XmlAttributeCollection = cs.Attributes
                ' A missing value attribute leaves xa as Nothing, and reading xa.Value then throws
                ' NullReferenceException.
                Dim xa As XmlAttribute = CType(attrs.GetNamedItem("value"), XmlAttribute)
                Return New CheckSumValue(xa.Value)
            Else
                ' Any other text throws, with the input kept as the actual value of the exception.
                Throw New ArgumentOutOfRangeException("s", s, Nothing)
            End If

        End Function

    End Class

End Namespace
