Imports System.IO
Imports System.IO.Compression
Imports Xunit

Public Class ZipManagerTests
    ''' <summary>
    ''' A separate temp folder for each test instance, so the fixed names below do not collide.
    ''' </summary>
    Private ReadOnly m_sRoot As String = Path.Combine(Path.GetTempPath(), "zip" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Folder "in" holding a.txt and sub/b.txt
    ''' </summary>
    Private Function sSourceFolder() As String
        Dim sSource As String = Path.Combine(m_sRoot, "in")
        Directory.CreateDirectory(Path.Combine(sSource, "sub"))
        ' 100000 identical characters compress to very little and are long enough to give more
        ' than one progress report.
        File.WriteAllText(Path.Combine(sSource, "a.txt"), New String("a"c, 100000))
        File.WriteAllText(Path.Combine(sSource, "sub", "b.txt"), "b")
        Return sSource
    End Function

    <Fact>
    Public Sub FolderRoundTripKeepsTheTreeAndReportsProgress()
        Dim oZip As New ZipManager
        Dim sZip As String = Path.Combine(m_sRoot, "in.zip")
        Dim iProgress As Integer
        ' Counts the Progress events; their arguments are not checked.
        AddHandler oZip.Progress, Sub(iPosition, sFileName, iFileLength) iProgress += 1

        ' True stores each file under its folder, so b.txt goes in as sub/b.txt.
        oZip.CreateZipFromFolder(sSourceFolder(), sZip, True)
        oZip.OpenZipFile(sZip)

        Assert.True(iProgress >= 2)
        ' GetFileList gives bare file names even though b.txt is stored with its folder.
        Assert.Equal({"a.txt", "b.txt"}, oZip.GetFileList())
        ' With True, both extraction routes recreate sub under the destination, as the checks
        ' below show.
        oZip.ExtractAllFilesFromCurrentZip(Path.Combine(m_sRoot, "all"), True)
        oZip.CloseCurrentZipFile()
        oZip.ExtractZipToFolder(sZip, Path.Combine(m_sRoot, "out"), True)
        Assert.Equal("b", File.ReadAllText(Path.Combine(m_sRoot, "all", "sub", "b.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(m_sRoot, "out", "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub WithoutTheTreeEntriesAndFilesAreFlat()
        Dim oZip As New ZipManager
        Dim sZip As String = Path.Combine(m_sRoot, "flat.zip")

        ' False stores each file under its bare name, as the entry names read straight from the
        ' archive show.
        oZip.CreateZipFromFolder(sSourceFolder(), sZip, False)
        Using oArchive As ZipArchive = ZipFile.OpenRead(sZip)
            Assert.Equal({"a.txt", "b.txt"}, oArchive.Entries.Select(Function(oEntry) oEntry.FullName))
        End Using
        Directory.CreateDirectory(Path.Combine(m_sRoot, "out"))
        Directory.CreateDirectory(Path.Combine(m_sRoot, "all"))
        oZip.ExtractZipToFolder(sZip, Path.Combine(m_sRoot, "out"), False)
        oZip.OpenZipFile(sZip)
        oZip.ExtractAllFilesFromCurrentZip(Path.Combine(m_sRoot, "all"), False)
        ' Without the tree, b.txt lands directly in each destination folder, with no sub folder.
        Assert.True(File.Exists(Path.Combine(m_sRoot, "out", "b.txt")))
        Assert.True(File.Exists(Path.Combine(m_sRoot, "all", "b.txt")))
    End Sub

    <Fact>
    Public Sub CurrentZipTakesAddsRemovalsAndExtractions()
        Dim oZip As New ZipManager
        Dim sSource As String = sSourceFolder()
        Dim sPacked As String = Path.Combine(m_sRoot, "packed.zip")

        ' Creates an empty zip and makes it the current one that the adds, removal and extraction
        ' below work on.
        oZip.CreateZipFile(sPacked)
        oZip.AddFileToCurrentZip(Path.Combine(sSource, "a.txt"))
        oZip.AddFileToCurrentZip(Path.Combine(sSource, "sub", "b.txt"))
        ' b.txt was added from sub under its bare name, so the bare name removes it.
        oZip.RemoveFileFromCurrentZip("b.txt")
        ' The second argument is a folder: the entry ends up as one/a.txt at its full 100000
        ' bytes.
        oZip.ExtractFileFromCurrentZip("a.txt", Path.Combine(m_sRoot, "one"))
        Assert.Equal({"a.txt"}, oZip.GetFileList())
        oZip.CloseCurrentZipFile()

        Assert.True(oZip.IsZipFile(sPacked))
        ' IsZipFile judges the content, so a text file gives False.
        Assert.False(oZip.IsZipFile(Path.Combine(sSource, "a.txt")))
        Assert.Equal(100000, New FileInfo(Path.Combine(m_sRoot, "one", "a.txt")).Length)
        ' Only a.txt remains, and its repeated character compresses to well under 1000 bytes.
        Assert.True(New FileInfo(sPacked).Length < 1000)
    End Sub

    <Fact>
    Public Sub MisuseEndsInBusinessException()
        Dim oZip As New ZipManager
        Dim sSource As String = sSourceFolder()
        Dim sEvil As String = Path.Combine(m_sRoot, "evil.zip")
        ' An entry whose name climbs out of any folder it is extracted into.
        Using oArchive As ZipArchive = ZipFile.Open(sEvil, ZipArchiveMode.Create)
            oArchive.CreateEntryFromFile(Path.Combine(sSource, "a.txt"), "../escaped.txt")
        End Using

        ' A file that is not a zip cannot be opened.
        Assert.Throws(Of BusinessException)(Sub() oZip.OpenZipFile(Path.Combine(sSource, "a.txt")))
        Assert.Throws(Of BusinessException)(Sub() oZip.CreateZipFromFolder(Path.Combine(m_sRoot, "none"), sEvil & "2", True))
        ' After the failed open there is no current zip, so adding to it and closing it both fail.
        Assert.Throws(Of BusinessException)(Sub() oZip.AddFileToCurrentZip(Path.Combine(sSource, "a.txt")))
        Assert.Throws(Of BusinessException)(Sub() oZip.CloseCurrentZipFile())
        ' Extracting the climbing entry fails, and the check below shows nothing was written
        ' outside the destination.
        Assert.Throws(Of BusinessException)(Sub() oZip.ExtractZipToFolder(sEvil, Path.Combine(m_sRoot, "out"), True))
        Assert.False(File.Exists(Path.Combine(m_sRoot, "escaped.txt")))
    End Sub
End Class
