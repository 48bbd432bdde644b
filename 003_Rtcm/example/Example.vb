' Prints a caster's source table, then the byte counts of one mount's stream for ten seconds.
' Usage: Example <host> <port> <mount> <user> <password>
Imports System.Threading

Module Example
    Dim Mount As String

    Sub Main(args As String())
        Dim Caster As New Rtcm.NTRIP
        Caster.IpAdr = args(0)
        Caster.Port = args(1)
        If Not Caster.GetTable() Then
            Console.WriteLine("No answer from " & args(0) & ":" & args(1))
            Return
        End If
        Console.WriteLine(Caster.Table)
        Mount = args(2)
        AddHandler Caster.NtripAccepted, AddressOf Accepted
        AddHandler Caster.DipRec, AddressOf Received
        Caster.Usr = args(3)
        Caster.Pwd = args(4)
        Caster.SrcTc = "Nothing;" & Mount
        If Caster.OpenNtrip() Then Thread.Sleep(10000)
        Caster.CloseDip()
    End Sub

    Sub Accepted(ByVal sender As Object, ByVal accept As String, ByVal Motif As String)
        Console.WriteLine(Mount & ": " & accept & " " & Motif)
    End Sub

    Sub Received(ByVal sender As Object, ByVal Dta() As Byte)
        Console.WriteLine(Dta.Length & " bytes")
    End Sub
End Module
