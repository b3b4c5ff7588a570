Imports Generic.ServiceComponents
Imports System.IO


Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'El Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()

        'Agregar cualquier inicialización después de la llamada a InitializeComponent()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim WebFileLoader As Generic.ServiceComponents.WebFileLoader

        Try
            ' Backslashes become forward slashes so the URL is passed in web form; the text box
            ' also shows the rewritten value.
            TextBox1.Text = TextBox1.Text.Replace("\", "/")
            If TextBox1.Text.Trim <> "" Then
                ' Slashes are turned back into backslashes before taking the file name, and the
                ' local copy goes in the application's startup folder.
                Dim Dest As String = Application.StartupPath & "\" & IOUtils.GetFileNameFromPath(TextBox1.Text.Replace("/", "\"))
                ' Deleting any old copy first means the later existence check can only succeed if
                ' this download wrote the file.
                If File.Exists(Dest) Then
                    File.Delete(Dest)
                End If
                WebFileLoader = New Generic.ServiceComponents.WebFileLoader
                WebFileLoader.UpdateFile(TextBox1.Text, Dest)
                ' No message appears when the call returns without creating the file.
                If File.Exists(Dest) Then
                    MessageBox.Show("Descarga ok")
                End If
            Else
                MessageBox.Show("indique url")
            End If

        Catch ex As Exception
            ' Failures are shown to the user and also written to the log.
            MessageBox.Show(ex.Message)
            Generic.Log.Server.LogServer.SaveErrorInLogFile(ex.Message)
        Finally
            WebFileLoader = Nothing
        End Try

    End Sub
End Class
