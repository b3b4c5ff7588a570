Imports System.IO
Imports System.Reflection

''' <summary>
''' Folder of the assembly that calls this class
''' </summary>
Public Class CallingAssembly
    Private m_sDirectory As String

    Public Sub New()
        Try
            m_sDirectory = Path.GetDirectoryName(New Uri(Assembly.GetCallingAssembly().CodeBase).LocalPath)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public ReadOnly Property Directory() As String
        Get
            Return m_sDirectory
        End Get
    End Property
End Class
