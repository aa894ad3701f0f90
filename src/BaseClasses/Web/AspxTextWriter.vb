' Extends HtmlTextWriter so callers can drop attributes with empty or missing values, and can
' choose per tag, or by default, whether a line break follows each begin and end tag. Tag
' rendering goes through the overloads that take a flag. These blank the NewLine string around the
' base call to suppress the base writer's line break. Shared helpers escape strings and quote them
' as JavaScript literals, then wrap alert, close and window-opening calls in script blocks, each
' layer built on the one below. A hashtable collects distinct directive strings.
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace BaseClasses.Web
<Serializable()> _
Public Class AspxTextWriter
	Inherits HtmlTextWriter


	''' <summary>
	''' Both Ignore flags act only on attributes whose key is -1, the key HtmlTextWriter passes for
	''' attribute names it does not recognise, so known attributes are always written.
	''' </summary>
	Public IgnoreAttributeValueEmpty As Boolean = False
	Public IgnoreAttributeValueNothing As Boolean = False
	Public WriteNewLineAfterBeginTag As Boolean = False
	Public WriteNewLineAfterEndTag As Boolean = False

	''' <summary>
	''' Keys are the directive strings and the values are unused empty strings, so the table works
	''' as a set.
	''' </summary>
	Private _Directives As IDictionary = New Hashtable()

	
	Public Sub New(ByVal writer As TextWriter)
		MyBase.New(writer)
	End Sub

	Public Sub New(ByVal writer As TextWriter, ByVal tabString As String)
		MyBase.New(writer, tabString)
	End Sub

	Protected Overrides Sub AddAttribute(ByVal name As System.String, ByVal value As System.String, ByVal key As System.Web.UI.HtmlTextWriterAttribute)
		
		If (Me.IgnoreAttributeValueNothing _
					AndAlso (IsNothing(value)) _
					AndAlso (key = CType(-1, HtmlTextWriterAttribute))) _
		Then
			Return
		End If

		' In Visual Basic, = treats Nothing and an empty string as equal, so this check also drops
		' Nothing values when IgnoreAttributeValueNothing is False.
		If (Me.IgnoreAttributeValueEmpty _
					AndAlso (value = String.Empty) _
					AndAlso (key = CType(-1, HtmlTextWriterAttribute))) _
		Then
			Return
		End If

		MyBase.AddAttribute(name, value, key)

	End Sub
	
	''' <summary>
	''' Writes an empty element. The begin tag never gets a trailing newline, so only the end tag's
	''' flag decides whether a line break follows.
	''' </summary>
	Public Sub RenderBeginAndEndTags(ByVal tagName As String, ByVal bWriteNewLineAfterTag As Boolean)
		Me.RenderBeginTag(tagName, False)
		Me.RenderEndTag(bWriteNewLineAfterTag)
	End Sub

	Public Overrides Sub RenderBeginTag(ByVal tagName As String)
		Me.RenderBeginTag(tagName, Me.WriteNewLineAfterBeginTag)
	End Sub

	Public Overloads Sub RenderBeginTag(ByVal tagName As String, ByVal bWriteNewLineAfterTag As Boolean)

		If (bWriteNewLineAfterTag) Then
			MyBase.RenderBeginTag(tagName)
		Else
			' The base writer ends some tags with WriteLine, and an empty NewLine makes that write
			' add nothing. The caller's newline string is put back afterwards.
			Dim originalNewLine As String = Me.NewLine
			Me.NewLine = ""
			MyBase.RenderBeginTag(tagName)
			Me.NewLine = originalNewLine
		End If
		

	End Sub

	Public Overrides Sub RenderEndTag()
		Me.RenderEndTag(Me.WriteNewLineAfterEndTag)
	End Sub

	Public Overloads Sub RenderEndTag(ByVal bWriteNewLineAfterTag As Boolean)
		If (bWriteNewLineAfterTag) Then
			MyBase.RenderEndTag()
		Else
			Dim originalNewLine As String = Me.NewLine
			Me.NewLine = ""
			MyBase.RenderEndTag()
			Me.NewLine = originalNewLine
		End If
	End Sub

	Public Shared Function JScriptStringLiteralEncode(ByVal s As String, _
			ByVal bUseAsciiEscapeSequences As Boolean, _
			ByVal bEscapeSingleQuotes As Boolean, _
			ByVal bEscapeDoubleQuotes As Boolean, _
			ByVal bEscapeScriptTags As Boolean, _
			ByVal bEscapeLessThans As Boolean, _
			ByVal bEscapeGreaterThans As Boolean, _
			ByVal bEscapeSlashes As Boolean, _
			ByVal bConvertNewLines As Boolean, _
			ByVal bConvertTabs As Boolean) As String

		' NOTE: Make sure to escape the backslash first!!!

		If (bUseAsciiEscapeSequences) Then
			' The backslash goes first because every later escape inserts backslashes. Escaping it
			' afterwards would turn \x27 into \\x27.
			s = Replace(s, "\", "\x5C") ' <- Escape backslash first
			If (bEscapeSingleQuotes) Then s = Replace(s, "'", "\x27")
			If (bEscapeDoubleQuotes) Then s = Replace(s, """", "\x22")
		Else
			' <- Escape backslash first
			s = s.Replace("\", "\\")
			If (bEscapeSingleQuotes) Then s = Replace(s, "'", "\'")
			If (bEscapeDoubleQuotes) Then s = Replace(s, """", "\""")
		End If

		If (bEscapeScriptTags) Then
			' The lookahead replaces only the bracket and ignores case, so "<SCRIPT>" becomes
			' "\x3CSCRIPT>". A closing tag's "<" is followed by "/", so only the second pattern
			' matches it, giving "\x3C\x2Fscript".
			s = System.Text.RegularExpressions.Regex.Replace(s, "<(?=script)", "\x3C", System.Text.RegularExpressions.RegexOptions.IgnoreCase) ' <- Contains the "<"
			s = System.Text.RegularExpressions.Regex.Replace(s, "</(?=script)", "\x3C\x2F", System.Text.RegularExpressions.RegexOptions.IgnoreCase) ' <- Contains the "<" and one "/"
		End If

		If (bEscapeLessThans) Then s = Replace(s, "<", "\x3C")
		If (bEscapeGreaterThans) Then s = Replace(s, ">", "\x3E")

		If (bEscapeSlashes) Then s = Replace(s, "/", "\x2F")

		' CrLf is replaced before a lone Cr or Lf, so a CR LF pair yields a single \n rather than
		' two.
		If (bConvertNewLines) Then s = Replace(Replace(Replace(s, ControlChars.CrLf, "\n"), ControlChars.Cr, "\n"), ControlChars.Lf, "\n")
		If (bConvertTabs) Then s = Replace(s, ControlChars.Tab, "\t")

		Return s
	End Function

	''' <summary>
	''' Returns the bare word null for Nothing. Otherwise it picks the delimiter so that the fewest
	''' quotes need escaping. With only single quotes, It's becomes "It's" with nothing escaped.
	''' With both kinds, single quotes are escaped inside single delimiters. With neither kind, or
	''' only double quotes, single delimiters need no escaping. Script tags, newlines and tabs are
	''' always encoded.
	''' </summary>
	Public Shared Function CreateJScriptStringLiteral(ByVal s As String) As String
		If (IsNothing(s)) Then Return "null"

		Dim bContainsSingleQuote As Boolean = _
			(s.IndexOf("'", StringComparison.InvariantCulture) >= 0)

		Dim bContainsDoubleQuote As Boolean = _
			(s.IndexOf("""", StringComparison.InvariantCulture) >= 0)

		If (bContainsSingleQuote AndAlso bContainsDoubleQuote) Then
			s = JScriptStringLiteralEncode(s, False, True, False, True, False, False, False, True, True)
			' JavaScript fragment delimiter: '
			s = "'" & s & "'"
		ElseIf (bContainsSingleQuote) Then
			s = JScriptStringLiteralEncode(s, False, False, False, True, False, False, False, True, True)
			' JavaScript fragment delimiter: "
			s = """" & s & """"
		Else
			s = JScriptStringLiteralEncode(s, False, False, False, True, False, False, False, True, True)
			' JavaScript fragment delimiter: '
			s = "'" & s & "'"
		End If

		Return s
	End Function

	Public Shared Function CreateJScriptExternalScriptReferenceBlock(ByVal scriptFileUrl As String) As String
		Return String.Format("<script language=""javascript""  type=""text/javascript"" src=""{0}""></script>", scriptFileUrl)
	End Function

	Public Shared Function CreateJScriptBlock(ByVal scriptContent As String) As String

		' The content sits inside an HTML comment whose closing marker starts with //, so
		' JavaScript reads that line as a comment.
		Dim sLines() As String = New String() _
			{"<script language=""javascript"" type=""text/javascript"">", _
			 "<!--", _
			 scriptContent, _
			 "// -->", _
			 "</script>"}

		Return Join(sLines, vbCrLf)

	End Function

	''' <summary>
	''' When the flag is False, alertMessage must already be a JavaScript expression, because it is
	''' placed verbatim inside alert(...).
	''' </summary>
	Public Shared Function CreateJScriptAlertScript(ByVal alertMessage As String, ByVal bConvertMessageToJSLiteral As Boolean) As String
		Dim sAlertMessageJsLiteral As String = alertMessage
		If (bConvertMessageToJSLiteral) Then sAlertMessageJsLiteral = CreateJScriptStringLiteral(sAlertMessageJsLiteral)

		Return CreateJScriptBlock("    alert(" & sAlertMessageJsLiteral & ");")
	End Function

	Public Shared Function CreateJScriptWindowCloseScript() As String
		Return CreateJScriptBlock("    window.close();")
	End Function

	''' <summary>
	''' Arguments are JavaScript expressions written verbatim, not quoted. Output stops at the last
	''' argument supplied, and '' fills any earlier Nothing. For example, url and windowName Nothing
	''' with windowFeatures f gives window.open('', '', f). All Nothing and False gives
	''' window.open().
	''' </summary>
	Public Shared Function CreateJScriptFunctionCall_WindowOpen(ByVal url As String, ByVal windowName As String, ByVal windowFeatures As String, ByVal bIsReplaceCurrentDocumentInHistory As Boolean) As String
		Dim sb As New StringBuilder()
		sb.Append("window.open(")

		If (bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures) OrElse Not IsNothing(windowName) OrElse Not IsNothing(url)) Then
			If (Not IsNothing(url)) Then
				sb.Append(url)
			Else
				sb.Append(CreateJScriptStringLiteral(""))
			End If
		End If

		If (bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures) OrElse Not IsNothing(windowName)) Then
			sb.Append(", ")
			If (Not IsNothing(windowName)) Then
				sb.Append(windowName)
			Else
				sb.Append(CreateJScriptStringLiteral(""))
			End If
		End If

		If (bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures)) Then
			sb.Append(", ")
			If (Not IsNothing(windowFeatures)) Then
				sb.Append(windowFeatures)
			Else
				sb.Append(CreateJScriptStringLiteral(""))
			End If
		End If

		If (bIsReplaceCurrentDocumentInHistory) Then
			sb.Append(", ")
			sb.Append(bIsReplaceCurrentDocumentInHistory.ToString().ToLowerInvariant())
		End If

		sb.Append(")")
		Return sb.ToString()
	End Function

	''' <summary>
	''' Follows the same trailing-argument rule as the window.open helper, with windowArguments
	''' second and windowFeatures last.
	''' </summary>
	Public Shared Function CreateJScriptFunctionCall_WindowShowModalDialog(ByVal url As String, ByVal windowArguments As String, ByVal windowFeatures As String) As String

		Dim sb As New StringBuilder()
		sb.Append("window.showModalDialog(")

		If (Not IsNothing(windowFeatures) OrElse Not IsNothing(windowArguments) OrElse Not IsNothing(url)) Then
			If (Not IsNothing(url)) Then
				sb.Append(url)
			Else
				sb.Append(CreateJScriptStringLiteral(""))
			End If
		End If

		If (Not IsNothing(windowFeatures) OrElse Not IsNothing(windowArguments)) Then
			sb.Append(", ")
			If (Not IsNothing(windowArguments)) Then
				sb.Append(windowArguments)
			Else
				sb.Append(CreateJScriptStringLiteral(""))
			End If
		End If

        If (Not IsNothing(windowFeatures)) Then
            sb.Append(", ")
            If (Not IsNothing(windowFeatures)) Then
                sb.Append(windowFeatures)
            End If
        End If

        sb.Append(")")
        Return sb.ToString()

    End Function

    Public Shared Function CreateJScriptFunctionCall_WindowShowModelessDialog(ByVal url As String, ByVal windowArguments As String, ByVal windowFeatures As String) As String
        Dim r As String = CreateJScriptFunctionCall_WindowShowModalDialog(url, windowArguments, windowFeatures)
        ' Only the first match is renamed, ignoring case. The function name is written first, so
        ' text inside the arguments is untouched.
        r = Replace(r, "showModalDialog", "showModelessDialog", , 1, vbTextCompare)
        Return r
    End Function


	Protected Overridable ReadOnly Property Directives() As IDictionary
		Get
			Return _Directives
		End Get
	End Property

	''' <summary>
	''' Duplicates are ignored. GetDirectives returns each directive once, in the Hashtable's key
	''' order, which need not match the order of insertion.
	''' </summary>
	Public Overridable Sub AddDirective(ByVal directive As String)
		If (Not Me.Directives.Contains(directive)) Then
			Me.Directives.Add(directive, "")
		End If
	End Sub

	Public Overridable Function GetDirectives() As String()
		Dim list As ArrayList = New ArrayList(Directives.Keys)
		Return DirectCast(list.ToArray(GetType(String)), String())
	End Function

End Class
End Namespace
