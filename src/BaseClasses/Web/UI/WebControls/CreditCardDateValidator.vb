' Checks a card expiry entry on the server and leaves browser checks to the named client function.
' Blank passes. A value that parses as a full date passes only at midnight. Text that fails to
' parse is tried again as a month and year.
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Data

Namespace BaseClasses.Web.UI.WebControls

    <ToolboxData("<{0}:CreditCardDateValidator runat=server></{0}:CreditCardDateValidator>")> _
    <DefaultProperty("Text")> _
    Public Class CreditCardDateValidator
        Inherits BaseValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_CreditCardDateValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As String = MyBase.GetValueToValidate()
            If value Is Nothing OrElse value = "" Then
                Return True
            End If

            Try
                Dim dt As DateTime = DateParser.ParseDate(value, "M/d/yyyy H:mm:ss.fff")
                ' The round trip through the short date string drops the time, so a parsed value
                ' with any time of day other than midnight is rejected.
                If (dt <> DateTime.Parse(dt.ToShortDateString)) Then
                    Return False
                End If
            Catch ex As Exception
                ' Text that is no date may still be a card's month and year, such as 12/27.
                Dim cardMonth As DateTime
                ' Accepts only a one- or two-digit month followed by a two- or four-digit year,
                ' read in the invariant culture. A month outside 1 to 12, or any extra text,
                ' fails.
                Return DateTime.TryParseExact(value.Trim(), New String() {"M/yy", "M/yyyy"}, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, cardMonth)
            End Try

            Return True
        End Function

    End Class

End Namespace
