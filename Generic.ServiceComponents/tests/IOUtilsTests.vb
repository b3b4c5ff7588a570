Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

Public Class IOUtilsTests
    ''' <summary>
    ''' Each instance works under its own uniquely named folder in the temp path, so facts never see
    ''' each other's files.
    ''' </summary>
    Private ReadOnly m_sRoot As String = Path.Combine(Path.GetTempPath(), "io" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Writes sContent into the file sName under the test folder, creating its folders
    ''' </summary>
    Private Function sFile(ByVal sName As String, Optional ByVal sContent As String = "x") As String
        ' The parent folders are created first, so names with subfolders such as "src/sub/c.txt"
        ' work. The default content "x" makes a one-byte file.
        Dim sPath As String = Path.Combine(m_sRoot, sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sContent)
        Return sPath
    End Function

    <Fact>
    Public Sub PathsAreSplitAndPlaced()
        ' This is the folder of the IOUtils assembly, taken from its CodeBase URI. A relative
        ' CompressionPath is expected to resolve against it.
        Dim sAssemblyFolder As String = Path.GetDirectoryName(New Uri(GetType(IOUtils).Assembly.CodeBase).LocalPath)

        ' GetLastFolder keeps the last segment. The extension starts at the last dot, so "a.b.txt"
        ' gives ".txt" and "a.b".
        Assert.Equal("b", IOUtils.GetLastFolder("C:\a\b"))
        Assert.Equal("b.txt", IOUtils.GetFileNameFromPath("C:\a\b.txt"))
        Assert.Equal(".txt", IOUtils.GetFileExtension("a.b.txt"))
        Assert.Equal("a.b", IOUtils.GetFileNameWithoutExtension("a.b.txt"))
        ' getUniqueFileName keeps the folder and extension and puts one or more digits after the
        ' base name.
        Assert.Matches("^C:\\out\\report\d+\.pdf$", IOUtils.getUniqueFileName("C:\out", "report.pdf"))
        Assert.Equal(sAssemblyFolder & "\temp", IOUtils.GetAbsoluteDirectoryFromRelativePathInConfig("CompressionPath"))

        ' Under settings where CompressionPath is absolute, in a domain of its own
        Dim sConfig As String = sFile("absolute.config", File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile))
        XmlUtils.WriteSettingInFileXml(sConfig, "CompressionPath", m_sRoot)
        Dim oDomain As AppDomain = AppDomain.CreateDomain("absolute", Nothing,
                                                          New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = sConfig})
        ' The shared method runs inside the new domain. Its result comes back as domain data,
        ' because a string crosses domains by value. An absolute setting must return unchanged.
        oDomain.DoCallBack(AddressOf KeepCompressionPath)
        Assert.Equal(m_sRoot, oDomain.GetData("CompressionPath"))
        ' Unloading the domain releases it and the configuration file it loaded.
        AppDomain.Unload(oDomain)
    End Sub

    ''' <summary>
    ''' Declared Shared so the delegate passed to DoCallBack carries no instance of this test class
    ''' into the other domain.
    ''' </summary>
    Private Shared Sub KeepCompressionPath()
        AppDomain.CurrentDomain.SetData("CompressionPath", IOUtils.GetAbsoluteDirectoryFromRelativePathInConfig("CompressionPath"))
    End Sub

    <Fact>
    Public Sub PathRulesForSeparatorsAndDots()
        ' Trailing separators are ignored, and both "/" and "\" act as separators. With both
        ' present the cut falls at the last backslash, so "a\b/c" gives "b/c". A name without
        ' separators comes back whole.
        Assert.Equal({"c", "y", "b/c", "plain"},
                     {IOUtils.GetLastFolder("a/b/c/"), IOUtils.GetLastFolder("C:\x\y\"), IOUtils.GetLastFolder("a\b/c"), IOUtils.GetLastFolder("plain")})
        ' A name without a dot has an empty extension. A name that starts with its only dot, like
        ' ".config", is all name and no extension.
        Assert.Equal({"", "", "readme", ".config"},
                     {IOUtils.GetFileExtension("readme"), IOUtils.GetFileExtension(".config"),
                      IOUtils.GetFileNameWithoutExtension("readme"), IOUtils.GetFileNameWithoutExtension(".config")})
        ' The rooted temp folder counts as belonging to a logical drive. A relative path does not.
        Assert.True(IOUtils.bDetectIfPathBelongsToLogicalDrive(m_sRoot))
        Assert.False(IOUtils.bDetectIfPathBelongsToLogicalDrive("data\x"))
    End Sub

    <Fact>
    Public Sub FilesAreWrittenReadAndDescribed()
        Dim sText As String = Path.Combine(m_sRoot, "text.txt")
        ' The script touches a "started" marker in the test folder, which proves later that
        ' StartFile actually ran it.
        Dim sScript As String = sFile("run.sh", "#!/bin/sh" & vbLf & "touch """ & m_sRoot & "/started""" & vbLf)

        IOUtils.CreateFile("hola mundo", sText)
        ' "hola mundo" is 10 characters but 20 bytes. So CreateFile writes UTF-16 without a byte
        ' order mark, and readFileContentAsString decodes it back.
        Assert.Equal(20, IOUtils.readFileContent(sText).Length)
        Assert.Equal("hola mundo", IOUtils.readFileContentAsString(sText))
        Assert.True(IOUtils.FileContainsString(sFile("plain.txt", "one two"), "two"))
        Assert.False(IOUtils.FileContainsString(Path.Combine(m_sRoot, "plain.txt"), "three"))
        Assert.Equal("one two", IOUtils.sStringFromFile(Path.Combine(m_sRoot, "plain.txt")))
        ' A file that may be read but not written
        Assert.Equal(File.ReadAllText("/proc/sys/kernel/ostype"), IOUtils.sStringFromFile("/proc/sys/kernel/ostype"))
        Assert.Equal(20L, IOUtils.GetSize(sText))
        Assert.True(IOUtils.GetFileExists(sText))
        Assert.Equal(File.GetLastWriteTime(sText), IOUtils.GetLastModifyDateTime(sText))
        Assert.Equal(File.GetCreationTime(sText), IOUtils.GetCreationDateTime(sText))

        ' Execute permission is required before StartFile can launch the script. The wait then
        ' allows up to 10 seconds for the marker to appear.
        Process.Start("chmod", "+x " & sScript).WaitForExit()
        IOUtils.StartFile(sScript)
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Path.Combine(m_sRoot, "started")), 10000))
    End Sub

    <Fact>
    Public Sub ChangeFileAttributeSetsAndClears()
        Dim sPath As String = sFile("a.txt")

        ' The flag is set and then cleared on the same file. This checks that both directions
        ' change only the ReadOnly bit the assert looks at.
        IOUtils.ChangeFileAttribute(sPath, FileAttributes.ReadOnly, True)
        Assert.True(File.GetAttributes(sPath).HasFlag(FileAttributes.ReadOnly))
        IOUtils.ChangeFileAttribute(sPath, FileAttributes.ReadOnly, False)
        Assert.False(File.GetAttributes(sPath).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub FoldersAreCopiedCountedAndCleaned()
        ' The source tree has two files at the top, "a.txt" and "b.log", plus "sub/c.txt" one
        ' level down.
        sFile("src/a.txt")
        sFile("src/b.log")
        sFile("src/sub/c.txt")
        Directory.CreateDirectory(Path.Combine(m_sRoot, "flat"))
        Directory.CreateDirectory(Path.Combine(m_sRoot, "deep"))

        ' With False only the top level is copied and no subfolder is created. With True the whole
        ' tree is copied.
        IOUtils.RecursiveCopyFiles(Path.Combine(m_sRoot, "src"), Path.Combine(m_sRoot, "flat"), False)
        IOUtils.RecursiveCopyFiles(Path.Combine(m_sRoot, "src"), Path.Combine(m_sRoot, "deep"), True)

        ' Expected counts: flat has 2 files and 0 folders; deep has 3 files, of which 2 match
        ' ".txt" (a.txt and sub/c.txt).
        Assert.Equal({2, 0, 3, 2}, {IOUtils.DirectoryFilesCount(Path.Combine(m_sRoot, "flat")), Directory.GetDirectories(Path.Combine(m_sRoot, "flat")).Length,
                                    IOUtils.DirectoryFilesCount(Path.Combine(m_sRoot, "deep")), IOUtils.DirectoryFilesCount(Path.Combine(m_sRoot, "deep"), ".txt")})
        ' With False only the top-level a.txt goes, leaving 2 files. The default call then also
        ' removes sub/c.txt, leaving b.log alone.
        IOUtils.DeleteFilesWithExtensionInDirectories(Path.Combine(m_sRoot, "deep"), "*.txt", False)
        Assert.Equal(2, IOUtils.DirectoryFilesCount(Path.Combine(m_sRoot, "deep")))
        IOUtils.DeleteFilesWithExtensionInDirectories(Path.Combine(m_sRoot, "deep"), "*.txt")
        Assert.Equal({"b.log"}, Directory.GetFiles(Path.Combine(m_sRoot, "deep"), "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub FileExistsInDirSearchesTheWholeTreeWithinOneByte()
        ' Both files are 5 bytes and share one write time, so they differ only in name and depth.
        Dim dWritten As DateTime = File.GetLastWriteTime(sFile("top.txt", "12345"))
        File.SetLastWriteTime(sFile("one/two/found.txt", "12345"), dWritten)
        Dim oFound As ArrayList = Nothing

        ' A size of 6 still matches the 5-byte file, which shows the size check allows a
        ' difference of one byte. Size 7 is two bytes off and fails. The out list receives
        ' FileInfo objects found anywhere in the tree.
        Assert.True(IOUtils.bFileExistsInDir(m_sRoot, "found.txt", 6, dWritten, oFound))
        Assert.Equal(Path.Combine(m_sRoot, "one", "two", "found.txt"), CType(oFound(0), FileInfo).FullName)
        Assert.False(IOUtils.bFileExistsInDir(m_sRoot, "found.txt", 7, dWritten))
        Assert.True(IOUtils.bFileExistsInDir(m_sRoot, "top.txt", 5, dWritten))
        oFound = Nothing
        ' Given only a folder and a list, the method collects every file in the tree: top.txt and
        ' found.txt, so 2.
        Assert.True(IOUtils.bFileExistsInDir(m_sRoot, oFound))
        Assert.Equal(2, oFound.Count)
        Assert.True(IOUtils.bFileExistsInDir(Path.Combine(m_sRoot, "one", "two")))
    End Sub

    <Fact>
    Public Sub HashesTakeThePrefixOrTheWholeFile()
        ' Both files share their first 2048 bytes and differ only after them. Equal results from
        ' sHashFromFile therefore mean it hashes no more than that prefix. sSHA1HashFromFile,
        ' which does tell them apart, covers the whole file.
        Dim sFirst As String = sFile("first.bin", New String("a"c, 2048) & "one")
        Dim sSecond As String = sFile("second.bin", New String("a"c, 2048) & "two")
        Dim sShort As String = Path.Combine(m_sRoot, "short.txt")
        Dim oSHA1 As String = BitConverter.ToString(SHA1.Create().ComputeHash(File.ReadAllBytes(sFirst))).Replace("-", "")
        ' The decimal values of the SHA1 of the text "hola" as UTF-16, which CreateFile writes
        Dim sOwnText As String = String.Concat(SHA1.Create().ComputeHash(Text.Encoding.Unicode.GetBytes("hola")).Select(Function(b) b.ToString()))
        ' "hola" is written as 8 bytes, well under the prefix, so its hash covers the entire
        ' content. The result is the decimal value of each hash byte, joined with no separator.
        IOUtils.CreateFile("hola", sShort)

        Assert.Equal(IOUtils.sHashFromFile(sFirst), IOUtils.sHashFromFile(sSecond))
        Assert.Equal(IOUtils.sHashFromFile(sFirst), IOUtils.sHashFromFile(New FileInfo(sFirst)))
        Assert.Equal(sOwnText, IOUtils.sHashFromFile(sShort))
        Assert.Equal(oSHA1, IOUtils.sSHA1HashFromFile(sFirst))
        Assert.NotEqual(oSHA1, IOUtils.sSHA1HashFromFile(sSecond))

        ' The table gets one row per FileInfo: the full path and that file's sHashFromFile value.
        Dim oTable As DataTable = IOUtils.dTableHashesFiles(New ArrayList From {New FileInfo(sShort), New FileInfo(sSecond)})
        Assert.Equal({sShort, sOwnText}, oTable.Rows(0).ItemArray)
        Assert.Equal(2, oTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub NetworkDriveIsFoundByItsMountedRemoteName()
        ' A tmpfs is mounted with the source name "//generic-test/share", so the mount table
        ' reports a remote-looking name for this folder. Mounting requires root.
        Dim sMountPoint As String = Path.Combine(m_sRoot, "share")
        Directory.CreateDirectory(sMountPoint)
        Process.Start("mount", "-t tmpfs //generic-test/share " & sMountPoint).WaitForExit()
        Try
            ' A path under the mount point counts as network. So does an "smb:" path naming the
            ' same server and share. Another host does not.
            Assert.True(IOUtils.bDetectIfPathBelongsToNetWorkDrive(sMountPoint & "/docs/a.txt"))
            Assert.True(IOUtils.bDetectIfPathBelongsToNetWorkDrive("smb:" & "//generic-test/share/a.txt"))
            Assert.False(IOUtils.bDetectIfPathBelongsToNetWorkDrive("smb://other-host/share/a.txt"))
        Finally
            ' Unmounting sits in Finally so a failed assert does not leave the mount behind.
            Process.Start("umount", sMountPoint).WaitForExit()
        End Try
    End Sub
End Class
