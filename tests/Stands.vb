Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' Tests share loopback ports, pseudo-terminals and NTRIP's shared socket: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-ins of stubs/ for one test and ends them, by their process id, when disposed.
''' </summary>
Public Class Stands
    Implements IDisposable
    Public ReadOnly Started As New List(Of Process)
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function Run(FileName As String, Args As String) As Process
        Dim Psi As New ProcessStartInfo(FileName, Args)
        Psi.UseShellExecute = False
        Psi.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Psi)
        Started.Add(P)
        Return P
    End Function

    ''' <summary>The caster stand-in on 127.0.0.1 (source password "srcpwd"); its port.</summary>
    Public Function Caster(Optional Port As Integer = 0, Optional User As String = "user", Optional Pass As String = "pass") As Integer
        If Port = 0 Then Port = FreePort()
        Run("mono", Path.Combine(Dir, "NtripCaster.exe") & " 127.0.0.1 " & Port & " srcpwd " & User & " " & Pass).StandardOutput.ReadLine()
        Return Port
    End Function

    ''' <summary>The router stand-in on 127.0.0.1.</summary>
    Public Sub Router()
        Run("mono", Path.Combine(Dir, "Router.exe") & " 127.0.0.1 " & FreePort()).StandardOutput.ReadLine()
    End Sub

    ''' <summary>Caption and text of each modal dialog the code under test opened, in order.</summary>
    Public Shared ReadOnly Dialogs As New List(Of String)
    ''' <summary>Called with each modal dialog once, to read or answer it as a user would.</summary>
    Public Shared Answer As Action(Of Form)
    Shared ReadOnly Answered As New List(Of Form)
    Shared Closer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Makes this thread the program's UI thread, with the WinForms context Application.Run gives
    ''' (xunit's own would wait, when the test ends, for each event still queued for the form), and
    ''' from now on records each modal dialog opened on it and hands it to Answer; a dialog still open
    ''' at the next look, such as a message box, is closed as a user would.
    ''' </summary>
    Public Shared Sub WatchDialogs()
        If Not TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        If Closer IsNot Nothing Then Return
        Closer = New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler Closer.Tick, Sub()
                                    For Each F As Form In Application.OpenForms.Cast(Of Form).Where(Function(X) X.Modal AndAlso X.Visible).ToArray
                                        If Answered.Contains(F) Then
                                            F.Close()
                                            Continue For
                                        End If
                                        Answered.Add(F)
                                        Dim Msg As Reflection.FieldInfo = F.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                        Dialogs.Add(F.Text & ": " & If(Msg Is Nothing, "", CStr(Msg.GetValue(F))))
                                        If Answer IsNot Nothing Then Answer(F)
                                    Next
                                End Sub
        Closer.Start()
    End Sub

    ''' <summary>Connects a source to the caster's mount, as a base station would.</summary>
    Public Shared Function Source(Port As Integer, Mount As String) As Socket
        Dim Skt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Skt.Connect(IPAddress.Loopback, Port)
        Skt.Send(Encoding.ASCII.GetBytes("SOURCE srcpwd " & Mount & vbCrLf & vbCrLf))
        Assert.StartsWith("ICY 200 OK", ReadText(Skt))
        Return Skt
    End Function

    ''' <summary>The receiver: a socat pseudo-terminal pair. Returns the end a program opens; Receiver writes the other.</summary>
    Public Function Pty(Name As String) As String
        Dim A As String = Path.Combine(Dir, Name)
        File.Delete(A)
        File.Delete(A & ".rx")
        Run("socat", "pty,link=" & A & ",raw,echo=0 pty,link=" & A & ".rx,raw,echo=0")
        Do Until File.Exists(A) AndAlso File.Exists(A & ".rx")
            Thread.Sleep(50)
        Loop
        Return A
    End Function

    Public Shared Function Receiver(PtyName As String) As FileStream
        Return New FileStream(PtyName & ".rx", FileMode.Open, FileAccess.ReadWrite)
    End Function

    ''' <summary>Collects, on a thread of its own, what the program writes to the receiver's serial line.</summary>
    Public Shared Function Listen(Rx As FileStream) As Func(Of String)
        Dim Got As New StringBuilder
        Dim Reader As New Thread(Sub()
                                     Dim Bfr(4095) As Byte, N As Integer
                                     Try
                                         Do
                                             N = Rx.Read(Bfr, 0, Bfr.Length)
                                             SyncLock Got
                                                 Got.Append(Encoding.ASCII.GetString(Bfr, 0, N))
                                             End SyncLock
                                         Loop Until N = 0
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
        Reader.IsBackground = True
        Reader.Start()
        Return Function()
                   SyncLock Got
                       Return Got.ToString
                   End SyncLock
               End Function
    End Function

    ''' <summary>Lets the program run for Seconds, its UI messages pumped.</summary>
    Public Shared Sub Pump(Seconds As Double)
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do While Now < Until
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    Public Shared Function FreePort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        FreePort = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    ''' <summary>What arrives on the socket within Ms milliseconds of quiet.</summary>
    Public Shared Function ReadBytes(Skt As Socket, Optional Ms As Integer = 1500) As Byte()
        Dim Got As New List(Of Byte), Bfr(65535) As Byte
        Skt.ReceiveTimeout = Ms
        Try
            Do
                Dim N As Integer = Skt.Receive(Bfr)
                If N = 0 Then Exit Do
                Got.AddRange(Bfr.Take(N))
            Loop
        Catch ex As SocketException
        End Try
        Return Got.ToArray
    End Function

    Public Shared Function ReadText(Skt As Socket, Optional Ms As Integer = 1500) As String
        Return Encoding.ASCII.GetString(ReadBytes(Skt, Ms))
    End Function

    ''' <summary>Runs Check every 100 ms until it holds or Seconds pass, pumping the UI messages.</summary>
    Public Shared Function WaitFor(Check As Func(Of Boolean), Optional Seconds As Integer = 15) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do Until Check()
            If Now > Until Then Return False
            Application.DoEvents()
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Answer = Nothing
        Dialogs.Clear()
        For Each P As Process In Started
            If Not P.HasExited Then P.Kill()
            P.WaitForExit()
        Next
    End Sub
End Class
