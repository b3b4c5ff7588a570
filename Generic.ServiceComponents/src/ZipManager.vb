Imports C1.C1Zip
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.Windows.Forms
Imports System.Collections.Generic

''' <summary>
''' Zip manager class
''' </summary>
''' <remarks>
''' Provides all implementations to manipulate a c1 zip file according with system business rules 
''' </remarks>
''' <history>
''' 	26/08/2008	Created
''' </history>
Public Class ZipManager
    ''' <summary>
    ''' Object that represents a zip object
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Private WithEvents m_oZip As C1ZipFile

    ''' <summary>
    ''' Determine if a file is open
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Private m_bFileOpen As Boolean

#Region "Events"
    ''' <summary>
    ''' Event raised to indicate the total progress of files
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Event Progress(ByVal iPosition As Integer, ByVal sFileName As String, ByVal iFileLength As Integer)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Constructor of object zip
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub New()
        Try
            ' One C1ZipFile serves every call, so this manager holds at most one archive at a
            ' time.
            m_oZip = New C1.C1Zip.C1ZipFile
            m_bFileOpen = False
            ' New instances default to best compression until CompressionLevel is set.
            m_oZip.CompressionLevel = CompressionLevelEnum.BestCompression
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' set get level of compression
    ''' </summary>
    ''' <history>
    ''' 	04/09/2008	Created
    ''' </history>
    Public Property CompressionLevel() As C1.C1Zip.CompressionLevelEnum
        Get
            Try
                Return m_oZip.CompressionLevel
            Catch ex As Exception
                Throw ex
            End Try
        End Get
        Set(ByVal Value As C1.C1Zip.CompressionLevelEnum)
            Try
                m_oZip.CompressionLevel = Value
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Determine if a file is zip
    ''' </summary>
    ''' <returns>boolean</returns>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Function IsZipFile(ByVal sFileName As String) As Boolean
        Try
            ' This match is case-sensitive, so "C1.C1Zip.dll" in other casing still goes to the
            ' zip check.
            If sFileName.EndsWith("c1.c1zip.dll") Then
                Return False
            Else
                Return C1.C1Zip.C1ZipFile.IsZipFile(sFileName)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Open the zip file
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub OpenZipFile(ByVal sFilePath As String)
        Try
            ' Any archive already held is closed first, so switching files never leaves the
            ' previous one open.
            If m_bFileOpen Then
                m_oZip.Close()
                ' The flag is cleared before the zip check, so a rejected path leaves the manager
                ' closed rather than pointing at the old archive.
                m_bFileOpen = False
            End If

            If C1ZipFile.IsZipFile(sFilePath) Then
                m_oZip.Open(sFilePath)
                m_bFileOpen = True
            Else
                Throw New BusinessException("", "Tried to open a non-zip file: " & sFilePath)
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Create a file zip
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub CreateZipFile(ByVal sFilePath As String)
        Try
            ' As with opening, the previous archive is closed before a new one is created.
            If m_bFileOpen Then
                m_oZip.Close()
                m_bFileOpen = False
            End If

            m_oZip.Create(sFilePath)
            m_bFileOpen = True
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' add a file to zip open
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub AddFileToCurrentZip(ByVal sFileToAdd As String)
        Try
            If m_bFileOpen Then
                ' Adding is only allowed while an archive is open or newly created.
                m_oZip.Entries.Add(sFileToAdd)
            Else
                Throw New BusinessException("", "Zip must be opened or created before adding a file.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' remove a file of zip open
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub RemoveFileFromCurrentZip(ByVal sFileToRemove As String)
        Try
            If m_bFileOpen Then
                m_oZip.Entries.Remove(sFileToRemove)
            Else
                Throw New BusinessException("", "Zip must be opened or created before removing a file.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Close zip
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub CloseCurrentZipFile()
        Try
            If m_bFileOpen Then
                m_oZip.Close()
                m_bFileOpen = False
            Else
                Throw New BusinessException("", "Zip must be opened or created before closing it.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Extract a file of zip open
    ''' </summary>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub ExtractFileFromCurrentZip(ByVal sFileToExtract As String, ByVal sDestinationPath As String)
        Dim c1EntryAux As C1ZipEntry
        Dim sCustomDestinationPath As String
        Try
            If m_bFileOpen Then
                ' The entry is looked up by name. The target keeps the entry's stored folder under
                ' the destination.
                c1EntryAux = m_oZip.Entries(sFileToExtract)
                sCustomDestinationPath = sDestinationPath & "\" & c1EntryAux.FileName
                ' This check runs before any folder is created, so a rejected entry leaves nothing
                ' outside the destination.
                CheckPathInsideFolder(sDestinationPath, sCustomDestinationPath)
                ' The entry's parent folder is created first because the extraction writes
                ' straight to the full target path.
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sCustomDestinationPath))
                m_oZip.Entries.Extract(sFileToExtract, sCustomDestinationPath)
            Else
                Throw New BusinessException("", "Zip must be opened before extracting files.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Return a list of the files contained in the zip
    ''' </summary>
    ''' <remarks>The zip file must be open before using this method
    ''' </remarks>
    ''' <history>
    ''' 	08/09/2008	Created
    ''' </history>
    Public Function GetFileList() As String()
        Dim c1EntryAux As C1ZipEntry
        Dim sFileList() As String
        Dim iCounter As Integer
        Try
            If m_bFileOpen Then
                ' An empty archive gives ReDim(-1), which is a zero-length array, not Nothing.
                ReDim sFileList(m_oZip.Entries.Count - 1)
                For iCounter = 0 To m_oZip.Entries.Count - 1
                    c1EntryAux = m_oZip.Entries(iCounter)
                    ' Only the name part is returned, so entries in different folders with the
                    ' same name appear as duplicates.
                    sFileList(iCounter) = Path.GetFileName(c1EntryAux.FileName)
                Next
            Else
                Throw New BusinessException("", "Zip must be opened before extracting files.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return sFileList
    End Function

    ''' <summary>
    ''' extract all file of zip open
    ''' </summary>
    ''' <remarks>
    '''<para>The parameter bBuildTree states if the files should be extracted with the original folders</para> 
    ''' </remarks>
    ''' <history>
    ''' 	08/09/2008	Created
    ''' </history>
    Public Sub ExtractAllFilesFromCurrentZip(ByVal sDestinationPath As String, ByVal bBuildTree As Boolean)
        Dim iCounter As Integer
        Dim c1EntryAux As C1ZipEntry
        Dim sFilePathAndName As String
        Try
            If m_bFileOpen Then
                For iCounter = 0 To m_oZip.Entries.Count - 1
                    c1EntryAux = m_oZip.Entries(iCounter)
                    If bBuildTree Then
                        ' Entry names use "/" as the folder separator. It is converted so
                        ' GetFullPath and CreateDirectory see Windows paths.
                        sFilePathAndName = sDestinationPath & "\" & c1EntryAux.FileName.Replace("/", "\")
                        CheckPathInsideFolder(sDestinationPath, sFilePathAndName)
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFilePathAndName))
                    Else
                        ' Without the tree, folders are dropped. Entries that share a file name
                        ' resolve to the same target path.
                        sFilePathAndName = sDestinationPath & "\" & System.IO.Path.GetFileName(c1EntryAux.FileName)
                    End If
                    ' Pumps the Windows message queue between entries so a UI can repaint and
                    ' handle Progress. Handlers may re-enter this object mid-loop.
                    System.Windows.Forms.Application.DoEvents()
                    m_oZip.Entries.Extract(iCounter, sFilePathAndName)
                Next
            Else
                Throw New BusinessException("", "Zip must be opened before extracting files.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Create a zip file from a directory of the file system
    ''' </summary>
    ''' <param name='sFolderPath'>Path of folder</param>
    ''' <param name='sZipFilePath'>Path of the zip file to create</param>
    ''' <param name='bBuildTree'>indicates If the files must be compressed with its original folder. If the directory doesn't have subdirectory, this parameter is not to take in account.</param>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub CreateZipFromFolder(ByVal sFolderPath As String, ByVal sZipFilePath As String, ByVal bBuildTree As Boolean)
        Try
            If System.IO.Directory.Exists(sFolderPath) Then 'If you don't use querying this , when folder path no exists program was blocking.
                If m_bFileOpen Then
                    m_oZip.Close()
                    m_bFileOpen = False
                End If
                ' The archive is created, filled recursively and closed in one call. The folder is
                ' read from disk at this point.
                m_oZip.Create(sZipFilePath)
                ' The root is passed twice so every recursion level can compute its path relative
                ' to the starting folder.
                AddFolderToZip(sFolderPath, sFolderPath, bBuildTree)
                m_oZip.Close()
            Else
                Throw New BusinessException("", "The path " & sFolderPath & " does not exist.")
            End If
        Catch ex As Exception
            If Not m_bFileOpen Then m_oZip.Close()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Recursive method used to add folders and files to the zip
    ''' </summary>
    ''' <param name='sFolderPath'>Current path</param>
    ''' <param name='sInitialFolderPath'>Original path when the adding was started</param>
    ''' <param name='bBuildTree'>Keeps track of whether the external folder structure should be added to the zip</param>
    Public Sub AddFolderToZip(ByVal sFolderPath As String, ByVal sInitialFolderPath As String, ByVal bBuildTree As Boolean)
        Dim iCounter As Integer
        Dim iEntryLevel As Integer
        Dim sFilePathWithoutFolder As String
        Dim iInitialFolderPosition As Integer
        Dim asFiles() As String
        Dim asSubFolders() As String

        Try
            asFiles = System.IO.Directory.GetFiles(sFolderPath)

            If bBuildTree Then
                'Obtain the relative path (in order to keep the same tree structure)
                iInitialFolderPosition = sFolderPath.IndexOf(sInitialFolderPath)
                ' If the root text is not found, the level keeps its default of 0 for this call.
                If iInitialFolderPosition > -1 Then
                    sFilePathWithoutFolder = sFolderPath.Remove(iInitialFolderPosition, sInitialFolderPath.Length)
                    iEntryLevel = sFilePathWithoutFolder.Split(New Char() {System.IO.Path.DirectorySeparatorChar}).Length - 1
                End If
            Else
                iEntryLevel = 0
            End If

            'add all files
            For iCounter = 0 To asFiles.Length - 1
                ' The level is passed as the path-level count for the entry, so level 0 stores the
                ' bare file name.
                m_oZip.Entries.Add(asFiles(iCounter), iEntryLevel)
            Next

            'recursively add all subdirectories
            asSubFolders = System.IO.Directory.GetDirectories(sFolderPath)
            ' Subfolders are processed after the files of the current folder. Each one is walked
            ' depth-first with the same root.
            For iCounter = 0 To asSubFolders.Length - 1
                AddFolderToZip(asSubFolders(iCounter), sInitialFolderPath, bBuildTree)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Event raised to indicate the total progress of files
    ''' </summary>
    ''' <param name='sender'>Objects that raised the event </param>
    ''' <param name='e'>Event arguments</param>
    ''' <history>
    ''' 	27/08/2008	Created
    ''' </history>
    Private Sub m_oZip_Progress(ByVal sender As Object, ByVal e As C1.C1Zip.ZipProgressEventArgs) Handles m_oZip.Progress
        Try
            ' Raised synchronously from C1Zip's progress, so an exception in a handler propagates
            ' into the running zip operation.
            RaiseEvent Progress(e.Position, e.FileName, e.FileLength)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the content of the zip file to the destination folder
    ''' </summary>
    ''' <remarks>
    '''<para>The parameter bBuildTree states if the files should be extracted with the original folders</para> 
    ''' </remarks>
    ''' <history>
    ''' 	26/08/2008	Created
    ''' </history>
    Public Sub ExtractZipToFolder(ByVal sZipFile As String, ByVal sFolderPath As String, ByVal bBuildTree As Boolean)
        Dim iCounter As Integer
        Dim sFilePathAndName As String

        Try
            If m_bFileOpen Then
                m_oZip.Close()
                m_bFileOpen = False
            End If
            ' The archive is opened here without setting the open flag, and the final Close, or the
            ' one on an error, leaves the manager closed.
            m_oZip.Open(sZipFile)
            For iCounter = 0 To m_oZip.Entries.Count - 1
                If bBuildTree Then
                    sFilePathAndName = sFolderPath & "\" & m_oZip.Entries(iCounter).FileName.Replace("/", "\")
                    ' Each built path is checked before its folders are created, so an entry such
                    ' as "..\x.txt" is rejected.
                    CheckPathInsideFolder(sFolderPath, sFilePathAndName)
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFilePathAndName))
                Else
                    sFilePathAndName = sFolderPath & "\" & System.IO.Path.GetFileName(m_oZip.Entries(iCounter).FileName)
                End If
                System.Windows.Forms.Application.DoEvents()
                m_oZip.Entries.Extract(iCounter, sFilePathAndName)
            Next
            m_oZip.Close()
        Catch ex As Exception
            m_oZip.Close()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Verifies that a file path built from a zip entry lies within the destination folder
    ''' </summary>
    Private Sub CheckPathInsideFolder(ByVal sFolderPath As String, ByVal sFilePath As String)
        ' A trailing "\" is added so that "C:\Out" does not accept "C:\Outside\x.txt" as a prefix
        ' match.
        Dim sBase As String = System.IO.Path.GetFullPath(sFolderPath & "\")
        ' GetFullPath resolves ".." and "." segments. For example, "C:\Out\..\x.txt" becomes
        ' "C:\x.txt", which fails the prefix test.
        Dim sFull As String = System.IO.Path.GetFullPath(sFilePath)
        ' The comparison ignores case because Windows paths are case-insensitive.
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New BusinessException("", "The zip entry " & sFilePath & " is outside the destination folder " & sFolderPath & ".")
        End If
    End Sub

#End Region

End Class
