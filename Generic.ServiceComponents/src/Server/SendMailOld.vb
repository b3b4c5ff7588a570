' Wraps a System.Web.Mail message so callers can fill in sender, recipient, copies, body, format,
' subject and attachments through properties and methods, then deliver it with Send. The
' constructor creates the one MailMessage that every member reads or writes, so an instance holds
' a single message. Address setters and the Cc/Bcc methods validate through RegExpValidation
' first. Every failing member logs the error through LogServer and raises LogSavedException. Send
' adds credential fields for one particular host name and then hands the message to SmtpMail.
Imports System.Web.Mail
Imports Generic.Log
Imports Generic.Log.Server
Imports System.Configuration

Namespace Server
Public Class SendMailOld
    ''' <summary>
    ''' Keys into the message's Fields collection, named as the CDO transport behind System.Web.Mail
    ''' expects them.
    ''' </summary>
    Private Const SMTP_SERVER As String = "http://schemas.microsoft.com/cdo/configuration/smtpserver"
    Private Const SMTP_SERVER_PORT As String = "http://schemas.microsoft.com/cdo/configuration/smtpserverport"
    Private Const SEND_USING As String = "http://schemas.microsoft.com/cdo/configuration/sendusing"
    Private Const SMTP_USE_SSL As String = "http://schemas.microsoft.com/cdo/configuration/smtpusessl"
    Private Const SMTP_AUTHENTICATE As String = "http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"
    Private Const SEND_USERNAME As String = "http://schemas.microsoft.com/cdo/configuration/sendusername"
    Private Const SEND_PASSWORD As String = "http://schemas.microsoft.com/cdo/configuration/sendpassword"
    Dim m_oMailMessage As MailMessage
    Dim m_sMailServer As String
    ''' <summary>
    ''' Message of the exception raised when RegExpValidation rejects an address, which is then
    ''' logged and replaced by LogSavedException.
    ''' </summary>
    Const ADDRESS_NOT_VALID As String = "The e-mail address is not valid"
#Region "Properties"
    Public Property MailServer() As String
        Get
            Return m_sMailServer
        End Get
        Set(ByVal Value As String)
            m_sMailServer = Value
        End Set
    End Property
    ''' <summary>
    ''' The value is stored exactly as given, with no trimming, unlike ToPerson.
    ''' </summary>
    Public Property From() As String
        Get
            Return m_oMailMessage.From
        End Get
        Set(ByVal NewValue As String)
            Dim oRegExpValidation As RegExpValidation
            Try
                oRegExpValidation = New RegExpValidation
                If oRegExpValidation.Validate(NewValue, RegExpValidation.TypeValidation.Mail) = True Then
                    m_oMailMessage.From = NewValue
                Else
                    Throw New Exception(ADDRESS_NOT_VALID)
                End If
            Catch ogEx As LogSavedException
                Throw ogEx
            Catch oEx As Exception
                LogServer.SaveErrorInLogFile(oEx)
                Throw New LogSavedException
            Finally
                oRegExpValidation = Nothing
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Trims the value before validating and storing it, and each assignment replaces the previous
    ''' recipient instead of appending.
    ''' </summary>
    Public Property ToPerson() As String
        Get
            Return m_oMailMessage.To
        End Get
        Set(ByVal NewValue As String)
            Dim oRegExpValidation As RegExpValidation
            Try
                oRegExpValidation = New RegExpValidation
                If oRegExpValidation.Validate(NewValue.Trim, RegExpValidation.TypeValidation.Mail) = True Then
                    m_oMailMessage.To = NewValue.Trim
                Else
                    Throw New Exception(ADDRESS_NOT_VALID)
                End If
            Catch ogEx As LogSavedException
                Throw ogEx
            Catch oEx As Exception
                LogServer.SaveErrorInLogFile(oEx)
                Throw New LogSavedException
            Finally
                oRegExpValidation = Nothing
            End Try
        End Set
    End Property
    Public Property Message() As String
        Get
            Return m_oMailMessage.Body
        End Get
        Set(ByVal NewValue As String)
            m_oMailMessage.Body = NewValue
        End Set
    End Property
    Public Enum MessageTypes
        Html
        Text
    End Enum
    ''' <summary>
    ''' The getter maps the library's MailFormat back to this enum; the setter does the reverse.
    ''' </summary>
    Public Property MessageType() As MessageTypes
        Get
            Dim eMessageTypes As MessageTypes
            If m_oMailMessage.BodyFormat = MailFormat.Html Then
                eMessageTypes = MessageTypes.Html
            ElseIf m_oMailMessage.BodyFormat = MailFormat.Text Then
                eMessageTypes = MessageTypes.Text
            End If
            Return eMessageTypes
        End Get
        Set(ByVal NewValue As MessageTypes)
            If NewValue = MessageTypes.Html Then
                m_oMailMessage.BodyFormat = MailFormat.Html
            ElseIf NewValue = MessageTypes.Text Then
                m_oMailMessage.BodyFormat = MailFormat.Text
            End If
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return m_oMailMessage.Subject
        End Get
        Set(ByVal NewValue As String)
            m_oMailMessage.Subject = NewValue
        End Set
    End Property
#End Region
#Region "Methods"
    ''' <summary>
    ''' A file the MailAttachment constructor cannot use is logged together with its file name
    ''' before LogSavedException is raised.
    ''' </summary>
    Public Sub AddAttachment(ByVal sFileName As String)
        Dim oMailAttachment As MailAttachment
        Try
            oMailAttachment = New MailAttachment(sFileName)
            m_oMailMessage.Attachments.Add(oMailAttachment)
        Catch ogEx As LogSavedException
            Throw ogEx
        Catch oEx As Exception
            LogServer.SaveErrorInLogFile(oEx, sFileName)
            Throw New LogSavedException
        Finally
            oMailAttachment = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Appends to the Bcc list with a ";" separator. Starting empty, adding "a@x" gives "a@x", and
    ''' then "b@y" gives "a@x;b@y".
    ''' </summary>
    Public Sub AddBccMail(ByVal sBccAccount As String)
        Dim oRegExpValidation As RegExpValidation
        Try
            oRegExpValidation = New RegExpValidation
            If oRegExpValidation.Validate(sBccAccount, RegExpValidation.TypeValidation.Mail) = True Then
                ' In Visual Basic a string equals Nothing when it is empty, so both an unset and
                ' an empty Bcc skip the separator.
                If m_oMailMessage.Bcc <> Nothing Then
                    m_oMailMessage.Bcc += ";"
                End If
                m_oMailMessage.Bcc &= sBccAccount
            Else
                Throw New Exception(ADDRESS_NOT_VALID)
            End If
        Catch ogEx As LogSavedException
            Throw ogEx
        Catch oEx As Exception
            LogServer.SaveErrorInLogFile(oEx, sBccAccount)
            Throw New LogSavedException
        Finally
            oRegExpValidation = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Works the same way as AddBccMail, on the Cc list.
    ''' </summary>
    Public Sub AddCcMail(ByVal sCcAcount As String)
        Dim oRegExpValidation As RegExpValidation
        Try
            oRegExpValidation = New RegExpValidation
            If oRegExpValidation.Validate(sCcAcount, RegExpValidation.TypeValidation.Mail) = True Then
                If m_oMailMessage.Cc <> Nothing Then
                    m_oMailMessage.Cc += ";"
                End If
                m_oMailMessage.Cc &= sCcAcount
            Else
                Throw New Exception(ADDRESS_NOT_VALID)
            End If
        Catch ogEx As LogSavedException
            Throw ogEx
        Catch oEx As Exception
            LogServer.SaveErrorInLogFile(oEx, sCcAcount)
            Throw New LogSavedException
        Finally
            oRegExpValidation = Nothing
        End Try
    End Sub
    Public Sub Send()
        Try
            Dim sUsuario As String
            Dim sPassword As String
            Dim sSmtpAuth As String
            ' Credentials are read from the application settings only when the server name matches
            ' this literal host.
            If Me.m_sMailServer = "smtp.gmail.com" Then
                sUsuario = System.Configuration.ConfigurationSettings.AppSettings.Get("usuariocorreo")
                sPassword = System.Configuration.ConfigurationSettings.AppSettings.Get("passwordcorreo")
                sSmtpAuth = System.Configuration.ConfigurationSettings.AppSettings.Get("smtpauthenticatecorreo")
                ' Removing the keys first lets Send run again on the same instance without the
                ' next Add failing because the key already exists.
                m_oMailMessage.Fields.Remove(SMTP_AUTHENTICATE)
                m_oMailMessage.Fields.Remove(SEND_USERNAME)
                m_oMailMessage.Fields.Remove(SEND_PASSWORD)
                m_oMailMessage.Fields.Remove(SMTP_USE_SSL)
            End If
            ' Uses the credentials read just above, which are assigned only under this same
            ' condition.
            If Me.m_sMailServer = "smtp.gmail.com" Then
                m_oMailMessage.Fields.Add(SMTP_AUTHENTICATE, sSmtpAuth)
                m_oMailMessage.Fields.Add(SEND_USERNAME, sUsuario)
                m_oMailMessage.Fields.Add(SEND_PASSWORD, sPassword)
                ' Turns on SSL for this host together with the credentials.
                m_oMailMessage.Fields.Add(SMTP_USE_SSL, True)
            End If
            ' SmtpMail.SmtpServer is shared, so this sets the server for every sender in the
            ' process, not only this instance.
            SmtpMail.SmtpServer = Me.MailServer
            ' Blocks the calling thread for ten seconds before every send.
            System.Threading.Thread.Sleep(10000)
            SmtpMail.Send(m_oMailMessage)
        Catch ogEx As LogSavedException
            Throw ogEx
        Catch oEx As Exception
            LogServer.SaveErrorInLogFile(oEx)
            Throw New LogSavedException
        End Try
    End Sub
    ''' <summary>
    ''' Creates the message that all properties and methods use, so any member works right after
    ''' construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_oMailMessage = New MailMessage
    End Sub
#End Region
End Class
End Namespace
