Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading.Tasks
Imports Generic.Log
Imports Xunit

' One test changes the UrlSmsProvider setting for a while: no other test may read the settings then.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Needs stubs/sms_provider.py listening where UrlSmsProvider points, recording into the file
''' named by GENERIC_SMS_LOG (test.sh starts it).
''' </summary>
Public Class SmsTests
    Private Function oSms(ByVal sMessage As String) As Sms
        Return New Sms With {.TargetPhoneNumber = "600111222", .Message = sMessage, .Login = "user", .Password = "secret"}
    End Function

    <Fact>
    Public Sub SendReachesTheProviderWithCleanTextAndDigest()
        Dim sDigest As String = BitConverter.ToString(MD5.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("600111222Día: ¿5?secret"))).Replace("-", "").ToLower()

        oSms("Día: ¿5?").Send()

        Dim sLines() As String = File.ReadAllLines(Environment.GetEnvironmentVariable("GENERIC_SMS_LOG"))
        Assert.Equal({"600111222", "Dia   5 ", "user", sDigest}, sLines(sLines.Length - 1).Split(ControlChars.Tab))
    End Sub

    <Fact>
    Public Sub ReplyOtherThanOkEndsInLogSavedException()
        Dim sProvider As String = ConfigurationManager.AppSettings("UrlSmsProvider")
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:8767/")
        oListener.Start()
        Task.Run(Sub()
                     Dim oContext As HttpListenerContext = oListener.GetContext()
                     oContext.Response.OutputStream.Write(Text.Encoding.ASCII.GetBytes("KO"), 0, 2)
                     oContext.Response.Close()
                 End Sub)
        ConfigurationManager.AppSettings.Set("UrlSmsProvider", "http://127.0.0.1:8767/sms")
        Try
            Assert.Throws(Of LogSavedException)(Sub() oSms("hola").Send())
        Finally
            ConfigurationManager.AppSettings.Set("UrlSmsProvider", sProvider)
            oListener.Stop()
        End Try
    End Sub
End Class
