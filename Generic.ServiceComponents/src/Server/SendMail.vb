' Wraps a System.Web.Mail MailMessage so callers can set sender, recipient, copies, body, format,
' subject and attachments through properties and methods, then deliver it through SmtpMail with
' SMTP authentication settings read from the application configuration. The address setters and
' Add methods run each value through RegExpValidation before storing it on the one message object
' the class holds. Members that can fail share one pattern: a LogSavedException passes through
' unchanged, and any other exception is written to the log file and replaced by a new
' LogSavedException, so callers see a single exception type for errors that are already logged.
' Send copies MailServer into the process-wide SmtpMail.SmtpServer each time it runs.
Imports System.Web.Mail
Imports Generic.Log
Imports Generic.Log.Server.LogServer

Namespace Server
    Public Class SendMail
        Public Enum MessageTypes
            Html
            Text
        End Enum

        ''' <summary>
        ''' CDO configuration field names, used as keys in the message's Fields collection when Send
        ''' sets authentication and SSL options.
        ''' </summary>
        Private Const SMTP_SERVER As String = "http://schemas.microsoft.com/cdo/configuration/smtpserver"
        Private Const SMTP_SERVER_PORT As String = "http://schemas.microsoft.com/cdo/configuration/smtpserverport"
        Private Const SEND_USING As String = "http://schemas.microsoft.com/cdo/configuration/sendusing"
        Private Const SMTP_USE_SSL As String = "http://schemas.microsoft.com/cdo/configuration/smtpusessl"
        Private Const SMTP_AUTHENTICATE As String = "http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"
        Private Const SEND_USERNAME As String = "http://schemas.microsoft.com/cdo/configuration/sendusername"
        Private Const SEND_PASSWORD As String = "http://schemas.microsoft.com/cdo/configuration/sendpassword"

        ''' <summary>
        ''' The message every property and method reads or writes; one SendMail instance builds
        ''' exactly one message.
        ''' </summary>
        Private m_oMailMessage As MailMessage
        Private m_sMailServer As String
        Private Const ADDRESS_NOT_VALID As String = "The e-mail address is not valid"

        Sub New()
            MyBase.New()
            m_oMailMessage = New MailMessage
        End Sub

        Public Property MailServer() As String
            Get
                Return m_sMailServer
            End Get
            Set(ByVal value As String)
                m_sMailServer = value
            End Set
        End Property

        Public Property From() As String
            Get
                Return m_oMailMessage.From
            End Get
            Set(ByVal value As String)
                Dim oValidation As RegExpValidation

                Try
                    oValidation = New RegExpValidation()
                    ' The address is validated exactly as given, without trimming, and stored only
                    ' if it passes; a failed check is logged and surfaces as LogSavedException,
                    ' leaving the previous From in place.
                    If oValidation.Validate(value, RegExpValidation.TypeValidation.Mail) = True Then
                        m_oMailMessage.From = value
                    Else
                        Throw New Exception(ADDRESS_NOT_VALID)
                    End If
                Catch ex As LogSavedException
                    Throw ex
                Catch ex As Exception
                    SaveErrorInLogFile(ex)
                    Throw New LogSavedException
                Finally
                    oValidation = Nothing
                End Try
            End Set
        End Property

        Public Property ToPerson() As String
            Get
                Return m_oMailMessage.To
            End Get
            Set(ByVal value As String)
                Dim oValidation As RegExpValidation

                Try
                    oValidation = New RegExpValidation()
                    ' Unlike From, the value is trimmed before both validation and storage, so
                    ' surrounding spaces do not fail the check. A Nothing value throws on Trim and
                    ' is logged like an invalid address. Each set replaces the recipient rather
                    ' than adding one.
                    If oValidation.Validate(value.Trim(), RegExpValidation.TypeValidation.Mail) = True Then
                        m_oMailMessage.To = value.Trim()
                    Else
                        Throw New Exception(ADDRESS_NOT_VALID)
                    End If
                Catch ex As LogSavedException
                    Throw ex
                Catch ex As Exception
                    SaveErrorInLogFile(ex)
                    Throw New LogSavedException
                Finally
                    oValidation = Nothing
                End Try
            End Set
        End Property

        Public Property Message() As String
            Get
                Return m_oMailMessage.Body
            End Get
            Set(ByVal value As String)
                m_oMailMessage.Body = value
            End Set
        End Property

        Public Property MessageType() As MessageTypes
            Get
                ' Maps MailFormat back to the local enum; the setter below maps the other way and
                ' ignores any value outside the two enum members.
                If m_oMailMessage.BodyFormat = Web.Mail.MailFormat.Html Then
                    Return MessageTypes.Html
                ElseIf m_oMailMessage.BodyFormat = Web.Mail.MailFormat.Text Then
                    Return MessageTypes.Text
                Else

                End If
            End Get
            Set(ByVal value As MessageTypes)
                If value = MessageTypes.Html Then
                    m_oMailMessage.BodyFormat = Web.Mail.MailFormat.Html
                ElseIf value = MessageTypes.Text Then
                    m_oMailMessage.BodyFormat = Web.Mail.MailFormat.Text
                End If
            End Set
        End Property

        Public Property Subject() As String
            Get
                Return m_oMailMessage.Subject
            End Get
            Set(ByVal value As String)
                m_oMailMessage.Subject = value
            End Set
        End Property

        Public Sub AddAttachment(ByVal sFileName As String)
            Dim oMailAttachment As MailAttachment

            Try
                ' On any failure here, the file name is logged along with the exception so the bad
                ' path can be found in the log.
                oMailAttachment = New MailAttachment(sFileName)
                m_oMailMessage.Attachments.Add(oMailAttachment)


            Catch ex As LogSavedException
                Throw ex
            Catch ex As Exception
                SaveErrorInLogFile(ex, sFileName)
                Throw New LogSavedException
            Finally
                oMailAttachment = Nothing
            End Try
        End Sub

        Public Sub AddBccMail(ByVal sBccAccount As String)
            Dim oValidation As RegExpValidation

            Try
                oValidation = New RegExpValidation
                If oValidation.Validate(sBccAccount, RegExpValidation.TypeValidation.Mail) = True Then
                    If Me.m_oMailMessage.Bcc <> Nothing Then
                        m_oMailMessage.Bcc = m_oMailMessage.Bcc & ";"
                    End If
                    m_oMailMessage.Bcc = m_oMailMessage.Bcc & sBccAccount
                Else
                    Throw New Exception(ADDRESS_NOT_VALID)
                End If
            Catch ex As LogSavedException
                Throw ex
            Catch ex As Exception
                SaveErrorInLogFile(ex, sBccAccount)
                Throw New LogSavedException
            Finally
                oValidation = Nothing
            End Try
        End Sub

        Public Sub AddCcMail(ByVal sCcAcount As String)
            Dim oValidation As RegExpValidation

            Try
                oValidation = New RegExpValidation
                If oValidation.Validate(sCcAcount, RegExpValidation.TypeValidation.Mail) = True Then
                    ' Same joining rule as AddBccMail, building a semicolon-separated list in Cc.
                    If Me.m_oMailMessage.Cc <> Nothing Then
                        m_oMailMessage.Cc = m_oMailMessage.Cc & ";"
                    End If
                    m_oMailMessage.Cc = m_oMailMessage.Cc & sCcAcount
                Else
                    Throw New Exception(ADDRESS_NOT_VALID)
                End If
            Catch ex As LogSavedException
                Throw ex
            Catch ex As Exception
                SaveErrorInLogFile(ex, sCcAcount)
                Throw New LogSavedException
            Finally
                oValidation = Nothing
            End Try
        End Sub

        Public Sub Send()
            Try

                ' Credentials and the authentication mode are read from appSettings on every call,
                ' so a configuration change applies to the next send.
                Dim sUsuario As String = System.Configuration.ConfigurationSettings.AppSettings.Get("usuariocorreo")
                Dim sPassword As String = System.Configuration.ConfigurationSettings.AppSettings.Get("passwordcorreo")
                Dim sSmtpAuth As String = System.Configuration.ConfigurationSettings.AppSettings.Get("smtpauthenticatecorreo")

                ' Fields is a dictionary whose Add rejects an existing key, so the entries are
                ' removed first; this lets Send be called more than once on the same instance.
                Me.m_oMailMessage.Fields.Remove(SMTP_AUTHENTICATE)
                Me.m_oMailMessage.Fields.Remove(SEND_USERNAME)
                Me.m_oMailMessage.Fields.Remove(SEND_PASSWORD)
                Me.m_oMailMessage.Fields.Remove(SMTP_USE_SSL)

                Me.m_oMailMessage.Fields.Add(SMTP_AUTHENTICATE, sSmtpAuth)
                Me.m_oMailMessage.Fields.Add(SEND_USERNAME, sUsuario)
                Me.m_oMailMessage.Fields.Add(SEND_PASSWORD, sPassword)
                ' SSL is requested on every send, whatever the configuration says.
                Me.m_oMailMessage.Fields.Add(SMTP_USE_SSL, True)

                ' SmtpServer is shared by all SmtpMail sends in the process, so it is assigned
                ' immediately before sending to make this instance's MailServer the one used.
                SmtpMail.SmtpServer = m_sMailServer

                SmtpMail.Send(m_oMailMessage)
            Catch ex As LogSavedException
                Throw ex
            Catch ex As Exception
                SaveErrorInLogFile(ex)
                Throw New LogSavedException
            End Try
        End Sub

    End Class
End Namespace
