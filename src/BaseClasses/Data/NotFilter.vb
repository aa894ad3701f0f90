Imports System.Xml
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data

  ''' <summary>
  ''' Represents a NOT applied to a Filter.
  ''' </summary>
  ''' <remarks>
  ''' For the NotFilter to return results,
  ''' (a) It has to be enabled
  ''' (b) Its underlying filter has to be enabled
  ''' This filter is usually used to exclude tuples which satisfy the inner filter.
  ''' </remarks>
  <Serializable()> _
  Public Class NotFilter
    Inherits BaseFilter

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(filter As BaseFilter)
      MyBase.New()
      Me.Filter = filter
    End Sub

    Private _Filter As BaseFilter
    ''' <summary>
    ''' Get/Set the inner filter for this Not Filter
    ''' </summary>
    Public Property Filter As BaseFilter
      Get
        Return Me._Filter
      End Get
      Set(value As BaseFilter)
        ' The handler is removed from the old inner filter before it is replaced. Otherwise the
        ' old filter would still raise FilterChanged on this NotFilter.
        If Not IsNothing(Me._Filter) Then
          RemoveHandler Me.Filter.FilterChanged, AddressOf Me.OnInnerFilterChanged
        End If
        Me._Filter = value
        If Not IsNothing(Me._Filter) Then
          AddHandler Me.Filter.FilterChanged, AddressOf Me.OnInnerFilterChanged
        End If
        ' Raised on every assignment, including Nothing or the same filter.
        Me.RaiseFilterChanged()
      End Set
    End Property


    Public Const IML_TAG_FILTER As String = "Fil"

    ''' <summary>
    ''' Constructs and returns a BaseFilter object which returns the NOT of the underlying filter
    ''' </summary>
    ''' <param name="filter">The filter which the NotFilter expressed</param>
    Private Shared Function ConstructExpression(ByVal filter As BaseFilter, ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression

      If Not filter Is Nothing Then

        Dim result As FilterExpression = filter.ToSql(generationArgs, joinList)

        ' A blank inner expression is returned unwrapped, so no empty "(NOT )" is produced. For
        ' example, "Age > 5" becomes "(NOT Age > 5)". The parentheses keep the NOT bound when the
        ' result is combined with AND or OR.
        If Len(Trim(result.Expression)) > 0 Then
          result.Expression = String.Format("(NOT {0})", result.Expression)
        End If

        Return result
      End If

      ' With no inner filter, the NOT adds no condition.
      Return New FilterExpression()
    End Function

    ''' <summary>
    ''' Convert the filter to SQL
    ''' </summary>
    Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
      ' A disabled NotFilter adds no condition, whatever its inner filter.
      If Not Me.Enabled Then
        Return New FilterExpression()
      End If
      Return ConstructExpression(Me.Filter, generationArgs, joinList)
    End Function

    Protected Friend Overrides Function Resolve() As BaseFilter
      Return Me
    End Function

    ''' <summary>
    ''' Check if the filter is resolved
    ''' </summary>
    Protected Friend Overrides Function IsResolved() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Check if all the filters are applied to this table
    ''' </summary>
    Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
      If Me.Filter Is Nothing Then
        Return True
      End If
      Return Me.Filter.IsFilterForTable(table)
    End Function

    Public Sub OnInnerFilterChanged(source As Object, args As EventArgs)
      ' Inner changes are passed on, so listeners on the NotFilter see them.
      Me.RaiseFilterChanged()
    End Sub

    ''' <summary>
    ''' Factory method to return the object from the XML string.
    ''' </summary>
    ''' <param name="myElementStr">XML string reprsentation of Filter</param>
    ''' <returns>BaseFilter of the deserialized object</returns>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As NotFilter

      Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
      ' GetAttribute returns an empty string when "enabled" is missing, and CBool of an empty
      ' string throws, so the attribute must be present.
      Dim enabled As Boolean = CBool(myElement.GetAttribute("enabled"))

      Dim myNotFilter As New NotFilter()
      myNotFilter._Enabled = enabled
      Dim childElement As XmlElement = myElement.Item(IML_TAG_FILTER)
      If childElement IsNot Nothing Then
        myNotFilter.Filter = BaseFilter.DeSerializeFromXml(childElement.OuterXml)
      End If

      Return myNotFilter
    End Function

    ''' <summary>
    ''' Returns this filter object as a XML element
    ''' </summary>
    Public Overrides Function SerializeToXml(name As String) As System.Xml.XmlElement
      Dim filterElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
      filterElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_NOT)
      filterElement.SetAttribute("enabled", CStr(Me._Enabled))
      If Me.Filter IsNot Nothing Then
        filterElement.AppendChild(Me.Filter.SerializeToXml(IML_TAG_FILTER))
      End If
      Return filterElement
    End Function

    Protected Friend Overrides Sub SetTableAlias(tableALias As String)
      If Me.Filter IsNot Nothing Then
        Me.Filter.SetTableAlias(tableALias)
      End If
    End Sub
  End Class

End Namespace
