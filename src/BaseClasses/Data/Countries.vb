Namespace BaseClasses.Data

    ''' <summary>
    ''' The names of the countries of the world, in alphabetical order.
    ''' </summary>
    <Serializable()> _
    Public Class Countries

        ''' <summary>
        ''' One shared list serves every instance and is never modified here. Lookups return the
        ''' entry's own spelling, so this array fixes the canonical form that CountryColumn stores.
        ''' </summary>
        Private Shared ReadOnly CountryNames As String() = New String() { _
            "Afghanistan", "Albania", "Algeria", "Andorra", "Angola", "Antigua and Barbuda", _
            "Argentina", "Armenia", "Australia", "Austria", "Azerbaijan", "Bahamas", "Bahrain", _
            "Bangladesh", "Barbados", "Belarus", "Belgium", "Belize", "Benin", "Bhutan", "Bolivia", _
            "Bosnia and Herzegovina", "Botswana", "Brazil", "Brunei", "Bulgaria", "Burkina Faso", _
            "Burundi", "Cambodia", "Cameroon", "Canada", "Cape Verde", "Central African Republic", _
            "Chad", "Chile", "China", "Colombia", "Comoros", "Congo", "Costa Rica", _
            "Cote d'Ivoire", "Croatia", "Cuba", "Cyprus", "Czech Republic", _
            "Democratic Republic of the Congo", "Denmark", "Djibouti", "Dominica", _
            "Dominican Republic", "East Timor", "Ecuador", "Egypt", "El Salvador", _
            "Equatorial Guinea", "Eritrea", "Estonia", "Ethiopia", "Fiji", "Finland", "France", _
            "Gabon", "Gambia", "Georgia", "Germany", "Ghana", "Greece", "Grenada", "Guatemala", _
            "Guinea", "Guinea-Bissau", "Guyana", "Haiti", "Honduras", "Hong Kong", "Hungary", _
            "Iceland", "India", "Indonesia", "Iran", "Iraq", "Ireland", "Israel", "Italy", _
            "Jamaica", "Japan", "Jordan", "Kazakhstan", "Kenya", "Kiribati", "Kuwait", _
            "Kyrgyzstan", "Laos", "Latvia", "Lebanon", "Lesotho", "Liberia", "Libya", _
            "Liechtenstein", "Lithuania", "Luxembourg", "Macedonia", "Madagascar", "Malawi", _
            "Malaysia", "Maldives", "Mali", "Malta", "Marshall Islands", "Mauritania", "Mauritius", _
            "Mexico", "Micronesia", "Moldova", "Monaco", "Mongolia", "Montenegro", "Morocco", _
            "Mozambique", "Myanmar", "Namibia", "Nauru", "Nepal", "Netherlands", "New Zealand", _
            "Nicaragua", "Niger", "Nigeria", "North Korea", "Norway", "Oman", "Pakistan", "Palau", _
            "Panama", "Papua New Guinea", "Paraguay", "Peru", "Philippines", "Poland", "Portugal", _
            "Puerto Rico", "Qatar", "Romania", "Russia", "Rwanda", "Saint Kitts and Nevis", _
            "Saint Lucia", "Saint Vincent and the Grenadines", "Samoa", "San Marino", _
            "Sao Tome and Principe", "Saudi Arabia", "Senegal", "Serbia", "Seychelles", _
            "Sierra Leone", "Singapore", "Slovakia", "Slovenia", "Solomon Islands", "Somalia", _
            "South Africa", "South Korea", "South Sudan", "Spain", "Sri Lanka", "Sudan", _
            "Suriname", "Swaziland", "Sweden", "Switzerland", "Syria", "Taiwan", "Tajikistan", _
            "Tanzania", "Thailand", "Togo", "Tonga", "Trinidad and Tobago", "Tunisia", "Turkey", _
            "Turkmenistan", "Tuvalu", "Uganda", "Ukraine", "United Arab Emirates", _
            "United Kingdom", "United States Of America", "Uruguay", "Uzbekistan", "Vanuatu", _
            "Vatican City", "Venezuela", "Vietnam", "Yemen", "Zambia", "Zimbabwe"}

        ''' <summary>
        ''' The constructor sets no state, so any two instances answer every call the same way.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Function GetCountryList() As String()
            ' Returns a copy so that a caller who edits the returned array cannot change the
            ' shared list behind every other lookup.
            Return CType(CountryNames.Clone(), String())
        End Function

        ''' <summary>The country names equal to s, ignoring case.</summary>
        Public Function GetCountryList(ByVal s As String) As String()
            ' Stays empty when s is Nothing or nothing matches, so callers get a zero-length array
            ' rather than Nothing.
            Dim found As New List(Of String)
            If s IsNot Nothing Then
                For Each c As String In CountryNames
                    ' Only surrounding whitespace and letter case are ignored; inner spaces and
                    ' punctuation must match exactly. For example, "  france " yields {"France"},
                    ' while "U.K." yields nothing here and is left to CountryColumn's abbreviation
                    ' table.
                    If String.Equals(c, s.Trim(), StringComparison.OrdinalIgnoreCase) Then found.Add(c)
                Next
            End If
            ' No two entries are equal ignoring case, so the result holds zero or one name.
            ' CountryColumn.ParseValue relies on this when it accepts a result whose Length is 1.
            Return found.ToArray()
        End Function

        Public Function IsValid(ByVal s As String) As Boolean
            ' Nothing, an empty string or blanks give False, because no entry equals the empty
            ' string after trimming.
            Return GetCountryList(s).Length > 0
        End Function

    End Class

End Namespace
