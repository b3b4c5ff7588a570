' Sends an SMS by issuing an HTTP GET to a provider URL read from configuration, passing phone,
' text, login and an MD5 digest in place of the password. Callers fill the public fields and call
' Send; Send builds the URL through sURLRequest, which first strips accents and punctuation from
' Message, then hashes phone, cleaned text and password into a lowercase hex digest. The
' provider's reply counts as success only when it starts with OK. Errors follow the shared
' pattern: LogSavedException passes through, anything else is logged and replaced by a new
' LogSavedException.
Imports System.IO
Imports System.Net
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text
Imports Generic.Log
Imports Generic.Log.Server.LogServer

Public Class Sms
    ''' <summary>
    ''' All four fields must be set before Send; Password only feeds the digest and never appears in
    ''' the URL.
    ''' </summary>
    Public TargetPhoneNumber As String
    Public Message As String
    Public Login As String
    Public Password As String

    Private Const KEY_URL_SMS_PROVIDER As String = "UrlSmsProvider"
    Private Const REQUEST_METHOD As String = "GET"
    Private Const SUCCES_TOKEN As String = "OK"
    Private Const ERROR_FROM_PROVIDER As String = "SMS message cannot be sent. The SMS provider, returned error."

    Public Sub Send()
        Dim wrRequest As WebRequest
        Dim srStreamResponse As StreamReader
        Dim sCadena As String

        Try
            ' The URL is rebuilt on each call, so Message is cleaned again and the digest
            ' recomputed; cleaning already-cleaned text changes nothing, since the replacements
            ' produce only plain vowels and spaces.
            wrRequest = WebRequest.Create(sURLRequest)
            wrRequest.Method = REQUEST_METHOD
            srStreamResponse = New StreamReader(wrRequest.GetResponse().GetResponseStream())
            sCadena = srStreamResponse.ReadToEnd()
            srStreamResponse.Close()

            ' Only the prefix of the full reply is checked, so OK followed by more text still
            ' counts as success; any other reply raises a BusinessException.
            If sCadena.StartsWith(SUCCES_TOKEN) = False Then
                Throw New BusinessException(ERROR_FROM_PROVIDER)
            End If
        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Sub

    Private Function sURLRequest() As String
        Dim oMD5 As MD5
        Dim oCodificacionAscii As ASCIIEncoding
        Dim sDigest As String
        Dim sURL As StringBuilder

        Try
            oMD5 = MD5.Create()
            oCodificacionAscii = New ASCIIEncoding()
            ' This runs before the digest, so the digest is taken over the cleaned text that
            ' gets sent. It also overwrites the public Message field.
            RemoveSpecialCharactersFromMessage()

            ' Phone, message and password are joined with no separators; ASCIIEncoding turns any
            ' remaining non-ASCII character into a question mark before hashing.
            sDigest = TargetPhoneNumber & Message & Password
            sDigest = sExaToString(oMD5.ComputeHash(oCodificacionAscii.GetBytes(sDigest)))

            sURL = New StringBuilder(2000)

            ' The base URL is appended as is and ?phone= follows it directly, while each parameter
            ' value is URL-encoded.
            sURL.Append(ConfigurationSettings.AppSettings.Get(KEY_URL_SMS_PROVIDER))
            sURL.Append("?phone=" & System.Web.HttpUtility.UrlEncode(TargetPhoneNumber))
            sURL.Append("&text=" & System.Web.HttpUtility.UrlEncode(Message))
            sURL.Append("&login=" & System.Web.HttpUtility.UrlEncode(Login))
            sURL.Append("&vdigest=" & System.Web.HttpUtility.UrlEncode(sDigest))

        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        Finally
            oCodificacionAscii = Nothing
            oMD5 = Nothing
        End Try
        Return sURL.ToString()
    End Function

    ''' <summary>
    ''' Four groups of lowercase accented vowels map by position to plain vowels, then 24
    ''' punctuation marks map to spaces. Example: "Hola, ¿qué?" becomes "Hola   que ". Uppercase
    ''' accented letters are not listed and pass through unchanged.
    ''' </summary>
    Private Sub RemoveSpecialCharactersFromMessage()
        Dim vocalesAgudas() As Char = {"á", "é", "í", "ó", "ú"}
        Dim vocalesGraves() As Char = {"à", "è", "ì", "ò", "ù"}
        Dim vocalesDieresis() As Char = {"ä", "ë", "ï", "ö", "ü"}
        Dim vocalesCircunflejas() As Char = {"â", "ê", "î", "ô", "û"}
        Dim vocales() As Char = {"a", "e", "i", "o", "u"}
        Dim caracteres() As Char = {",", ".", "-", ";", ":", "_", "[", "]", _
                                    "{", "}", "º", "ª", "!", Chr(34), "·", "$", _
                                    "%", "&", "/", "(", ")", "=", "?", "¿"}
        Dim caracteres_sustituto() As Char = {" ", " ", " ", " ", " ", " ", " ", _
                                              " ", " ", " ", " ", " ", " ", " ", _
                                              " ", " ", " ", " ", " ", " ", " ", _
                                              " ", " ", " "}
        Dim sMessageWithoutSpecialChars As String

        Try
            sMessageWithoutSpecialChars = Message
            sMessageWithoutSpecialChars = ReplaceArray(vocalesAgudas, vocales, sMessageWithoutSpecialChars)
            sMessageWithoutSpecialChars = ReplaceArray(vocalesGraves, vocales, sMessageWithoutSpecialChars)
            sMessageWithoutSpecialChars = ReplaceArray(vocalesDieresis, vocales, sMessageWithoutSpecialChars)
            sMessageWithoutSpecialChars = ReplaceArray(vocalesCircunflejas, vocales, sMessageWithoutSpecialChars)
            sMessageWithoutSpecialChars = ReplaceArray(caracteres, caracteres_sustituto, sMessageWithoutSpecialChars)

            Message = sMessageWithoutSpecialChars

        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each character of the first array with the character at the same index in the
    ''' second, one pass per pair, so the second array needs at least as many elements and later
    ''' pairs see the results of earlier ones.
    ''' </summary>
    Private Function ReplaceArray(ByVal sArrayToReplace() As Char, ByVal sReplacingArray() As Char, ByVal sText As String) As String

        Try
            For iIndice As Integer = 0 To sArrayToReplace.Length - 1
                sText = sText.Replace(sArrayToReplace(iIndice), sReplacingArray(iIndice))
            Next
        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
        Return sText
    End Function

    ''' <summary>
    ''' Each byte becomes two hex digits, high nibble first. Example: 167 gives 167 \ 16 = 10 -&gt;
    ''' "a" and 167 Mod 16 = 7 -&gt; "7", so "a7"; a 16-byte MD5 hash yields 32 characters.
    ''' </summary>
    Private Function sExaToString(ByVal oArray() As Byte) As String
        Dim ibyte As Byte
        Dim sbResultado As StringBuilder

        Try
            sbResultado = New StringBuilder(oArray.Length * 2)
            For Each ibyte In oArray
                sbResultado.Append(sCharExa(ibyte \ 16))
                sbResultado.Append(sCharExa(ibyte Mod 16))
            Next
        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
        Return sbResultado.ToString
    End Function

    ''' <summary>
    ''' Indexes the table with a value from 0 to 15; both callers pass a nibble, so the index stays
    ''' in range.
    ''' </summary>
    Private Function sCharExa(ByVal ibyte As Byte) As String
        ' String de facil codificación
        Dim sHex() As String = {"0", "1", "2", "3", "4", "5", _
                                "6", "7", "8", "9", "a", "b", "c", _
                                "d", "e", "f"}

        Try
            Return sHex(ibyte)
        Catch ex As LogSavedException
            Throw ex
        Catch ex As Exception
            SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Function
End Class
