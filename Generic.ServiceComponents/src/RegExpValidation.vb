Imports System.Text.RegularExpressions

''' <summary>
''' Validates a text against the regular expression of a type of data
''' </summary>
Public Class RegExpValidation
    Public Enum TypeValidation
        Mail
        FloatingPointNumber
    End Enum

    Private Const MAIL_PATTERN As String = "^[\w\-\.]+@([\w\-]+\.)+[A-Za-z]{2,}$"
    ' Admite la coma o el punto como separador decimal: "0,00", "-1.5", "12"
    Private Const FLOATING_POINT_NUMBER_PATTERN As String = "^[\-\+]?\d+([\.,]\d+)?$"

    Public Function Validate(ByVal sValue As String, ByVal iType As TypeValidation) As Boolean
        Try
            Select Case iType
                Case TypeValidation.Mail
                    Return Regex.IsMatch(sValue, MAIL_PATTERN)
                Case TypeValidation.FloatingPointNumber
                    Return Regex.IsMatch(sValue, FLOATING_POINT_NUMBER_PATTERN)
            End Select
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
