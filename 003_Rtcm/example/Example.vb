' Prints a caster's source table, then the byte counts of one mount's stream for ten seconds.
' Usage: Example <host> <port> <mount> <user> <password>
Imports System.Threading

Module Example
    Sub Main(args As String())
        Dim Caster As New Rtcm.NTRIP
        Caster.IpAdr = args(0)
        Caster.Port = args(1)
        If Not Caster.GetTable() Then
            Console.WriteLine("No answer from " & args(0) & ":" & args(1))
            Return
        End If
        Console.WriteLine(Caster.Table)
        AddHandler Caster.NtripAccepted, Sub(Sender, Accept, Motif) Console.WriteLine(args(2) & ": " & Accept & " " & Motif)
        AddHandler Caster.DipRec, Sub(Sender, Dta) Console.WriteLine(Dta.Length & " bytes")
        Caster.Usr = args(3)
        Caster.Pwd = args(4)
        Caster.SrcTc = "Nothing;" & args(2)
        If Caster.OpenNtrip() Then Thread.Sleep(10000)
        Caster.CloseDip()
    End Sub
End Module
