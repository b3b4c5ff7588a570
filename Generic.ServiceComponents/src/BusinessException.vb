''' <summary>
''' Error of a business rule, with a message for the user
''' </summary>
Public Class BusinessException
    Inherits ApplicationException

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    ''' <param name="sSource">Origen del error; "" cuando no se indica</param>
    Public Sub New(ByVal sSource As String, ByVal sMessage As String)
        MyBase.New(sMessage)
        Me.Source = sSource
    End Sub
End Class
