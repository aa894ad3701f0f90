Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports BaseClasses
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	''' <summary>
	''' This class represents a SQL filter expression. Filter expressions are
	''' automatically generated from Filter objects derived from the Filter class. 
	''' Instances of the FilterExpression class represent a specific expression in SQL that  
	''' represents the filter being expressed - whether it is <i>(Customer Name = 'Jones')</i>
	''' or <i>(Order.Placed = 'Y' And Order.Total > '$100.00')</i>. 
	''' </summary>
	<Serializable()> _
	Public Class FilterExpression
		Implements ICloneable

#Region "Compound Expression Properties"

		''' <summary>
		''' When participating in a compound filter expression, clients may
		''' check the CompoundExpressionProperties of the left and right
		''' FilterExpression operands to determine the appropriate values
		''' to pass to the CreateCompoundExpressionProperties method
		''' of this class to construct the Properties of the parent compound
		''' FilterExpression.
		''' </summary>
		''' <param name="ep1">The properties of the left FilterExpression operand.</param>
		''' <param name="ep2">The properties of the right FilterExpression operand.</param>
		''' <returns>The properties of the compound expression.</returns>
		Public Shared Function CreateCompoundExpressionProperties _
			(ep1 As ExpressionProperties, _
			 ep2 As ExpressionProperties) _
			As ExpressionProperties

			' The result keeps only the flags both operands share. For example, (Indexed Or
			' FastExecutionSpeed) = &HA And Indexed = &H2 gives &H2.
			Dim ret As ExpressionProperties = ep1 And ep2
			' ret will have only those 1 bits set that are common to ep1 and ep2.
			If (ret And ExpressionProperties.Indexed) <> 0 Then
				' Both sides are indexed, so the expression is not merely
				' partially indexed.
				ret = ret And Not ExpressionProperties.PartiallyIndexed
			Else
				' Check the cases where one or both operands are indexed
				' or partially indexed.
				If ((ep1 Or ep2) And (ExpressionProperties.Indexed Or ExpressionProperties.PartiallyIndexed)) <> 0 Then
					' If at least one side is indexed or partially indexed, the compound counts as
					' partially indexed. For example, Indexed combined with Unspecified gives
					' PartiallyIndexed Or CompoundExpression = &H5.
					ret = ret Or ExpressionProperties.PartiallyIndexed
				Else
					ret = ret And Not ExpressionProperties.PartiallyIndexed
				End If
			End If
			' Every result of this method is flagged as compound, whatever the operands carried.
			ret = ret Or ExpressionProperties.CompoundExpression

			Return ret
		End Function

		Public Sub New()
			Me.New(Nothing, ExpressionProperties.Unspecified)
		End Sub

		Public Sub New(ByVal sqlExpr As String, ByVal exprProperties As ExpressionProperties)
			Me.Expression = sqlExpr
			Me.Properties = exprProperties
		End Sub

		Public Sub New _
			(ByVal sqlExpr As String, _
			 ByVal exprProperties As ExpressionProperties, _
			 ByVal subExprs() As FilterExpression, _
			 ByVal subExprOperator As CompoundFilter.CompoundingOperators)

			Me.New(sqlExpr, exprProperties)
			' A Nothing or empty array leaves the subexpression list empty, not Nothing.
			If IsNothing(subExprs) OrElse subExprs.Length < 1 Then
				Me.Subexpressions.Clear()
			Else
				Me.Subexpressions.AddRange(subExprs)
			End If
			Me.SubexpressionCompoundingOperator = subExprOperator

		End Sub

#End Region

#Region "Utility Method To Create Compound Filter Expression"

		''' <summary>
		''' Creates a filter expression to represent a group of Filter expressions
		''' combined using an aggregation operator.
		''' </summary>
		''' <param name="subexpressions">
		''' The subexpressions to combine.
		''' </param>
		''' <param name="compoundingOperator">The operator used to combine the subexpressions.</param>
		''' <returns>A FilterExpression object.</returns>
		Public Shared Function CreateCompoundFilterExpression _
			(ByVal subexpressions() As FilterExpression,
			 ByVal compoundingOperator As CompoundFilter.CompoundingOperators) _
			As FilterExpression

			' This delegates to CompoundFilter, so the combining rules live there.
			Return CompoundFilter.CreateCompoundFilterExpression(subexpressions, compoundingOperator)
		End Function

#End Region


#Region "FilterExpression Members"

		Private _Expression As String

		''' <summary>
		''' Gets or sets the filter expression. 
		''' </summary>
		''' <remarks>
		''' The filter expression must be a string suitable for use in an SQL "where" clause. 
		''' </remarks>
		Public Property Expression() As String
			Get
				Return _Expression
			End Get
			Set(ByVal Value As String)
				' VB Trim turns Nothing into "", so after any assignment Expression is never
				' Nothing. Equality and hashing then ignore leading and trailing blanks.
				_Expression = Trim(Value)
			End Set
		End Property

		Private _Properties As ExpressionProperties

		''' <summary>
		''' Gets or sets the properties that describe this FilterExpression.
		''' </summary>
		Public Property Properties() As ExpressionProperties
			Get
				Return _Properties
			End Get
			Set(ByVal Value As ExpressionProperties)
				_Properties = Value
			End Set
		End Property
		
		''' <summary>
		''' The list is created once and never replaced, so callers change its contents in place.
		''' </summary>
		Private _Subexpressions As New System.Collections.ArrayList(0)

		''' <summary>
		''' If the filter is a compound filter, this member contains the subexpressions, which
		''' are themselves Filters. Otherwise, this member is empty and must not be used.
		''' </summary>
		Public ReadOnly Property Subexpressions() As System.Collections.ArrayList
			Get
				Return _Subexpressions
			End Get
		End Property

		Private _SubexpressionCompoundingOperator As CompoundFilter.CompoundingOperators

		''' <summary>
		''' If the filter is a compound filter, this member contains the compounding operator
		''' used to combine the subexpressions.
		''' </summary>
		Public Property SubexpressionCompoundingOperator() As CompoundFilter.CompoundingOperators
			Get
				Return _SubexpressionCompoundingOperator
			End Get
			Set(ByVal Value As CompoundFilter.CompoundingOperators)
				_SubexpressionCompoundingOperator = Value
			End Set
		End Property

#End Region

#Region "FilterExpressionExecutionSpeedComparer"

		''' <summary>
		''' Primarily used in unit testing, allows clients to sort FilterExpression objects
		''' to prefer more indexed and less complex expressions.
		''' </summary>
		Public Class _
			FilterExpressionExecutionSpeedComparer : Implements IComparer
			Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
				Implements IComparer.Compare

				' Nothing sorts before any expression.
				If IsNothing(x) AndAlso IsNothing(y) Then
					' Both null are sorted next to each other.
					Return 0
				ElseIf IsNothing(x) AndAlso Not IsNothing(y) Then
					Return -1
				ElseIf Not IsNothing(x) AndAlso IsNothing(y) Then
					Return 1
				End If

				' A non-Nothing argument that is not a FilterExpression throws
				' InvalidCastException here.
				Dim fe1 As FilterExpression = CType(x, FilterExpression)
				Dim fe2 As FilterExpression = CType(y, FilterExpression)

				' Len of Nothing is 0, so missing and whitespace-only expressions sort ahead of
				' all others.
				If Len(Trim(fe1.Expression)) < 1 AndAlso Len(Trim(fe2.Expression)) < 1 Then
					' Null expressions are sorted together
					Return 0
				ElseIf Len(Trim(fe1.Expression)) < 1 Then
					' Null expression is sorted to the front
					Return -1
				ElseIf Len(Trim(fe2.Expression)) < 1 Then
					Return 1
				End If

				' For convenience, abbreviate Properties as "pr" instead of "Properties"
				Dim pr1 As ExpressionProperties = fe1.Properties
				Dim pr2 As ExpressionProperties = fe2.Properties

				' We want to be able to reason about each case here so
				' we need to look one property at a time, which means
				' looking at differences.
				Dim diffs As ExpressionProperties = pr1 Xor pr2

				' At this point we want to group them by whether one is
				' Indexed or partially indexed and we want indexed expressions
				' first, with partially indexed ones followed by
				' ones that are not indexed at all.

				If (diffs And ExpressionProperties.Indexed) <> 0 Then
					' The order of priority is Indexed, FastExecutionSpeed,
					' VerySlowExecutionSpeed, SlowExecutionSpeed, PartiallyIndexed, then
					' CompoundExpression. Reordering these branches changes the sort.
					Return MiscUtils.IIff((pr1 And ExpressionProperties.Indexed) <> 0, -1, 1)
				ElseIf (diffs And ExpressionProperties.FastExecutionSpeed) <> 0 Then
					Return MiscUtils.IIff((pr1 And ExpressionProperties.FastExecutionSpeed) <> 0, -1, 1)
				ElseIf (diffs And ExpressionProperties.VerySlowExecutionSpeed) <> 0 Then
					' Unlike the other flags, the slow flags push an expression later, so their -1
					' and 1 are swapped.
					Return MiscUtils.IIff((pr1 And ExpressionProperties.VerySlowExecutionSpeed) <> 0, 1, -1)
				ElseIf (diffs And ExpressionProperties.SlowExecutionSpeed) <> 0 Then
					Return MiscUtils.IIff((pr1 And ExpressionProperties.SlowExecutionSpeed) <> 0, 1, -1)
				ElseIf (diffs And ExpressionProperties.PartiallyIndexed) <> 0 Then
					Return MiscUtils.IIff((pr1 And ExpressionProperties.PartiallyIndexed) <> 0, -1, 1)
				ElseIf (diffs And ExpressionProperties.CompoundExpression) <> 0 Then
					' An expression carrying CompoundExpression is placed after one without it.
					Return MiscUtils.IIff((pr1 And ExpressionProperties.CompoundExpression) <> 0, 1, -1)
				Else
					' Only expressions with identical flags reach this point, and they fall back
					' to a culture-sensitive, case-sensitive comparison of the text.
					Return String.Compare(fe1.Expression, fe2.Expression)
				End If

			End Function
		End Class

#End Region

#Region "ExpressionProperties Enum"

		''' <summary>
		''' Filters (instances of the BaseClasses.Data.Filter class) are
		''' converted to SQL filter expressions. These can be automatically assigned 
		''' to data object queries. An instance of the FilterExpression class encapsulates 
		''' both the SQL filter expression and bitwise flags that describe some important 
		''' aspects of the filter expression. These flags can be used to optimize the filter 
		''' expression for better performance.
		''' </summary>
		<Serializable(), Flags()> _
		Public Enum ExpressionProperties
			''' <summary>
			''' The Unspecified flag is used when creating expressions that cannot be optimized or
			''' otherwise evaluated with respect to their performance characteristics. This is
			''' the flag used by default.
			''' </summary>
			Unspecified = &H0

			''' <summary>
			''' The CompoundExpression flag.
			''' </summary>
			CompoundExpression = &H1

			''' <summary>
			''' The Indexed flag.
			''' </summary>
			Indexed = &H2
			''' <summary>
			''' The PartiallyIndexed flag.
			''' </summary>
			PartiallyIndexed = &H4
			''' <summary>
			''' The FastExecutionSpeed flag.
			''' </summary>
			FastExecutionSpeed = &H8
			''' <summary>
			''' The SlowExecutionSpeed flag.
			''' </summary>
			SlowExecutionSpeed = &H10
			''' <summary>
			''' The VerySlowExecutionSpeed flag.
			''' </summary>
			VerySlowExecutionSpeed = &H20

		End Enum

#End Region

#Region "Overridden Methods"

		''' <summary>
		''' Tests whether two filters are equivalent. Two filters are
		''' equivalent if they generate the same filter expression.
		''' </summary>
		''' <param name="obj">The object to compare to.</param>
		''' <returns>True if both generate the same filter expression.</returns>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			' Only Expression is compared; Properties, Subexpressions and the operator are
			' ignored. Instances of derived types pass the type check.
			Try
				If IsNothing(obj) Then
					Return False
				End If
				If Not GetType(FilterExpression).IsInstanceOfType(obj) Then
					Return False
				End If
				If Me.Expression <> CType(obj, FilterExpression).Expression Then
					Return False
				End If
				Return True
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Provides the hash code used by dictionaries,
		''' which already know how to handle collisions. 
		''' </summary>
		''' <returns>The hash code.</returns>
		Public Overrides Function GetHashCode() As Integer
			Try
				' This hashes the same field Equals compares, so equal expressions share a hash.
				' Any exception yields -1.
				Return Me.Expression.GetHashCode()
			Catch
				Return -1
			End Try
		End Function

#End Region

		''' <summary>
		''' Clones a FilterExpression object.
		''' </summary>
		''' <returns>A copy of this FilterExpression.</returns>
		Public Function Clone() As Object Implements System.ICloneable.Clone
			Return MiscUtils.CloneObject(Me)
		End Function


	End Class

End Namespace
