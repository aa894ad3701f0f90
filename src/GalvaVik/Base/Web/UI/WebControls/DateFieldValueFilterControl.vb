Imports System.ComponentModel
Imports System.Web.UI

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.MetaData
Imports GalvaVik.Base.Utils


Namespace GalvaVik.Base.Web.UI.WebControls

    ''' <summary>
    ''' Shows date columns as short dates and reads typed dates, optionally at a fixed time of day.
    ''' Other column types go to the base filter.
    ''' </summary>
    <DefaultPropertyAttribute("Field"), _
     ToolboxDataAttribute("<{0}:DateFieldValueFilterControl runat=server></{0}:DateFieldValueFilterControl>")> _
    Public Class DateFieldValueFilterControl
        Inherits FieldValueFilterControl

        Private _TimeString As String

        ''' <summary>
        ''' Time of day appended to the parsed date
        ''' </summary>
        <Bindable(True), _
         CategoryAttribute("Behavior")> _
        Public Property TimeString() As String
            Get
                Return _TimeString
            End Get
            Set(ByVal Value As String)
                _TimeString = Value
            End Set
        End Property

#Region "Private helper methods"
        ''' <summary>
        ''' Formats the value of the given field as a short date string
        ''' </summary>
        ''' <param name="field"></param>
        ''' <param name="fieldValue">ColumnValue of the field</param>
        ''' <returns>Display string for the field value</returns>
        Protected Overrides Function FormatFieldValue(ByVal field As BaseColumn, ByVal fieldValue As ColumnValue, ByVal bEnsureParseable As Boolean) As String

            If TypeOf field Is DateColumn Then
                Dim dateCol As DateColumn = CType(field, DateColumn)
                ' An empty string is returned when the text must parse back. Otherwise the
                ' category format's label for an empty value is used.
                If IsNothing(fieldValue) OrElse fieldValue.IsNull Then
                    If bEnsureParseable Then
                        Return ""
                    Else
                        Return CategoryFilterControl.FormatCategoryValue("")
                    End If
                Else

                    Dim fdate As Date = fieldValue.ToDateTime()
                    ' The round trip through the short date string drops the time of day, so
                    ' 3/5/2021 14:30 shows as 3/5/2021. Both steps use the current culture.
                    fdate = Date.Parse(fdate.ToShortDateString())
                    Return fdate.ToShortDateString

                End If
            Else
                Return MyBase.FormatFieldValue(field, fieldValue, bEnsureParseable)
            End If

        End Function

        ''' <summary>
        ''' Parses the display string for the given field and returns
        ''' the corresponding ColumnValue
        ''' </summary>
        ''' <param name="field"></param>
        ''' <param name="fieldValue">Display string for the field value</param>
        ''' <returns>ColumnValue object corresponding to the given string</returns>
        Protected Overrides Function ParseFieldValue(ByVal field As BaseColumn, ByVal fieldValue As String) As ColumnValue

            If TypeOf field Is DateColumn Then
                Dim dateCol As DateColumn = CType(field, DateColumn)

                ' Typed text is read with this fixed pattern, independent of the culture used for
                ' display.
                Dim fdate As Date = DateParser.ParseDate(fieldValue, "M/d/yyyy H:mm:ss.fff")
                ' Drops any typed time so only TimeString sets the time of day.
                fdate = Date.Parse(fdate.ToShortDateString())
                ' Trim removes the trailing space when TimeString is empty or Nothing, giving
                ' midnight. With "23:59:59" the value becomes 3/5/2021 23:59:59. Text Date.Parse
                ' cannot read throws here.
                fdate = Date.Parse(Trim(fdate.ToShortDateString() + " " + TimeString))
                Return New ColumnValue(fdate)
            Else
                Return MyBase.ParseFieldValue(field, fieldValue)
            End If

        End Function
#End Region


#Region "State"
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' Always call MyBase.LoadViewState first.           
            MyBase.LoadViewState(savedState)

            ' Read after the base call, which restores ViewState. The value is Nothing when it was
            ' never saved.
            Me._TimeString = CType(Me.ViewState("TimeString"), String)

        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Must be stored before the base call serializes ViewState, or TimeString is lost on
            ' postback.
            Me.ViewState("TimeString") = Me._TimeString
            Return MyBase.SaveViewState()
        End Function
#End Region

    End Class

End Namespace
