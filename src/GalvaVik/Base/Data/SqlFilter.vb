Option Strict On

Namespace GalvaVik.Base.Data

<Serializable()> Public Class SqlFilter
	Inherits BaseFilter

	Sub New(ByVal sqlString As String)
		_FilterString = ""
		FilterString = sqlString
	End Sub

	Sub New()
		Me.New("")
	End Sub

#Region " Xml Serialization stuff "

	Public Const IML_TAG_FILTER_STRING As String = "FilStr"

#End Region

#Region " Implementaion of BaseFilter "

	' wrap all properties in a property - start
	Private _FilterString As String

	Public Property FilterString() As String
		Get
			Return _FilterString
		End Get
		Set(ByVal Value As String)
			If IsNothing(Value) Then
				Throw New ArgumentNullException()
			End If
			' only raise event if has changed
			If Not _FilterString = Value Then
				_FilterString = Value
				RaiseFilterChanged()
			End If
		End Set
	End Property
	' wrap all properties in a property - end

	''' <summary>
	''' <p>This function should return a string that can be used in a where clasue
	'''  e.g. WHERE " & ToSQl("dbo.customers") - One call to this function should return a string appropriate to apply to ONE table
	''' </p>
	''' </summary>
	Protected Friend Overrides Function ToSql(ByVal generationArgs As Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
		If Not Me.Enabled Then
			Return New FilterExpression
		End If

		Dim filterString As String = Me.FilterString

        If (filterString <> "") Then

			If (Strings.Left(filterString, 1) <> "(" OrElse Strings.Right(filterString, 1) <> ")" OrElse Not IsWrapped(filterString)) Then
				filterString = "(" & Me.FilterString & ")"
			End If

		End If

        '---- append the user sql to the filter.
        Return New FilterExpression(filterString, FilterExpression.ExpressionProperties.Unspecified)
	End Function

	Private Shared Function IsWrapped(ByVal s As String) As Boolean
		Dim depth As Integer = 0
		Dim inQuote As Boolean = False
		For i As Integer = 0 To s.Length - 1
			If s(i) = "'"c Then inQuote = Not inQuote
			If Not inQuote Then
				If s(i) = "("c Then depth += 1
				If s(i) = ")"c Then depth -= 1
				If depth <= 0 AndAlso i < s.Length - 1 Then Return False
			End If
		Next
		Return depth = 0
	End Function

	Protected Friend Overrides Function Resolve() As BaseFilter
		Return Me
	End Function

	Protected Friend Overrides Function IsResolved() As Boolean
		Return True
	End Function

	Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
		Return True ' since this does not reference any tables or key or columns, we assume it is only a filter for this table.
	End Function
#End Region


#Region " XML Send Deserialization - Start "

	Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlFilter
		Dim myCompFilterElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
		'----- Have an Xml filter element so now let's initialize a filter from it.
		Dim sqlFil As New SqlFilter

		Dim filterString As String = XmlDataObjectDefinition.DeserializeElementNode(myCompFilterElement, IML_TAG_FILTER_STRING)

		sqlFil._FilterString = filterString

		Return sqlFil
	End Function

#End Region

#Region " XML serialization - begin "

	Public Overrides Function SerializeToXml(ByVal name As String) As Xml.XmlElement
		' make xml filter node
		Dim me_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)

		me_el.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SQL)

		' make and add filter name element
		' add in the filter object to this node
		Dim columnName_el As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FILTER_STRING, _FilterString)
		me_el.AppendChild(columnName_el)

		Return me_el
	End Function

#End Region

#Region " Join Methods - Start "
	Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
		'----- Do Nothing - User has to add aliases if needed.
	End Sub

#End Region


End Class

End Namespace
