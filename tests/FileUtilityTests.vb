Imports System.IO
Imports BaseClasses.Utils

Public Class FileUtilityTests
    Implements IDisposable

    ''' <summary>
    ''' Every test instance gets a fresh, uniquely named temporary folder, and Dispose deletes it
    ''' with everything under it.
    ''' </summary>
    Private ReadOnly root As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fileutils" & Guid.NewGuid().ToString("N")))

    ''' <summary>
    ''' Creates any missing parent folders first, so nested paths such as "sub1/deep" can be written
    ''' in one call.
    ''' </summary>
    Private Function Put(relative As String, text As String) As String
        Dim full As String = Path.Combine(root.FullName, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, text)
        Return full
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        root.Delete(True)
    End Sub

    <Fact>
    Public Sub FindsCopiesMovesAndDeletesFolders()
        Put("a.txt", "a")
        Put("sub1/b.txt", "b")
        Put("sub1/deep/c.txt", "c")
        Put("other/sub2/d.txt", "d")
        Put("sub1/e.log", "e")

        ' Files directly in root are taken, as are files in folders matching "sub*" at any depth,
        ' even under "other". "deep" does not match, so c.txt is left out, and e.log fails the
        ' file pattern.
        Dim found As FileInfo() = FileUtils.FindFiles(root, "sub*", "*.txt", True)
        Assert.Equal(New String() {"a.txt", "b.txt", "d.txt"}, Array.ConvertAll(found, Function(f) f.Name).OrderBy(Function(n) n).ToArray())
        ' With no folder pattern, all four .txt files at every depth are found.
        Assert.Equal(4, FileUtils.FindFiles(root, "*.txt", True).Length)

        Dim copy As String = Path.Combine(root.FullName, "copy")
        FileUtils.CopyDirectory(Path.Combine(root.FullName, "sub1"), copy)
        Assert.Equal("c", FileUtils.ReadTextFile(Path.Combine(copy, "deep", "c.txt")))
        ' Copying onto a folder that already exists throws IOException and does not merge.
        Assert.Throws(Of IOException)(Sub() FileUtils.CopyDirectory(Path.Combine(root.FullName, "sub1"), copy))

        Dim moved As String = Path.Combine(root.FullName, "moved")
        Directory.CreateDirectory(moved)
        File.WriteAllText(Path.Combine(copy, ".hidden"), "h")
        ' The contents of "copy" land directly in "moved", dot-named files included, and the
        ' source folder is removed.
        FileUtils.MoveDirectory(copy, moved, False)
        Assert.False(Directory.Exists(copy))
        Assert.Equal("h", FileUtils.ReadTextFile(Path.Combine(moved, ".hidden")))
        Assert.Equal("b", FileUtils.ReadTextFile(Path.Combine(moved, "b.txt")))
        Assert.True(File.Exists(Path.Combine(moved, "deep", "c.txt")))

        Directory.CreateDirectory(Path.Combine(moved, "empty"))
        ' The recursive delete also removes empty subfolders.
        FileUtils.DeleteDirectory(moved, True)
        Assert.False(Directory.Exists(moved))
    End Sub

    <Fact>
    Public Sub PathsAreResolvedAgainstABaseFolderOrFile()
        Directory.CreateDirectory(Path.Combine(root.FullName, "pages"))
        Assert.Equal(Path.Combine(root.FullName, "img", "a.gif"), FileUtils.GetFullPathFromRelativePath(Path.Combine(root.FullName, "pages"), "../img/a.gif"))
        ' A base that names a file is resolved from the file's folder, so ".." climbs from "pages"
        ' to "C:\site".
        Assert.Equal("C:\site\img\a.gif", FileUtils.GetFullPathFromRelativePath("C:\site\pages\default.aspx", "..\img\a.gif"))
        ' The two paths differ in the case of "Site" and still share a root, so case is ignored
        ' when comparing.
        Assert.Equal("..\img\a.gif", FileUtils.GetRelativePathFromFullPath("C:\site\pages\default.aspx", "C:\Site\img\a.gif"))
        ' Only the text after the last dot is returned, without the dot, and a name with no dot
        ' gives "".
        Assert.Equal("pdf", FileUtils.GetFileExtension("report.final.pdf"))
        Assert.Equal("", FileUtils.GetFileExtension("README"))
    End Sub

    <Fact>
    Public Sub FileKindsAreToldFromTheirFirstBytes()
        Dim gif As Byte() = System.Text.Encoding.ASCII.GetBytes("GIF89a" & New String(" "c, 20))
        Assert.Equal("gif", FileUtils.GetFileExtension(gif))
        Dim pdf As Byte() = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4" & New String(" "c, 20))
        Assert.Equal("pdf", FileUtils.GetFileExtension(pdf))
        ' Bytes that match no known header give Nothing and not an empty string.
        Assert.Null(FileUtils.GetFileExtension(New Byte(19) {}))
    End Sub

    <Fact>
    Public Sub ReadingAMissingFileGivesEmptyTextOrThrowsOnRequest()
        Dim missing As String = Path.Combine(root.FullName, "none.txt")
        Assert.Equal("", FileUtils.ReadTextFile(missing))
        ' Assert.Throws needs the exact type, so the second argument makes the read throw a plain
        ' Exception.
        Assert.Throws(Of Exception)(Function() FileUtils.ReadTextFile(missing, True))
        Assert.Equal(New Byte() {104, 105}, FileUtils.ReadBinaryFile(Put("hi.bin", "hi")))
    End Sub

    <Fact>
    Public Sub MostAndLeastRecentlyModifiedFilesAreFound()
        Dim older As New FileInfo(Put("old.txt", "o"))
        Dim newer As New FileInfo(Put("new.txt", "n"))
        ' Both files are written within the same moment, so their times are set apart explicitly.
        older.LastWriteTime = New DateTime(2020, 1, 1)
        newer.LastWriteTime = New DateTime(2024, 1, 1)
        Assert.Equal("new.txt", FileUtils.GetMostRecentlyModifiedFile(New FileInfo() {older, newer}).Name)
        ' The arrays come in opposite orders, so the result cannot depend on position.
        Assert.Equal("old.txt", FileUtils.GetLeastRecentlyModifiedFile(New FileInfo() {newer, older}).Name)
        Assert.Null(FileUtils.GetMostRecentlyModifiedFile(New FileInfo() {}))
        ' An empty array gives Nothing, but Nothing itself throws.
        Assert.Throws(Of ArgumentNullException)(Function() FileUtils.GetMostRecentlyModifiedFile(Nothing))
    End Sub
End Class
