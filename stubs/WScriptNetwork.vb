' Stand-in for the COM object WScript.Network, which does not exist here: CreateObject finds this
' class by its ProgId. EnumNetworkDrives lists the network shares that this machine has mounted.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

<ProgId("WScript.Network")>
Friend Class WScriptNetwork
    ' Remote names such as //host/share (SMB) or host:/path (NFS)
    Private Const REMOTE_NAME_PATTERN As String = "^(//[^/]+/|[^/:]+:/)"

    ''' <summary>
    ''' Mount point and remote name of each network share, one after the other, as read from /proc/mounts
    ''' </summary>
    Public Function EnumNetworkDrives() As ArrayList
        Dim oDrives As New ArrayList
        Dim sFields() As String

        For Each sLine As String In File.ReadAllLines("/proc/mounts")
            sFields = sLine.Split(" "c)
            If Regex.IsMatch(sFields(0), REMOTE_NAME_PATTERN) Then
                oDrives.Add(sFields(1))
                oDrives.Add(sFields(0))
            End If
        Next
        Return oDrives
    End Function
End Class
