Imports System.IO
Imports Generic.ServiceComponents.Client
Imports Xunit

Public Class RemoteFileTests
    <Fact>
    Public Sub FileTravelsToTheServerFolderAndBack()
        ' Windows paths, as the client cuts the file name at the last backslash
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "remote" & Guid.NewGuid().ToString("N")).Replace("/", "\")
        ' The array has an upper bound of 10000, so it holds 10001 bytes. Random seeded with 1
        ' makes the content repeatable. Being larger than BufferSize, it has to travel in several
        ' chunks.
        Dim oBytes(10000) As Byte
        Call New Random(1).NextBytes(oBytes)
        Directory.CreateDirectory(sRoot)
        File.WriteAllBytes(sRoot & "\data.bin", oBytes)
        Dim oClient As New RemoteFileClient With {.ServerFolderPath = sRoot & "\server\"}

        Assert.True(oClient.BufferSize < oBytes.Length)
        Assert.True(oClient.SendFile(sRoot & "\data.bin"))
        ' A second send of the same file returns False once that file is already in the server
        ' folder.
        Assert.False(oClient.SendFile(sRoot & "\data.bin"))
        Assert.True(oClient.RemoteFileExists("data.bin"))
        Assert.False(oClient.RemoteFileExists("other.bin"))
        ' The test never creates the "back" folder. The received bytes must equal the originals
        ' exactly.
        Assert.True(oClient.ReceiveFile(sRoot & "\back\data.bin", sRoot & "\server\data.bin"))
        Assert.Equal(oBytes, File.ReadAllBytes(sRoot & "\back\data.bin"))
    End Sub
End Class
