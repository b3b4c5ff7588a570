' Stand-in for the C1.C1Zip library, which no registry serves: only the members that ZipManager
' calls, writing real zip files through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Public Enum CompressionLevelEnum
    BestCompression = 9
End Enum

Public Class ZipProgressEventArgs
    Inherits EventArgs

    Public ReadOnly FileName As String
    Public ReadOnly Position As Integer
    Public ReadOnly FileLength As Integer

    Friend Sub New(ByVal sFileName As String, ByVal iPosition As Integer, ByVal iFileLength As Integer)
        FileName = sFileName
        Position = iPosition
        FileLength = iFileLength
    End Sub
End Class

Public Class C1ZipEntry
    Public ReadOnly FileName As String

    Friend Sub New(ByVal sFileName As String)
        FileName = sFileName
    End Sub
End Class

''' <summary>
''' Zip file: Open or Create names the archive that Entries reads and writes until Close.
''' </summary>
Public Class C1ZipFile
    Public Event Progress(ByVal sender As Object, ByVal e As ZipProgressEventArgs)

    ''' <summary>
    ''' Add never reads this level and always compresses with CompressionLevel.Optimal, unlike
    ''' C1Zip, where the level set here applies to entries added afterwards.
    ''' </summary>
    Public CompressionLevel As CompressionLevelEnum = CompressionLevelEnum.BestCompression
    Public ReadOnly Entries As C1ZipEntryCollection
    Friend m_sFileName As String

    Public Sub New()
        Entries = New C1ZipEntryCollection(Me)
    End Sub

    Public Shared Function IsZipFile(ByVal sFileName As String) As Boolean
        Try
            ZipFile.OpenRead(sFileName).Dispose()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub Open(ByVal sFileName As String)
        ZipFile.OpenRead(sFileName).Dispose()
        m_sFileName = sFileName
    End Sub

    Public Sub Create(ByVal sFileName As String)
        Dim oStream As New FileStream(sFileName, FileMode.Create)
        Call New ZipArchive(oStream, ZipArchiveMode.Create).Dispose()
        m_sFileName = sFileName
    End Sub

    Public Sub Close()
        m_sFileName = Nothing
    End Sub

    Friend Sub OnProgress(ByVal sFileName As String, ByVal iPosition As Integer, ByVal iFileLength As Integer)
        RaiseEvent Progress(Me, New ZipProgressEventArgs(sFileName, iPosition, iFileLength))
    End Sub
End Class

Public Class C1ZipEntryCollection
    Private Const BUFFER_SIZE As Integer = 65536
    Private m_oZip As C1ZipFile

    Friend Sub New(ByVal oZip As C1ZipFile)
        m_oZip = oZip
    End Sub

    Private Function oOpen(ByVal iMode As ZipArchiveMode) As ZipArchive
        Return ZipFile.Open(m_oZip.m_sFileName, iMode)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Read)
                Return oArchive.Entries.Count
            End Using
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As C1ZipEntry
        Get
            Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Read)
                Return New C1ZipEntry(oArchive.Entries(iIndex).FullName)
            End Using
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal sName As String) As C1ZipEntry
        Get
            Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Read)
                Return New C1ZipEntry(oEntry(oArchive, sName).FullName)
            End Using
        End Get
    End Property

    Private Function oEntry(ByVal oArchive As ZipArchive, ByVal sName As String) As ZipArchiveEntry
        Dim oFound As ZipArchiveEntry = oArchive.GetEntry(sName)
        If oFound Is Nothing Then
            Throw New ArgumentException("Entry not found: " & sName)
        End If
        Return oFound
    End Function

    Public Sub Add(ByVal sFileName As String)
        Add(sFileName, 0)
    End Sub

    ''' <summary>
    ''' Adds the file under the last iPathLevels folders of its path: level 0 stores the bare name.
    ''' </summary>
    Public Sub Add(ByVal sFileName As String, ByVal iPathLevels As Integer)
        Dim sParts() As String = Path.GetFullPath(sFileName).Split(Path.DirectorySeparatorChar)
        Dim sEntryName As String = String.Join("/", sParts, sParts.Length - 1 - iPathLevels, iPathLevels + 1)
        Dim oBuffer(BUFFER_SIZE - 1) As Byte
        Dim iRead As Integer

        Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Update)
            oArchive.GetEntry(sEntryName)?.Delete()
            Using oSource As FileStream = File.OpenRead(sFileName), oTarget As Stream = oArchive.CreateEntry(sEntryName, CompressionLevel.Optimal).Open()
                iRead = oSource.Read(oBuffer, 0, BUFFER_SIZE)
                Do While iRead > 0
                    oTarget.Write(oBuffer, 0, iRead)
                    m_oZip.OnProgress(sFileName, CInt(oSource.Position), CInt(oSource.Length))
                    iRead = oSource.Read(oBuffer, 0, BUFFER_SIZE)
                Loop
            End Using
        End Using
    End Sub

    Public Sub Remove(ByVal sName As String)
        Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Update)
            oEntry(oArchive, sName).Delete()
        End Using
    End Sub

    Public Sub Extract(ByVal sName As String, ByVal sDestinationPath As String)
        Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Read)
            oEntry(oArchive, sName).ExtractToFile(sDestinationPath, True)
        End Using
    End Sub

    Public Sub Extract(ByVal iIndex As Integer, ByVal sDestinationPath As String)
        Using oArchive As ZipArchive = oOpen(ZipArchiveMode.Read)
            oArchive.Entries(iIndex).ExtractToFile(sDestinationPath, True)
        End Using
    End Sub
End Class
