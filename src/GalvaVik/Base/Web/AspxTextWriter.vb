' Extends the HTML writer with switches that drop empty or null custom attributes and that keep
' tags on one line, plus shared helpers that build JavaScript text for pages. RenderBeginTag and
' RenderEndTag without a flag read the two newline fields, and each flagged overload blanks
' NewLine around the base call when no line break is wanted. The string helpers build on one
' another: CreateJScriptStringLiteral quotes text through JScriptStringLiteralEncode,
' CreateJScriptAlertScript wraps that in CreateJScriptBlock, and the modeless-dialog helper
' rewrites the modal one's output. A set of directive strings can be collected with AddDirective
' and read back with GetDirectives.
Option Strict On

Imports System
Imports System.Collections
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace GalvaVik.Base.Web
<Serializable()> _
Public Class AspxTextWriter
    Inherits System.Web.UI.HtmlTextWriter

    ''' <summary>
    ''' Both ignore switches act only when AddAttribute receives key -1; attributes with any other
    ''' key are always passed on to the base writer.
    ''' </summary>
    Public IgnoreAttributeValueEmpty As Boolean = False
    Public IgnoreAttributeValueNothing As Boolean = False
    ''' <summary>
    ''' Defaults read by the parameterless RenderBeginTag and RenderEndTag; with both False, tags
    ''' are written without the base writer's line breaks.
    ''' </summary>
    Public WriteNewLineAfterBeginTag As Boolean = False
    Public WriteNewLineAfterEndTag As Boolean = False
    ''' <summary>
    ''' Directive strings are the keys; the values are always empty strings and are never read.
    ''' </summary>
    Private _Directives As IDictionary = New Hashtable()

#Region " Constructor "

    Public Sub New(ByVal writer As TextWriter)
        MyBase.New(writer)
    End Sub

    Public Sub New(ByVal writer As TextWriter, ByVal tabString As String)
        MyBase.New(writer, tabString)
    End Sub

#End Region

#Region " Public Methods "

    Protected Overrides Sub AddAttribute(ByVal name As String, ByVal value As String, ByVal key As System.Web.UI.HtmlTextWriterAttribute)
        If Me.IgnoreAttributeValueNothing AndAlso IsNothing(value) _
        AndAlso (key = CType(-1, System.Web.UI.HtmlTextWriterAttribute)) Then
            Return
        End If

        ' VB's = treats Nothing as equal to "", so with this switch on a null value is dropped
        ' too, even when IgnoreAttributeValueNothing is False.
        If Me.IgnoreAttributeValueEmpty AndAlso (value = "") _
        AndAlso (key = CType(-1, System.Web.UI.HtmlTextWriterAttribute)) Then
            Return
        End If

        MyBase.AddAttribute(name, value, key)
    End Sub

    ''' <summary>
    ''' Writes an empty element such as &lt;div&gt;&lt;/div&gt; with no break between the two tags,
    ''' then a break after the end tag only when bWriteNewLineAfterTag is True.
    ''' </summary>
    Public Sub RenderBeginAndEndTags( _
            ByVal tagName As String, _
            ByVal bWriteNewLineAfterTag As Boolean)
        Me.RenderBeginTag(tagName, False)
        Me.RenderEndTag(bWriteNewLineAfterTag)
    End Sub

    Public Overloads Overrides Sub RenderBeginTag(ByVal tagName As String)
        RenderBeginTag(tagName, WriteNewLineAfterBeginTag)
    End Sub

    Public Overloads Sub RenderBeginTag( _
            ByVal tagName As String, _
            ByVal bWriteNewLineAfterTag As Boolean)
        If bWriteNewLineAfterTag Then
            MyBase.RenderBeginTag(tagName)
        Else
            ' Blanking NewLine for the base call makes any line break it writes come out empty;
            ' the old value is put back so later output keeps its line endings.
            Dim oldNewLine As String = Me.NewLine
            Me.NewLine = ""
            MyBase.RenderBeginTag(tagName)
            Me.NewLine = oldNewLine
        End If
    End Sub

    Public Overrides Sub RenderEndTag()
        RenderEndTag(WriteNewLineAfterEndTag)
    End Sub
    Public Overloads Sub RenderEndTag( _
            ByVal bWriteNewLineAfterTag As Boolean)
        If bWriteNewLineAfterTag Then
            MyBase.RenderEndTag()
        Else
            ' Same save, blank and restore of NewLine as in RenderBeginTag, applied to the end
            ' tag.
            Dim oldNewLine As String = Me.NewLine
            Me.NewLine = ""
            MyBase.RenderEndTag()
            Me.NewLine = oldNewLine
        End If
    End Sub

#End Region

#Region " 'Misc' static methods "

    ''' <summary>
    ''' Backslashes are escaped before anything else, so the backslashes added by later steps are
    ''' not doubled. For example, ' becomes \' and not \\'. Script tags are handled before the
    ''' general "&lt;" pass. A vbCrLf pair, a lone CR and a lone LF each become \n.
    ''' </summary>
    Public Shared Function JScriptStringLiteralEncode( _
            ByVal s As String, _
            ByVal bUseAsciiEscapeSequences As Boolean, _
            ByVal bEscapeSingleQuotes As Boolean, _
            ByVal bEscapeDoubleQuotes As Boolean, _
            ByVal bEscapeScriptTags As Boolean, _
            ByVal bEscapeLessThans As Boolean, _
            ByVal bEscapeGreaterThans As Boolean, _
            ByVal bEscapeSlashes As Boolean, _
            ByVal bConvertNewLines As Boolean, _
            ByVal bConvertTabs As Boolean) As String

        ' Example with single-quote escaping on: a'b\c becomes a\x27b\x5Cc in the ASCII form and
        ' a\'b\\c in the other.
        If bUseAsciiEscapeSequences Then
            s = Replace(s, "\", "\x5C")
            If bEscapeSingleQuotes Then s = Replace(s, "'", "\x27")
            If bEscapeDoubleQuotes Then s = Replace(s, """", "\x22")
        Else
            s = s.Replace("\", "\\")
            If bEscapeSingleQuotes Then s = Replace(s, "'", "\'")
            If bEscapeDoubleQuotes Then s = Replace(s, """", "\""")
        End If
        If bEscapeScriptTags Then
            ' The lookahead keeps the word itself, so <SCRIPT> becomes \x3CSCRIPT>; this pattern
            ' needs script right after <, which leaves </script for the next line.
            s = Regex.Replace(s, "<(?=script)", "\x3C", RegexOptions.IgnoreCase)
            ' Turns </script> into \x3C\x2Fscript>, which contains no literal </ sequence.
            s = Regex.Replace(s, "</(?=script)", "\x3C\x2F", RegexOptions.IgnoreCase)
        End If
        If bEscapeLessThans Then s = Replace(s, "<", "\x3C")
        If bEscapeGreaterThans Then s = Replace(s, ">", "\x3E")
        If bEscapeSlashes Then s = Replace(s, "/", "\x2F")

        ' vbCrLf is replaced before the lone vbCr and vbLf, so a CR LF pair yields one \n instead
        ' of two.
        If bConvertNewLines Then s = Replace(Replace(Replace(s, vbCrLf, "\n"), vbCr, "\n"), vbLf, "\n")
        If bConvertTabs Then s = Replace(s, vbTab, "\t")

        Return s
    End Function ' JScriptStringLiteralEncode

    ''' <summary>
    ''' Returns a quoted JavaScript literal, picking the quote that needs no escaping when it can;
    ''' newlines, tabs and script tags are escaped in every branch.
    ''' </summary>
    Public Shared Function CreateJScriptStringLiteral( _
            ByVal s As String) As String

        ' treat null as special case as can not create string literal value
        ' that evaluates to a null JavaScript string
        If IsNothing(s) Then Return "null"

        Dim bHasSingleQuotes As Boolean = (s.IndexOf("'") >= 0)
        Dim bHasDoubleQuotes As Boolean = (s.IndexOf("""") >= 0)

        ' Both quote kinds present: single quotes are escaped and the result is single-quoted,
        ' e.g. say "it's" becomes 'say "it\'s"'.
        If bHasSingleQuotes AndAlso bHasDoubleQuotes Then
            s = JScriptStringLiteralEncode( _
                            s, _
                            False, _
                            True, _
                            False, _
                            True, _
                            False, _
                            False, _
                            False, _
                            True, _
                            True)

            s = "'" & s & "'"

        ElseIf bHasSingleQuotes Then
            ' Only single quotes: wrapping in double quotes leaves them unescaped, e.g. it's
            ' becomes "it's".
            s = JScriptStringLiteralEncode( _
                            s, _
                            False, _
                            False, _
                            False, _
                            True, _
                            False, _
                            False, _
                            False, _
                            True, _
                            True)

            s = """" & s & """"

        Else
            ' No single quotes, so single quotes wrap the text and any double quotes stay as they
            ' are; an empty string gives ''.
            s = JScriptStringLiteralEncode( _
                            s, _
                            False, _
                            False, _
                            False, _
                            True, _
                            False, _
                            False, _
                            False, _
                            True, _
                            True)

            s = "'" & s & "'"
        End If

        Return s
    End Function ' CreateJScriptStringLiteral

    ''' <summary>
    ''' scriptFileUrl is placed verbatim inside double quotes, so it must not itself contain a
    ''' double quote.
    ''' </summary>
    Public Shared Function CreateJScriptExternalScriptReferenceBlock( _
           ByVal scriptFileUrl As String) As String

        Dim script As String = String.Format("<script language=javascript src=""{0}""></script>", scriptFileUrl)

        Return script
    End Function ' CreateJScriptExternalScriptReferenceBlock

    ''' <summary>
    ''' Lines are joined with vbCrLf and the content sits between &lt;!-- and // --&gt; markers;
    ''' scriptContent is emitted as given, without encoding.
    ''' </summary>
    Public Shared Function CreateJScriptBlock( _
            ByVal scriptContent As String) As String

        Return Join(New String() { _
                                "<script language=""javascript"">", _
                                "<!--", _
                                scriptContent, _
                                "// -->", _
                                "</script>" _
                                }, vbCrLf)
    End Function ' CreateJScriptBlock

    ''' <summary>
    ''' When bConvertMessageToJSLiteral is False, alertMessage must already be a JavaScript
    ''' expression; e.g. Saved with the flag on gives alert('Saved'); inside a script block.
    ''' </summary>
    Public Shared Function CreateJScriptAlertScript( _
            ByVal alertMessage As String, _
            ByVal bConvertMessageToJSLiteral As Boolean) As String

        Dim sAlertMessage As String
        sAlertMessage = alertMessage
        If bConvertMessageToJSLiteral Then
            sAlertMessage = CreateJScriptStringLiteral(sAlertMessage)
        End If

        Dim script As String
        script = "    alert(" & sAlertMessage & ");"

        script = CreateJScriptBlock(script)

        Return script
    End Function ' CreateJScriptAlertScript

    Public Shared Function CreateJScriptWindowCloseScript() As String

        Dim script As String
        script = "    window.close();"

        script = CreateJScriptBlock(script)

        Return script
    End Function ' CreateJScriptWindowCloseScript

    ' optimized version
    Public Shared Function CreateJScriptFunctionCall_WindowOpen( _
            ByVal url As String, _
            ByVal windowName As String, _
            ByVal windowFeatures As String, _
            ByVal bIsReplaceCurrentDocumentInHistory As Boolean) As String

        ' All arguments are pasted in as JavaScript expressions, not quoted, so callers pass
        ' literals such as those from CreateJScriptStringLiteral. Trailing arguments are omitted,
        ' and a missing one before a present one is filled with ''.
        Dim b As New System.Text.StringBuilder()

        b.Append("window.open(")

        ' An argument is written if it or any later one is present; e.g. only windowFeatures set
        ' gives window.open('', '', features), and nothing set gives window.open().
        If bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures) _
        OrElse Not IsNothing(windowName) OrElse Not IsNothing(url) Then
            If Not IsNothing(url) Then
                b.Append(url)
            Else
                b.Append(AspxTextWriter.CreateJScriptStringLiteral(""))
            End If
        End If

        If bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures) _
        OrElse Not IsNothing(windowName) Then
            b.Append(", ")
            If Not IsNothing(windowName) Then
                b.Append(windowName)
            Else
                b.Append(AspxTextWriter.CreateJScriptStringLiteral(""))
            End If
        End If

        If bIsReplaceCurrentDocumentInHistory OrElse Not IsNothing(windowFeatures) Then
            b.Append(", ")
            If Not IsNothing(windowFeatures) Then
                b.Append(windowFeatures)
            Else
                b.Append(AspxTextWriter.CreateJScriptStringLiteral(""))
            End If
        End If

        ' With only the replace flag set the call is window.open('', '', '', true).
        If bIsReplaceCurrentDocumentInHistory Then
            b.Append(", ")
            b.Append("true")
        End If

        b.Append(")")

        Return b.ToString
    End Function ' CreateJScriptFunctionCall_WindowOpen

    ' optimized version
    Public Shared Function CreateJScriptFunctionCall_WindowShowModalDialog( _
            ByVal url As String, _
            ByVal windowArguments As String, _
            ByVal windowFeatures As String) As String

        ' Same trailing-argument rule as the window.open helper: url and windowArguments become ''
        ' only when a later argument is present, and windowFeatures is appended only when set.
        Dim b As New System.Text.StringBuilder()

        b.Append("window.showModalDialog(")

        If Not IsNothing(windowFeatures) OrElse Not IsNothing(windowArguments) _
        OrElse Not IsNothing(url) Then
            If Not IsNothing(url) Then
                b.Append(url)
            Else
                b.Append(AspxTextWriter.CreateJScriptStringLiteral(""))
            End If
        End If

        If Not IsNothing(windowFeatures) OrElse Not IsNothing(windowArguments) Then
            b.Append(", ")
            If Not IsNothing(windowArguments) Then
                b.Append(windowArguments)
            Else
                b.Append(AspxTextWriter.CreateJScriptStringLiteral(""))
            End If
        End If

        If Not IsNothing(windowFeatures) Then
            b.Append(", ")
            If Not IsNothing(windowFeatures) Then
                b.Append(windowFeatures)
            End If
        End If

        b.Append(")")

        Return b.ToString
    End Function ' CreateJScriptFunctionCall_WindowShowModalDialog

    Public Shared Function CreateJScriptFunctionCall_WindowShowModelessDialog( _
            ByVal url As String, _
            ByVal windowArguments As String, _
            ByVal windowFeatures As String) As String

        ' Reuses the modal builder and renames the call; Count 1 with text comparison swaps just
        ' the leading function name, not any matching text in the arguments.
        Dim code As String = CreateJScriptFunctionCall_WindowShowModalDialog(url, windowArguments, windowFeatures)

        ' optimized version
        code = Replace(code, "showModalDialog", "showModelessDialog", , 1, CompareMethod.Text)

        Return code
    End Function ' CreateJScriptFunctionCall_WindowShowModelessDialog

#End Region

#Region " Directives "

#Region " Public properties "

    ''' <summary>
    ''' Protected and overridable so a subclass can supply its own dictionary; AddDirective and
    ''' GetDirectives both go through this property.
    ''' </summary>
    Protected Overridable ReadOnly Property Directives() As IDictionary
        Get
            Return Me._Directives
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' A directive already present is ignored, so adding the same string twice keeps one entry.
    ''' </summary>
    Public Overridable Sub AddDirective(ByVal directive As String)
        If Not Me.Directives.Contains(directive) Then
            Me.Directives.Add(directive, "")
        End If
    End Sub

    Public Overridable Function GetDirectives() As String()
        ' return the list of already added directives

        Dim sKeyList As New ArrayList(Me.Directives.Keys)
        ' Keys come back in the Hashtable's enumeration order, not in the order they were added.
        Dim sKeys() As String = CType(sKeyList.ToArray(GetType(String)), String())

        Return sKeys
    End Function

#End Region

#End Region

End Class '' AspxTextWriter
End Namespace
