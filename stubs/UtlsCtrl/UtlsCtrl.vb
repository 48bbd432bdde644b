' Stand-in for UtlsCtrl, the companion program the mirror starts with its port (CtrlChk) and
' ends (Kill): it records its arguments in UtlsCtrl.log and stays running until it is killed.
Module UtlsCtrl
    Sub Main(args As String())
        IO.File.AppendAllText("UtlsCtrl.log", String.Join(" ", args) & vbLf)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
