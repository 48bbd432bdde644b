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
        Try
            Process.Start("netsh", "firewall set portopening protocol=" & Proto.ToString & " port=" & Port.ToString & " name=" & Name &
                          " mode=" & Md.ToString.ToUpper & " scope=" & Scp.ToString.ToUpper).WaitForExit()
        Catch ex As System.ComponentModel.Win32Exception
            ' No netsh on this system: there is no firewall of that kind to open.
        End Try
    End Sub
End Class
