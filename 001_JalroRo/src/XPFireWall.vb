''' <summary>
''' Opens a port in the Windows XP firewall: "netsh firewall set portopening".
''' </summary>
Public Class XPFireWall
    Public Enum Protocol
        TCP
        UDP
    End Enum
    Public Enum Mode
        Enable
        Disable
    End Enum
    Public Enum Scope
        All
        Subnet
    End Enum

    Public Sub SetPort(Proto As Protocol, Port As Integer, Md As Mode, Scp As Scope, Name As String)
        Process.Start("netsh", "firewall set portopening protocol=" & Proto.ToString & " port=" & Port.ToString & " name=" & Name &
                      " mode=" & Md.ToString.ToUpper & " scope=" & Scp.ToString.ToUpper).WaitForExit()
    End Sub
End Class
