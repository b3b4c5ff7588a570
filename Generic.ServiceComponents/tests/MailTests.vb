Imports System.IO
Imports Generic.Log
Imports Generic.ServiceComponents.Server
Imports Xunit

''' <summary>
''' Needs an SMTP server on 127.0.0.1:25 that keeps what it receives in the Maildir named by
''' GENERIC_MAILBOX (test.sh starts Debian's aiosmtpd).
''' </summary>
Public Class MailTests
    ''' <summary>
    ''' The subject is unique per instance, so counts in the shared mailbox only include this fact's
    ''' messages.
    ''' </summary>
    Private ReadOnly m_sSubject As String = "subject " & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' Messages of the mailbox that carry this test's subject
    ''' </summary>
    Private Function sReceived() As String()
        ' Every file in the Maildir "new" folder is read, and only those containing this fact's
        ' subject are kept.
        Return Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("GENERIC_MAILBOX"), "new")) _
            .Select(Function(sFile) File.ReadAllText(sFile)).Where(Function(sText) sText.Contains(m_sSubject)).ToArray()
    End Function

    <Fact>
    Public Sub SendMailDeliversEveryPartAndSendsAgain()
        Dim sAttachment As String = Path.GetTempFileName()
        File.WriteAllText(sAttachment, "attached text")
        ' The spaces around ToPerson are deliberate. The recipient list checked below expects the
        ' address trimmed.
        Dim oMail As New SendMail With {.MailServer = "127.0.0.1", .From = "from@example.com", .ToPerson = " to@example.com ",
                                        .Subject = m_sSubject, .Message = "<b>body</b>", .MessageType = SendMail.MessageTypes.Html}
        oMail.AddCcMail("cc1@example.com")
        oMail.AddCcMail("cc2@example.com")
        oMail.AddBccMail("bcc@example.com")
        oMail.AddAttachment(sAttachment)

        ' Sending twice must yield two messages, so one SendMail object can be sent more than once
        ' with the same recipients and attachment.
        oMail.Send()
        oMail.Send()

        Dim sMessages() As String = sReceived()
        Assert.Equal(2, sMessages.Length)
        ' X-RcptTo lists the envelope recipients in order: to, both cc addresses, then bcc.
        For Each sPart As String In {"From: <from@example.com>", "<b>body</b>", "text/html", Path.GetFileName(sAttachment),
                                     "X-RcptTo: to@example.com, cc1@example.com, cc2@example.com, bcc@example.com"}
            Assert.Contains(sPart, sMessages(0))
        Next
        ' A malformed cc address is refused right away with LogSavedException.
        Assert.Throws(Of LogSavedException)(Sub() oMail.AddCcMail("not an address"))
    End Sub

    <Fact>
    Public Sub SendMailOldDeliversOneMessage()
        Dim oMail As New SendMailOld With {.MailServer = "127.0.0.1", .From = "from@example.com", .ToPerson = "to@example.com",
                                           .Subject = m_sSubject, .Message = "old body"}

        oMail.Send()

        ' Single demands exactly one message with this subject.
        Assert.Contains("old body", sReceived().Single())
    End Sub

    <Fact>
    Public Sub MailRuleTakesAddressesAndRefusesTheRest()
        Dim oValidation As New RegExpValidation

        ' These addresses are accepted: dots, hyphens and underscores before the "@", and several
        ' dotted labels after it.
        For Each sAddress As String In {"a@example.com", "first.last@mail.example.org", "x-y_z@host.es"}
            Assert.True(oValidation.Validate(sAddress, RegExpValidation.TypeValidation.Mail), sAddress)
        Next
        ' These are refused. "a@example" has no dot followed by at least two letters. Spaces are
        ' not allowed. The anchors cover the whole text, so two addresses joined by ";" fail.
        For Each sAddress As String In {"", "plain", "@example.com", "a@", "a@example", "a b@example.com", "a@example.com;b@example.com"}
            Assert.False(oValidation.Validate(sAddress, RegExpValidation.TypeValidation.Mail), sAddress)
        Next
    End Sub
End Class
