Imports System.Globalization
Imports System.Threading
Imports BaseClasses.Data
Imports BaseClasses.Utils

' BasePage.SetPageCulture sets the thread culture from the request; these tests set it the same way.
Public Class ParsingTests

    ''' <summary>
    ''' Runs body with the thread culture switched to the named one, then restores the saved culture
    ''' in Finally so a failed assertion cannot leave later tests parsing in the wrong culture; the
    ''' thread-wide change is safe only because the assembly disables parallel test runs.
    ''' </summary>
    Private Shared Sub WithCulture(name As String, body As Action)
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
        Try
            body()
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub ParsesAndFormatsNumbersMoneyPercentagesAndDatesInThePageCulture()
        ' In de-DE the dot groups thousands and the comma separates decimals, so "1.234,50" reads
        ' as 1234.5, and the text 1234,5 formatted with N2 comes back as "1.234,50".
        WithCulture("de-DE",
            Sub()
                Assert.Equal(1234.5D, StringUtils.ParseDecimal("1.234,50"))
                Assert.Equal("1.234,50", StringUtils.FormatDecimal("1234,5", "N2"))
                ' The currency text is made by the same culture's "C" format, so the test does not
                ' depend on the exact symbol or spacing.
                Assert.Equal(1234.5D, StringUtils.ParseMoney(1234.5D.ToString("C"), "C"))
                ' A percent sign scales even without a "P" format: 12,5 % is 12.5 / 100 = 0.125.
                Assert.Equal(0.125D, StringUtils.ParseDecimal("12,5 %"))
                Assert.Equal(3L, StringUtils.ParseInteger("3,0"))
                Assert.Equal(New DateTime(2024, 12, 24), DateParser.ParseDate("24.12.2024", "dd.MM.yyyy"))
                ' An empty date format falls back to the culture's own order, day first in de-DE.
                Assert.Equal(New DateTime(2024, 12, 24), DateParser.ParseDate("24.12.2024", ""))
                ' Only the date part of a text carrying a time is written, in the given pattern.
                Assert.Equal("24.12.2024", StringUtils.FormatDate("24.12.2024 10:00", "dd.MM.yyyy"))
            End Sub)
    End Sub

    ' Through the running site (SITE_URL): the table page formats the prices in the culture the URL names.
    <Fact>
    Public Sub TheTablePageFormatsPricesInTheCultureItIsAskedFor()
        Using client As New System.Net.WebClient()
            client.Encoding = System.Text.Encoding.UTF8
            ' With culture=de-DE the price 4.50 is rendered as "4,50 €" as a whole element text;
            ' without the parameter the page is formatted in another culture whose text never
            ' contains "4,50".
            Assert.Contains(">4,50 €<", client.DownloadString(SiteClient.BaseUrl & "/ShowProductsTable.aspx?culture=de-DE"))
            Assert.DoesNotContain("4,50", client.DownloadString(SiteClient.BaseUrl & "/ShowProductsTable.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub BlankTextGivesNothingOrZeroAndABlankFormatKeepsTheText()
        ' Blank text gives Nothing, not an empty string, while a blank format hands the input back
        ' unchanged even when it is no number, as "12x" shows.
        Assert.Null(StringUtils.FormatInteger("  ", "N0"))
        Assert.Equal("12x", StringUtils.FormatDouble("12x", ""))
        ' The StringUtils parsers turn blank or Nothing text into zero instead of throwing.
        Assert.Equal(0D, StringUtils.ParseDecimal(" "))
        Assert.Equal(0L, StringUtils.ParseInteger(CStr(Nothing)))
    End Sub

    <Fact>
    Public Sub IntegersDropAZeroFractionAndRoundHalvesToEven()
        WithCulture("en-US",
            Sub()
                Assert.Equal(12L, NumberParser.ParseInteger("12.00"))
                ' "-.00" is negative zero and parses to 0.
                Assert.Equal(0L, NumberParser.ParseInteger("-.00"))
                ' Halves go to the even neighbour: 2.5 gives 2 and 3.5 gives 4.
                Assert.Equal(2L, NumberParser.ParseInteger("2.5"))
                Assert.Equal(4L, StringUtils.ParseInteger("3.5"))
                Assert.Equal(1234L, NumberParser.ParseInteger("1,234"))
                ' With "X" the text is a 64-bit two's-complement hex value: FFFFFFFFFFFE1DC0 is
                ' 2^64 minus 123456, so -123456.
                Assert.Equal(-123456L, NumberParser.ParseInteger("FFFFFFFFFFFE1DC0", "X"))
                ' An exponent format accepts scientific text: 1.23 × 10^5 = 123000.
                Assert.Equal(123000L, NumberParser.ParseInteger("1.23E+005", "E2"))
            End Sub)
    End Sub

    <Fact>
    Public Sub PercentagesAreScaledAndAWholeNumberIsRequiredOfIntegers()
        WithCulture("en-US",
            Sub()
                ' With "P" the value is divided by 100: 300.00 % gives the whole number 3, but 250
                ' % gives 2.5, and an integer parse refuses a fraction here with
                ' ArgumentOutOfRangeException instead of rounding.
                Assert.Equal(3L, NumberParser.ParseInteger("300.00 %", "P"))
                Assert.Throws(Of ArgumentOutOfRangeException)(Function() NumberParser.ParseInteger("250 %", "P"))
                Assert.Equal(0.125D, NumberParser.ParseDecimal("12.5%", "#0.0%"))
                ' Compared to ten decimal places, since 20 / 100 as a Double need not be exactly
                ' 0.2.
                Assert.Equal(0.2, StringUtils.ParseDouble("20.00 %"), 10)
            End Sub)
    End Sub

    <Fact>
    Public Sub CustomFormatsKeepOnlyDigitsSignsAndTheDecimalSeparator()
        WithCulture("en-US",
            Sub()
                ' Literal text in a custom format such as "units", "USD" or "$" is dropped along
                ' with group separators, so "1,234 units" gives 1234 and the minus sign survives.
                Assert.Equal(1234L, NumberParser.ParseInteger("1,234 units", "#,##0 units"))
                Assert.Equal(-12.5D, NumberParser.ParseDecimal("USD -12.50", "USD #0.00"))
                Assert.Equal(1.5, NumberParser.ParseDouble("$1.50", "$#0.00"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ParsersRejectNothingAndUnknownFormats()
        ' NumberParser and DateParser throw on Nothing, unlike the StringUtils wrappers, which
        ' give zero; an unknown format letter throws ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentNullException)(Function() NumberParser.ParseDecimal(Nothing, "N"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() NumberParser.ParseDecimal("1", "Q1"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() NumberParser.ParseInteger("1", "Q1"))
        Assert.Throws(Of ArgumentNullException)(Function() DateParser.ParseDate(Nothing, ""))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() DateParser.ParseDate("1", "Q"))
        ' Non-numeric text with a numeric format throws InvalidCastException rather than returning
        ' Nothing.
        Assert.Throws(Of InvalidCastException)(Function() StringUtils.FormatInteger("abc", "N0"))
    End Sub

    <Fact>
    Public Sub RoundTripChecksTellWhichFormatsGiveTheValueBack()
        WithCulture("en-US",
            Sub()
                Assert.True(NumberParser.IsValidDecimalRoundTripFormat("N2"))
                ' F0 drops the fraction, so it cannot give a Decimal back, yet the number-column
                ' check without a type code accepts it; E2 fails for integers, and TypeCode.String
                ' makes even N2 fail.
                Assert.False(NumberParser.IsValidDecimalRoundTripFormat("F0"))
                Assert.True(NumberParser.IsValidNumberColumnRoundTripFormat("F0"))
                Assert.False(NumberParser.IsValidIntegerRoundTripFormat("E2"))
                Assert.False(NumberParser.IsValidNumberColumnRoundTripFormat("N2", TypeCode.String))
            End Sub)
    End Sub

    <Fact>
    Public Sub DatesFallBackToCultureParsingAndToMonthDayYear()
        WithCulture("en-US",
            Sub()
                ' Text that does not match the given pattern falls back to the culture, which
                ' reads en-US month first: 4 March 2020.
                Assert.Equal(New DateTime(2020, 3, 4), DateParser.ParseDate("3/4/2020", "yyyy-MM-dd"))
                ' With an empty format, "3-4-20" is read month-day-year with a two-digit year.
                Assert.Equal(New DateTime(2020, 3, 4), DateParser.ParseDate("3-4-20", ""))
                Assert.Throws(Of FormatException)(Function() DateParser.ParseDate("not a date", ""))
                Assert.True(DateParser.IsValidDateFormat("yyyy-MM-dd", True))
                Assert.False(DateParser.IsValidDateFormat("Q", False))
                ' The Boolean argument decides the answer for the unknown letter "Q": True counts
                ' it as standard, False does not.
                Assert.True(DateParser.IsStandardDateFormat("Q", True))
                Assert.False(DateParser.IsStandardDateFormat("Q", False))
            End Sub)
    End Sub
End Class

Public Class StringUtilsTests

    <Fact>
    Public Sub FormatStringsSplitRenameAndUnformat()
        Assert.Equal(New String() {"Pattern is ", "{0.recordName}", " weekly"}, StringUtils.SplitFormatString("Pattern is {0.recordName} weekly", False))
        Assert.Equal(New String() {"Pattern is ", " weekly"}, StringUtils.SplitFormatString("Pattern is {0.recordName} weekly", True))
        ' The listed names become positional indexes, matched without case and ignoring spaces
        ' inside the braces; alignment and format survive, as in {1,5:N}, and an unlisted name
        ' such as {firstName} stays as written.
        Assert.Equal("Hi {0}, {1,5:N} {firstName}", StringUtils.ReplaceNamedFormatSpecifiers("Hi { FIRST }, {last,5:N} {firstName}", True, True, "first", "last"))
        ' The first placeholder takes everything up to the last separator, so "ab-cd-ef" splits
        ' into "ab-cd" and "ef".
        Assert.Equal(New Object() {"ab-cd", "ef"}, StringUtils.Unformat("{0}-{1}", "ab-cd-ef"))
    End Sub

    <Fact>
    Public Sub InvariantHelpersIgnoreCaseAndNothing()
        Assert.Equal("bar bar", StringUtils.InvariantReplace("Foo foo", "FOO", "bar"))
        ' Replacing with a text that contains the searched one ("xfoox") is done once and does not
        ' repeat.
        Assert.Equal("xfoox", StringUtils.InvariantReplace("foo", "foo", "xfoox"))
        Assert.True(StringUtils.InvariantEquals(Nothing, Nothing, False))
        Assert.False(StringUtils.InvariantEquals("", Nothing, True))
        Assert.True(StringUtils.InvariantEquals("ABC", "abc", True))
        Assert.True(StringUtils.InvariantStartsWith("Hello", "hE", True))
        Assert.Throws(Of ArgumentNullException)(Function() StringUtils.InvariantStartsWith("a", Nothing, True))
        ' Gives the index of the first case-insensitive match, or -1 when none.
        Assert.Equal(1, StringUtils.ContainsInvariant(New String() {"A", "b"}, "B"))
        Assert.Equal(-1, StringUtils.ContainsInvariant(New String() {"A"}, "c"))
    End Sub

    <Fact>
    Public Sub HtmlBecomesPlainTextWithAtMostOneBlankLine()
        ' Three breaks collapse to one blank line, tags are dropped, and entities are matched
        ' without case, so &AMP;NBSP; becomes a space.
        Assert.Equal("a" & vbCrLf & vbCrLf & "b c", StringUtils.ConvertHTMLToPlainText("a<br><br><br><b>b</b>&AMP;NBSP;c"))
        Assert.Equal("x" & vbCrLf & "y", StringUtils.ConvertHTMLToPlainText("<table><tr><td>x</td></tr><tr><td>y</td></tr></table>").Trim())
        ' CR LF and LF both become <br>, a tab becomes four &nbsp;, and the markup "<i>" is left
        ' as it is.
        Assert.Equal("l1<br>l2<br>&nbsp;&nbsp;&nbsp;&nbsp;<i>", StringUtils.EncodeStringForHtmlDisplay("l1" & vbCrLf & "l2" & vbLf & vbTab & "<i>"))
    End Sub

    <Fact>
    Public Sub WholeWordsAreCutAtWordBoundaries()
        ' These cases read the two numbers as inclusive start and end indexes: 0 to 7 covers "the
        ' quic", cut back to "the", while 0 to 8 ends on the last letter of "quick" and keeps it.
        Assert.Equal("the", StringUtils.GetSubstringWithWholeWords("the quick brown", 0, 7, StringUtils.Direction.forward))
        Assert.Equal("the quick", StringUtils.GetSubstringWithWholeWords("the quick brown", 0, 8, StringUtils.Direction.forward))
        Assert.Equal("quick brown", StringUtils.GetSubstringWithWholeWords("the quick brown", 2, 14, StringUtils.Direction.backward))
        Assert.Equal("quick brown", StringUtils.GetSubstringWithWholeWords("the quick brown fox", 2, 16, StringUtils.Direction.both))
        Assert.Equal("", StringUtils.GetSubstringWithWholeWords(Nothing, 0, 3, StringUtils.Direction.both))
    End Sub

    <Fact>
    Public Sub CharactersAreCountedRemovedAndFound()
        Assert.Equal(3, StringUtils.GetCharCount("a,b,c,d", ","c, 0, 7))
        ' The third number counts characters: from index 2, two characters give "b,", with one
        ' comma.
        Assert.Equal(1, StringUtils.GetCharCount("a,b,c,d", ","c, 2, 2))
        ' The array lists the characters to keep, so "abc1a" loses c and 1.
        Assert.Equal("aba", StringUtils.RemoveInvalidCharsFromString(New Char() {"a"c, "b"c}, "abc1a"))
        Assert.Equal("1234567", StringUtils.TrimSpaces("1 234 567"))
        Assert.Equal(2, StringUtils.IndexOfDigit("ab3"))
        Assert.Equal(-1, StringUtils.IndexOfDigit("abc"))
        Assert.True(StringUtils.EndsWithAny("file.aspx", ".ascx", ".aspx"))
        Assert.False(StringUtils.StartsWithAny("file", "x"))
    End Sub
End Class
