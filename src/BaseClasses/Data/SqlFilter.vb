' Wraps a raw SQL condition string as a filter. ToSql puts it in parentheses unless one outer pair
' already encloses the whole text, and returns an empty expression when the filter is disabled.
' Resolve, IsResolved, IsFilterForTable and SetTableAlias are fixed, because the text is used as
' given. XML serialization stores only the string.
Imports System.Xml
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data
<System.SerializableAttribute()> _
Public Class SqlFilter
	Inherits BaseFilter

#Region "Constants"
    Public Const IML_TAG_FILTER_STRING As String = "FilStr"
#End Region

#Region "Properties"
	Public Property FilterString() As String
		Get
			Return _FilterString
		End Get
		Set(ByVal Value As String)
			' Nothing is rejected; raising the change event only when the text differs avoids
			' notifying listeners when the same value is set again.
			If (Value Is Nothing) Then
				Throw New ArgumentNullException()
			End If

			If (_FilterString <> Value) Then
				_FilterString = Value
				Me.RaiseFilterChanged()
			End If
		End Set
	End Property
	''' <summary>
	''' Starts as "", so the parameterless constructor setting "" raises no change event.
	''' </summary>
	Private _FilterString As String = ""
#End Region

#Region "Constructors"
    Public Sub New(ByVal sqlString As String)
        MyBase.New()
        Me.FilterString = sqlString
    End Sub

    Public Sub New()
        Me.New("")
    End Sub
#End Region

#Region "Methods"
    Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
        If (Me.Enabled = False) Then
            Return New FilterExpression()
        End If

        Dim sql As String = Me.FilterString
        ' An empty string is passed on as it is, without parentheses.
        If (sql = "") Then
        ElseIf (IsWholeParenthesized(sql)) Then
            ' do nothing
        Else
            ' Wrapping keeps the condition grouped when it is combined with others, e.g. "a=1 OR
            ' b=2" becomes "(a=1 OR b=2)".
            sql = "(" & Me.FilterString & ")"
        End If

        Dim retExpression As New FilterExpression(sql, FilterExpression.ExpressionProperties.Unspecified)
        Return retExpression
     End Function

    Private Shared Function IsWholeParenthesized(ByVal sql As String) As Boolean
        ' Text that does not both start with "(" and end with ")" fails at once.
        If Not (Left(sql, 1) = "(" AndAlso Right(sql, 1) = ")") Then
            Return False
        End If
        Dim depth As Integer = 0
        Dim inQuote As Boolean = False
        For i As Integer = 0 To sql.Length - 1
            Dim c As Char = sql(i)
            ' Parentheses inside single-quoted literals are ignored, so "(x=')')" counts as one
            ' enclosing pair.
            If c = "'"c Then
                inQuote = Not inQuote
            ElseIf Not inQuote Then
                If c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                    ' Closing to depth zero before the last character means the outer pair does
                    ' not span the whole text, e.g. "(a=1) OR (b=2)" returns False and is wrapped
                    ' again.
                    If depth <= 0 AndAlso i < sql.Length - 1 Then
                        Return False
                    End If
                End If
            End If
        Next
        Return depth = 0
    End Function

	Protected Friend Overrides Function Resolve() As BaseFilter
        ' nothing to resolve, since we immediately generate SQL
		Return Me
    End Function

	Protected Friend Overrides Function IsResolved() As Boolean
		Return True
    End Function

	''' <summary>
	''' Always True, so this filter applies to any table.
	''' </summary>
	Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
		Return True
    End Function

    ''' <summary>
    ''' Deserializes an XML element representation into this object
    ''' </summary>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlFilter
        Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

        Dim newFilter As New SqlFilter()
        Dim newFilterString As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_FILTER_STRING)
        ' The field is set directly, which skips the Nothing check and raises no change event.
        newFilter._FilterString = newFilterString

        Return newFilter
    End Function

    Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
        Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
        myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SQL)

        Dim sqlString As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(SqlFilter.IML_TAG_FILTER_STRING, _FilterString)
        myElement.AppendChild(sqlString)

        Return myElement
    End Function

    ''' <summary>
    ''' The text is written by hand, so there is no table alias to update.
    ''' </summary>
    Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
        ' do nothing
    End Sub

#End Region

End Class

End Namespace
