' Narrows date filtering to whole days. FormatFieldValue turns a date column value into a short
' date string with no time, and ParseFieldValue turns such a string back into a date, optionally
' pinned to the time in TimeString. Columns that are not date columns go to the
' FieldValueFilterControl behaviour. TimeString travels across postbacks in view state like the
' base class's own settings.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

     <DefaultProperty("Field"), ToolboxData("<{0}:DateFieldValueFilterControl runat=server></{0}:DateFieldValueFilterControl>")> Public Class DateFieldValueFilterControl
      Inherits FieldValueFilterControl
    
    Private _TimeString As String

    <Bindable(true), Category("Behavior")> _
    Public Property TimeString() As String    
        Get
          Return _TimeString
        End Get
        Set(ByVal value As String)
            _TimeString = value
        End Set
     End Property

    Protected Overrides Function FormatFieldValue(ByVal field As Data.BaseColumn, ByVal fieldValue As Data.ColumnValue, ByVal bEnsureParseable As Boolean) As String

      If TypeOf field Is Data.DateColumn Then

        Dim dateField As Data.DateColumn = CType(field, Data.DateColumn)

        Dim dtsResult As String

        If IsNothing(fieldValue) OrElse fieldValue.IsNull Then
          ' A missing or null value gives an empty string when the result must be parseable, and
          ' otherwise whatever FormatCategoryValue returns for an empty string.
          If bEnsureParseable Then
            dtsResult = ""
          Else
            dtsResult = CategoryFilterControl.FormatCategoryValue("")
          End If
          Return dtsResult
        End If

        Dim dte As System.DateTime = fieldValue.ToDateTime()
        ' Turning the date into a short date string and parsing it back removes the time of day,
        ' so a value at 14:30 becomes midnight of the same day.
        dte = System.DateTime.Parse(dte.ToShortDateString())
                dtsResult = dte.ToShortDateString()

        Return dtsResult

      Else
        Return MyBase.FormatFieldValue(field, fieldValue, bEnsureParseable)

      End If
    End Function

    Protected Overrides Function ParseFieldValue(ByVal field As Data.BaseColumn, ByVal fieldValue As String) As Data.ColumnValue

      If TypeOf field Is Data.DateColumn Then

        Dim dateField As Data.DateColumn = CType(field, Data.DateColumn)

        ' DateParser reads the incoming text with the pattern given here, and the next line then
        ' strips any time it carried.
        Dim dte As System.DateTime = Data.DateParser.ParseDate(fieldValue, "M/d/yyyy H:mm:ss.fff")

        dte = System.DateTime.Parse(dte.ToShortDateString())
        ' TimeString is added after the date. For example, "23:59:59" yields the last second of
        ' that day. When TimeString is empty, Trim removes the trailing space and the result stays
        ' at midnight.
        dte = System.DateTime.Parse(Trim(dte.ToShortDateString() & " " & TimeString))
        Return New Data.ColumnValue(dte)

      Else
        Return MyBase.ParseFieldValue(field, fieldValue)

      End If
    End Function
    Protected Overrides Sub LoadViewState(ByVal savedState as Object)
      MyBase.LoadViewState(savedState)
      ' Restore control level ViewState variables here 
      Me._TimeString = ViewStateUtils.GetString(ViewState, "TimeString", Nothing)
    End Sub

    Protected Overrides Function SaveViewState() as Object
      ' Save control level ViewState variables here
      ViewStateUtils.SaveItem(ViewState, "TimeString", Me._TimeString, CType(Nothing, String))

      Return MyBase.SaveViewState()
    End Function

  End Class ' End DateFieldValueFilterControl class definition
End Namespace
