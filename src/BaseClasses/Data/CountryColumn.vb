' A string column whose value has to name a country in the shared Countries list. ParseValue maps
' free text to a name from that list when exactly one matches, or maps a few US and UK
' abbreviations to full names, and otherwise leaves the text as it is. Database values go through
' the same parsing, and IsValidValue then checks the parsed text against the list.
Option Strict On

Namespace BaseClasses.Data


  '==============================================================================
  'CountryColumn - Represents a simple SQL column
  '==============================================================================
  <Serializable()> _
  Public Class CountryColumn

    Inherits StringColumn

    ''' <summary>
    ''' A single Countries instance is shared by every CountryColumn.
    ''' </summary>
    Private Shared ReadOnly countriesObj As Countries = New Countries

    Public Overrides ReadOnly Property ColumnType() As ColumnTypes
      Get
        Return ColumnTypes.Country
      End Get
    End Property

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Integer, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators, _
                   ByVal labelText As String)
      MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
    End Sub

    Public Overrides Function Clone() As Object
      ' The label is passed empty; InitializePropertiesFromColumn then takes the other properties
      ' from this column.
      Dim newobj As New CountryColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
      newobj.InitializePropertiesFromColumn(Me)
      Return newobj
    End Function

    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
      Dim newValue As ColumnValue = ConvertToNativeFormat(value)
      ' A value that cannot be converted is invalid; a null value passes once the base checks
      ' accept it and is never looked up in the list.
      If IsNothing(newValue) Then Return False
      If Not MyBase.IsValidValue(newValue) Then Return False
      If newValue.IsNull Then Return True

      Dim s As String = newValue.ToString
      If Not countriesObj.IsValid(s) Then Return False

      Return True
    End Function

    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
      If IsNothing(s) Then
        Return MyBase.ParseValue(s, format)
      End If
      ' Only a lookup with exactly one result replaces the text; none or several fall through to
      ' the abbreviations.
      Dim objs As String() = countriesObj.GetCountryList(s.Trim)
      If Not IsNothing(objs) AndAlso objs.Length = 1 Then
        Return MyBase.ParseValue(objs(0), format)
      End If

      ' For example, " u.s. " trims and upper-cases to "U.S." and becomes "United States Of
      ' America".
      Select Case s.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture)
        Case "U.S.A.", "U.S.A", "USA", "U.S.", "U.S", "US"
          Return MyBase.ParseValue("United States Of America", format)
        Case "U.K.", "U.K", "UK"
          Return MyBase.ParseValue("United Kingdom", format)
        Case Else
      End Select
      Return MyBase.ParseValue(s, format)
    End Function

    Public Overrides Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
      Dim cv As ColumnValue = MyBase.ParseDatabaseValue(value)
      ' A value read from the database is parsed again through its text, so it gets the same
      ' country mapping as typed input.
      Return ParseValue(cv.ToString)
    End Function
  End Class

End Namespace
