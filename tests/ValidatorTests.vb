Imports System.Web.UI
Imports BaseClasses.Web.UI.WebControls

Public Class ValidatorTests

    ' Puts a text box holding the value and the validator on one page, as a record page does,
    ' and runs the validator's own Validate.
    Private Shared Function Validates(v As System.Web.UI.WebControls.BaseValidator, value As String) As Boolean
        ' Each call builds a new page, and the validator resolves ControlToValidate against the
        ' text box with ID Field on that page.
        Dim p As New Page()
        Dim tb As New System.Web.UI.WebControls.TextBox()
        tb.ID = "Field"
        tb.Text = value
        v.ControlToValidate = "Field"
        p.Controls.Add(tb)
        p.Controls.Add(v)
        ' Validate checks the value at once and sets IsValid; no postback is involved.
        v.Validate()
        Return v.IsValid
    End Function

    <Fact>
    Public Sub RequiredFieldRefusesAnEmptyValueWithItsMessage()
        Dim v As New RequiredFieldValidator()
        v.ErrorMessage = "Name is required"
        ' An empty value is refused, and the message set beforehand is kept unchanged.
        Assert.False(Validates(v, ""))
        Assert.Equal("Name is required", v.ErrorMessage)
        Assert.True(Validates(New RequiredFieldValidator(), "Ann"))
    End Sub

    <Fact>
    Public Sub RegularExpressionRangeAndCompareApplyTheirRules()
        Dim re As New RegularExpressionValidator()
        re.ValidationExpression = "\d{3}"
        Assert.True(Validates(re, "123"))
        re = New RegularExpressionValidator()
        re.ValidationExpression = "\d{3}"
        ' 12a has the right length but contains a letter, so \d{3} does not match it.
        Assert.False(Validates(re, "12a"))

        Dim rng As New RangeValidator()
        rng.Type = System.Web.UI.WebControls.ValidationDataType.Integer
        rng.MinimumValue = "1"
        rng.MaximumValue = "10"
        ' 11 lies above the maximum of 10 when compared as an integer.
        Assert.False(Validates(rng, "11"))

        Dim cmp As New CompareValidator()
        cmp.Type = System.Web.UI.WebControls.ValidationDataType.Integer
        cmp.Operator = System.Web.UI.WebControls.ValidationCompareOperator.GreaterThan
        cmp.ValueToCompare = "5"
        ' The value must be greater than 5; 5 itself is only equal, so it fails.
        Assert.False(Validates(cmp, "5"))
    End Sub

    <Fact>
    Public Sub EmailRefusesMalformedAddresses()
        Assert.False(Validates(New EmailValidator(), "ann.example.com"))
        Assert.True(Validates(New EmailValidator(), "ann@example.com"))
        Assert.True(Validates(New EmailValidator(), "   "))
        ' The static check refuses an empty local part, two dots in a row, and an underscore in
        ' the host, and it takes an IP address as the host. The second argument adds a check of
        ' the last label: qqq passes without it and fails with it, while COM passes, so that check
        ' ignores case.
        Assert.False(EmailValidator.IsValidValue("@example.com", False))
        Assert.False(EmailValidator.IsValidValue("ann@example..com", False))
        Assert.False(EmailValidator.IsValidValue("ann@exa_mple.com", False))
        Assert.True(EmailValidator.IsValidValue("ann@10.0.0.1", False))
        Assert.True(EmailValidator.IsValidValue("ann@example.qqq", False))
        Assert.False(EmailValidator.IsValidValue("ann@example.qqq", True))
        Assert.True(EmailValidator.IsValidValue("ann@example.COM", True))
    End Sub

    <Fact>
    Public Sub UrlAcceptsABareHostAndRefusesAnUnlistedProtocol()
        ' A host with no protocol is accepted. With Nothing as the list ftp passes, but naming
        ' only http and https refuses it. gopher fails even with Nothing, and a protocol with no
        ' host fails.
        Assert.True(Validates(New UrlValidator(), "www.example.com"))
        Assert.True(UrlValidator.IsValidValue("ftp://example.com/a", Nothing))
        Assert.False(UrlValidator.IsValidValue("ftp://example.com/a", "http,https"))
        Assert.False(UrlValidator.IsValidValue("gopher://example.com", Nothing))
        Assert.False(UrlValidator.IsValidValue("http://", Nothing))
    End Sub

    <Fact>
    Public Sub NumberCurrencyAndPercentageCheckDigitsAndDecimalPlaces()
        Dim n As New NumberValidator()
        n.MaxDecimalPlaces = 2
        ' 12.345 has three decimal places, one more than the two allowed.
        Assert.False(Validates(n, "12.345"))
        n = New NumberValidator()
        n.MaxDecimalPlaces = 2
        ' Spaces around the number do not make it invalid.
        Assert.True(Validates(n, " 12.34 "))
        Assert.False(Validates(New NumberValidator(), "12a"))
        ' A leading dollar sign is accepted, while a trailing currency code is refused.
        Assert.True(Validates(New CurrencyValidator(), "$12.50"))
        Assert.False(Validates(New CurrencyValidator(), "12.50 EUR"))
        Assert.True(Validates(New PercentageValidator(), "20" & PercentageValidator.PercentSymbol))
    End Sub

    <Fact>
    Public Sub ShortDateRefusesADayThatDoesNotExist()
        ' The same day and month pass in a leap year and fail in the year after; a time alone is
        ' not a date.
        Assert.True(Validates(New ShortDateValidator(), "2024-02-29"))
        Assert.False(Validates(New ShortDateValidator(), "2023-02-29"))
        Assert.False(Validates(New ShortDateValidator(), "10:30"))
    End Sub

    <Fact>
    Public Sub DateTimeRefusesATimeWhenTimesAreNotAllowed()
        Dim v As New DateTimeValidator()
        v.AllowTime = False
        ' The same date-plus-time value fails only when AllowTime is False; the default accepts
        ' it.
        Assert.False(Validates(v, "1/2/2024 10:30:00.000"))
        Assert.True(Validates(New DateTimeValidator(), "1/2/2024 10:30:00.000"))
        Assert.False(Validates(New DateTimeValidator(), "not a date"))
    End Sub

    <Fact>
    Public Sub CreditCardNumberAndDate()
        ' The two numbers differ only in the last digit; by the Luhn sum the first totals 30, a
        ' multiple of 10, and the second totals 31.
        Assert.True(Validates(New CreditCardNumberValidator(), "4111111111111111"))
        Assert.False(Validates(New CreditCardNumberValidator(), "4111111111111112"))
        ' A date with a time is refused, while a bare date and a month/two-digit-year form are
        ' both accepted.
        Assert.False(Validates(New CreditCardDateValidator(), "1/2/2024 10:30:00.000"))
        Assert.True(Validates(New CreditCardDateValidator(), "1/2/2024"))
        Assert.False(Validates(New CreditCardDateValidator(), "not a date"))
        Assert.True(Validates(New CreditCardDateValidator(), "02/30"))
    End Sub

    <Fact>
    Public Sub UsaZipCodeTakesFiveOrNineDigits()
        Assert.True(Validates(New UsaZipCodeValidator(), "12345"))
        Assert.True(Validates(New UsaZipCodeValidator(), "12345-6789"))
        ' Four digits is too short for either the five-digit or the nine-digit form.
        Assert.False(Validates(New UsaZipCodeValidator(), "1234"))
        Dim v As New UsaZipCodeValidator()
        v.IsRequires9Digits = True
        ' With IsRequires9Digits set, the five-digit form alone is refused.
        Assert.False(Validates(v, "12345"))
        ' A text column of the database gets the nine digits the column checked, without the dash.
        Dim zip As New BaseClasses.Data.UsaZipCodeColumn(0, "Zip", "Zip", New BaseClasses.Data.TableDefinition(), 9, "", Nothing, "Zip")
        zip.DbDataSystemType = TypeCode.String
        Assert.Equal("123456789", zip.ToDatabaseValue(New BaseClasses.Data.ColumnValue("12345-6789")))
    End Sub

    <Fact>
    Public Sub TextBoxMaxLengthRefusesALongerValue()
        Dim p As New Page()
        Dim tb As New BaseClasses.Web.UI.WebControls.TextBox()
        tb.ID = "Field"
        ' The validator reads its limit from the library text box it checks. Four characters
        ' exceed the limit of 3; after shortening the text to three, the same validator on the
        ' same page passes.
        tb.MaxLength = 3
        tb.Text = "abcd"
        Dim v As New BaseClasses.Web.UI.WebControls.TextBoxMaxLengthValidator()
        v.ControlToValidate = "Field"
        p.Controls.Add(tb)
        p.Controls.Add(v)
        v.Validate()
        Assert.False(v.IsValid)
        tb.Text = "abc"
        v.Validate()
        Assert.True(v.IsValid)
    End Sub

    ' Country, USA phone and state, boolean, password, file and image validators only refuse
    ' nothing: their value rules accept any text.
    <Fact>
    Public Sub ValidatorsWithoutAValueRuleAcceptAnyText()
        For Each v As System.Web.UI.WebControls.BaseValidator In New System.Web.UI.WebControls.BaseValidator() {
                New CountryValidator(), New UsaPhoneNumberValidator(), New UsaStateValidator(),
                New BooleanValidator(), New PasswordValidator(), New FileValidator(), New ImageValidator()}
            Assert.True(Validates(v, "x"))
        Next
    End Sub

    <Fact>
    Public Sub ValidatorRendersTheClientFunctionsItNames()
        Dim p As New Page()
        Dim tb As New System.Web.UI.WebControls.TextBox()
        tb.ID = "Field"
        Dim v As New EmailValidator()
        v.ID = "Check"
        v.ControlToValidate = "Field"
        p.Controls.Add(tb)
        p.Controls.Add(v)
        Dim sw As New System.IO.StringWriter()
        v.RenderControl(New HtmlTextWriter(sw))
        Dim html As String = sw.ToString()
        ' Rendering writes the client-side settings as attributes: the shared evaluation function,
        ' the email validator's own client function, and the validator CSS class.
        Assert.Contains("evaluationfunction=""Fev_BaseValidatorEvaluateIsValid""", html)
        Assert.Contains("clientvalidationfunction=""Fev_EmailValidatorEvaluateIsValid""", html)
        Assert.Contains("class=""validator""", html)
    End Sub
End Class
