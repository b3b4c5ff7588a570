Imports System.IO
Imports System.Web.HttpContext
Namespace Client
    ''' <summary>
    ''' Client half of a chunked file transfer; each call builds a new Server.RemoteFileServer with
    ''' New, and the server joins folder and file names by plain string concatenation.
    ''' </summary>
    Public Class RemoteFileClient
        ''' <summary>
        ''' Size of each chunk in bytes, read from the BufferSize app setting; SendFile divides by
        ''' it, so a value of 0 makes SendFile throw DivideByZeroException, and a non-numeric
        ''' setting makes the constructor throw InvalidCastException.
        ''' </summary>
        Protected m_lBufferSize As Long
        ''' <summary>
        ''' Prepended directly to file names on the server ("C:\in\" &amp; "a.pdf"), so it needs a
        ''' trailing backslash for files to land inside the folder.
        ''' </summary>
        Protected m_sServerFolderPath As String

        Protected Const BUFFER_SIZE As String = "BufferSize"

        Public Sub New()
            Try
                m_lBufferSize = CType(System.Configuration.ConfigurationSettings.AppSettings(BUFFER_SIZE),
                                      Long)
                m_sServerFolderPath = Nothing
            Catch oEx As Exception
                Throw oEx
            End Try
        End Sub

        Public Property ServerFolderPath() As String
            Get
                Try
                    Return m_sServerFolderPath
                Catch oEx As Exception
                    Throw oEx
                End Try
            End Get
            Set(value As String)
                Try
                    m_sServerFolderPath = value
                Catch oEx As Exception
                    Throw oEx
                End Try
            End Set
        End Property

        Public Property BufferSize() As Long
            Get
                Return m_lBufferSize
            End Get
            Set(ByVal Value As Long)
                m_lBufferSize = Value
            End Set
        End Property

        ''' <summary>
        ''' The full path checked on the server is m_sServerFolderPath followed by sRemotePath, so
        ''' pass only the file name, not a full path.
        ''' </summary>
        Public Function RemoteFileExists(ByVal sRemotePath As String) As Boolean
            Dim oServer As Server.RemoteFileServer
            Dim ReturningValue As Boolean
            Try
                oServer = New Server.RemoteFileServer()
                ReturningValue = oServer.FileExist(sRemotePath, m_sServerFolderPath)
            Catch oEx As Exception
                Throw oEx
            Finally
                oServer = Nothing
            End Try
            RemoteFileExists = ReturningValue
        End Function

        ''' <summary>
        ''' Returns False and sends nothing when a file with the same name already exists on the
        ''' server, because bRes keeps its default of False; otherwise it streams the file chunk by
        ''' chunk, and each chunk is appended by the server.
        ''' </summary>
        Overridable Function SendFile(ByVal sFullPath As String) As Boolean
            Dim bRes As Boolean
            Dim oStream As StreamReader
            Dim oReader As BinaryReader
            Dim oService As Server.RemoteFileServer
            Try
                Dim oBuffer(CType(m_lBufferSize - 1, Integer)) As Byte
                oStream = New StreamReader(sFullPath)
                oReader = New BinaryReader(oStream.BaseStream)
                Dim i As Integer
                Dim iRead As Integer
                Dim iLimit As Integer
                ' Integer division sets the number of passes to iLimit + 1: for 2500 bytes and a
                ' 1000-byte buffer iLimit is 2, which gives reads of 1000, 1000 and 500 bytes; for
                ' exactly 2000 bytes the third read returns 0, and writing 0 bytes appends
                ' nothing.
                iLimit = CType(oStream.BaseStream.Length \ m_lBufferSize, Integer)
                ' Takes the text after the last backslash; with no backslash, LastIndexOf returns
                ' -1, so the whole string is used as the name.
                Dim sName As String = sFullPath.Substring(sFullPath.LastIndexOf("\") + 1)
                oService = New Server.RemoteFileServer
                ' The folder is created before the existence check, so the check and the writes
                ' always target an existing directory.
                oService.CreateDirectory(m_sServerFolderPath)
                If Not oService.FileExist(sName, m_sServerFolderPath) Then
                    bRes = True
                    ' The loop stops early if Write returns False; the server's Write returns True
                    ' unless it throws, and a throw propagates out of this method instead.
                    While i <= iLimit And bRes
                        iRead = oReader.Read(oBuffer, 0, CType(m_lBufferSize, Integer))
                        If Not m_sServerFolderPath Is Nothing AndAlso m_sServerFolderPath <> "" Then
                            bRes = oService.Write(oBuffer, iRead, sName, m_sServerFolderPath)
                        Else
                            bRes = oService.Write(oBuffer, iRead, sName, m_sServerFolderPath)
                        End If
                        i = i + 1
                    End While
                End If
                Return bRes
            Catch oEx As Exception
                Throw oEx
            Finally
                ' Closing the BinaryReader also closes the underlying file stream, which releases
                ' the source file.
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                oReader = Nothing
                oStream = Nothing
                oService = Nothing
            End Try
        End Function

        ''' <summary>
        ''' The whole remote file is loaded into one in-memory array and then written;
        ''' sFullPathToWrite must contain a backslash, since without one Substring(0, -1) throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Overridable Function ReceiveFile(ByVal sFullPathToWrite As String,
                                ByVal sFullPathToRead As String) As Boolean
            Dim bRes As Boolean
            Dim oWriter As BinaryWriter
            Dim oBuffer() As Byte
            Dim oService As Server.RemoteFileServer
            Dim oStream As StreamWriter
            Try
                ' "C:\out\a.pdf" gives "C:\out", which is created before the write if it is
                ' missing.
                Dim sDirectory As String = sFullPathToWrite.Substring(0, sFullPathToWrite.LastIndexOf("\"))
                If Not Directory.Exists(sDirectory) Then
                    Directory.CreateDirectory(sDirectory)
                End If
                oService = New Server.RemoteFileServer
                oService.Read(sFullPathToRead, oBuffer)
                ' StreamWriter(path) creates the file or overwrites an existing one, so earlier
                ' contents are replaced, not appended.
                oStream = New StreamWriter(sFullPathToWrite)
                oWriter = New BinaryWriter(oStream.BaseStream)
                oWriter.Write(oBuffer)
                bRes = True
            Catch oEx As Exception
                Throw oEx
            Finally
                oService = Nothing
                If Not oWriter Is Nothing Then
                    oWriter.Flush()
                    oWriter.Close()
                End If
                oWriter = Nothing
                oStream = Nothing
            End Try
            Return bRes
        End Function
    End Class
End Namespace
