Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Runs Form1 under an X display: types the URL, presses "Descargar" and reads the message box
''' that it shows (Mono keeps its text in the field msgbox_text).
''' </summary>
Public Class Form1Tests
    ''' <summary>
    ''' Drives Form1 like a user and returns the text of the dialog that its button opens, or
    ''' Nothing if no other form appears. A WinForms timer starts before the click, because
    ''' PerformClick does not return while the dialog is open. Its Tick runs inside the dialog's
    ''' message loop every 100 ms. It reads the dialog's text, stops itself and closes the dialog,
    ''' which lets the click return.
    ''' </summary>
    Private Function sPressDescargar(ByVal sUrl As String) As String
        Dim oForm As New Download.Form1
        Dim oTimer As New Timer
        Dim sShown As String = Nothing

        AddHandler oTimer.Tick, Sub()
                                    For Each oOpen As Form In Application.OpenForms
                                        If oOpen IsNot oForm Then
                                            ' Any open form other than Form1 is taken as the
                                            ' dialog, and a form without this field makes GetValue
                                            ' throw.
                                            sShown = CStr(oOpen.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oOpen))
                                            oTimer.Stop()
                                            oOpen.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oForm.Show()
        oForm.Controls.OfType(Of TextBox)().First().Text = sUrl
        oTimer.Interval = 100
        oTimer.Start()
        oForm.Controls.OfType(Of Button)().First().PerformClick()
        oForm.Close()
        Return sShown
    End Function

    <Fact>
    Public Sub ServedFileLandsBesideTheProgram()
        Dim oListener As New HttpListener
        Dim sDest As String = Path.Combine(Application.StartupPath, "served.txt")

        oListener.Prefixes.Add("http://127.0.0.1:8766/")
        oListener.Start()
        ' Answers exactly one request, on any path, with fixed ASCII text, and then the task ends.
        Task.Run(Sub()
                     Dim oContext As HttpListenerContext = oListener.GetContext()
                     Dim oBytes() As Byte = Text.Encoding.ASCII.GetBytes("served content")
                     oContext.Response.OutputStream.Write(oBytes, 0, oBytes.Length)
                     oContext.Response.Close()
                 End Sub)

        Assert.Equal("Descarga ok", sPressDescargar("http://127.0.0.1:8766/served.txt"))
        Assert.Equal("served content", File.ReadAllText(sDest))
        oListener.Stop()
    End Sub

    <Fact>
    Public Sub EmptyBoxAsksForUrl()
        Assert.Equal("indique url", sPressDescargar(""))
    End Sub

    <Fact>
    Public Sub FailureShowsItsMessageAndLogsIt()
        ' The log sits in a "log" folder beside the assembly that defines LogSavedException, named
        ' after the current AppDomain with a ".TSV" extension.
        Dim sLog As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Generic.Log.LogSavedException).Assembly.CodeBase).LocalPath),
                                          "log", AppDomain.CurrentDomain.FriendlyName & ".TSV")
        ' Deleting the log first means the later read sees only this run's entries.
        File.Delete(sLog)

        Dim sShown As String = sPressDescargar("http://127.0.0.1:1/missing.txt")

        Assert.NotEqual("Descarga ok", sShown)
        ' The tabs on both sides require the shown message to be a whole tab-delimited field of a
        ' log line.
        Assert.Contains(vbTab & sShown & vbTab, File.ReadAllText(sLog))
    End Sub
End Class
