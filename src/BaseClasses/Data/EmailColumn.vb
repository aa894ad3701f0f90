' EmailColumn is a string column whose non-null values must pass a basic e-mail address check.
' IsValidValue converts the value and runs the StringColumn checks, then hands the right-trimmed
' text to ValidateEmail. ValidateEmail splits the address at the last "@", requires a non-empty
' account part, and checks the domain either as a dotted IPv4 address or as dot-separated labels.
' With TLD checking on, the last label must also match a built-in list of country codes and
' generic names. ParseVal applies the same check and returns the text unchanged, while FormatVal
' only casts.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net

Namespace BaseClasses.Data

''' <summary>
''' Summary of EmailColumn.
''' </summary>
<Serializable()> _
Public Class EmailColumn
    Inherits StringColumn

#Region "Ctors"

    ''' <summary>
    ''' All arguments go unchanged to the StringColumn constructor.
    ''' </summary>
    Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
        MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
    End Sub

#End Region

#Region "Custom Clone Function"

    Public Overrides Function Clone() As Object
    
        ' The copy is built with an empty label. Settings beyond the constructor arguments are
        ' then brought over from this column by InitializePropertiesFromColumn.
        Dim newobj As New EmailColumn( _
            Me.Number, _
            Me.InternalName, _
            Me.Name, _
            Me.TableDefinition, _
            Me.GetSize(), _
            Me.GetConstraintString(), _
            Me.GetOperators(), _
            "")

        newobj.InitializePropertiesFromColumn(Me)

        Return newobj

    End Function
    
#End Region    

#Region "Column Type"

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Email
        End Get
    End Property

#End Region

#Region "IsValidValue"

    ''' <summary>
    ''' Steps run in this order: native conversion, where Nothing means the value could not be
    ''' converted and is rejected; then the base StringColumn checks; then null is allowed; and only
    ''' after that the address check.
    ''' </summary>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

        Dim value1 As ColumnValue = ConvertToNativeFormat(value)

        If IsNothing(value1) Then
            Return False
        End If

        If Not MyBase.IsValidValue(value1) Then
            Return False
        End If

        If value1.IsNull Then
            Return True
        End If

        Dim dbl As String = value1.ToString()

        ' RTrim drops trailing spaces, such as padding, before the check. Because TLD checking is
        ' off here, any final label of letters, digits and hyphens passes, so "a@host" is valid.
        If Not ValidateEmail(RTrim(dbl), False) Then
            Return False
        End If

        Return True

    End Function
    
#End Region

#Region "Email Validator"

    ''' <summary>
    ''' Returns False for null or empty input, because Len(Nothing) is 0.
    ''' </summary>
    Public Shared Function ValidateEmail(ByVal emailAddress As String, ByVal bValidateTld As Boolean) As Boolean

        Dim length As Int32 = Len(emailAddress)

        If length < 1 Then
            Return False
        End If

        Dim pos As Int32 = emailAddress.LastIndexOf("@")

        If pos < 0 Then
            Return False
        End If

        Dim account As String = emailAddress.Substring(0, pos)
        Dim domain As String = emailAddress.Substring(pos + 1)

        If Not IsValidAccount(account) Then
            Return False
        End If

        If Not IsValidDomain(domain, bValidateTld) Then
            Return False
        End If

        Return True

    End Function

    ' Might permit quoted strings--not sure
    Private Shared Function IsValidAccount(ByVal account As String) As Boolean

        ' The only account rule is that it is non-empty, so "@x.com" fails and any characters are
        ' accepted otherwise.
        If Len(account) < 1 Then
            Return False
        End If

        Return True

    End Function

    ' Validating Fully Qualified Domain Names (RFC 952)
    ' (See http://www.atlave.com/en/html/internet/email/address_syntax/)
    Private Shared Function IsValidDomain(ByVal domain As String, ByVal bValidateTld As Boolean) As Boolean

        Dim i As Integer

        If Len(domain) < 1 Then
            Return False
        End If

        ' "mail.example.com" splits into "mail", "example" and "com". A leading, trailing or
        ' doubled dot produces an empty part, which fails the label pattern.
        Dim parts() As String = Split(domain, ".")

        If parts.Length = 4 Then

            Try
                Dim parsedAddress As IPAddress = IPAddress.Parse(domain)
                ' Parse succeeded.
                Return True
            Catch
                ' Didn't parse as an IP address.  Fall through.
            End Try

        End If

        ' Every part except the last must be a label. A single-part domain skips this loop,
        ' because the upper bound is -1.
        For i = 0 To parts.Length - 2
            If Not IsValidSubDomain(parts(i)) Then
                Return False
            End If
        Next

        Dim tld As String = parts(parts.Length - 1)

        ' The last part gets the stricter TLD check only when the caller asks for it; otherwise it
        ' gets the ordinary label rule.
        If bValidateTld Then
            If Not IsValidDomainExtension(tld) Then
                Return False
            End If
        Else
            If Not IsValidSubDomain(tld) Then
                Return False
            End If
        End If

        Return True

    End Function

    Private Shared Function IsValidSubDomain(ByVal subdomain As String) As Boolean

        ' The pattern matches one or more ASCII letters, digits or hyphens in any position,
        ' ignoring case. A new Regex is built on every call.
        Dim regex As New Regex("^([a-z0-9-]+)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

        Return regex.IsMatch(subdomain)

    End Function

    Private Shared Function IsValidDomainExtension(ByVal domainExtension As String) As Boolean

        Dim length As Integer = Len(domainExtension)
            
        ' The length check runs before the regex, so only extensions of 2 to 6 characters can
        ' match. "museum" (6) passes and a 7-letter name is rejected.
        If length < 2 OrElse length > 6 Then
            Return False
        End If
            
        ' Validate TLD

        ' Should validate against an explicit list of domain endings, ala RFC 3396
        '
        '       URL      Entity                                                  Added
        '     =====    ========                                                  =====
        '    aero           Air transport industry                               [RFC3396]
        '    biz            Businesses                                           [RFC3396]
        '    com            Commercial organizations                             [RFC3396]
        '    coop           Cooperative associations                             [RFC3396]
        '    info           Informational sites                                  [RFC3396]
        '    museum         Museums                                              [RFC3396]
        '    name           For registration by individuals                      [RFC3396]
        '    net            Network infrastructure                               [RFC3396]
        '    org            Miscellaneous organizations                          [RFC3396]
        '    pro            For credentialed professionals and related entities  [RFC3396]
        '    arpa           Address and Routing Parameter Area                   [Date?]
        '    edu            Educational institutions, limited to four year       [RFC3396]
        '                   colleges and universities.
        '    gov            Government entities that are part of the             [RFC3396]
        '                   executive, legislative or judicial
        '                   branches of federal, state, local or
        '                   tribal government.
        '    int            Organizations established by international treaty    [RFC3396]
        '    mil            The United States military, limited to the           [RFC3396]
        '                   Department of Defense and its agencies.

        Dim sb As New StringBuilder(1024)

        ' The pattern is an anchored alternation: two-letter codes grouped by first letter with
        ' the allowed second letters in a character class, then generic names. For example,
        ' "u[agkmsyz]" accepts "uk", and "com" matches its own alternative.
        sb.Append("^(")

        sb.Append("a[c-gil-pq-uz]|")
        sb.Append("b[a-bd-jm-or-tvwyz]|")
        sb.Append("c[acdf-ik-orsuvx-z]|")
        sb.Append("d[ejkmoz]|")
        sb.Append("e[ceghr-u]|")
        sb.Append("f[i-kmorx]|")
        sb.Append("g[abd-ilmnp-uwy]|")
        sb.Append("h[kmnrtu]|")
        sb.Append("i[delm-oq-t]|")
        sb.Append("j[emop]|")
        sb.Append("k[eg-imnprwyz]|")
        sb.Append("l[a-cikr-vy]|")
        sb.Append("m[acdghk-z]|")
        sb.Append("n[ace-giloprtuz]|")
        sb.Append("om|")
        sb.Append("p[ae-hk-nrtwy]|")
        sb.Append("qa|")
        sb.Append("r[eosuw]|")
        sb.Append("s[a-eg-ort-vyz]|")
        sb.Append("t[cdf-hjkm-prtvwz]|")
        sb.Append("u[agkmsyz]|")
        sb.Append("v[aceginu]|")
        sb.Append("w[fs]|")
        sb.Append("y[etu]|")
        sb.Append("z[admrw]|")
        sb.Append("com|")
        sb.Append("edu|")
        sb.Append("net|")
        sb.Append("org|")
        sb.Append("mil|")
        sb.Append("gov|")
        sb.Append("biz|")
        sb.Append("pro|")
        sb.Append("aero|")
        sb.Append("coop|")
        sb.Append("info|")
        sb.Append("name|")
        sb.Append("int|")
        sb.Append("museum")

        sb.Append(")$")

        Dim regex As New Regex( _
            sb.ToString(), _
            RegexOptions.Singleline Or RegexOptions.IgnoreCase)

        ' IgnoreCase makes "COM" and "com" equivalent.
        Return regex.IsMatch(domainExtension)

    End Function
    
#End Region

#Region "Parse/Format Value"

    Public Overloads Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object

        Return ParseVal(columnName, value, outType, Nothing)

    End Function

    Public Overloads Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

        If Not ValidateEmail(value, False) Then
            Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(columnName))
        End If

        Return value

    End Function

    ''' <summary>
    ''' Both FormatVal overloads only cast to String, and the format argument is ignored.
    ''' </summary>
    Public Overloads Shared Function FormatVal(ByVal value As Object) As String

        Return CType(value, String)

    End Function

    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String

        Return CType(value, String)

    End Function
    
#End Region

End Class
End Namespace
