Imports System.Net

''' <summary>
''' Downloads a file from a URL
''' </summary>
Public Class WebFileLoader

    ''' <param name="sUrl">URL del archivo</param>
    ''' <param name="sDestinationPath">Ruta donde se guarda el archivo descargado</param>
    Public Sub UpdateFile(ByVal sUrl As String, ByVal sDestinationPath As String)
        Dim oWebClient As WebClient

        Try
            oWebClient = New WebClient
            oWebClient.DownloadFile(sUrl, sDestinationPath)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oWebClient Is Nothing Then
                oWebClient.Dispose()
            End If
            oWebClient = Nothing
        End Try
    End Sub
End Class
