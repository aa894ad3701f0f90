Imports System
Imports System.IO
Imports System.Text

Namespace GalvaVik.Base.Utils


	''' <summary>
	''' Loads Comma-Delimited & TAB-Delimited files into a 
	''' list of rows.
	''' 
	''' </summary>
	Public Class DelimitedDecoder

		' A comma used as a separator between cells
		Public Const SEPARATOR_COMMA As Char = ","c
		' A tab used as a separator between cells
		Public Const SEPARATOR_TAB As Char = Chr(9)

		' The character used as a separator between cells
		Private separatorChar As Char

		''' <summary>
		''' The delimited file decoder. 
		''' </summary>
		''' <param name="separator">
		''' The character used as the separator character. Valid values are DelimitedDecoder.SEPARATOR_COMMA and DelimitedDecoder.SEPARATOR_TAB.
		''' </param>
		Sub New(ByVal separator As Char)
			' The separator is stored as given.
			separatorChar = separator
		End Sub

		''' <summary>
		''' Decodes the given file into a list of rows, each a list of the cell values of a line in the file. Supports comma and tab separators.
		''' </summary>
		''' <param name="file">file to decode</param>
		''' <param name="size">Number of lines of the file to decode, a negative value for all lines</param>
		''' <returns>An ArrayList of rows, each an ArrayList of cell values.</returns>
		Public Function Decode(ByVal file As FileInfo, ByVal size As Int32, ByRef maxColumns As Int32) As ArrayList
			Dim i As Int32 = 0
			Dim fileData As String = ""
			Dim reader As StreamReader
			Dim line As String = ""
			Dim collection As New StringBuilder("")
			' Blank lines are dropped and do not count toward size. Kept lines are rejoined with
			' CRLF because the string overload ends rows at CR.
			reader = file.OpenText()
			' when size < 0 - read the complete file.
			' Get the data from csv
			' Read while it is not the eof
			While reader.Peek() > -1 And (i < size Or size < 0)
				line = reader.ReadLine()
				' avoid white lines
				If line.Trim().Length > 0 Then
					collection.Append(line)
					collection.Append(ControlChars.CrLf)
					i = i + 1
				End If
			End While
			reader.Close()

			' size is passed on, but the line limit has already been applied above.
			Return Decode(collection.ToString(), size, maxColumns)

		End Function

		''' <summary>
		''' Decodes the given CSV data into a list of rows, each a list of the cell values of a line.
		''' </summary>
		''' <param name="data">data to decode</param>
		''' <param name="size">Number of lines of the data to decode, a negative value for all lines</param>
		''' <returns>An ArrayList of rows, each an ArrayList of cell values.</returns>
		Public Function Decode(ByVal data As String, ByVal size As Int32, ByRef maxColumns As Int32) As ArrayList
			Dim indexRow As Int32 ' position inside the line
			Dim indexCell As Int32 ' position inside the string
			Dim sizeLeft As Int32 ' the number of lines left to decode
			Dim cellViewed As Int32  ' number of cells viewed 
			Dim validRow As Boolean
			Dim retVal As ArrayList = New ArrayList
			Dim row As ArrayList = New ArrayList
			indexRow = 0
			indexCell = 0
			' A negative size never reaches zero, so every row is read.
			sizeLeft = size
			cellViewed = 0
			validRow = True

			Do While (indexRow < data.Length) And (sizeLeft <> 0)
				If data.Chars(indexRow) = """"c Then
					indexCell = indexRow + 1
					' index starts after the opening quote and comes back at the closing quote.
					' The increment below steps past it.
					row.Add(GetNextQuotedCell(indexCell, data))
					indexRow = indexCell
				Else
					If (data.Chars(indexRow) = ControlChars.Lf) Then
						' line feeds are skipped, rows end at CR.
					ElseIf (data.Chars(indexRow) = ControlChars.Cr) Then

						' A separator just before CR means an empty last cell: "a,\r" gives "a"
						' and "".
						If indexRow > 0 AndAlso data.Chars(indexRow - 1) = separatorChar Then
							row.Add("")
						End If
						validRow = False
						' maxColumns is only raised, never lowered, so the caller's starting value
						' acts as a floor.
						If maxColumns < row.Count Then
							maxColumns = row.Count
						End If
						If (row.Count > 0) Then
							Dim index As Integer = 0
							Dim isNotEmpty As Boolean = False
							For index = 0 To row.Count - 1
								If CType(row.Item(index), String).Length > 0 Then
									isNotEmpty = True
									Exit For
								End If
							Next
							' A row whose cells are all empty is dropped, but it still counts
							' toward size and maxColumns.
							If isNotEmpty = True Then
								retVal.Add(row)
							End If
							row = New ArrayList
							cellViewed = 1
							sizeLeft = sizeLeft - 1
						End If

					ElseIf (data.Chars(indexRow) = separatorChar) Then
						' in case we have ,, or blank line, i.e. Msg2 has CR in it.
						If ((indexRow + 1) < (data.Length)) Then
							' A separator at the start, after another separator, or after CR/LF
							' adds an empty cell. Otherwise it only ends the previous cell.
							' "a,,b\r" gives "a", "" and "b". A separator as the last character is
							' ignored.
							If ((indexRow = 0) OrElse (data.Chars(indexRow - 1) = separatorChar) OrElse _
							(data.Chars(indexRow - 1) = vbCr) OrElse (data.Chars(indexRow - 1) = vbLf)) Then
								' add an empty cell
								row.Add("")
							Else
								'  we just have a "," we should just eat it.
							End If
						End If
					Else
						indexCell = indexRow
						row.Add(GetNextUnquotedCell(indexCell, data))
						indexRow = indexCell
					End If
				End If
				cellViewed = cellViewed - 1
				indexRow = indexRow + 1
			Loop
			' Without a CR the row is always added; after a CR the final row is added when it
			' has cells.
			If validRow = True Or row.Count > 0 Then
				If maxColumns < row.Count Then
					maxColumns = row.Count
				End If
				retVal.Add(row)
			End If
			Return retVal
		End Function

		''' <summary>
		''' Gets the next unquoted cell in the CSV stream
		''' </summary>
		''' <param name="index">the current index, this should be modified by the function to point at the last character of the cell</param>
		''' <param name="data">The CSV data</param>
		''' <returns>The unquouted value of the next cell</returns>
		Private Function GetNextUnquotedCell(ByRef index As Int32, ByVal data As String) As String
			Dim cellValue As String = ""
			Dim separatorPos As Int32
			Dim crPos As Int32
			Dim noMoreData As Boolean

			Dim index2 As Int32 = index
			noMoreData = False
			crPos = data.IndexOf(vbCr, index2)
			separatorPos = data.IndexOf(separatorChar, index2)
			' The cell ends at the next separator or CR, whichever comes first.
			If crPos > 0 And crPos <= separatorPos Then
				' the separator is after the end of line, so CR is the delimiter.
				separatorPos = crPos
				noMoreData = True
			End If

			If (separatorPos < 0) Then
				' we did not find any more separators
				If crPos < 0 Then crPos = data.Length
				cellValue = data.Substring(index2, crPos - index2)
				separatorPos = crPos
			Else
				cellValue = data.Substring(index2, separatorPos - index2)
			End If
			' The caller's increment then lands on the delimiter, which is processed normally.
			index = separatorPos - 1 ' point to the character before the next cell
			Return cellValue
		End Function

		''' <summary>
		''' Gets the next quoted cell in the CSV stream
		''' </summary>
		''' <param name="index">the current index, this should be modified by the function to point at the closing quote of the cell</param>
		''' <param name="data">The CSV data</param>
		''' <returns>The unquoted value of the next cell</returns>
		Private Function GetNextQuotedCell(ByRef index As Int32, ByVal data As String) As String
			Dim cellValue As String = ""
			Dim quotePos As Int32
			Dim found As Boolean

			Dim index2 As Int32 = index
			quotePos = index2
			found = false
			Do While found = false
				quotePos = data.IndexOf("""", index2)
				' With no closing quote, the cell takes the rest of the data. The scan resumes
				' just before a trailing CRLF, or at the end of the data when there is none.
				If quotePos < 0 Or quotePos >= data.Length - 1 Then
					'no quote or last char is quote, end of the cell value
					If quotePos < 0 Then
						cellValue = cellValue + data.Substring(index2)
					Else
						cellValue = cellValue + data.Substring(index2, data.Length - 1 - index2)
					End If
					If data.EndsWith(vbCrLf, StringComparison.Ordinal) Then
						quotePos = data.Length - vbCrLf.Length - 1
					Else
						quotePos = data.Length - 1
					End If
					found = True
				Else
					' A doubled quote is kept as one quote: "say ""hi""" gives say "hi".
					If data.Chars(quotePos + 1) = """" Then
						' double quote
						cellValue = cellValue + data.Substring(index2, quotePos - index2 + 1)
						index2 = quotePos + 2
					Else
						cellValue = cellValue + data.Substring(index2, quotePos - index2)
						found = True
					End If
				End If
			Loop
			index = quotePos
			Return cellValue
		End Function

	End Class 'DelimitedDecoder

End Namespace 'GalvaVik.Base.Utils
