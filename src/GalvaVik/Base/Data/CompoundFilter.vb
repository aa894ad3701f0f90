' CompoundFilter joins any number of child filters under one AND or OR operator and builds one SQL
' filter expression from them. Children live in a Hashtable keyed by id, plus an ArrayList of ids
' in insertion order, and every loop over children walks that ordered list. Adding or removing a
' child, or changing the operator, raises FilterChanged, and each added child's FilterChanged is
' forwarded the same way, so listeners see changes at any depth. ToSql collects each child's
' expression and hands them to CreateCompoundFilterExpression to be flattened, filtered, sorted
' and joined. SerializeToXml and DeSerializeFromXml carry the operator, the enabled flag and every
' child with its id.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Text
Imports System.Xml

Namespace GalvaVik.Base.Data
	''' <summary>
	''' <p>
	''' A CompoundFilter can be used to apply multiple filters to a DataReader object. In the Designer generated
	''' code, you will always use a CompoundFilter.
	''' </p>
	''' </summary>
	''' <example>
	''' <p>
	''' The code snippet below illustrates how to add a filter to a compound filter:
	''' </p>
	''' <code lang="C#">CompoundFilter filter = DataReader.Filter;
	''' filter.AddFilter("1", new ColumnValueFilter(col, val));</code>
	''' </example>
	''' <seealso cref="BaseFilter">Base Filter</seealso>
	<Serializable()> _
	Public Class CompoundFilter
		Inherits BaseFilter
		''' <exclude/>
		Public Const IML_TAG_COMPOUNDING_OPERATOR As String = "CompOp"
		''' <exclude/>
		Public Const IML_TAG_FILTERS As String = "Fils"
		''' <exclude/>
		Public Const IML_TAG_FILTER As String = "Fil"
		''' <exclude/>
		Public Const IML_ATTRIBUTE_FILTER_ID As String = "FilId"

		''' <exclude/>
		<Serializable()> _
		Public Enum CompoundingOperators
			''' <exclude/>
			And_Operator
			''' <exclude/>
			Or_Operator
		End Enum

		''' <exclude/>
		Private _CompoundingOperator As CompoundingOperators = CompoundingOperators.And_Operator
		''' <exclude/>
		Public Property CompoundingOperator() As CompoundingOperators
			Get
				Return _CompoundingOperator
			End Get
			Set(ByVal value As CompoundingOperators)
				' Only a real change notifies listeners; assigning the current operator again is
				' silent.
				If _CompoundingOperator <> value Then
					_CompoundingOperator = value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		''' <exclude/>
		Private _Filters As Hashtable = New Hashtable
		''' <exclude/>
		Private _FilterOrder As ArrayList = New ArrayList

		''' <exclude/>
		Public Sub New(ByVal op As CompoundingOperators)
			MyBase.New()
			' Going through the property means Or_Operator raises FilterChanged here, while
			' And_Operator, equal to the field's initial value, raises nothing.
			Me.CompoundingOperator = op
		End Sub 'New

		''' <exclude/>
		Public Sub New()
			Me.New(CompoundingOperators.And_Operator)
		End Sub 'New

		''' <exclude/>
		Public Sub New(ByVal op As CompoundingOperators, ByVal subfilter1 As BaseFilter, ByVal subfilter2 As BaseFilter)
			Me.New(op)
			' Null subfilters are skipped, so passing Nothing for either yields a compound with
			' fewer children.
			If Not IsNothing(subfilter1) Then
				Me.AddFilter(subfilter1)
			End If
			If Not IsNothing(subfilter2) Then
				Me.AddFilter(subfilter2)
			End If
		End Sub 'New

		''' <exclude/>
		Public Sub New(ByVal op As CompoundingOperators, ByVal subfilters() As BaseFilter)
			Me.New(op)
			If Not IsNothing(subfilters) Then
				For Each filter As BaseFilter In subfilters
					Me.AddFilter(filter)
				Next
			End If
		End Sub 'New

		''' <exclude/>
		Public Function AddFilter(ByVal filter As BaseFilter) As String
			Dim filterId As String = Nothing
			Dim counter As Long = 0
			' Picks the lowest unused generated id: with "Filter0" and "Filter2" present, counter
			' 0 is taken, counter 1 gives "Filter1". Ids chosen by callers are checked the same
			' way.
			While IsNothing(filterId)
				Dim id As String = "Filter" & counter
				If Not _FilterOrder.Contains(id) Then
					filterId = id
				End If
				counter += 1
			End While
			Me.AddFilter(filterId, filter)
			Return filterId
		End Function 'AddFilter

		''' <exclude/>
		Public Sub AddFilter(ByVal filterId As String, ByVal filter As BaseFilter)
			' Ids must be unique; the ordered list and the Hashtable are kept in step, so one
			' lookup guards both.
			If _FilterOrder.IndexOf(filterId) >= 0 Then
				Throw New InvalidOperationException("This compound filter already contains a filter with the id '" + filterId + "'.")
			End If
			_FilterOrder.Add(filterId)
			_Filters.Add(filterId, filter)
			' Child changes are re-raised as this compound's own FilterChanged by
			' OnInnerFilterChanged.
			AddHandler filter.FilterChanged, AddressOf OnInnerFilterChanged
			RaiseFilterChanged()
		End Sub 'AddFilter

		''' <exclude/>
		Public Sub RemoveFilter(ByVal filterId As String)
			' An unknown id makes the Hashtable lookup return Nothing, so removal does nothing and
			' raises no event.
			Dim filter As BaseFilter = GetFilter(filterId)
			If Not IsNothing(filter) Then
				RemoveHandler filter.FilterChanged, AddressOf OnInnerFilterChanged
				_FilterOrder.Remove(filterId)
				_Filters.Remove(filterId)
				RaiseFilterChanged()
			End If
		End Sub 'RemoveFilter

		''' <exclude/>
		Public Function GetFilter(ByVal filterId As String) As BaseFilter
			Return CType(_Filters(filterId), BaseFilter)
		End Function 'GetFilter

		''' <exclude/>
		Public Function GetFilterIDs() As String()
			' Returns a new array in insertion order; changing it does not touch the compound.
			Return CType(_FilterOrder.ToArray(GetType(String)), String())
		End Function 'GetFilterIDs

		Private Function GetFilters() As BaseFilter()
			' Works on a snapshot of the ids, so the result follows insertion order.
			Dim filterIds As String() = CType(_FilterOrder.ToArray(GetType(String)), String())
			Dim results As New ArrayList(filterIds.Length)

			For Each filterId As String In filterIds
				results.Add(GetFilter(filterId))
			Next
			Return CType(results.ToArray(GetType(BaseFilter)), BaseFilter())
		End Function 'GetFilters

		Protected Friend Shared Function ConstructExpression(ByVal filters As BaseFilter(), ByVal compoundingOperator As CompoundingOperators, ByVal generationArgs As GalvaVik.Base.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			Dim subresults As New ArrayList(filters.Length)
			'Get the expressions for the subfilters
			For Each filter As BaseFilter In filters
				' Each child may add its table joins to the shared joinList passed ByRef.
				Dim exception As FilterExpression = filter.ToSql(generationArgs, joinList)
				subresults.Add(exception)
			Next
			Return CreateCompoundFilterExpression(subresults, compoundingOperator)
		End Function 'ConstructExpression

		Protected Friend Shared Function CreateCompoundFilterExpression(ByVal subexpressions As IList, ByVal compoundingOperator As CompoundingOperators) As FilterExpression
			If IsNothing(subexpressions) Then
				Throw New ArgumentNullException("subexpressions")
			End If
			' No subexpressions gives an empty FilterExpression rather than an error.
			If subexpressions.Count <= 0 Then
				Return New FilterExpression
			End If
			' The operator has to be performed across everything, so take out the
			' subexpressions that start with that operator and pull up the grandchildren.
			' For instance, if ( A AND B ) AND ( C AND D ) becomes ( A AND B AND C AND D ).
			Dim foundAnd As Boolean = False
			' Repeats until a pass pulls up nothing, so nesting of any depth under the same
			' operator collapses. For AND, A and (B AND (C AND D)) becomes A, B, (C AND D) on the
			' first pass and A, B, C, D on the second; children using the other operator stay
			' whole.
			While Not foundAnd
				foundAnd = True
				Dim newFilterSubexpressions As New ArrayList(subexpressions.Count)
				For Each subexpression As FilterExpression In subexpressions
					If subexpression.Subexpressions.Count > 0 Then
						If subexpression.SubexpressionCompoundingOperator = compoundingOperator Then
							newFilterSubexpressions.AddRange(subexpression.Subexpressions)
							foundAnd = False
						Else
							newFilterSubexpressions.Add(subexpression)
						End If
					Else
						newFilterSubexpressions.Add(subexpression)
					End If
				Next
				subexpressions = newFilterSubexpressions
			End While
			' Take out the subexpressions that are empty
			Dim notEmptySubexpressions As New ArrayList(subexpressions.Count)
			For Each subexpression As FilterExpression In subexpressions
				' Drops blank expressions and any entry ArrayList.Contains already finds in the
				' list.
				If Len(Trim(subexpression.Expression)) > 0 AndAlso Not notEmptySubexpressions.Contains(subexpression) Then
					notEmptySubexpressions.Add(subexpression)
				End If
			Next
			' If there is only one subexpression, return it.
			' If there is more than one, then assemble the subexpressions.
			' Otherwise, make an empty filter expression.
			If notEmptySubexpressions.Count = 1 Then
				' A single survivor is returned unchanged, without extra parentheses.
				Return CType(notEmptySubexpressions(0), FilterExpression)
			ElseIf notEmptySubexpressions.Count > 1 Then
				' Sorting by the execution-speed comparer means the SQL order can differ from the
				' order filters were added.
				notEmptySubexpressions.Sort(New FilterExpression.FilterExpressionExecutionSpeedComparer)
				Dim delimiter As String

				Select Case compoundingOperator
					Case CompoundingOperators.And_Operator
						delimiter = " AND "
					Case CompoundingOperators.Or_Operator
						delimiter = " OR "
				End Select

				Dim stringExpression As New System.Text.StringBuilder(256 * notEmptySubexpressions.Count)
				' Properties are folded pairwise: start from the first expression, then combine
				' with each later one.
				Dim expressionProperties As FilterExpression.ExpressionProperties = CType(notEmptySubexpressions(0), FilterExpression).Properties
				Dim c As Integer = 0

				' For A and B under OR this builds "(A OR B)".
				stringExpression.Append("(")
				For Each expression As FilterExpression In notEmptySubexpressions
					c = c + 1
					If c > 1 Then
						stringExpression.Append(delimiter)
						expressionProperties = FilterExpression.CreateCompoundExpressionProperties(expressionProperties, expression.Properties)
					End If
					stringExpression.Append(expression.Expression)
				Next
				stringExpression.Append(")")
				' The result keeps its flattened parts and operator, so a parent compound with the
				' same operator can flatten it again.
				Return New FilterExpression(stringExpression.ToString, expressionProperties, CType(notEmptySubexpressions.ToArray(GetType(FilterExpression)), FilterExpression()), compoundingOperator)
			End If
			' Reached only when every subexpression was blank.
			Return New FilterExpression
		End Function 'CreateCompoundFilterExpression

		Protected Friend Overrides Function ToSql(ByVal generationArgs As GalvaVik.Base.Data.SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			' A disabled compound returns an empty expression without asking its children, so none
			' of their joins are added.
			If Not Me.Enabled Then
				Return New FilterExpression
			End If
			Return ConstructExpression(GetFilters(), Me.CompoundingOperator, generationArgs, joinList)
		End Function 'ToSql

		Protected Friend Overrides Function Resolve() As BaseFilter
			If Me.IsResolved Then
				Return Me
			End If
			' The copy gets freshly generated ids ("Filter0", "Filter1", ...) in place of the
			' original ids, and subscribes to the resolved children.
			Dim result As CompoundFilter = New CompoundFilter(Me.CompoundingOperator)
			result._Enabled = Me._Enabled
			For Each filter As BaseFilter In Me.GetFilters
				result.AddFilter(filter.Resolve)
			Next
			Return result
		End Function 'Resolve

		''' <summary>
		''' With no children this returns True.
		''' </summary>
		Protected Friend Overrides Function IsResolved() As Boolean
			For Each filter As BaseFilter In Me.GetFilters
				If Not filter.IsResolved Then
					Return False
				End If
			Next
			Return True
		End Function 'IsResolved

		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			For Each filter As BaseFilter In Me.GetFilters
				' Skips the compound itself; an empty compound counts as belonging to any table.
				If filter IsNot Me AndAlso Not filter.IsFilterForTable(table) Then
					Return False
				End If
			Next
			Return True
		End Function 'IsFilterForTable

		Public Sub OnInnerFilterChanged(ByVal source As Object, ByVal args As EventArgs)
			RaiseFilterChanged()
		End Sub

#Region "CompoundFilter XML serialization"

		Public Overloads Shared Function DeSerializeFromXml(ByVal myElementStr As String) As CompoundFilter
			Dim elem As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
			' Read with CBool, matching the CStr(Boolean) text written by SerializeToXml.
			Dim enabled_attr As Boolean = CBool(elem.GetAttribute("enabled"))

			Dim Result As New CompoundFilter
			Result._Enabled = enabled_attr

			' The operator is stored as the enum's integer value.
			Dim op As CompoundingOperators = CType(Int32.Parse(XmlDataObjectDefinition.DeserializeElementNode(elem, IML_TAG_COMPOUNDING_OPERATOR)), CompoundingOperators)
			Result.CompoundingOperator = op

			Dim filtersElem As XmlElement = CType(elem.Item(IML_TAG_FILTERS), XmlElement)

			' Each child keeps its stored id; a repeated id makes AddFilter throw.
			For Each childFilterElem As XmlElement In filtersElem.ChildNodes
				If Not IsNothing(childFilterElem) Then
					Dim filterId As String = childFilterElem.GetAttribute(IML_ATTRIBUTE_FILTER_ID)
					Result.AddFilter(filterId, BaseFilter.DeSerializeFromXml(childFilterElem.OuterXml))
				End If
			Next

			Return Result
		End Function

		Overrides Public Function SerializeToXml(ByVal name As String) As XmlElement
			Dim elem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			elem.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_COMPOUND)
			elem.SetAttribute("enabled", CStr(_Enabled))

			' Written as integer text so DeSerializeFromXml can parse it with Int32.Parse.
			Dim compOp As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COMPOUNDING_OPERATOR, CStr(CInt(_CompoundingOperator)))

			Dim filtersElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FILTERS)

			Dim counter As Integer = 0
			For Each filterId As String In GetFilterIDs()
				Dim filter As BaseFilter = GetFilter(filterId)
				If Not IsNothing(filter) Then
					'Serialize the filter
					Dim myFilterElem As XmlElement = filter.SerializeToXml(IML_TAG_FILTER)
					' The id travels as an attribute so deserialization restores the same keys.
					myFilterElem.SetAttribute(IML_ATTRIBUTE_FILTER_ID, filterId)
					filtersElem.AppendChild(myFilterElem)
				End If
				counter += 1
			Next

			elem.AppendChild(compOp)
			elem.AppendChild(filtersElem)

			Return elem
		End Function

#End Region

		''' <summary>
		''' The alias is pushed to every direct child in order.
		''' </summary>
		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			For Each filter As BaseFilter In Me.GetFilters
				filter.SetTableAlias(tableALias)
			Next
		End Sub

	End Class 'CompoundFilter


End Namespace
