Imports System
Imports System.Collections
Imports System.IO

Namespace BaseClasses.Utils
	''' <summary>
	''' Instances of the Decode object allow a delimited file
	'''  to be split based on a specified delimiter character.
	''' </summary>
    Public Class DelimitedDecoder

        ''' <summary>
        ''' Delimiter identifying the character in the file to separate columns with.
        ''' </summary>
		Public Const SEPARATOR_COMMA As Char = ","c
        Public Const SEPARATOR_TAB As Char = ControlChars.Tab

		''' <summary>
		''' The delimiter character to separate the record into columns.
		''' </summary>
		Private separatorChar As Char

        Public Sub New(separator As Char)
			Me.separatorChar = separator
		End Sub


		''' <overloads>
		''' Decodes the delimited file using the supplied seperator character.
		''' </overloads>
		''' <summary>
		''' Decodes the delimited file at the given file location.
		''' </summary>
		''' <param name="file">FileInfo object representing the file with the delimited data</param>
		''' <param name="size">
		''' Include this number of most recently read records in the returned array. 
		''' All records are returned if this parameter is negative.
		'''</param>
		''' <param name="maxColumns"></param>
		''' <returns>The ArrayList of records, each record being made up
		''' of an ArrayList of fields from the file.
		''' </returns>

		Overloads Function Decode(ByVal file As FileInfo, ByVal size As Integer, ByRef maxColumns As Integer) As ArrayList
			Dim keptRecs As Integer = 0
			Dim packet As String = ""
			Dim stringBuf As New System.Text.StringBuilder("")

			Dim reader As StreamReader = file.OpenText()
			Dim newline As String = ""

			' Whitespace-only lines are skipped and do not count toward size, so reading stops
			' after the first size non-blank lines.
			Do While (reader.Peek() > -1) And (keptRecs < size Or size < 0)
				newline = reader.ReadLine()
				If newline.Trim.Length > 0 Then
					stringBuf.Append(newline)
					' ReadLine strips line ends, so each kept line gets CrLf back, since records
					' close only on Cr.
					stringBuf.Append(vbNewLine)
					keptRecs += 1
				End If
			Loop

			reader.Close()

			Return Me.Decode(stringBuf.ToString(), size, maxColumns)

		End Function

		''' <summary>
		''' Decodes the given delimited data.
		''' </summary>
		''' <param name="data">String containing the delimited data</param>
		''' <param name="size">
		''' Include this number of most recently read records in the returned array. 
		''' All records are returned if this parameter is negative.
		'''</param>
		''' <param name="maxColumns"></param>
		''' <returns>The ArrayList of records, each record being made up
		''' of an ArrayList of fields from the data.
		''' </returns>
		Overloads Function Decode(ByVal data As String, ByVal size As Integer, ByRef maxColumns As Integer) As ArrayList
			Dim resultSet As New ArrayList
			Dim oneRecord As New ArrayList
			Dim index As Integer = 0
			Dim startedNewCell As Integer = 0
			' Counts down once per closed line. A negative size never reaches zero, so all data is
			' decoded.
			Dim keptRecs As Integer = size
			Dim recCounter As Integer = 0
			Dim includeORecELement As Boolean = True
			Do While index < data.Length And keptRecs <> 0
				Select Case (data.Chars(index))

					Case """"c
						' First case means we've found a quoted cell.
						startedNewCell = index + 1
						oneRecord.Add(Me.GetNextQuotedCell(startedNewCell, data))
						index = startedNewCell

					Case ControlChars.Lf
						' Second case means we've found the end of a line
						' Don't do anything here, the return before it has been handled
					Case ControlChars.Cr
						' Third case means we've found the end of a line,
						' so the current record is finished
						If index > 0 AndAlso data.Chars(index - 1) = Me.separatorChar Then
							oneRecord.Add("")
						End If
						' After a line end, the final block below adds only a record that has cells.
						includeORecELement = False
						' maxColumns is only ever raised, so the caller's starting value acts as a
						' floor.
						If maxColumns < oneRecord.Count Then
							maxColumns = oneRecord.Count
						End If
						If oneRecord.Count > 0 Then

							Dim i As Integer = 0
							Dim blankLine As Boolean = False
							' A record is kept only if some field is non-empty, yet it still
							' counts against size.
							For i = 0 To oneRecord.Count - 1
								If CStr(oneRecord.Item(i)).Length > 0 Then
									blankLine = True
									Exit For
								End If
							Next i
							If blankLine Then
								resultSet.Add(oneRecord)
							End If
							oneRecord = New ArrayList
							recCounter = 1
							keptRecs = keptRecs - 1
						End If

					Case separatorChar
						' last case means we've found 2 separators with no data between or 
						'  the first element is and empty string
						If index + 1 < data.Length AndAlso (index = 0 OrElse data.Chars(index - 1) = Me.separatorChar OrElse data.Chars(index - 1) = vbCr OrElse data.Chars(index - 1) = vbLf) Then
							oneRecord.Add("")
						End If

					Case Else
						' if nothing else, we've found some good
						' ol' fashioned data
						startedNewCell = index
						oneRecord.Add(Me.GetNextUnquotedCell(startedNewCell, data))
						' The unquoted reader leaves index just before the delimiter, so after the
						' increment the delimiter is handled by its own case.
						index = startedNewCell

				End Select
				recCounter -= 1
				index += 1
			Loop
			If includeORecELement Or oneRecord.Count > 0 Then
				If maxColumns < oneRecord.Count Then
					maxColumns = oneRecord.Count
				End If
				resultSet.Add(oneRecord)
			End If
			Return resultSet
		End Function

		REM Instance methods
		''' <summary>
		''' Returns the next cell from the delimited data while handling
		''' unquoted data.
		''' </summary>
        ''' <param name="index">Position in string to start searching</param>
		''' <param name="data">String contining the delimited data</param>
		''' <returns>String containing the requested cell.</returns>
        Private Function GetNextUnquotedCell(ByRef index As Integer, ByVal data As String) As String
            Dim newCell As String = ""

            Dim rightIndex As Integer = index
            Dim hitRetrn As Boolean = False

            Dim retrn As Integer = data.IndexOf(vbCr, rightIndex)
            Dim separator As Integer = data.IndexOf(Me.separatorChar, rightIndex)

            ' A Cr that comes before the next separator ends the cell instead.
            If retrn > 0 And retrn <= separator Then
                separator = retrn
                hitRetrn = True
            End If

            If separator < 0 Then
                If retrn < 0 Then retrn = data.Length
                newCell = data.Substring(rightIndex, retrn - rightIndex)
                separator = retrn
            Else
                newCell = data.Substring(rightIndex, separator - rightIndex)
            End If
            index = separator - 1
            Return newCell
        End Function

		''' <summary>
		''' Returns the next cell from the delimited data while handling
		''' quoted data.
		''' </summary>
		''' <param name="index">Position in string to start searching</param>
		''' <param name="data">String containing the delimited data</param>
		''' <returns>String containing the requested cell.</returns>
		Private Function GetNextQuotedCell(ByRef index As Integer, ByVal data As String) As String
			Dim newCell As String = ""

			Dim rightIndex As Integer = index
			Dim stillQuotedCell As Integer = rightIndex
			Dim foundEnd As Boolean = False
			' extract the cell
			Do While Not foundEnd
				stillQuotedCell = data.IndexOf("""", rightIndex)

				If (stillQuotedCell < 0 Or stillQuotedCell >= data.Length - 1) Then

					' no more cells quoted or at the end already, so bail out

					If stillQuotedCell < 0 Then
						' no more cells are quoted, send it all
						newCell = newCell & data.Substring(rightIndex)
						' Points three characters before the end, so the caller's increment lands on a
						' trailing CrLf. For a length of 10 the index becomes 7 and decoding resumes
						' at the Cr at 8. Without a trailing CrLf it points at the last character.
						If data.EndsWith(vbCrLf, StringComparison.Ordinal) Then
							stillQuotedCell = data.Length - vbCrLf.Length - 1
						Else
							stillQuotedCell = data.Length - 1
						End If
					Else
						' we've parsed quotes to the end of the file, get the rest of the cell
						newCell = newCell & data.Substring(rightIndex, data.Length - 1 - rightIndex)
					End If
					foundEnd = True

				ElseIf data.Chars(stillQuotedCell + 1) = """" Then
					' we've found another quote, so keep looking
					newCell = newCell & data.Substring(rightIndex, stillQuotedCell - rightIndex + 1)
					' A doubled quote stands for one literal quote. The first is kept and both are
					' passed, so "a""b" yields a"b.
					rightIndex = stillQuotedCell + 2
				Else
					' this quote is close, append the found string
					newCell = newCell & data.Substring(rightIndex, stillQuotedCell - rightIndex)
					foundEnd = True
				End If
			Loop

			index = stillQuotedCell
			Return newCell
		End Function

	End Class

End Namespace
