' Stand-in for UtlsCtrl, the companion program the mirror starts with its port (CtrlChk) and
' ends (Kill): it records its arguments in UtlsCtrl.log and stays running until it is killed.
' Mono names a process after its executable file, and keeps the runtime's name for a process it
' started itself, so the stand-in hands over to a copy of itself run by a copy of the runtime
' named UtlsCtrl: that process is found by the name the server looks for.
Imports System.IO

Module UtlsCtrl
    Sub Main(args As String())
        Dim Exe As String = Reflection.Assembly.GetEntryAssembly.Location
        Dim Runtime As String = Path.Combine(Path.GetDirectoryName(Exe), "UtlsCtrl")
        If Process.GetCurrentProcess.MainModule.FileName <> Runtime Then
            If Not File.Exists(Runtime) Then File.Copy("/proc/self/exe", Runtime)
            Dim Handover As New ProcessStartInfo(Runtime, """" & Exe & """ " & String.Join(" ", args))
            Handover.UseShellExecute = False
            Process.Start(Handover)
            Return
        End If
        File.AppendAllText("UtlsCtrl.log", String.Join(" ", args) & vbLf)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
