Imports System.IO
Imports System.Web.HttpContext

Namespace Server
    ''' <summary>
    ''' Inherits MarshalByRefObject, so when it is reached across an application-domain boundary,
    ''' calls go through a proxy and run where the object lives; the client shown here simply
    ''' creates it with New.
    ''' </summary>
    Public Class RemoteFileServer
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Opens the file in Append mode on every call, so successive chunks accumulate, and
        ''' sending the same name again adds to an existing file; it returns True unless an
        ''' exception propagates.
        ''' </summary>
        Public Function Write(ByVal oBuffer() As Byte, ByVal iNumberOfBytesToWrite As Integer,
                              ByVal sFileName As String, ByVal sPathToFile As String) As Boolean
            Dim oWriter As BinaryWriter
            Dim oStream As FileStream
            Try
                Dim sFullPath As String
                sFullPath = sPathToFile & sFileName
                oStream = New FileStream(sFullPath, FileMode.Append, FileAccess.Write)
                oWriter = New BinaryWriter(oStream)
                oWriter.Write(oBuffer, 0, iNumberOfBytesToWrite)
            Catch oEx As Exception
                Throw oEx
            Finally
                If Not oWriter Is Nothing Then
                    oWriter.Flush()
                    oWriter.Close()
                End If
                oWriter = Nothing
                oStream = Nothing
            End Try
            Write = True
        End Function

        ''' <summary>
        ''' The path is the plain concatenation of folder and name, so a folder without a trailing
        ''' separator produces a different file path.
        ''' </summary>
        Public Function FileExist(ByVal sFileName As String, ByVal sPathToFile As String) As Boolean
            Dim sFullPath As String
            Try
                sFullPath = sPathToFile & sFileName
                FileExist = File.Exists(sFullPath)
            Catch oEx As Exception
                Throw oEx
            End Try
        End Function

        Public Sub CreateDirectory(ByVal sDirectory As String)
            Try
                Directory.CreateDirectory(sDirectory)
            Catch oEx As Exception
                Throw oEx
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the caller's array with one sized to the whole file; an empty file gives ReDim
        ''' oBuffer(-1), which is a zero-length array, and a file longer than Integer.MaxValue makes
        ''' CType throw OverflowException.
        ''' </summary>
        Public Sub Read(ByVal sFullPathToRead As String, ByRef oBuffer() As Byte)
            Dim oReader As BinaryReader
            Dim oStream As StreamReader
            Try
                oStream = New StreamReader(sFullPathToRead)
                oReader = New BinaryReader(oStream.BaseStream)
                Dim lLength As Long
                lLength = oStream.BaseStream.Length
                ReDim oBuffer(CType(lLength - 1, Integer))
                oReader.Read(oBuffer, 0, CType(lLength, Integer))
            Catch oEx As Exception
                Throw oEx
            Finally
                If Not oReader Is Nothing Then oReader.Close()
                oReader = Nothing
                oStream = Nothing
            End Try
        End Sub
    End Class
End Namespace
