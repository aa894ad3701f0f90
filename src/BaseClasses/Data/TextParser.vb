Namespace BaseClasses.Data

    ''' <summary>
    ''' Walks a text one character at a time: the current position, a look at the character there,
    ''' and the text between two positions.
    ''' </summary>
    Public Class TextParser

        Private _Text As String
        Private _Position As Integer

        Public Sub New(ByVal text As String)
            If text Is Nothing Then text = ""
            _Text = text
            _Position = 0
        End Sub

        Public ReadOnly Property EndOfText() As Boolean
            Get
                Return _Position >= _Text.Length
            End Get
        End Property

        Public ReadOnly Property Position() As Integer
            Get
                Return _Position
            End Get
        End Property

        ''' <summary>The character at the current position, or Nothing at the end of the text.</summary>
        Public Function Peek() As Char
            If EndOfText Then Return ControlChars.NullChar
            Return _Text(_Position)
        End Function

        Public Sub MoveAhead()
            If Not EndOfText Then _Position += 1
        End Sub

        Public Sub MovePastWhitespace()
            While Not EndOfText AndAlso Char.IsWhiteSpace(_Text(_Position))
                _Position += 1
            End While
        End Sub

        ''' <summary>The text from start up to, not including, endPos.</summary>
        Public Function Extract(ByVal start As Integer, ByVal endPos As Integer) As String
            Return _Text.Substring(start, endPos - start)
        End Function

    End Class

End Namespace
