Imports System.IO
Imports System.Security.Cryptography
Imports Generic.Log
Imports Xunit

''' <summary>
''' Needs stubs/sms_provider.py listening where UrlSmsProvider points, recording into the file
''' named by GENERIC_SMS_LOG (test.sh starts it).
''' </summary>
Public Class SmsTests
    Public Sub New()
        ' In the test runner's AppDomain, Mono's System.Web loads its own settings on the first
        ' UrlEncode and hides those of the test assembly from then on; the default encoder spares that.
        System.Web.Util.HttpEncoder.Current = System.Web.Util.HttpEncoder.Default
    End Sub

    Private Function oSms(ByVal sMessage As String) As Sms
        Return New Sms With {.TargetPhoneNumber = "600111222", .Message = sMessage, .Login = "user", .Password = "secret"}
    End Function

    <Fact>
    Public Sub SendReachesTheProviderWithCleanTextAndDigest()
        Dim sDigest As String = BitConverter.ToString(MD5.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("600111222Dia   5 secret"))).Replace("-", "").ToLower()

        ' Three in a row to the same provider: each Send must give its connection back
        oSms("uno").Send()
        oSms("dos").Send()
        oSms("Día: ¿5?").Send()

        Dim sLines() As String = File.ReadAllLines(Environment.GetEnvironmentVariable("GENERIC_SMS_LOG"))
        Assert.Equal({"600111222", "Dia   5 ", "user", sDigest}, sLines(sLines.Length - 1).Split(ControlChars.Tab))
    End Sub

    <Fact>
    Public Sub ReplyOtherThanOkEndsInLogSavedException()
        Dim oRefused As Sms = oSms("hola")
        oRefused.Login = ""

        Assert.Throws(Of LogSavedException)(Sub() oRefused.Send())
    End Sub
End Class
