Imports System.ComponentModel
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net

Namespace BaseClasses.Web.UI.WebControls

	<DefaultProperty("Text")> _
	<ToolboxData("<{0}:EmailValidator runat=server></{0}:EmailValidator>")> _
	Public Class EmailValidator
		Inherits BaseValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_EmailValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            ' Trim turns Nothing into "", so a missing value and whitespace both pass as blank.
            Dim emailValue As String = Trim(MyBase.GetValueToValidate())
            If Len(emailValue) < 1 Then
                Return True
            End If

            ' The server check runs without the extension list, so only the minimal label test
            ' applies to the last part.
            Return IsValidValue(emailValue, False)
        End Function

		Public Overloads Shared Function IsValidValue(ByVal emailAddress As String, ByVal bValidateTld As Boolean) As Boolean
			' In analyzing different approaches, ran across this thread pool.  It had a lot of wrong 
			' answers, but one of the interative question and answer processes resulted in what seems a
			' reasonable basic approach (but not every email criterion):

			'http://www.experts-exchange.com/Web_Development/Web_Languages-Standards/ASP/Q_21999893.html

			' 1. Must contain one @ sign.
			' 2. Must contain one or more characters before the @ sign.
			' 3. Must contain the domain name and final extension separated by a period.

            ' Note that we change checks 2 and 3 to get an account and domain that we further validate

            If Len(emailAddress) < 1 Then Return False

			Dim atLastPos As Integer = emailAddress.LastIndexOf("@")

			If (atLastPos < 0) Then Return False

            Dim sAccount As String = emailAddress.Substring(0, atLastPos)
            Dim sDomain As String = emailAddress.Substring(atLastPos + 1)

            If Not IsValidAccount(sAccount) Then Return False

            If Not IsValidDomain(sDomain, bValidateTld) Then Return False

            Return True
        End Function

        Private Shared Function IsValidAccount(ByVal account As String) As Boolean
            ' Only an empty account is rejected; any other characters before the "@" are accepted.
            If Len(account) < 1 Then Return False

            ' The above set of checks should be sufficient for now
            ' Perhaps we should be strict with testing for email services (disallow '+' in the name...)?

            Return True
        End Function

        Private Shared Function IsValidDomain(ByVal domain As String, ByVal bValidateTld As Boolean) As Boolean
            If Len(domain) < 1 Then Return False

            ' A domain without a dot gives a single part, so the loop below is skipped and only
            ' the last-part check applies; "user@localhost" passes without the extension list.
            Dim subDomains As String() = Split(domain, ".")

            ' handle ipv4
            If subDomains.Length = 4 Then
                Try

                    Dim ipAddr As IPAddress = IPAddress.Parse(domain)
                    Return True

                Catch
                    ' drop thru
                End Try
            End If

            ' check local subdomains
            Dim i As Integer
            ' Every part except the last must pass the label check; an empty part, as in "a..com",
            ' fails because the pattern needs at least one character.
            For i = 0 To subDomains.Length - 2
                If Not IsValidSubDomain(subDomains(i)) Then Return False
            Next

            Dim tld As String = subDomains(subDomains.Length - 1)
            If bValidateTld Then
                ' perform detail test on tld
                If Not IsValidDomainExtension(tld) Then Return False
            ElseIf Not IsValidSubDomain(tld) Then
                ' perform minimal test on tld
                Return False
            End If

            Return True
        End Function

        Private Shared Function IsValidSubDomain(ByVal subdomain As String) As Boolean
            ' Only ASCII letters, digits and hyphens are accepted, and the whole label must match.
            Dim oRegex As New Regex( _
                "^([a-z0-9-]+)\z", _
                RegexOptions.IgnoreCase _
               Or RegexOptions.Singleline)
            Return oRegex.IsMatch(subdomain)
        End Function

        Private Shared Function IsValidDomainExtension(ByVal domainExtension As String) As Boolean
            Dim extLen As Integer = Len(domainExtension)
            ' Length is checked before the pattern, so anything outside 2 to 6 characters fails
            ' without the regex; "museum" at 6 is the longest entry.
            If extLen < 2 OrElse extLen > 6 Then
                Return False
            End If

            Dim sBuilder As New StringBuilder(1024) ' anticipate large domain list (not likely)
            sBuilder.Append("^(")
            sBuilder.Append("a[c-gil-oq-uwz]|") 'ac-ag,ai-ao,aq,au,aw,az
            sBuilder.Append("b[a-bd-jm-or-tvwyz]|") 'ba-bb,bd-bj,bm,bo,br-bt,bv,bw,by,bz
            sBuilder.Append("c[acdf-ik-orsuvx-z]|") 'ca,cc-cd,cf-ci,ck-co,cr,cs,cu-cv,cx-cz
            sBuilder.Append("d[ejkmoz]|") 'de,dj,dk,dm,do,dz
            sBuilder.Append("e[ceghr-u]|") 'ec,ee,eg,eh,er-eu
            sBuilder.Append("f[i-kmorx]|") 'fi-fk,fm,fo,fr,fx
            sBuilder.Append("g[abd-ilmnp-uwy]|") 'ga,gb,gd-gi,gl-gn,gp-gu,gw,gy
            sBuilder.Append("h[kmnrtu]|") 'hk,hm,hn,hr,ht,hu
            sBuilder.Append("i[delm-oq-t]|") 'id,ie,il,im-io,iq-it
            sBuilder.Append("j[emop]|") 'je,jm,jo,jp
            sBuilder.Append("k[eg-imnprwyz]|") 'ke,kg-ki,km-kn,kp-kr,kw,ky,kz
            sBuilder.Append("l[a-cikr-vy]|") 'la-lc,li,lk,lr-lv,ly
            sBuilder.Append("m[acdghk-z]|") 'ma,mc,md,mg,mh,mk-mz
            sBuilder.Append("n[ace-giloprtuz]|") 'na,nc,ne-ng,nl,no,np,nr,nt,nu,nz
            sBuilder.Append("om|") 'om
            sBuilder.Append("p[ae-hk-nrtwy]|") 'pa,pe-ph,pk-pn,pr,pt,pw,py
            sBuilder.Append("qa|")
            sBuilder.Append("r[eouw]|")
            sBuilder.Append("s[a-eg-ort-vyz]|") 's[a-eg-ort-vyz]
            sBuilder.Append("t[cdf-hjkm-prtvwz]|") 't[cdf-hjkm-prtvwz]
            sBuilder.Append("u[agkmsyz]|") 'ua,ug,uk,um,us,uy,uz
            sBuilder.Append("v[aceginu]|") 'va,vc,ve,vg,vi,vn,vu
            sBuilder.Append("w[fs]|") 'wf,ws
            sBuilder.Append("y[etu]|")    'ye,yt,yu
            sBuilder.Append("z[admrw]|") 'za,zd,zm,zr,zw
            sBuilder.Append("com|")
            sBuilder.Append("edu|")
            sBuilder.Append("net|")
            sBuilder.Append("org|")
            sBuilder.Append("mil|")
            sBuilder.Append("gov|")
            sBuilder.Append("biz|")
            sBuilder.Append("pro|")
            sBuilder.Append("aero|")
            sBuilder.Append("coop|")
            sBuilder.Append("info|")
            sBuilder.Append("name|")
            sBuilder.Append("int|")
            sBuilder.Append("museum")
            ' Anchored on both ends, so the extension must match one entry exactly; IgnoreCase
            ' lets "COM" pass.
            sBuilder.Append(")$")
            Dim oRegex As New Regex( _
                sBuilder.ToString(), _
                RegexOptions.IgnoreCase _
               Or RegexOptions.Singleline)

            Return oRegex.IsMatch(domainExtension)
        End Function

    End Class

End Namespace
