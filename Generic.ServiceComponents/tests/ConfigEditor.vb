''' <summary>
''' The tests' own program: XmlUtils edits "&lt;entry assembly&gt;.exe.config" in the current folder,
''' so XmlUtilsTests runs each edit here, in a folder of its own. Arguments: the edit, a key, a value.
''' Writes what the edit returns, or the error it throws.
''' </summary>
Module ConfigEditor
    Sub Main(ByVal sArguments() As String)
        Try
            Select Case sArguments(0)
                Case "SetValueAppSettings"
                    Console.WriteLine(XmlUtils.SetValueAppSettings(sArguments(1), sArguments(2)))
                Case "SetValueDatabase"
                    Console.WriteLine(XmlUtils.SetValueDatabase(sArguments(1), sArguments(2)))
                Case "removeElement"
                    Console.WriteLine(New XmlUtils().removeElement(sArguments(1)))
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.GetType().Name)
        End Try
    End Sub
End Module
