' Negates another filter by wrapping the inner filter's SQL in NOT, passing table-alias changes
' down to it and re-raising its change events as its own. The Filter setter keeps the event wiring
' in step on each assignment: the handler is removed from the old inner filter and added to the
' new one. XML serialization writes the inner filter as a child element named by IML_TAG_FILTER,
' and deserialization reads that child back through BaseFilter.
Imports System.Xml

Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base.Data
	<Serializable()> _
	Public Class NotFilter
		Inherits BaseFilter

#Region "IML Tags"

		Public Const IML_TAG_FILTER As String = "Fil"
		Private _Filter As BaseFilter

#End Region

#Region "Public Properties"

		Public Property Filter() As BaseFilter
			Get
				Return _Filter
			End Get
			Set(ByVal Value As BaseFilter)
                ' Detaching from the old inner filter before replacing it stops a discarded filter
                ' from still raising this filter's change event.
                If Not (IsNothing(_Filter)) Then
                    RemoveHandler Filter.FilterChanged, AddressOf OnInnerFilterChanged
                End If
                _Filter = Value
                If Not (IsNothing(_Filter)) Then
                    AddHandler Filter.FilterChanged, AddressOf OnInnerFilterChanged
                End If
                Me.RaiseFilterChanged()
			End Set
		End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()
            ' no initializations
        End Sub

		Public Sub New(ByVal filter As BaseFilter)
			Me.Filter = filter
		End Sub

#End Region

#Region "Public and Protected methods"

		''' <summary>
		''' The inner filter builds its own SQL and may add joins to joinList, which is passed
		''' through by reference. Only a non-blank result is wrapped, so an empty inner expression
		''' stays empty instead of becoming "(NOT )". For example, the inner expression "Qty &gt; 5"
		''' becomes "(NOT Qty &gt; 5)".
		''' </summary>
		Private Shared Function ConstructExpression(ByVal filter As BaseFilter, ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			Dim newExpr As FilterExpression

			If Not (filter Is Nothing) Then
				newExpr = filter.ToSql(generationArgs, joinList)
                If (Len(Trim(newExpr.Expression)) > 0) Then
                    newExpr.Expression = String.Format("(NOT {0})", newExpr.Expression)
                End If
                Return newExpr
            Else
                Return New FilterExpression()
            End If

        End Function

        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            If (Not (Me.Enabled)) Then
                Return New FilterExpression()
            End If

            Return ConstructExpression(Me.Filter, generationArgs, joinList)
        End Function

        ''' <summary>
        ''' Reports itself as resolved and leaves the inner filter to its own ToSql; for
        ''' ParameterValueFilter, that ToSql resolves the filter first.
        ''' </summary>
        Protected Friend Overrides Function Resolve() As BaseFilter
            Return Me
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            Return True
        End Function


        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            ' A Nothing Filter gives no condition, so it names no other table.
            If (Me.Filter Is Nothing) Then
                Return True
            End If
            Return (Me.Filter.IsFilterForTable(table))
        End Function

		''' <summary>
		''' Forwarding the inner event lets listeners on this filter learn of changes made anywhere
		''' below it.
		''' </summary>
		Public Sub OnInnerFilterChanged(ByVal source As Object, ByVal args As EventArgs)
			Me.RaiseFilterChanged()
		End Sub

		'This method deserializes IML to generate NotFilter
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As NotFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim enabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim oNotFilter As NotFilter = New NotFilter()
            oNotFilter._Enabled = enabled
            ' A missing child element leaves Filter as Nothing, and ToSql then produces an empty
            ' expression.
            Dim filterElement As XmlElement = myElement(NotFilter.IML_TAG_FILTER)
            If Not (filterElement Is Nothing) Then
                oNotFilter.Filter = BaseFilter.DeSerializeFromXml(filterElement.OuterXml)
            End If
            Return oNotFilter
        End Function

		'This method serializes self to XML
		Public Overrides Overloads Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_NOT)
            myElement.SetAttribute("enabled", CType(Me._Enabled, String))

            If Not (Me.Filter Is Nothing) Then
                myElement.AppendChild(Me.Filter.SerializeToXml(IML_TAG_FILTER))
            End If

            Return myElement
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            If Not (Me.Filter Is Nothing) Then
                Me.Filter.SetTableAlias(tableALias)
            End If
        End Sub

#End Region

	End Class
End Namespace
