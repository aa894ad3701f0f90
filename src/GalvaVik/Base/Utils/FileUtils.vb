Imports System
Imports System.IO
Imports System.Text
Imports GalvaVik.Base.IO

Namespace GalvaVik.Base.Utils

	''' <summary>
	''' Search, copy, move and read helpers. Paths are built and split with "\" only.
	''' </summary>
	Public Module FileUtils

		Private Enum FileOperation
			Copy = 0
			Move = 1
		End Enum

		''' <summary>
		''' Find all top level files matching the given file search pattern in the subdirectories
		''' (searched recursively) of the given directory that match the subdirectory search pattern.
		''' </summary>
		''' <param name="rootDir">Directory to search (DirectoryInfo)</param>
		''' <param name="bSearchRootDir">True if files in the root directory should be searched, too</param>
		Public Function FindFiles(ByVal rootDir As DirectoryInfo, ByVal subdirSearchPattern As String, ByVal fileSearchPattern As String, ByVal bSearchRootDir As Boolean) As FileInfo()
			If IsNothing(rootDir) Then
				Throw New ArgumentNullException("rootDir")
			End If

			Dim fileInfos As New ArrayList()

			' Look for files in root directory if requested
			If bSearchRootDir Then
				' Only the top level of the root is searched here. The subdirectory search below
				' does not include the root itself.
				Dim rootDirFiles As FileInfo() = FindFiles(rootDir, fileSearchPattern, False)
				If ( _
					IsNothing(rootDirFiles) = False AndAlso _
					rootDirFiles.Length >= 1) Then
					fileInfos.AddRange(rootDirFiles)
				End If
			End If

			' Matching subdirectories come from any depth, but only each one's own top-level files
			' are taken.
			Dim subdirs As DirectoryInfo() = FindSubDirectories(rootDir, subdirSearchPattern, True)

			Dim subdir As DirectoryInfo
			For Each subdir In subdirs
				Dim subdirFiles As FileInfo() = FindFiles(subdir, fileSearchPattern, False)
				If ( _
					IsNothing(subdirFiles) = False AndAlso _
					subdirFiles.Length >= 1) Then
					fileInfos.AddRange(subdirFiles)
				End If

			Next
			Dim fileInfoArray As FileInfo() = CType(fileInfos.ToArray(GetType(FileInfo)), FileInfo())
			Return fileInfoArray
		End Function

		''' <summary>
		''' Find all top level directories containing matching file. 
		''' Directories with no matching files will not be returned.
		''' </summary>
		''' <param name="rootDir">Directory to search (DirectoryInfo)</param>
		''' <param name="subdirSearchPattern">wildcard pattern to match subdirs against</param>
		''' <param name="fileSearchPattern">wildcard pattern to match files against</param>
		''' <param name="bSearchRootDir">True if files in the root directory should be searched, too</param>
		Public Function FindDirectoriesContainingFile(ByVal rootDir As DirectoryInfo, ByVal subdirSearchPattern As String, ByVal fileSearchPattern As String, ByVal bSearchRootDir As Boolean) As DirectoryInfo()
			If IsNothing(rootDir) Then
				Throw New ArgumentNullException("rootDir")
			End If

			Dim resultDirInfos As New ArrayList()

			' Look for files in root directory if requested
			If bSearchRootDir Then
				Dim rootDirFiles As FileInfo() = FindFiles(rootDir, fileSearchPattern, False)
				If ( _
					IsNothing(rootDirFiles) = False AndAlso _
					rootDirFiles.Length >= 1) Then
					' The root is listed first, before any matching subdirectory.
					resultDirInfos.Add(rootDir)
				End If
			End If

			Dim subdirs As DirectoryInfo() = FindSubDirectories(rootDir, subdirSearchPattern, True)

			Dim subdir As DirectoryInfo
			For Each subdir In subdirs
				Dim subdirFiles As FileInfo() = FindFiles(subdir, fileSearchPattern, False)
				If ( _
					IsNothing(subdirFiles) = False AndAlso _
					subdirFiles.Length >= 1) Then
					resultDirInfos.Add(subdir)
				End If
			Next

			Dim dirInfoArray As DirectoryInfo() = CType(resultDirInfos.ToArray(GetType(DirectoryInfo)), DirectoryInfo())
			Return dirInfoArray
		End Function

		''' <summary>
		''' Find all files matching the given search pattern in the given directory
		''' </summary>
		''' <param name="rootDir">DirectoryInfo of Directory to search within</param>
		''' <param name="fileSearchPattern">Wildcard pattern name to search for</param>
		''' <param name="bRecursive">If this is true, then search recursively,
		''' otherwise stick to the given directory</param>
		Public Function FindFiles(ByVal rootDir As DirectoryInfo, ByVal fileSearchPattern As String, ByVal bRecursive As Boolean) As FileInfo()
			If IsNothing(rootDir) Then
				Throw New ArgumentNullException("rootDir")
			End If

			Dim fileInfoArray As FileInfo()

			' Find files in current directory
			If IsNothing(fileSearchPattern) Then
				fileInfoArray = rootDir.GetFiles()
			Else
				fileInfoArray = rootDir.GetFiles(fileSearchPattern)
			End If

			' Recurse into subdirectories if needed
			If bRecursive Then
				Dim allFileInfos As New ArrayList(CType(fileInfoArray, ICollection))
				Dim dirInfo As DirectoryInfo
				' Recursion walks every child directory, not only those matching the pattern.
				Dim dirInfoArray As DirectoryInfo() = rootDir.GetDirectories()
				Dim subdirFileInfoArray As FileInfo()
				For Each dirInfo In dirInfoArray
					subdirFileInfoArray = FindFiles(dirInfo, fileSearchPattern, True)
					If ( _
						IsNothing(subdirFileInfoArray) = False AndAlso _
						subdirFileInfoArray.Length >= 1) Then
						allFileInfos.AddRange(subdirFileInfoArray)
					End If

				Next
				' The array is only rebuilt when descendants added entries. Results list this
				' level first, then descendants.
				If allFileInfos.Count > (fileInfoArray.Length) Then
					fileInfoArray = CType(allFileInfos.ToArray(GetType(FileInfo)), FileInfo())
				End If
			End If
			Return fileInfoArray
		End Function

		''' <summary>
		''' Find all subdirectories of rootDir matching the given search pattern.
		''' </summary>
		''' <param name="rootDir">DirectoryInfo of Directory to search within</param>
		''' <param name="dirSearchPattern">Wildcard pattern to search for</param>
		''' <param name="bRecursive">If this is true, then search recursively,
		''' otherwise stick to the given directory</param>
		Public Function FindSubDirectories(ByVal rootDir As DirectoryInfo, ByVal dirSearchPattern As String, ByVal bRecursive As Boolean) As DirectoryInfo()
			If IsNothing(rootDir) Then
				Throw New ArgumentNullException("rootDir")
			End If

			' Find subdirs in current directory
			Dim subDirArray As DirectoryInfo()

			If IsNothing(dirSearchPattern) Then
				subDirArray = rootDir.GetDirectories()
			Else
				subDirArray = rootDir.GetDirectories(dirSearchPattern)
			End If
			If bRecursive Then
				Dim subDirInfos As New ArrayList(CType(subDirArray, ICollection))
				Dim dirInfo As DirectoryInfo
				Dim dirInfoArray As DirectoryInfo()

				If IsNothing(dirSearchPattern) Then
					dirInfoArray = subDirArray
				Else
					' With a pattern, recursion still descends through non-matching children, so
					' matches below a non-matching parent are found.
					dirInfoArray = rootDir.GetDirectories()
				End If
				Dim subdirDirInfoArray As DirectoryInfo()
				For Each dirInfo In dirInfoArray
					subdirDirInfoArray = FindSubDirectories(dirInfo, dirSearchPattern, True)
					If ( _
						IsNothing(subdirDirInfoArray) = False AndAlso _
						subdirDirInfoArray.Length >= 1) Then
						subDirInfos.AddRange(subdirDirInfoArray)
					End If
				Next

				If subDirInfos.Count > (subDirArray.Length) Then
					subDirArray = CType(subDirInfos.ToArray(GetType(DirectoryInfo)), DirectoryInfo())
				End If
			End If
			Return subDirArray

		End Function

		''' <summary>
		''' Copy the contents of a directory to a destination directory. Files are copied recursively.
		''' </summary>
		''' <param name="sourceDirectory">Directory to copy from.</param>
		''' <param name="destinationDirectory">Directory to copy to.</param>
		Public Sub CopyDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String)
			CopyDirectory(sourceDirectory, destinationDirectory, False)
		End Sub

		''' <summary>
		''' Copy the contents of a directory to a destination directory. Files are copied recursively.
		''' </summary>
		''' <param name="sourceDirectory">Directory to copy from.</param>
		''' <param name="destinationDirectory">Directory to copy to.</param>
		Public Sub CopyDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String, ByVal overwriteExistingFiles As Boolean)
			DirectoryOperation(sourceDirectory, destinationDirectory, overwriteExistingFiles, False, FileOperation.Copy)
		End Sub

		''' <summary>
		''' Copy the contents of a directory to a destination directory. Files are copied recursively.
		''' </summary>
		''' <param name="sourceDirectory">Directory to copy from.</param>
		''' <param name="destinationDirectory">Directory to copy to.</param>
		''' <param name="forceWritable">Force the destination files to be writable, even if we have to 
		''' chmod to force them writable.</param>
		Public Sub CopyDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String, ByVal overwriteExistingFiles As Boolean, ByVal forceWritable As Boolean)
			DirectoryOperation(sourceDirectory, destinationDirectory, overwriteExistingFiles, forceWritable, FileOperation.Copy)
		End Sub


		''' <summary>
		''' Move the contents of a directory to a destination directory. Files are moved recursively down the tree
		''' </summary>
		''' <param name="sourceDirectory">Directory to move from (will be completely removed in the process)</param>
		''' <param name="destinationDirectory">Directory to move to.</param>
		Public Sub MoveDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String, ByVal overwriteExistingFiles As Boolean)
			DirectoryOperation(sourceDirectory, destinationDirectory, overwriteExistingFiles, False, FileOperation.Move)

		End Sub 'MoveDirectory

		Private Sub DirectoryOperation(ByVal sourceDirectory As String, ByVal destinationDirectory As String, ByVal overwriteExistingFiles As Boolean, ByVal forceWritable As Boolean, ByVal operation As FileOperation)
			' A blank path is reported as ArgumentNullException too, not ArgumentException.
			If (sourceDirectory Is Nothing) OrElse (sourceDirectory.Trim() = "") Then
				Throw New ArgumentNullException("sourceDirectory")
			End If

			If (destinationDirectory Is Nothing) OrElse (destinationDirectory.Trim() = "") Then
				Throw New ArgumentNullException("destinationDirectory")
			End If

			If (Directory.Exists(sourceDirectory) = False) Then
				Throw New DirectoryNotFoundException(sourceDirectory)
			End If

			' Create the destination directory if necessary
			If (Directory.Exists(destinationDirectory) = False) Then
				' A missing destination lets a move rename the whole tree in one call. Nothing
				' below runs.
				If (operation = FileOperation.Move) Then
					Directory.Move(sourceDirectory, destinationDirectory)
					Return
				ElseIf (operation = FileOperation.Copy) Then
					Directory.CreateDirectory(destinationDirectory)
				End If
			End If

			' Start with the files in the current directory
			Dim filePaths As String() = Directory.GetFiles(sourceDirectory)
			Dim filePath As String
			For Each filePath In filePaths
				' The file name is taken after the last "\". A path using "/" would keep its
				' folders in the name.
				Dim fileName As String = filePath.Substring(filePath.LastIndexOf("\") + 1)
				Dim dstFilePath As String = destinationDirectory + "\" + fileName
				Dim alreadyDeleted As Boolean = False
				If File.Exists(dstFilePath) Then
					If overwriteExistingFiles Then
						' Clears read-only on the existing destination so File.Copy with
						' overwrite, or File.Delete before a move, can replace it.
						SetFileReadOnly(dstFilePath, False)	'change attributes for already existing files
						If operation = FileOperation.Move Then
							' File.Move does not overwrite, so the destination is removed first.
							File.Delete(dstFilePath)
						End If
					Else
						' Without overwrite, a move keeps the existing destination and discards
						' the source file. A copy reaches File.Copy with overwrite off and throws.
						If operation = FileOperation.Move Then
							SetFileReadOnly(filePath, False)	'change attributes for already existing files
							File.Delete(filePath)
							alreadyDeleted = True
						End If
					End If
				End If
				Select Case operation
					Case FileOperation.Copy
						File.Copy(filePath, dstFilePath, overwriteExistingFiles)
						If forceWritable = True Then
							' A copied file keeps the source's attributes, so read-only is cleared
							' only on request.
							SetFileReadOnly(destinationDirectory + "\" + fileName, False)
						End If
					Case FileOperation.Move
						If alreadyDeleted = False Then
							File.Move(filePath, dstFilePath)
						End If
				End Select
			Next

			' Recurse into subdirectories
			Dim directoryPaths As String() = Directory.GetDirectories(sourceDirectory)
			Dim directoryPath As String
			For Each directoryPath In directoryPaths
				Dim directoryName As String = directoryPath.Substring(directoryPath.LastIndexOf("\") + 1)
				' Files are handled before subfolders. A move therefore empties each source folder
				' before its own Directory.Delete.
				DirectoryOperation(directoryPath, destinationDirectory + "\" + directoryName, overwriteExistingFiles, forceWritable, operation)

				' Read-only is cleared on the created folder after its contents are copied.
				If operation = FileOperation.Copy Then
					If forceWritable = True Then
						SetFileReadOnly(destinationDirectory + "\" + directoryName, False)
					End If
				End If
			Next

			' Delete the now-empty source directory tree if we're doing a move
			If (operation = FileOperation.Move) Then
				' Strip the read-only bits, if necessary (can't delete read-only dirs)
				SetFileReadOnly(sourceDirectory, False)

				' Delete it
				Directory.Delete(sourceDirectory)
			End If

		End Sub 'DirectoryOperation


		''' <summary>
		''' Turn on/off the read-only file attribute for a given file name
		''' </summary>
		''' <param name="fileName">Name of the file to set the read-only bit for
		''' </param>
		''' <param name="bReadOnly">true to make the file read-only, false to remove the read-only bit
		''' </param>
		Public Sub SetFileReadOnly(ByVal fileName As String, ByVal bReadOnly As Boolean)
			' Nothing, empty or missing paths are a no-op. Directories are handled as well as
			' files.
			If Len(fileName) < 1 Then
				Return
			End If

			' Only dink with the read-only bit if the file exists
			If (File.Exists(fileName) = False AndAlso Directory.Exists(fileName) = False) Then
				Return
			End If

			Dim attributes As FileAttributes = File.GetAttributes(fileName)
			If bReadOnly Then
				attributes = attributes Or FileAttributes.ReadOnly
			Else
				attributes = attributes And Not FileAttributes.ReadOnly
			End If
			File.SetAttributes(fileName, attributes)

		End Sub 'SetFileReadOnly

		''' <summary>
		''' Safely read the contents of a text file
		''' </summary>
		''' <param name="fileName">Text file to read</param>
		Public Function ReadTextFile(ByVal fileName As String) As String
			Dim reader As StreamReader = Nothing
			Try
				reader = File.OpenText(fileName)
				Dim fileText As String = reader.ReadToEnd()
				Return fileText
			Finally
				' Safely close the stream
				If IsNothing(reader) = False Then
					' Errors from Close are swallowed so they cannot replace the read's result or
					' its own exception.
					Try
						reader.Close()
					Catch
					End Try
				End If
			End Try
		End Function 'ReadTextFile

		public Function ReadBinaryFile ( ByVal fileName as String ) as Byte()
			Dim fs as FileStream = nothing
			Try
				fs = File.OpenRead(fileName)
				' The upper bound Length - 1 gives exactly Length bytes. An empty file gives an
				' empty array.
				Dim bytes as Byte() = New Byte(fs.Length - 1) {}
				fs.Read(bytes, 0, bytes.Length)
				return bytes
			Finally
				' Safely close the stream
				If IsNothing(fs) = False Then
					Try
						fs.Close()
					Catch
					End Try
				End If
			End Try
		End Function 'ReadBinaryFile

		''' <summary>
		''' Get the file extension of a filename, without the leading dot.
		''' </summary>
		''' <param name="filename">Filename to read extension from.</param>
		''' <returns>Files extension, without the leading dot.</returns>
		Public Function GetFileExtension(ByVal filename As String) As String
			If IsNothing(filename) Then
				Throw New ArgumentNullException("filename")
			End If

			' Chr(46) is ".". The text after the last dot is returned, so "report.tar.gz" gives
			' "gz". No dot gives "".
			Dim i As Int32 = filename.LastIndexOf(Chr(46))
			If (i < 0) Then Return ""
			Return filename.Substring(i + 1)
		End Function

		''' <summary>
		''' Determine a file extention based on it's type. Return Nothing if the type is unknown. 
		''' Knows about PDF, GIF, JPEG, BMP, MS Word and MS Excel.
		''' </summary>
		''' <param name="bytes"></param>
		''' <returns></returns>
		Public Function GetFileExtension(ByVal bytes() As Byte) As String
			Dim textEncoding As Encoding = Encoding.UTF8
			' The header checks look at this decoded prefix of at most 100 bytes. They run in
			' order, so an earlier match wins.
			Dim correctHead As String = New String(textEncoding.GetChars(bytes, 0, Math.Min(bytes.Length, 100)))
			' Check front of file for pdf indicator
			If correctHead.StartsWith("%PDF") Then
				Return "pdf"
			End If

			If correctHead.StartsWith("GIF") Then
				Return "gif"
			End If

			' The marker may appear anywhere in the prefix, not only at the start.
			If correctHead.IndexOf("JFIF") >= 0 Then
				Return "jpg"
			End If

			If correctHead.StartsWith("BM") Then
				Return "bmp"
			End If

			' To check for Microsoft Word document, check the end of the file. Then check the bytes for Microsoft Excel.
			Dim correctTail As String = New String(textEncoding.GetChars(bytes, Math.Max(bytes.Length - 500, 0), Math.Min(bytes.Length, 500)))
			If correctTail.IndexOf("MSWordDoc") > 0 Then
				Return "doc"
			End If

			Dim i As int32
			Dim byte1, byte2 As Int16
			' Each pair is read little-endian: bytes 09 08 give 0x0809 = 2057. The second word
			' starts four bytes later. The bound Length - 7 keeps i + 5 in range.
			For i = 0 To bytes.Length - 7
				byte1 = bytes(i)
				byte2 = bytes(i + 1)
				byte2 = byte2 << 8
				Dim [word] As Int16 = byte2 Or byte1
				If [word] = 2057 Then
					i = i + 2
					i = i + 2
					byte1 = bytes(i)
					byte2 = bytes(i + 1)
					byte2 = byte2 << 8
					[word] = byte2 Or byte1
					If [word] = 1280 Or [word] = 1536 Then
						Return "xls"
					End If
				End If
			Next i

			' Nothing, not "", means the type was not recognised.
			Return Nothing
		End Function

		''' <summary>
		''' Given a full base path and a relative path, return the full path of the
		''' relative path.
		''' </summary>
		''' <param name="basePath">Full path to treat as the "current directory"</param>
		''' <param name="path">Path of file relative to the base path</param>
		''' <returns>path, expressed as a full path.</returns>
		''' <example>
		''' 1.) GetFullPathFromRelativePath( "c:\windows\", "system32\notepad.exe" )
		''' would result in the path "c:\windows\system32\notepad.exe"
		''' 
		''' 2.) GetFullPathFromRelativePath( "c:\windows\system32\, "..\..\autoexec.bat" )
		''' would return "c:\autoexec.bat"
		''' </example>
		Public Function GetFullPathFromRelativePath(ByVal basePath As String, ByVal path As String) As String
			' When either argument is Nothing, the other is returned unchanged.
			If IsNothing(basePath) Then
				Return path
			End If

			If IsNothing(path) Then
				Return basePath
			End If

			Dim result As String
			Dim baseComponents() As String = basePath.Replace("/", "\").Split("\"c)
			Dim length As Integer = baseComponents.Length - 1

			Dim pathComponents() As String = path.Replace("/", "\").Split("\"c)
			Dim count As Integer = pathComponents.Length
			Dim startIndex As Integer = 0

			' Don't include file name at the end of base path
			If baseComponents(length) = "" OrElse File.Exists(basePath) OrElse Directory.Exists(basePath) = False Then
				length = length - 1
			End If 'else it was a directory										

			' number of ".." tokens indicate where path should start relative to basePath
			Dim dirPath As String
			' Each ".." anywhere in path removes one base component and skips one leading path
			' component, so ".." tokens are assumed to lead.
			For Each dirPath In pathComponents
				If dirPath = ".." Then
					length = length - 1
					startIndex = startIndex + 1
				End If
			Next dirPath

			' start from root drive
			If length >= 0 Then
				Dim i As Integer
				For i = 0 To length Step +1
					If i > 0 Then
						result = result + "\"
					End If
					result = result + baseComponents(i)
				Next i
			End If

			' following path from base
			If startIndex <= (count - 1) Then
				Dim i As Integer
				For i = startIndex To (count - 1) Step +1
					result = result + "\"
					result = result + pathComponents(i)
				Next i
			End If
			Return result

		End Function
       
		''' <summary>
		''' Given that the current directory is "c:\windows\memory", give me the relative 
		''' directory to a file located at "c:\windows\downloaded program files\Germ\g.gif"
		''' </summary>
		''' <param name="basePath">Full Path considered to be "current directory"</param>
		''' <param name="path">Full Path to  file/directory to </param>
		''' <returns>relative path needed to reach path (file or directory) from basePath</returns>
		Public Function GetRelativePathFromFullPath(ByVal basePath As String, ByVal path As String) As String
			If IsNothing(basePath) Then
				Return path
			End If

			If IsNothing(path) Then
				Return basePath
			End If
			Dim relativePath As String
			Dim basePathComponents As String() = basePath.Replace("/", "\").Split("\"c)
			Dim depth As Integer = basePathComponents.Length

			Dim pathComponents As String() = path.Replace("/", "\").Split("\"c)
			Dim count As Integer = pathComponents.Length

			Dim i As Integer
			Dim startIndex As Integer


			' Assume base path does NOT end in a file name
			If (File.Exists(basePath) OrElse Directory.Exists(basePath) = false) Then
				depth = depth - 1
			End If 'else it must of been a directory

			' Count number of matching subdirs

			For i = 0 To (depth - 1) Step +1
				' Components are compared after StringUtils.InvariantLCase, so case differences
				' still count as a match.
				If ((i <= (count - 1)) AndAlso _
					( _
						StringUtils.InvariantLCase(basePathComponents(i)) = StringUtils.InvariantLCase(pathComponents(i)) _
					) _
				) Then
					continue for
				End If
				Exit For
			Next i

			startIndex = i

			' One ".." per base component left after the common prefix. Example: base
			' "c:\windows\memory" (an existing directory) and "c:\windows\downloaded program
			' files\Germ\g.gif" share two components and give "..\downloaded program
			' files\Germ\g.gif".
			For i = startIndex To (depth - 1) Step +1
				If (i > startIndex) Then
					relativePath = relativePath + "\"
				End If
				relativePath = relativePath + ".."
			Next i
			For i = startIndex To count - 1 Step +1
				If ( _
					IsNothing(relativePath) = false AndAlso _
					relativePath.Length > 0 _
				) Then
					relativePath = relativePath + "\"
				End If
				relativePath = relativePath + pathComponents(i)
			Next i
			' Identical paths add nothing, so Nothing is returned rather than "".
			Return relativePath
		End Function

		''' <summary>
		''' Given a array of fileInfos, find and return the one that was most recently modified.
		''' </summary>
		''' <param name="fileInfos">array of FileInfo entries to compare against.</param>
		''' <returns>most recently modified file of the listed ones</returns>
		''' <remarks>
		''' Array.Sort sorts the array using the specified comparer, 
		''' so when it is done, fileInfos(0) is the most recently modified.
		''' </remarks>
		Public Function GetMostRecentlyModifiedFile(ByVal fileInfos As FileInfo()) As FileInfo
			If IsNothing(fileInfos) Then
				Throw New ArgumentNullException("fileInfos")
			End If

			If fileInfos.Length > 0 Then
				Dim writeTimeComparer As IComparer = New FileSystemInfoComparators.LastWriteTimeComparator(false, Nothing)
				' Array.Sort reorders the caller's array in place.
				Array.Sort(fileInfos, writeTimeComparer)
				Dim mostRecentFile As FileInfo = fileInfos(0)
				Return mostRecentFile
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Given a array of fileInfos, find and return the one that was least recently modified.
		''' </summary>
		''' <param name="fileInfos">array of FileInfo entries to compare against.</param>
		''' <returns>least recently modified file of the listed ones</returns>
		''' <remarks>
		''' Array.Sort sorts the array using the specified comparer, 
		''' so when it is done, fileInfos(0) is the least recently modified.
		''' </remarks>
		Public Function GetLeastRecentlyModifiedFile(ByVal fileInfos As FileInfo()) As FileInfo
			If IsNothing(fileInfos) Then
				Throw New ArgumentNullException("fileInfos")
			End If

			If fileInfos.Length > 0 Then
				Dim writeTimeComparer As IComparer = New FileSystemInfoComparators.LastWriteTimeComparator(True, Nothing)
				' Array.Sort reorders the caller's array in place.
				Array.Sort(fileInfos, writeTimeComparer)
				Dim leastRecentFile As FileInfo = fileInfos(0)
				Return leastRecentFile
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Returns the last write time of a file or default value if  File.GetLastWriteTime() cannot be called.
		''' </summary>
		''' <param name="path">Full path of file</param>
		''' <param name="defaultValue">Default File.GetLastWriteTime() value to return if the call cannot be made.</param>
		Public Function GetLastWriteTime(ByVal path As String, ByVal defaultValue As DateTime) As DateTime
			If IsNothing(path) Then
				Throw New ArgumentNullException("path")
			End If

			' A directory path returns defaultValue, because File.Exists is False for directories.
			If File.Exists(path) Then
				Return File.GetLastWriteTime(path)
			End If

			Return defaultValue
		End Function

		''' <summary>
		''' Determine whether a file has the required attributes
		''' </summary>
		''' <param name="filepath">Absolute path to the file (for exampple, c:\autoexec.bat)</param>
		''' <param name="requiredAttributes">values from the FileAttributes enumeration </param>
		''' <returns>True if the file has the required attributes</returns>
		''' <remarks></remarks>
		Public Function IsFileHasAttributes( ByVal filepath As String, ByVal requiredAttributes As System.IO.FileAttributes ) As Boolean
			Dim attributes As FileAttributes = System.IO.File.GetAttributes( filepath )
			' True when any one of the requested flags is set, not all of them. ReadOnly Or Hidden
			' on a hidden file gives True.
			If ( (attributes And requiredAttributes) = 0 ) Then
				Return False
			End If
			Return True
		End Function
	End Module


End Namespace 'GalvaVik.Base.Utils
