Imports System.Timers
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Namespace CasterConnection
Class CasterConn

    Inherits EventArgs

    Public Event ConnectionLost As Connloose
    Private m_Ip As String
    Private m_Port As String
    Private m_Pwd As String
    Private m_Mntpoint As String
    Private m_Tmout As Integer
    Private m_MaxReconn As Integer
    Private Autoreconntry As Boolean
    Public ConnectionOpen As Boolean = False
    Private Pname As String = "TorriRix Server"
    Private Tmr As System.Timers.Timer = New System.Timers.Timer
    Private Skt As Socket = Nothing

#Region "IP_Command"
    Public Sub New()
        AddHandler Tmr.Elapsed, AddressOf TimerFired
    End Sub

    'reconnection try
    Private Sub TimerFired(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Static, so the count of failed tries survives between timer ticks; a successful
        ' connect or giving up resets it.
        Static num_reconn As System.Int32

        ' A tick that comes while an earlier try is still connecting is skipped.
        If Not Monitor.TryEnter(Tmr) Then Exit Sub
        Try
            If Connect() Then
                Tmr.Enabled = False
                num_reconn = 0
                Exit Sub
            End If

            num_reconn += 1
            ' Raised only after more than m_MaxReconn failed tries, so with 3 the fourth failure stops
            ' the timer.
            If num_reconn > m_MaxReconn Then
                Tmr.Enabled = False
                num_reconn = 0
                RaiseEvent ConnectionLost(Me)
            End If
        Finally
            Monitor.Exit(Tmr)
        End Try
    End Sub 'TimerFired

    'Sending to caster the station IP
    Public Function SetIpAndOther(ByVal IpAdr As String, ByVal Port As String, ByVal Pwd As String, ByVal MntPoint As String) As Boolean
        'check data structur
        If checkip(IpAdr) = False Then
            MsgBox("Bad IPPls check and retry", MsgBoxStyle.OkOnly, "Error")
            Return False
        End If
        'saving caster parameters
        m_Ip = IpAdr
        m_Port = Port
        m_Mntpoint = MntPoint
        m_Pwd = Pwd
        Return True
    End Function

    Public Function SetReconnParameter(ByVal ConTmOUt As String, ByVal Macrecon As String) As Boolean
        m_MaxReconn = CInt(Macrecon)    'max try before schutdown
        ' Seconds from the caller become milliseconds for the timer, so "10" gives 10000. CInt
        ' throws on non-numeric text.
        m_Tmout = CInt(ConTmOUt) * 1000 'timer reco
        Return True
    End Function

    'Connect and raise ascii event with message from caster + sendstarted.
    Function Connect() As Boolean
        Dim intPort As Integer = Integer.Parse(m_Port)
        Dim ipEpt As New IPEndPoint(IPAddress.Parse(m_Ip), intPort)
        Dim NewSkt As Socket = New Socket(ipEpt.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        Dim bfr As Byte() 'buffer
        Dim st As String 'string
        st = "SOURCE " & m_Pwd & " " & m_Mntpoint & vbCrLf & "Source-Agent: GallaraServer1.1.0" & vbCrLf & vbCrLf
        bfr = System.Text.Encoding.ASCII.GetBytes(st)
        Dim chrono As New System.Diagnostics.Stopwatch
        Try
            'connecting to ip:port 
            NewSkt.Connect(ipEpt)
            'Sending mntpt and pass
            NewSkt.Send(bfr)
        Catch ex As SocketException
            NewSkt.Close()
            ConnectionOpen = False
            Return False
        End Try
        chrono.Start()
        '--------- Get Caster reply and require new connection  -----------------------------------------
        ' Only the window's thread pumps its events; a timed retry runs on a pool thread.
        While (NewSkt.Available < 1) And (chrono.ElapsedMilliseconds <= 5000)
            If Not Thread.CurrentThread.IsThreadPoolThread Then System.Windows.Forms.Application.DoEvents()
        End While
        chrono.Stop()
        ReDim bfr(NewSkt.Available - 1)
        'Receiving refuse or Ok message; no reply, or a dropped link, counts as a refusal
        Try
            If bfr.Length > 0 Then NewSkt.Receive(bfr)
        Catch ex As SocketException
        End Try
        ' Any reply containing OK, in any letter case, counts as accepted.
        If InStr(System.Text.Encoding.ASCII.GetString(bfr).ToUpper(), "OK") Then
            'sendinitialisation accepted 
            ConnectionOpen = True ' remember connection opening
            If Skt IsNot Nothing Then Skt.Close()
            Skt = NewSkt ' remember socket
            ' Cleared so a later refusal shows its message again.
            Autoreconntry = False
            Return True ' return accepted reply
        Else
            ConnectionOpen = False ' remember connection closed
            NewSkt.Close()
            ' No dialog during timed retries, only on a direct connect.
            If Autoreconntry = False Then
                MsgBox("Connection refused" & vbCrLf & System.Text.Encoding.ASCII.GetString(bfr), MsgBoxStyle.Critical, Pname)
            End If
            If Not Thread.CurrentThread.IsThreadPoolThread Then Application.DoEvents()
            Return False ' return refused reply
        End If

    End Function 'Connect

    ''' <summary>
    ''' Accepts only if the first four dot-separated parts each parse as 0 to 255. Fewer parts throw
    ''' and give False, and extra parts are ignored.
    ''' </summary>
    Private Function checkip(ByVal ip As String) As Boolean
        Dim b As Byte()
        Dim bb As Integer
        Dim ipsplit As String()
        Try
            ipsplit = ip.Split(".")
            ReDim b(3)
            For bb = 0 To 3
                b(bb) = Byte.Parse(ipsplit(bb))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    'send Correction
    Public Function SendCorr(ByVal toSend As Byte()) As Boolean
        If Skt IsNot Nothing AndAlso Skt.Connected = True Then
            Try
                Skt.Send(toSend)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If

        ' The link dropped while still marked open, so timed reconnection starts.
        If ConnectionOpen = False Then
            Return False
        End If

        ' The timer is started only once, and calls made during retries just return False.
        If Tmr.Enabled = False Then
            ' mise en route cyclique
            Autoreconntry = True
            Tmr.Interval = m_Tmout
            Tmr.Enabled = True
            Tmr.Start()
        End If
        Return False

    End Function

    'force close connection
    Public Function CloseConnection() As Boolean

        If Skt IsNot Nothing AndAlso Skt.Connected = True Then
            Skt.Close()
            ConnectionOpen = False
            Tmr.Enabled = False
            Return True
        Else
            If Skt IsNot Nothing Then Skt.Close()
            ConnectionOpen = False
            Tmr.Enabled = False
            Return False
        End If
    End Function

#End Region

End Class
End Namespace
