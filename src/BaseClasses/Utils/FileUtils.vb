#Region "Imported Namespaces"

Imports BaseClasses.IO.FileSystemInfoComparators

Imports System.IO

Imports System.Collections.Generic
Imports System.Threading

#End Region  'Imported Namespaces

Namespace BaseClasses.Utils
#Region "FileUtils"

Public Module FileUtils

#Region "FileSearch Functions"

    ''' <summary>
    ''' Find all files matching FileSearchPattern in directory, and in all subdirectories that match
    '''    SubdirSearchPattern
    ''' </summary>
    ''' <param name="rootDir">Initial directory to search</param>
    ''' <param name="subdirSearchPattern">Search pattern to match subdirectories by</param>
    ''' <param name="fileSearchPattern">Search pattern to match files by</param>
    ''' <param name="bSearchRootDir">True if RootDir should be searched</param>
    ''' <returns>all files that match the given file search pattern</returns>
    Public Function FindFiles(ByVal rootDir As DirectoryInfo, ByVal subdirSearchPattern As String, _
            ByVal fileSearchPattern As String, ByVal bSearchRootDir As Boolean) As FileInfo()
        If IsNothing(rootDir) Then Throw New ArgumentNullException("rootDir")
        Dim ary As New ArrayList
        If bSearchRootDir Then
            Dim files() As FileInfo = FindFiles(rootDir, fileSearchPattern, False)
            If Not IsNothing(files) AndAlso files.Length > 0 Then
                ary.AddRange(files)
            End If
        End If
        ' Subdirectories are collected recursively, and each one is then searched without
        ' recursion. This way every matching folder is scanned exactly once.
        Dim dirs() As DirectoryInfo = FindSubDirectories(rootDir, subdirSearchPattern, True)
        For Each dir As DirectoryInfo In dirs
            ' No files returned for root directory
            Dim dirFiles() As FileInfo = FindFiles(dir, fileSearchPattern, False)
            If Not IsNothing(dirFiles) AndAlso dirFiles.Length > 0 Then
                ary.AddRange(dirFiles)
            End If
        Next
        Return CType(ary.ToArray(GetType(FileInfo)), FileInfo())
    End Function  'FindFiles()

    ''' <summary>
    ''' Find all directories containing a file matching FileSearchPattern
    ''' </summary>
    ''' <param name="rootDir">Initial directory to search</param>
    ''' <param name="subdirSearchPattern">Search pattern to match subdirectories by</param>
    ''' <param name="fileSearchPattern">Search pattern to match files by</param>
    ''' <param name="bSearchRootDir">True if RootDir should be searched</param>
    ''' <returns>all directories that contain a file that match the given file search pattern</returns>
    Public Function FindDirectoriesContainingFile(ByVal rootDir As DirectoryInfo,
            ByVal subdirSearchPattern As String, ByVal fileSearchPattern As String,
            ByVal bSearchRootDir As Boolean) As DirectoryInfo()
        If IsNothing(rootDir) Then Throw New ArgumentNullException("rootDir")
        Dim result As New ArrayList
        If bSearchRootDir Then
            Dim files() As FileInfo = FindFiles(rootDir, fileSearchPattern, False)
            If Not IsNothing(files) AndAlso files.Length > 0 Then
                result.Add(rootDir)
            End If
        End If
        Dim dirs() As DirectoryInfo = FindSubDirectories(rootDir, subdirSearchPattern, True)
        For Each dir As DirectoryInfo In dirs
            ' No files returned for root directory
            Dim files() As FileInfo = FindFiles(dir, fileSearchPattern, False)
            If Not IsNothing(files) AndAlso files.Length > 0 Then
                result.Add(dir)
            End If
        Next
        Return CType(result.ToArray(GetType(DirectoryInfo)), DirectoryInfo())
    End Function 'FindDirectoriesContainingFile

    ''' <summary>
    ''' Find all files matching FileSearchPattern in directory, and in all subdirectories, if Recursive
    '''    is True
    ''' </summary>
    ''' <param name="rootDir">Initial directory to search</param>
    ''' <param name="fileSearchPattern">Search pattern to match files by</param>
    ''' <param name="bRecursive">True if subdirectories should be searched</param>
    ''' <returns>all files that match the given file search pattern</returns>
    Public Function FindFiles(ByVal rootDir As DirectoryInfo, ByVal fileSearchPattern As String, _
            ByVal bRecursive As Boolean) As FileInfo()
        If IsNothing(rootDir) Then Throw New ArgumentNullException("rootDir")
        Dim files() As FileInfo = Nothing
        ' A Nothing pattern lists every file.
        If IsNothing(fileSearchPattern) Then
            files = rootDir.GetFiles()
        Else
            Try

                files = rootDir.GetFiles(fileSearchPattern)
            Catch ex As Exception
                ' Nothing found
            End Try
        End If
        If bRecursive AndAlso Not IsNothing(files) Then
            Dim result As New ArrayList(files)
            Dim dirs() As DirectoryInfo = rootDir.GetDirectories()
            For Each dir As DirectoryInfo In dirs
                Dim subFiles() As FileInfo = FindFiles(dir, fileSearchPattern, True)
                If Not IsNothing(subFiles) AndAlso subFiles.Length > 0 Then
                    result.AddRange(subFiles)
                End If
            Next
            ' The original array is returned unchanged unless a subdirectory contributed files.
            If result.Count > files.Length Then
                files = CType(result.ToArray(GetType(FileInfo)), FileInfo())
            End If
        End If
        Return files
    End Function 'FindFiles

    ''' <summary>
    ''' Find all subdirectories matching FileSearchPattern in directory, and in all subdirectories,
    '''    if Recursive is True
    ''' </summary>
    ''' <param name="rootDir">Initial directory to search</param>
    ''' <param name="dirSearchPattern">Search pattern to match files by</param>
    ''' <param name="bRecursive">True if subdirectories should be searched</param>
    ''' <returns>all subdirectories that match the given search pattern</returns>
    Public Function FindSubDirectories(ByVal rootDir As DirectoryInfo, _
            ByVal dirSearchPattern As String, ByVal bRecursive As Boolean) As DirectoryInfo()
        If IsNothing(rootDir) Then Throw New ArgumentNullException("rootDir")
        Dim dirs() As DirectoryInfo
        If IsNothing(dirSearchPattern) Then
            dirs = rootDir.GetDirectories()
        Else
            dirs = rootDir.GetDirectories(dirSearchPattern)
        End If
        If bRecursive Then
            Dim result As New ArrayList(dirs)
            Dim tmp() As DirectoryInfo
            ' With a pattern, recursion descends into every subdirectory, not only the matching
            ' ones, so a match nested under a non-matching folder is still found.
            If IsNothing(dirSearchPattern) Then
                tmp = dirs
            Else
                tmp = rootDir.GetDirectories()
            End If
            For Each subdir As DirectoryInfo In tmp
                Dim subdirs() As DirectoryInfo = FindSubDirectories(subdir, dirSearchPattern, True)
                If Not IsNothing(subdirs) AndAlso subdirs.Length > 0 Then
                    result.AddRange(subdirs)
                End If
            Next
            ' Result order is direct matches first, then the matches under each subfolder in turn.
            If result.Count > dirs.Length Then
                dirs = CType(result.ToArray(GetType(DirectoryInfo)), DirectoryInfo())
            End If
        End If
        Return dirs
    End Function 'FindSubDirectories

#End Region  'FileSearch Functions

#Region "Directory Operations"

  '''
  ''' Function will copy a source directory to target directory
  '''
  Public Sub CopyDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String)
    CopyDirectory(sourceDirectory, destinationDirectory, False)
  End Sub 'CopyDirectory

   '''
   ''' Copies directory from one location to another.
   '''
   ''' The folder to start copying from
   ''' The folder where should file be copied
   ''' If set to true, files existing in destination directory will be overwritten
   Public Sub CopyDirectory(ByVal sourceDirectory As String,
                            ByVal destinationDirectory As String,
                            ByVal overwriteExistingFiles As Boolean)

        DirectoryOperation(sourceDirectory,
                           destinationDirectory,
                           overwriteExistingFiles,
                           False, FileOperation.Copy, Nothing)
    End Sub

    Public Function IsDirectoryPathValid(ByVal directoryPath As String) As Boolean
        If Directory.Exists(directoryPath) Then
            Return True
        End If
        ' Exceptions from CreateDirectory reach the caller; only a failed delete returns False. An
        ' existing path counts as valid without any test.
        Directory.CreateDirectory(directoryPath)
        Try
            Directory.Delete(directoryPath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

  '''
  ''' Copies directory from one location to another.
  '''
  ''' The folder to start copying from
  ''' The folder where should file be copied
  ''' If set to true, files existing in destination directory will be overwritten
  Public Sub CopyDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String, _
      ByVal overwriteExistingFiles As Boolean, ByVal forceWritable As Boolean, Optional ByVal notOverwriteList As List(Of String) = Nothing)
    DirectoryOperation(sourceDirectory, destinationDirectory, overwriteExistingFiles, forceWritable, _
        FileOperation.Copy, notOverwriteList)
  End Sub 'CopyDirectory

  '''
  ''' Function performs movement of one directory to another including it's contents
  '''
  ''' Directory to move
  ''' Target directory
  ''' Whether files int sourceDirectory should owervrite files in destinationDirectory
  Public Sub MoveDirectory(ByVal sourceDirectory As String, ByVal destinationDirectory As String, _
      ByVal overwriteExistingFiles As Boolean)
    DirectoryOperation(sourceDirectory, destinationDirectory, overwriteExistingFiles, False, FileOperation.Move, Nothing)
  End Sub 'MoveDirectory

  '''
  ''' Removes directory with containing subdirs, files and contents
  '''
  ''' Directory to delete
  ''' If true will delete subdirectories, false will not
  ''' If True, delete not empty directories; otherwise DirectoryNotEmpty Exception should
  Public Sub DeleteDirectory(ByVal sourceDirectory As String, ByVal recursive As Boolean, _
      Optional ByVal deleteNotEmptyToo As Boolean = True)
    ' A whitespace-only path is rejected the same as Nothing.
    If sourceDirectory Is Nothing OrElse sourceDirectory.Trim() = "" Then
      Throw New ArgumentNullException("sourceDirectory")
    End If
    ' A missing directory is a no-op rather than an error.
    If Not Directory.Exists(sourceDirectory) Then
      Exit Sub
    End If
    If deleteNotEmptyToo Then
      Dim files() As String = Directory.GetFiles(sourceDirectory)
      For Each filepath As String In files
        ' File.Delete fails on a read-only file, so the flag is cleared first.
        SetFileReadOnly(filepath, False)
        File.Delete(filepath)
      Next
      Dim dirs() As String = Directory.GetDirectories(sourceDirectory)
      For Each subdir As String In dirs
        DeleteDirectory(subdir, True, deleteNotEmptyToo)
      Next
      If files.Length = 0 AndAlso dirs.Length = 0 Then
        SetFileReadOnly(sourceDirectory, False)
      End If
      ' Contents were removed above; the recursive delete also takes any entries that appear
      ' meanwhile.
      Directory.Delete(sourceDirectory, True)
    Else
      ' A non-recursive delete throws IOException when the folder is not empty.
      Directory.Delete(sourceDirectory, False)
    End If
  End Sub  'DeleteDirectory

    'Performs directory operation. If sourceDirectory is empty ... Exception is fired
    'If target directory does not exist it's created
    'When directory is processed all files are considered. If there are subdirectories recursion is started
    'Depending on operation type if file exists in target directory, it's overwritten only if
    'overwriteExistingFiles flag is set
    'Depending on the operation type proper action is taken
    'When file is processed, forceWritable flag is considered
    'When operation is finished, if MOVE operation sourceDirectory is deleted
    '@param sourceDirectory       Directory to be processed
    '@param destinationDirectory  Target directory
    '@param overwriteExistingFiles If set existing files will be overwritten
    '@param forceWritable         If set copied files will be made writable regardless their attributes
    '@param operation             Operation type to be performed (copy, move)
    Private Enum FileOperation
        Copy
        Move
    End Enum
    Private Sub DirectoryOperation(ByVal sourceDirectory As String, ByVal destinationDirectory As String,
            ByVal overwriteExistingFiles As Boolean, ByVal forceWritable As Boolean, ByVal operation As FileOperation,
            Optional ByVal notOverwriteList As List(Of String) = Nothing)
        If sourceDirectory Is Nothing OrElse sourceDirectory.Trim() = "" Then
            Throw New ArgumentNullException("sourceDirectory")
        End If
        If destinationDirectory Is Nothing OrElse destinationDirectory.Trim() = "" Then
            Throw New ArgumentNullException("destinationDirectory")
        End If
        If Not Directory.Exists(sourceDirectory) Then
            Throw New DirectoryNotFoundException(sourceDirectory)
        End If
        If Not Directory.Exists(destinationDirectory) Then
            ' When the destination is missing, a move renames the whole tree in one Directory.Move
            ' and returns, so the per-file merge below runs only when the destination already
            ' exists.
            If operation = FileOperation.Move Then
                Directory.Move(sourceDirectory, destinationDirectory)
                Return
            End If

            If operation = FileOperation.Copy Then
                Directory.CreateDirectory(destinationDirectory)
            End If
        End If

        Dim files As String() = Directory.GetFiles(sourceDirectory)
        For Each filepath As String In files
            Dim attrs As FileAttributes = File.GetAttributes(filepath)
            Dim hidden As Integer = CInt(attrs) And CInt(FileAttributes.Hidden)
            ' From here to the end of the method, the local named System hides the System
            ' namespace, so a qualified name such as System.IO would not resolve below this line.
            Dim System As Integer = CInt(attrs) And CInt(FileAttributes.System)

            ' Hidden and system files are not copied. A move takes them too, so the source folder
            ' is empty when it is deleted below.
            If (hidden = 0 AndAlso System = 0) OrElse operation = FileOperation.Move Then
                Dim filename As String = Path.GetFileName(filepath)
                Dim newFilePath As String = Path.Combine(destinationDirectory, filename)
                Dim fileWasMovedAlready As Boolean = False
                ' The target file already exists. With overwriteExistingFiles, its read-only flag
                ' is cleared so File.Copy can overwrite it, and for a move it is deleted because
                ' File.Move does not overwrite. Without the flag, a move discards the source file
                ' and keeps the existing target.
                If File.Exists(newFilePath) Then
                    If overwriteExistingFiles Then
                        SetFileReadOnly(newFilePath, False)
                        If operation = FileOperation.Move Then
                            File.Delete(newFilePath)
                        End If
                    ElseIf operation = FileOperation.Move Then
                        SetFileReadOnly(filepath, False)
                        File.Delete(filepath)
                        ' This marks the source file as already handled, so the Move branch below
                        ' does not try to move a file that has just been deleted.
                        fileWasMovedAlready = True
                    End If
                End If
                Select Case operation
                    Case FileOperation.Copy
                        ' Entries are matched as exact full target paths (destinationDirectory
                        ' combined with filename), with a case-sensitive Contains. A listed file is copied
                        ' only when no target exists, whatever overwriteExistingFiles says.
                        If notOverwriteList IsNot Nothing AndAlso notOverwriteList.Contains(newFilePath) Then
                            If Not File.Exists(newFilePath) Then
                                File.Copy(filepath, newFilePath, True)
                            End If
                        Else
                            ' Without overwriteExistingFiles, an existing target makes File.Copy
                            ' throw IOException, which ends the whole operation.
                            File.Copy(filepath, newFilePath, overwriteExistingFiles)
                        End If

                        If forceWritable Then
                            ' File.Copy carries the source attributes over, so a read-only source
                            ' gives a read-only copy unless this flag is cleared.
                            SetFileReadOnly(newFilePath, False)
                        End If
                    Case FileOperation.Move
                        If Not fileWasMovedAlready Then
                            File.Move(filepath, newFilePath)
                        End If
                End Select
            End If
        Next
    'Perform recursion on subdirectories
        Dim dirs As String() = Directory.GetDirectories(sourceDirectory)
        For Each subdir As String In dirs
            Dim dirName As String = Path.GetFileName(subdir)
            ' The same notOverwriteList is passed down, so entries for nested files must also be
            ' full target paths.
            DirectoryOperation(subdir, Path.Combine(destinationDirectory, dirName), overwriteExistingFiles, forceWritable, operation, notOverwriteList)
            If operation = FileOperation.Copy AndAlso forceWritable Then
                ' SetFileReadOnly accepts directory paths as well, so this clears the flag on the
                ' target folder.
                SetFileReadOnly(Path.Combine(destinationDirectory, dirName), False)
            End If
        Next

    If operation = FileOperation.Move Then
      'Source directory is empty now => delete it!
      SetFileReadOnly(sourceDirectory, False)
      Directory.Delete(sourceDirectory)
    End If

  End Sub  'DirectoryOperation

  '''
  ''' Changes or clears file's ReadOnly flag
  '''
  ''' File path
  ''' If True file is set to ReadOnly, false otherwise
  Public Sub SetFileReadOnly(ByVal fileName As String, ByVal bReadOnly As Boolean)
    ' An empty name or a path that is neither a file nor a directory is a silent no-op.
    If ((Len(fileName) < 1) OrElse ((Not (File.Exists(fileName)) AndAlso Not (Directory.Exists(fileName))))) Then
      Return
    End If

    Dim fa As FileAttributes = File.GetAttributes(fileName)
    If bReadOnly Then
      ' The attributes are written only when the flag is missing, which avoids a write that would
      ' change nothing.
      If ((fa And FileAttributes.ReadOnly) = 0) Then
        File.SetAttributes(fileName, (fa Or FileAttributes.ReadOnly))
      End If
    Else
      If ((CType(fa, Integer) And CType(FileAttributes.ReadOnly, Integer)) > 0) Then
        File.SetAttributes(fileName, (fa Xor FileAttributes.ReadOnly))
      End If
    End If
  End Sub  'SetFileReadOnly

  '''
  ''' Changes or clears directory's files ReadOnly flag
  '''
  ''' Path pointing to directory
  ''' If True Files are set to ReadOnly, false otherwise
  Public Sub SetDirectoryReadOnly(ByVal dirName As String, ByVal bReadOnly As Boolean)
        ' A valid path never holds a quote; one would break out of the quoted argument
        If dirName IsNot Nothing AndAlso dirName.IndexOf(""""c) >= 0 Then Exit Sub
        ' attrib with the \*.* mask, /S and /D changes the files and subfolders inside dirName,
        ' not dirName itself.
        Dim cmd As String = String.Format("attrib {0}r ""{1}\*.*"" /S /D", IIf(bReadOnly, "+", "-"), dirName)
        ' Wait is True and the timeout is -1, so the call blocks until attrib exits, with its
        ' window hidden.
        Shell(cmd, AppWinStyle.Hide, True, -1)
    End Sub  'SetDirectoryReadOnly

#End Region  'Directory Operations

#Region "Generic File Operations"

  '''
  ''' Read text file from drive
  '''
  ''' Complete Path to file.
    Public Function ReadTextFile(ByVal fileName As String, Optional throughException As Boolean = False) As String

        Dim retryCount As Int32 = 0

        ' There are at most five attempts, 500 ms apart, so a locked or missing file costs about
        ' 2.5 s before giving up. Every exception type is retried.
        While retryCount < 5
            Dim sr As System.IO.StreamReader = Nothing

            Try
                sr = File.OpenText(fileName)
                ' Returning from inside the Try still runs the Finally block, which closes the
                ' reader.
                Return sr.ReadToEnd
            Catch ex As Exception
                Thread.Sleep(500)
                retryCount += 1
            Finally
                If Not IsNothing(sr) Then
                    Try
                        sr.Close()
                    Catch
                    End Try
                End If
            End Try
        End While

        ' The default return of "" cannot be told apart from an empty file; pass throughException
        ' to distinguish them.
        If throughException Then
            Throw New Exception("Fail to read file " & fileName)
        Else
            Return ""
        End If
    End Function  'ReadTextFile

  '''
  ''' Read binary file from drive
  '''
  ''' Complete Path to file.
  Public Function ReadBinaryFile(ByVal fileName As String) As Byte()
    Dim fs As FileStream = Nothing
    Try
        fs = File.OpenRead(fileName)
        ' The buffer is sized to the full file length, and the whole file is read in one call.
        ' Exceptions are not retried, unlike in ReadTextFile.
        Dim data() As Byte = CType(Array.CreateInstance(GetType(Byte), fs.Length), Byte())
      fs.Read(data, 0, data.Length)
      Return data
    Finally
      If Not IsNothing(fs) Then
        Try
          fs.Close()
        Catch
        End Try
      End If
    End Try
  End Function  'ReadBinaryFile

    '''
    ''' Get file extension
    '''
    ''' Complete File Name
    Public Function GetFileExtension(ByVal filename As String) As String
        ' Returns the text after the last dot, without the dot. "report.final.pdf" gives "pdf",
        ' and a name with no dot gives "".
        If IsNothing(filename) Then
            Throw New ArgumentNullException("filename")
        End If
        Dim extPos As Integer = filename.LastIndexOf("."c)
        If extPos < 0 Then
            Return ""
        Else
            Return filename.Substring(extPos + 1)
        End If
    End Function  'GetFileExtension

  Public Function GetFileExtension(ByVal bytes() As Byte) As String
        Dim utf8 As System.Text.Encoding = System.Text.Encoding.UTF8
        ' Null input throws here, and empty input at the ico check below. The head window covers
        ' at most the first 100 bytes.
        Dim EndofArray As Integer = Math.Min(bytes.Length, 100)
        ' The tail window starts 500 bytes before the end. For a 1000-byte input, that is bytes
        ' 500 to 999. For a 300-byte input, it starts at 0 and covers all 300 bytes.
        Dim BeginingOfArray As Integer = Math.Max(bytes.Length - 500, 0)
        Dim SizeOfArray As Integer = Math.Min(bytes.Length, 500)
        Dim fileStart As String = New String(utf8.GetChars(bytes, 0, EndofArray))
        Dim filEnd As String = New String(utf8.GetChars(bytes, BeginingOfArray, SizeOfArray))
        Dim temp As Short
        Dim i As Integer

        ' The checks run in this order, and the first match wins. JFIF may appear anywhere in the
        ' head, while the other signatures must be at its start.
        If fileStart.StartsWith("%PDF", StringComparison.InvariantCulture) Then
            Return "pdf"
        ElseIf fileStart.StartsWith("GIF", StringComparison.InvariantCulture) Then
            Return "gif"
        ElseIf fileStart.IndexOf("JFIF", StringComparison.InvariantCulture) >= 0 Then
            Return "jpg"
        ElseIf fileStart.StartsWith("BM", StringComparison.InvariantCulture) Then
            Return "bmp"
        ElseIf filEnd.IndexOf("MSWordDoc", StringComparison.InvariantCulture) > 0 Then
            Return "doc"
        ElseIf fileStart.StartsWith("II*", StringComparison.InvariantCulture) Or fileStart.StartsWith("MM*", StringComparison.InvariantCulture) Then
            Return "tif"
        End If

        i = 0
        ' The bound keeps i+5 inside the array. At the last pass, i is Length-7, so the reads go
        ' up to Length-2.
        While i < bytes.Length - 6
            Dim HiByte As Byte = bytes(i)
            Dim LoByte As Byte
       Dim TempShort As Short
            LoByte = bytes(i + 1)
            TempShort = LoByte
            TempShort <<= 8
            ' Two bytes are read as a little-endian 16-bit value, with the low-order byte first.
            ' The shift may carry into the sign bit without raising an overflow.
            Dim marker As Short = TempShort Or CType(HiByte, Short)


            If ((marker = 2057)) Then
                ' The compared value is read four bytes past the marker.
                i = i + 2
                i = i + 2
                HiByte = bytes(i)
                LoByte = bytes(i + 1)
                TempShort = LoByte
                TempShort <<= 8
                temp = TempShort Or CType(HiByte, Short)

                If ((temp = 1280) Or (temp = 1536)) Then
                    Return "xls"
                End If
            End If
            i = i + 1
        End While

        ' Bytes 0 to 4 and byte 9 are read, so input shorter than 10 bytes throws here. An
        ' unrecognized content returns Nothing.
        If bytes(0) = 0 AndAlso bytes(1) = 0 AndAlso bytes(2) = 1 AndAlso bytes(3) = 0 AndAlso bytes(4) > 0 AndAlso bytes(4) < 32 AndAlso bytes(9) = 0 Then
            Return "ico"
        End If
        Return Nothing
    End Function  'GetFileExtension

  ''' 
  ''' based on a base path, get a path relative to the base path
  ''' 
  Public Function GetFullPathFromRelativePath(ByVal basePath As String, ByVal path As String) As String
    Dim basePathTokens As String()
    Dim pathTokens As String()
    Dim token As String
    Dim result As String
    Dim tokenCount As Integer
    Dim upDirCount As Integer
    Dim tokenId As Integer
    Dim i As Integer

    If IsNothing(basePath) Then Return path
    If IsNothing(path) Then Return basePath

    basePathTokens = basePath.Replace("/", "\").Split(New Char(0) {"\"c})
    tokenCount = basePathTokens.Length - 1
    pathTokens = path.Replace("/", "\").Split(New Char(0) {"\"c})
    upDirCount = pathTokens.Length
    tokenId = 0

    ' A base path that does not exist is also treated as a file path, and its last token is
    ' dropped.
    If basePathTokens(tokenCount) = "" OrElse File.Exists(basePath) OrElse Not Directory.Exists(basePath) Then
      'Base path is not a directory; assume its last token is a file name
      tokenCount = tokenCount - 1
    End If
    ' Every ".." token is counted wherever it appears, and tokenId assumes they all lead the path.
    ' For a base folder "C:\site\pages" and "..\img\a.gif", tokenCount drops from 2 to 1 and
    ' tokenId is 1, which gives "C:\site\img\a.gif".
    For Each token In pathTokens
      If token = ".." Then
        tokenCount = tokenCount - 1
        tokenId = tokenId + 1
      End If
    Next

    result = ""
    If tokenCount > 0 Then
      For i = 0 To tokenCount
        If i > 0 Then result = result & "\"
        result = result & basePathTokens(i)
      Next
    End If
    If tokenId <= upDirCount - 1 Then
      For i = tokenId To upDirCount - 1
        result = result & "\"
        result = result & pathTokens(i)
      Next
    End If

    ' If the base contributed no tokens, result begins with "\"; Path.GetFullPath then resolves
    ' the combined path.
    If result.StartsWith("\", StringComparison.InvariantCulture) Then
      Return System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, path))
    Else
      Return result
    End If
  End Function  'GetFullPathFromRelativePath

    Public Function GetRelativePathFromFullPath(ByVal basePath As String, ByVal path As String) As String
        Dim basePathTokens() As String, pathTokens() As String
        Dim result As String
        Dim tokenCount As Integer
        Dim upDirCount As Integer
        Dim tokenId As Integer
        Dim i As Integer
        If IsNothing(basePath) Then Return path
        If IsNothing(path) Then Return basePath
        basePathTokens = basePath.Replace("/", "\").Split(New Char(0) {"\"c})
        tokenCount = basePathTokens.Length
        pathTokens = path.Replace("/", "\").Split(New Char(0) {"\"c})
        upDirCount = pathTokens.Length
        If File.Exists(basePath) OrElse Not Directory.Exists(basePath) Then
            'Base path is not a directory; assume its last token is a file name
            tokenCount = tokenCount - 1
        End If
        'Remove leading dirs leaving several level dirs
        tokenId = 0
        ' Matching is case-insensitive. For a base folder "C:\site\pages" and "C:\site\img\a.gif",
        ' two tokens match, one ".." is added, and the result is "..\img\a.gif".
        Do While tokenId <= tokenCount - 1 AndAlso
                tokenId <= upDirCount - 1 AndAlso
        StringUtils.InvariantLCase(basePathTokens(tokenId)) = StringUtils.InvariantLCase(pathTokens(tokenId))
            tokenId = tokenId + 1
        Loop
        'Add ../ for every dir in the absolute path dir list
        result = ""
        For i = tokenId To tokenCount - 1
            If i > tokenId Then result = result & "\"
            result = result & ".."
        Next 'i
        'Add remaining (not equal) absolute path tokens to complete relative path
        For i = tokenId To upDirCount - 1
            ' The separator is added only after existing content, so an identical prefix yields a
            ' path with no leading "\".
            If result IsNot Nothing AndAlso result.Length > 0 Then
                result = result & "\"
            End If
            result = result & pathTokens(i)
        Next 'i
        Return result
    End Function  'GetRelativePathFromFullPath

  ''' 
  ''' Find the most recently modified file among file information array
  ''' If file information array is empty or null, return null
  ''' 
  ''' Array of System.IO.FileInfo
  ''' File information of the file most recently modified
  Public Function GetMostRecentlyModifiedFile(ByVal fileInfos As FileInfo()) As FileInfo
    ' A Nothing array throws; only an empty array returns Nothing.
    If IsNothing(fileInfos) Then Throw New ArgumentNullException("fileInfos")
    If fileInfos.Length > 0 Then
      Dim comparator As LastWriteTimeComparator = New LastWriteTimeComparator(False, Nothing)
      ' Array.Sort reorders the caller's array in place.
      Array.Sort(fileInfos, comparator)
      Return fileInfos(0)
    Else
      Return Nothing
    End If
  End Function  'GetMostRecentlyModifiedFile

  ''' 
  ''' Find the least recently modified file among file information array
  ''' If file information array is empty or null, return null
  ''' 
  ''' Array of System.IO.FileInfo
  ''' File information of the file least recently modified
  Public Function GetLeastRecentlyModifiedFile(ByVal fileInfos As FileInfo()) As FileInfo
    If IsNothing(fileInfos) Then Throw New ArgumentNullException("fileInfos")
    If fileInfos.Length > 0 Then
      Dim comparator As LastWriteTimeComparator = New LastWriteTimeComparator(True, Nothing)
      ' This also sorts the caller's array in place.
      Array.Sort(fileInfos, comparator)
      Return fileInfos(0)
    Else
      Return Nothing
    End If
  End Function  'GetLeastRecentlyModifiedFile

  ''' 
  ''' Check if LastWriteTime set for a file not in future. In case the LastWriteTime is
  ''' set in future, this function change this to the current time (file should be defined
  ''' as not changed for a long period even it is indeed sooner). This update cannot be
  ''' made if the file is readonly but only if temporary the readonly is removed and then
  ''' restored.
  ''' If file does not exists, defaultValue is returned
  ''' 
  '''     It should point to an existing file
  '''     It should point to an existing file
  Public Function GetLastWriteTime(ByVal path As String, ByVal defaultValue As Date) As DateTime
    If IsNothing(path) Then Throw New ArgumentNullException("path")
    If File.Exists(path) Then
      ' A future timestamp is reset to now. File.SetLastWriteTime fails on a read-only file, so
      ' the flag is lifted and then restored.
      If DateTime.Now < File.GetLastWriteTime(path) Then
        If IsFileHasAttributes(path, FileAttributes.ReadOnly) Then
          SetFileReadOnly(path, False)
          File.SetLastWriteTime(path, DateTime.Now)
          SetFileReadOnly(path, True)
        Else
          File.SetLastWriteTime(path, DateTime.Now)
        End If
      End If
      ' The time is read back from the file rather than returned from Now, so the value matches
      ' what the file system stored.
      Return File.GetLastWriteTime(path)
    Else
      Return defaultValue
    End If
  End Function  'GetLastWriteTime

  ''' 
  ''' Check if a file has specific attributes
  ''' 
  '''     It is OK to point to a non-existing file. For a non-existing file
  '''     the answer is always false
  ''' 
  ''' Any possible combination of FileAttributes
  ''' True if and only if the file has the given attributes inside the required ones
  Public Function IsFileHasAttributes(ByVal filepath As String, ByVal requiredAttributes As FileAttributes) As Boolean
    'Throws DirectoryNotFoundException, FileNotFoundException, PathTooLongException,
    'SecurityException, UnauthorizedAccessException
    If String.IsNullOrEmpty(filepath) OrElse Not File.Exists(filepath) Then Return False
    Dim attributes As FileAttributes = File.GetAttributes(filepath)
    ' Returns True if any of the requested bits is set, not all of them. For ReadOnly Or Hidden, a
    ' file that is only Hidden returns True. A directory always gives False, because File.Exists
    ' is False for it.
    If (attributes And requiredAttributes) = 0 Then Return False
    Return True
  End Function  'IsFileHasAttributes

  ''' 
  ''' Get relative path of an icon to be used for a file for browsing
  ''' 
  '''     A valid file path
  ''' The image path for that file, or null, if unrecognized file type
  Public Function GetWindowsFileIcon(ByVal path As String) As String
    If IsNothing(path) OrElse path.Equals("") Then Return Nothing
    ' The comparison is case-insensitive because both sides are upper-cased. The return value is
    ' an image file name, not a full path.
    If StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".html"), StringComparison.InvariantCulture) Then
      Return "html.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".xml"), StringComparison.InvariantCulture) Then
      Return "sitemap.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".aspx"), StringComparison.InvariantCulture) Then
      Return "aspx.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".ascx"), StringComparison.InvariantCulture) Then
      Return "ascx.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".vb"), StringComparison.InvariantCulture) Then
      Return "vb.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".cs"), StringComparison.InvariantCulture) Then
      Return "cs.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".sql"), StringComparison.InvariantCulture) Then
      Return "sql.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".jpg"), StringComparison.InvariantCulture) OrElse _
        StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".gif")) OrElse _
        StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".bmp")) OrElse _
        StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".png")) Then
      Return "image.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".config"), StringComparison.InvariantCulture) Then
      Return "config.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".css"), StringComparison.InvariantCulture) Then
      Return "css.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".report"), StringComparison.InvariantCulture) Then
      Return "report.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".word"), StringComparison.InvariantCulture) Then
      Return "word.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".sitemap"), StringComparison.InvariantCulture) Then
      Return "sitemap.gif"
    ElseIf StringUtils.InvariantUCase(path).EndsWith(StringUtils.InvariantUCase(".master"), StringComparison.InvariantCulture) Then
      Return "aspx.gif"
    Else
      Return Nothing
    End If
  End Function  'GetWindowsFileIcon

  ''' 
  ''' Get path to system temporary folder;
  ''' make sure the folder exists
  ''' 
  Public Function GetWindowsTempFolder() As String
        Dim tempPath As String = Path.GetTempPath()
        ' GetTempPath can name a folder that does not exist yet.
        If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
        Return tempPath
    End Function  'GetWindowsTempFolder

    Public Function GetSubDirectory(ByVal filepath As String) As String
        Dim tokens() As String = filepath.Replace("/", "\").Split(New Char(0) {"\"c})
        ' Returns the first token. "pages/a.aspx" gives "pages", a path starting with a separator
        ' gives "", and a path without separators is returned whole.
        Return tokens(0)
    End Function  'GetSubDirectory

    ''' 
    ''' Given a file path, extract the file name
    ''' 
    ''' The file path to process
    ''' The file name
    Public Function GetFileName(ByVal filepath As String) As String
        Dim tokens() As String = filepath.Replace("/", "\").Split(New Char(0) {"\"c})
        ' A path ending in a separator gives "".
        Return tokens(tokens.Length - 1)
    End Function  'GetFileName

    ''' 
    ''' Extract file path from the relative file path; remove the first directory token
    ''' from the relative path and change .aspx to .xml
    ''' 
    ''' The relative file path
    ''' The file path pointing to the file metadata for the specified field
    Public Function GetFilePath(ByVal relativeFilePath As String) As String
        ' The ".aspx" replacement is case-sensitive and applies to every occurrence.
        Dim result As String = (relativeFilePath.Replace("/", "\")).Replace(".aspx", ".xml")
        ' Exactly three characters are dropped, whatever the first directory is: "ab\page.aspx"
        ' gives "page.xml". Input shorter than three characters throws.
        result = result.Substring(3)  'remove first dir
        Return result
    End Function  'GetFilePath


    ''' 
    ''' Is a given file or directory path in a subdirectory?
    ''' 
    ''' The pathname of a file or directory to test with the first directory deleted.
    ''' The subdirectory name
    ''' True if the file or directory is in the sub-directory
    Public Function HasSubDirectory(ByVal filepath As String, ByVal subdir As String) As Boolean
        Dim tokens() As String = filepath.Replace(Path.DirectorySeparatorChar, "/"c).Split(New Char(0) {"/"c})
        For Each token As String In tokens
            ' Tokens are compared exactly and case-sensitively, and the file name token can match
            ' too.
            If token = subdir Then Return True
        Next
        Return False
    End Function  'HasSubDirectory

    ''' 
    ''' Get back string with properly capitated directory path. Paths we get
    ''' from .NET framework after capitalized, for example, http:\\LOCALHOST\...
    ''' 
    ''' ASP Folder path
    ''' Proper cased directory path
    Public Function GetProperDirectoryCapitalization(ByVal dirInfo As DirectoryInfo) As String
        Dim parentDirectoryInfo As DirectoryInfo = dirInfo.Parent
        If parentDirectoryInfo Is Nothing Then
            ' Only the root is upper-cased, so "c:\" becomes "C:\".
            Return dirInfo.Name.ToUpper
        Else
            Return Path.Combine(GetProperDirectoryCapitalization(parentDirectoryInfo), _
                parentDirectoryInfo.GetDirectories(dirInfo.Name)(0).Name)
        End If
    End Function 'GetProperDirectoryCapitalization

    ''' 
    ''' Get back string with properly capitated directory path.
    ''' 
    ''' ASP File path
    ''' Proper cased directory path
    Public Function GetProperFilePathCapitalization(ByVal filename As String) As String
        Dim fi As FileInfo = New FileInfo(filename)
        Dim dirInfo As DirectoryInfo = fi.Directory
        Return Path.Combine(GetProperDirectoryCapitalization(dirInfo), _
            dirInfo.GetFiles(fi.Name)(0).Name)
    End Function 'GetProperFilePathCapitalization

#End Region  'Generic File Operations

End Module

#End Region  'FileUtils
End Namespace
