' Turns a free-text search string into a SQL Server full-text condition string. ParseNode walks
' the text with a TextParser, reading words, quoted phrases, (…) groups, <…> proximity groups and
' the prefix signs -, + and ~. It builds a left-deep binary tree through the two AddNode
' overloads, recursing for each group, and TerminalNode and InternalNode render that tree through
' ToString for ToFullTextExpression or GetFirstNonExcludedTerm. Stop words are dropped while the
' tree is built, so InitStopWordList must run before parsing if the server's stop words are to be
' filtered out.
Namespace BaseClasses.Data


    Public Class FullTextExpression
        ''' <summary>
        ''' Initializes the default stop words using the specified column
        ''' </summary>
        ''' <param name="column">BaseColumn - Used to determine which database (i.e. DatabaseName and DataSourceName) is being used</param>
        Public Shared Sub InitStopWordList(ByVal column As BaseColumn)
            ' Loads SQL Server's system full-text stop words into the shared DefaultStopWords set,
            ' once for each connection name that loads successfully; a Nothing column returns at
            ' once.
            If column Is Nothing Then
                Exit Sub
            End If

            ' StopWordsConnectionNames records the connections already loaded, so repeat calls for
            ' the same connection do not query again.
            If StopWordsConnectionNames.Contains(column.TableDefinition.ConnectionName) Then
                Exit Sub
            End If

            ' Only SQL Server adapters are queried; for any other adapter, or with no adapter
            ' metadata, the defaults stay as they are.
            If Not IsNothing(column.TableDefinition.AdapterMetaData) AndAlso column.TableDefinition.AdapterMetaData.AdapterType = SqlProvider.AdapterMetaData.SQLAdapterType.SQLServer Then

                Dim connection As IDbConnection = Nothing
                Dim stopWord As String
                Try
                    connection = SqlProvider.SqlProvider.GetConnectionByName(column.TableDefinition.ConnectionName)
                    connection.Open()
                    Dim command As IDbCommand = connection.CreateCommand()
                    command.CommandText = "select stopword from sys.fulltext_system_stopwords"
                    Dim reader As IDataReader = command.ExecuteReader()
                    While reader.Read()
                        stopWord = reader.GetString(0)
                        If Not DefaultStopWords.Contains(stopWord) Then
                            DefaultStopWords.Add(stopWord)
                        End If
                    End While
                    ' The connection name is recorded only after every row was read. If opening or
                    ' reading throws, the exception is swallowed below and the next call tries
                    ' again, and words read before the failure stay in the set.
                    StopWordsConnectionNames.Add(column.TableDefinition.ConnectionName)
                Catch ex As Exception
                Finally
                    ' Closes the connection whether the load succeeded or failed, guarding against
                    ' a connection that was never created or never opened.
                    If Not IsNothing(connection) AndAlso connection.State = ConnectionState.Open Then
                        connection.Close()
                    End If
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Shared by all instances, and words from every loaded connection accumulate here in one
        ''' set.
        ''' </summary>
        Private Shared DefaultStopWords As New HashSet(Of String)
        Private Shared StopWordsConnectionNames As New ArrayList

        ''' <summary>
        ''' Per-instance list; when it is Nothing or empty, StopWords falls back to the shared
        ''' defaults.
        ''' </summary>
        Private m_StopWords As HashSet(Of String)
        Public Property StopWords() As HashSet(Of String)
            Get
                ' The constructor assigns an empty set, so a new instance uses DefaultStopWords
                ' until a non-empty set is assigned; assigning an empty set or Nothing restores
                ' that fallback.
                If Not IsNothing(m_StopWords) AndAlso m_StopWords.Count > 0 Then
                    Return m_StopWords
                Else
                    Return DefaultStopWords
                End If
            End Get
            Set(ByVal value As HashSet(Of String))
                m_StopWords = value
            End Set
        End Property

        ''' <summary>
        ''' Any of these characters ends a word. In ParseNode the quote, '(', '&lt;', '-', '+' and
        ''' '~' carry meaning, a '*' right after a word makes that word Literal, and every other one
        ''' is skipped one character at a time.
        ''' </summary>
        Protected Const Punctuation As String = "~""`!@#$%^&*()-+=[]{}\|;:,.<>?/"

        ''' <summary>
        ''' The form decides the TerminalNode output: Inflectional gives FORMSOF(INFLECTIONAL,
        ''' term), Thesaurus gives FORMSOF(THESAURUS, term), Literal wraps the term in double quotes
        ''' and AsIs writes it bare.
        ''' </summary>
        Protected Enum TermForms
            Inflectional
            Thesaurus
            Literal
            AsIs
        End Enum

        ''' <summary>
        ''' InternalNode writes the upper-cased member name (AND, OR, NEAR) between its two
        ''' children.
        ''' </summary>
        Protected Enum ConjunctionTypes
            [And]
            [Or]
            Near
        End Enum


        Public Sub New()
            StopWords = New HashSet(Of String)
        End Sub


        ''' <summary>
        ''' Parses with inflectional terms joined by AND unless the query says otherwise. For
        ''' example "run fast", with neither word a stop word, gives (FORMSOF(INFLECTIONAL, run) AND
        ''' FORMSOF(INFLECTIONAL, fast)). An empty query, or one made only of stop words and
        ''' operators, yields no tree and returns an empty string.
        ''' </summary>
        Public Function ToFullTextExpression(ByVal query As String) As String

            Dim exp As NodeBase = Me.ParseNode(query, TermForms.Inflectional, ConjunctionTypes.And)

            If Not exp Is Nothing Then
                Return exp.ToString()
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the bare term, without form or NOT, of the leftmost term not marked for
        ''' exclusion. A query that parses to a single term returns that term even when it is
        ''' excluded, and an empty tree gives an empty string.
        ''' </summary>
        Public Function GetFirstNonExcludedTerm(ByVal query As String) As String
            Dim exp As NodeBase = Me.ParseNode(query, TermForms.Inflectional, ConjunctionTypes.And)

            If Not exp Is Nothing Then
                If exp.IsTerminal Then
                    Return (CType(exp, TerminalNode)).Term
                Else
                    Return (CType(exp, InternalNode)).ToFirstNoNExclusionString
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Builds the tree for one nesting level; groups recurse with the current term form and,
        ''' for '&lt;' groups, with NEAR as their default conjunction. Each new term or group joins
        ''' the tree built so far through the conjunction pending at that moment, so "a b OR c"
        ''' becomes ((a AND b) OR c).
        ''' </summary>
        Private Function ParseNode(ByVal query As String, ByVal termForm As TermForms, ByVal defaultConjunction As ConjunctionTypes) As NodeBase

            Dim conjunction As ConjunctionTypes = defaultConjunction

            Dim defaultTermForm As TermForms = termForm

            Dim termExclude As Boolean = False

            Dim firstTerm As Boolean = True

            Dim root As NodeBase = Nothing

            Dim newRoot As NodeBase

            ' For now we do not use the + symbol to imply === 2 words MUST appear next to each other in the given sequence
            Dim parser As New TextParser(query)

            Dim startPos As Integer
            Dim keyword As String

            While Not parser.EndOfText

                ' After each term, or each dropped stop word, the exclusion and the conjunction
                ' reset. termForm also resets to the form this level started with, so a form set
                ' by +, ~, a quote, '*' or NEAR applies only to the next term.
                If firstTerm Then
                    firstTerm = False
                    termExclude = False
                    conjunction = defaultConjunction
                    termForm = defaultTermForm
                End If

                parser.MovePastWhitespace()

                ' A character outside Punctuation starts a word; any other character goes to the
                ' operator branch below.
                If Not parser.EndOfText AndAlso Punctuation.Contains(parser.Peek()) = False Then

                    startPos = parser.Position

                    ' Read until the next whitespace/nonword char
                    parser.MoveAhead()
                    While Not parser.EndOfText AndAlso Punctuation.Contains(parser.Peek()) = False AndAlso Char.IsWhiteSpace(parser.Peek()) = False
                        parser.MoveAhead()
                    End While

                    ' Add a trailing '*' to the previous term matching everything with that prefix
                    If parser.Peek = "*"c Then
                        parser.MoveAhead()
                        termForm = TermForms.Literal
                    End If

                    keyword = parser.Extract(startPos, parser.Position)

                    ' AND, NEAR and NOT count as operators only when no Literal form is pending,
                    ' so "+not" or "not*" is searched as a word; OR becomes the conjunction in
                    ' either case.
                    If termForm <> TermForms.Literal AndAlso String.Compare(keyword, "AND", True) = 0 Then
                        conjunction = ConjunctionTypes.And
                    ElseIf String.Compare(keyword, "OR", True) = 0 Then
                        conjunction = ConjunctionTypes.Or
                    ElseIf termForm <> TermForms.Literal AndAlso String.Compare(keyword, "NEAR", True) = 0 Then
                        ' NEAR also switches the next term to AsIs, and AddNode then gives a lone
                        ' previous term the same form, so "a NEAR b" renders as (a NEAR b).
                        conjunction = ConjunctionTypes.Near
                        termForm = TermForms.AsIs
                    ElseIf termForm <> TermForms.Literal AndAlso String.Compare(keyword, "NOT", True) = 0 Then
                        ' NOT replaces any pending conjunction with this level's default and marks
                        ' the next term excluded.
                        conjunction = defaultConjunction
                        termExclude = True
                    Else
                        ' Stop words and empty keywords are dropped inside AddNode, but firstTerm
                        ' is still set so the pending modifiers are cleared.
                        root = Me.AddNode(root, keyword, termForm, termExclude, conjunction)
                        firstTerm = True
                    End If

                Else
                    ' A quoted phrase is always Literal and trimmed; ExtractQuote leaves the
                    ' parser on the closing quote, which the MoveAhead at the end of this branch
                    ' steps over.
                    If parser.Peek = """"c Then
                        termForm = TermForms.Literal
                        keyword = Me.ExtractQuote(parser)
                        root = Me.AddNode(root, keyword.Trim, termForm, termExclude, conjunction)
                        firstTerm = True

                    ElseIf parser.Peek = "("c Then
                        ' Brackets nest; the inner text is parsed on its own and the resulting
                        ' subtree, or nothing when it is empty, is joined with the pending
                        ' conjunction. A pending '-' or NOT is not passed into the group.
                        keyword = Me.ExtractBlock(parser, "("c, ")"c)
                        newRoot = Me.ParseNode(keyword, termForm, defaultConjunction)
                        root = Me.AddNode(root, newRoot, conjunction)
                        firstTerm = True

                    ElseIf parser.Peek = "<"c Then
                        ' Angle brackets parse their contents AsIs with NEAR as the default, so
                        ' "<a b c>" builds ((a NEAR b) NEAR c), which InternalNode prints as (a
                        ' NEAR b NEAR c).
                        termForm = TermForms.AsIs
                        keyword = Me.ExtractBlock(parser, "<"c, ">"c)
                        newRoot = Me.ParseNode(keyword, termForm, ConjunctionTypes.Near)
                        root = Me.AddNode(root, newRoot, conjunction)
                        firstTerm = True

                    ElseIf parser.Peek = "-"c Then
                        ' Only sets a flag for the next term; the reset at the top of the loop
                        ' clears it once a term is taken.
                        termExclude = True

                    ElseIf parser.Peek = "+"c Then
                        termForm = TermForms.Literal

                    ElseIf parser.Peek = "~"c Then
                        termForm = TermForms.Thesaurus

                    End If

                    ' Steps over the operator character, or over the closing quote or bracket on
                    ' which ExtractQuote or ExtractBlock left the parser.
                    parser.MoveAhead()
                End If

            End While

            ' Nothing when no term survived at this level.
            Return root
        End Function

        ''' <summary>
        ''' Drops empty terms and stop words, returning root unchanged; otherwise wraps the term in
        ''' a TerminalNode and joins it to root.
        ''' </summary>
        Protected Function AddNode(ByVal root As NodeBase, ByVal term As String, ByVal termForm As TermForms, ByVal termExclude As Boolean, ByVal conjunction As ConjunctionTypes) As NodeBase

            If term.Length > 0 AndAlso Not Me.IsStopWord(term) Then

                ' When joining with NEAR onto a root that is a single TerminalNode, that earlier
                ' term takes the new term's form, so both sides of a simple NEAR render alike; a
                ' root that is already an InternalNode is left as is.
                If Not (root Is Nothing OrElse conjunction <> ConjunctionTypes.Near OrElse _
                         Not GetType(TerminalNode).IsInstanceOfType(root)) Then

                    CType(root, TerminalNode).TermForm = termForm
                End If

                Dim node As New TerminalNode
                node.Term = term
                node.TermForm = termForm
                node.Exclude = termExclude

                root = Me.AddNode(root, node, conjunction)
            End If

            Return root
        End Function

        ''' <summary>
        ''' Joins node to root as a new InternalNode with root as Child1, so the tree grows to the
        ''' left. A Nothing node, such as an empty group, leaves root unchanged, and a Nothing root
        ''' makes node the whole tree.
        ''' </summary>
        Protected Function AddNode(ByVal root As NodeBase, ByVal node As NodeBase, ByVal conjunction As ConjunctionTypes) As NodeBase

            If Not node Is Nothing Then
                If Not root Is Nothing Then
                    Dim newRoot As New InternalNode
                    newRoot.Child1 = root
                    newRoot.Child2 = node
                    newRoot.Conjunction = conjunction

                    Return newRoot
                Else
                    Return node
                End If
            End If

            Return root
        End Function

        ''' <summary>
        ''' Expects the parser on openChar and returns the text up to the matching closeChar,
        ''' counting nested pairs and skipping over quoted text, so "(a (b) c)" gives "a (b) c". The
        ''' parser is left on the closing character; if it is never closed, the rest of the text is
        ''' returned and the parser is at the end.
        ''' </summary>
        Protected Function ExtractBlock(ByVal parser As TextParser, ByVal openChar As Char, ByVal closeChar As Char) As String
            Dim depth As Integer = 1
            parser.MoveAhead()
            Dim startPos As Integer = parser.Position
            While Not parser.EndOfText

                If parser.Peek = openChar Then
                    ' we have found a subgroup!
                    depth += 1
                ElseIf parser.Peek = closeChar Then
                    ' check if we have found out block end
                    depth -= 1
                    ' Depth zero means the matching closer was found; leaving the loop before
                    ' MoveAhead keeps the parser on it for the caller to step over.
                    If depth = 0 Then
                        Exit While
                    End If

                ElseIf parser.Peek = """"c Then
                    ' skip past literal blocks
                    ExtractQuote(parser)
                End If

                parser.MoveAhead()
            End While

            Return parser.Extract(startPos, parser.Position)
        End Function

        ''' <summary>
        ''' Expects the parser on an opening quote; returns the text up to the next quote or the end
        ''' of text and leaves the parser on that closing quote.
        ''' </summary>
        Protected Function ExtractQuote(ByVal parser As TextParser) As String
            parser.MoveAhead()

            Dim startPos As Integer = parser.Position
            While Not parser.EndOfText AndAlso parser.Peek <> """"c
                parser.MoveAhead()
            End While

            Return parser.Extract(startPos, parser.Position)
        End Function

        ''' <summary>
        ''' Compares case-insensitively across the whole set, so matching does not depend on the
        ''' comparer of the set in StopWords: "The" matches a stored "the".
        ''' </summary>
        Protected Function IsStopWord(ByVal word As String) As Boolean
            Return StopWords.Any(Function(s) String.Compare(s, word, True) = 0)
        End Function

#Region "Nested types: TerminalNode, InternalNode, NodeBase"

        ''' <summary>
        ''' Tree node base; IsTerminal tells callers whether a node can be cast to TerminalNode or
        ''' to InternalNode.
        ''' </summary>
        Protected MustInherit Class NodeBase
            Public MustOverride Function IsTerminal() As Boolean
        End Class

        ''' <summary>
        ''' Leaf holding one search term with its form and its exclusion flag.
        ''' </summary>
        Private Class TerminalNode
            Inherits NodeBase

            Public Overrides Function IsTerminal() As Boolean
                Return True
            End Function

            Public Overrides Function ToString() As String
                Dim format As String = Nothing

                ' For example, the term cat in Thesaurus form with Exclude set renders as NOT
                ' FORMSOF(THESAURUS, cat).
                If Me.TermForm = TermForms.Inflectional Then
                    format = "{0}FORMSOF(INFLECTIONAL, {1})"

                ElseIf Me.TermForm = TermForms.Thesaurus Then
                    format = "{0}FORMSOF(THESAURUS, {1})"

                ElseIf Me.TermForm = TermForms.Literal Then
                    format = "{0}""{1}"""

                ElseIf Me.TermForm = TermForms.AsIs Then
                    format = "{0}{1}"

                End If

                If Me.Exclude Then
                    Return String.Format(format, "NOT ", Me.Term)
                End If

                Return String.Format(format, String.Empty, Me.Term)
            End Function


            Private m_Term As String
            Private m_TermForm As TermForms
            Private m_Exclude As Boolean

            Public Property Term() As String
                Get
                    Return m_Term
                End Get
                Set(ByVal value As String)
                    m_Term = value
                End Set
            End Property

            Public Property TermForm() As TermForms
                Get
                    Return m_TermForm
                End Get
                Set(ByVal value As TermForms)
                    m_TermForm = value
                End Set
            End Property

            Public Property Exclude() As Boolean
                Get
                    Return m_Exclude
                End Get
                Set(ByVal value As Boolean)
                    m_Exclude = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Joins two subtrees with one conjunction; Child1 holds everything parsed earlier and
        ''' Child2 the later term or group.
        ''' </summary>
        Private Class InternalNode
            Inherits NodeBase

            Public Overrides Function IsTerminal() As Boolean
                Return False
            End Function

            Public Overrides Function ToString() As String
                ' An excluded term in Child1 is written after Child2, so "-cat dog" renders as
                ' (FORMSOF(INFLECTIONAL, dog) AND NOT FORMSOF(INFLECTIONAL, cat)). When both
                ' children are excluded terms, the pair renders as an empty string.
                If Me.Child1.IsTerminal() Then
                    Dim term1 As TerminalNode = CType(Me.Child1, TerminalNode)
                    If term1.Exclude Then
                        If Me.Child2.IsTerminal() Then
                            Dim term2 As TerminalNode = CType(Me.Child2, TerminalNode)
                            If term2.Exclude Then
                                Return String.Empty
                            Else
                                Return String.Format("({0} {1} {2})", Me.Child2.ToString(), Me.Conjunction.ToString().ToUpper(), Me.Child1.ToString())
                            End If
                        Else
                            Return String.Format("({0} {1} {2})", Me.Child2.ToString(), Me.Conjunction.ToString().ToUpper(), Me.Child1.ToString())
                        End If


                    End If
                End If

                Dim term1Str As String = Me.Child1.ToString()
                Dim term2Str As String = Me.Child2.ToString()
                ' For NEAR, a child that is itself a bracketed NEAR chain loses its outer
                ' brackets, flattening ((a NEAR b) NEAR c) to (a NEAR b NEAR c).
                If Me.Conjunction = ConjunctionTypes.Near Then
                    If Not Me.Child1.IsTerminal() Then
                        Dim child1Node As InternalNode = CType(Me.Child1, InternalNode)
                        If child1Node.Conjunction = ConjunctionTypes.Near AndAlso term1Str.StartsWith("(") AndAlso term1Str.EndsWith(")") Then
                            term1Str = term1Str.Substring(1, term1Str.Length - 2)
                        End If
                    End If

                    If Not Me.Child2.IsTerminal() Then
                        Dim child2Node As InternalNode = CType(Me.Child2, InternalNode)
                        If child2Node.Conjunction = ConjunctionTypes.Near AndAlso term2Str.StartsWith("(") AndAlso term2Str.EndsWith(")") Then
                            term2Str = term2Str.Substring(1, term2Str.Length - 2)
                        End If
                    End If
                End If
                Return String.Format("({0} {1} {2})", term1Str, Me.Conjunction.ToString().ToUpper(), term2Str)


            End Function

            ''' <summary>
            ''' Walks the leftmost path and turns to the right child only when the left child is an
            ''' excluded term. Returns the raw Term, or an empty string when both children are
            ''' excluded terms.
            ''' </summary>
            Public Function ToFirstNoNExclusionString() As String
                If Me.Child1.IsTerminal() Then
                    Dim term1 As TerminalNode = CType(Me.Child1, TerminalNode)
                    If term1.Exclude Then
                        If Me.Child2.IsTerminal() Then
                            Dim term2 As TerminalNode = CType(Me.Child2, TerminalNode)
                            If term2.Exclude Then
                                Return String.Empty
                            Else
                                Return term2.Term
                            End If
                        Else
                            Return CType(Me.Child2, InternalNode).ToFirstNoNExclusionString
                        End If
                    End If

                    Return term1.Term
                Else
                    Return CType(Me.Child1, InternalNode).ToFirstNoNExclusionString
                End If
            End Function

            Private m_Child1 As NodeBase
            Private m_Child2 As NodeBase
            Private m_Conjunction As ConjunctionTypes

            Public Property Child1() As NodeBase
                Get
                    Return m_Child1
                End Get
                Set(ByVal value As NodeBase)
                    m_Child1 = value
                End Set
            End Property

            Public Property Child2() As NodeBase
                Get
                    Return m_Child2
                End Get
                Set(ByVal value As NodeBase)
                    m_Child2 = value
                End Set
            End Property

            Public Property Conjunction() As ConjunctionTypes
                Get
                    Return m_Conjunction
                End Get
                Set(ByVal value As ConjunctionTypes)
                    m_Conjunction = value
                End Set
            End Property

        End Class

#End Region

    End Class

End Namespace
