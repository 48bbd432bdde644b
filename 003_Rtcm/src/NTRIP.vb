Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Timers

''' <summary>
''' Acts as an NTRIP client over raw sockets. OpenNtrip starts an asynchronous connect, and the work
''' continues on callback threads: ConnectCallback, then Nsend("NtripReq"), then HasSendForAuth,
''' then ConnAuth. After acceptance, data arrives through NormalRec or the ReceptSynch thread and is
''' raised as DipRec. The Watchdog timer drives silent reconnects.
''' </summary>
Public Class NTRIP


    Public WriteOnly Property Usr As String
        Set(value As String)
            _Usr = value
        End Set
    End Property

    Public WriteOnly Property Pwd As String
        Set(value As String)
            _Pwd = value
        End Set
    End Property
    Public WriteOnly Property IpAdr As String
        Set(value As String)
            _Ipadr = value
        End Set
    End Property
    ''' <summary>
    ''' CInt rounds numeric text and throws on anything else. On failure a message box is shown and
    ''' _Prt keeps its previous value, which starts at 0.
    ''' </summary>
    Public WriteOnly Property Port As String
        Set(value As String)

            Try
                _Prt = CInt(value)
            Catch ex As Exception
                MsgBox("Invalid port" & vbCrLf &
                       "Pls check & retry", , "TorriRix RTN")
            End Try
        End Set
    End Property

    Public ReadOnly Property Table As String
        Get
            Return _Table
        End Get

    End Property

    ''' <summary>
    ''' Nsend splits this value on ';' and uses the second field as the mountpoint, so it needs at
    ''' least one ';'. For example, "x;MOUNT1;..." requests "GET /MOUNT1".
    ''' </summary>
    Public WriteOnly Property SrcTc As String
        Set(value As String)
            _Src = value
        End Set

    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _Run
        End Get

    End Property

    ''' <summary>
    ''' Chooses how data is read after acceptance: False uses the BeginReceive chain in NormalRec,
    ''' and True uses the polling thread in ReceptSynch. CloseDip turns it off briefly and then sets
    ''' it back to True.
    ''' </summary>
    Public WriteOnly Property Rsynch As Boolean
        Set(value As Boolean)
            _Rsynch = value
        End Set
    End Property

    ''' <summary>
    ''' The text is appended to the connection request and is also what Nsend transmits for any
    ''' argument other than "NtripReq".
    ''' </summary>
    Public WriteOnly Property GGA As String
        Set(value As String)
            _GGA = value
        End Set
    End Property
    Public ReadOnly Property InfoMsg As String
        Get
            Return _InfoMsg
        End Get
    End Property

    Public Event NtripAccepted As NtripAccept
    Public Event DipRec As ArData


    Dim _InfoMsg As String = ""
    Dim _Usr As String
    Dim _Pwd As String
    Dim _Ipadr As String
    Dim _Table As String

    Dim _Prt As Integer

    Dim _GGA As String
    Dim _Src As String
    Dim _Run As Boolean = False
    Dim _Rsynch As Boolean = False

    ''' <summary>
    ''' Client is Shared, so every instance uses the same socket. Each callback also reassigns
    ''' Client from its AsyncState.
    ''' </summary>
    Private Shared Client As Socket = Nothing
    Private Shared Connectdone As New ManualResetEvent(False)
    Private Shared SendDone As New ManualResetEvent(False)
    Private Shared Recdone As New ManualResetEvent(False)
    ''' <summary>
    ''' A VB upper bound of 1024 gives 1025 bytes. ConnAuth and NormalRec both receive into this
    ''' same buffer.
    ''' </summary>
    Private ClientBfr(1024) As Byte

    ''' <summary>
    ''' Incremented on each watchdog tick and exposed through InfoMsg; for example, the third
    ''' reconnect shows "#3".
    ''' </summary>
    Private ReConnect As Integer = 0
    ''' <summary>
    ''' Set only during TmrRaise. It suppresses the bad-address message box and the "Ok"
    ''' NtripAccepted event while reconnecting.
    ''' </summary>
    Private SilentMode As Boolean = False

    Private WithEvents Watchdog As New System.Timers.Timer
    Private ReadSynch As Thread

    ''' <summary>
    ''' The watchdog fires after 60 s. It stays off until ConnAuth accepts or a failure path calls
    ''' Start. Each received data chunk does Stop then Start, so it fires only after a full minute
    ''' without data.
    ''' </summary>
    Public Sub New()
        Watchdog.Enabled = False
        Watchdog.Interval = 60000
        AddHandler Watchdog.Elapsed, AddressOf TmrRaise
    End Sub

    ''' <summary>
    ''' Fetches the caster's source table with a blocking HTTP/1.0 "GET /" and stores the raw reply
    ''' in Table. Returns False only on a bad address or a failed connect. A reply that never
    ''' contains "END" still returns True after about 10 s.
    ''' </summary>
    Public Function GetTable() As Boolean

        Dim addressIP As System.Net.IPHostEntry
        Dim AdrIdx As Integer = 0
        Try
            ' The loop keeps overwriting _Ipadr, so the last IPv4 address in the list wins. If
            ' resolution throws, _Ipadr must already be a literal IP for IPAddress.Parse below.
            addressIP = System.Net.Dns.GetHostEntry(_Ipadr)
            For AdrIdx = 0 To addressIP.AddressList.Length - 1
                If addressIP.AddressList(AdrIdx).AddressFamily = AddressFamily.InterNetwork Then
                    _Ipadr = addressIP.AddressList(AdrIdx).ToString
                End If
            Next
        Catch ex As Exception

        End Try

        ' Connect to a remote device. 
        ' Establish the remote endpoint for the socket. 

        Dim remoteEP As IPEndPoint
        Try
            remoteEP = New IPEndPoint(IPAddress.Parse(_Ipadr), _Prt)
        Catch
            MsgBox("Bad address, " & vbCrLf &
                   "Pls check & retry", MsgBoxStyle.Critical,
                   "TorriRixRTN")
            Return False
        End Try
        Dim client As New Socket(remoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        client.ReceiveBufferSize = 65536
        client.ReceiveTimeout = 100
        Try
            client.Connect(remoteEP)
        Catch ex As SocketException
            client.Close()
            Return False
        End Try

        Dim ElapsedMs As Integer = 0
        Dim EndPos As Integer = 0
        Dim dta() As Byte = Nothing
        Dim resp As String = ""
        Dim depart As Date = Date.Now
        Dim req = "GET / HTTP/1.0" & vbCrLf &
            "User-Agent: NTRIP TorriRixGPS/V-1.3" & vbCrLf &
            "Host: " & _Ipadr & vbCrLf & vbCrLf
        client.Send(System.Text.Encoding.ASCII.GetBytes(req))
        ' With ReceiveTimeout at 100 ms, Receive throws when nothing arrives; the empty Catch
        ' keeps polling. InStr is 1-based and returns 0 when "END" is absent, so the loop stops as
        ' soon as text such as "ENDSOURCETABLE" appears.
        Do Until EndPos <> 0 Or ElapsedMs > 10000
            Try
                ' ReDim with upper bound Available allocates Available+1 bytes. The buffer is
                ' therefore never empty, and Receive can wait up to its timeout even when nothing
                ' is queued.
                ReDim dta(client.Available)
                resp = resp & Encoding.ASCII.GetString(dta, 0, client.Receive(dta))
                EndPos = InStr(resp, "END")
            Catch
            End Try
            ElapsedMs = CInt(Date.Now.Subtract(depart).TotalMilliseconds)
            Thread.Sleep(100)
        Loop
        client.Close()
        _Table = resp

        Return True
    End Function

    'Function to create the buffered request
    Private Function CreateRequest(ByVal strRequest As String) As Byte()

        Dim strLine As String
        Dim strNewLine As String = vbNewLine
        strNewLine = vbCrLf

        strLine = "GET /" & strRequest & " HTTP/1.1" + strNewLine
        strLine &= "User-Agent: NTRIP TorriRixGPS/V-1.3.x" + strNewLine
        strLine &= "Host: " & _Ipadr + strNewLine

        If _Usr IsNot Nothing AndAlso _Usr <> "" Then
            Dim sBase64 As String = ToBase64(_Usr & ":" & _Pwd)
            strLine &= "Authorization: Basic " + sBase64 + strNewLine + strNewLine
        End If

        If _GGA <> "" Then strLine &= _GGA + strNewLine
        strLine &= strNewLine

        Return System.Text.Encoding.ASCII.GetBytes(strLine)
    End Function

    ''' <summary>
    ''' The array sized GetByteCount+1 is replaced by the GetBytes result, so its length equals the
    ''' byte count. For example, "u:p" gives "dTpw". Non-ASCII characters become '?' under ASCII
    ''' encoding.
    ''' </summary>
    Private Function ToBase64(ByVal str As String) As String
        Dim enc As Encoding = Encoding.ASCII
        Dim b64Bytes(enc.GetByteCount(str)) As Byte
        b64Bytes = enc.GetBytes(str)

        Return Convert.ToBase64String(b64Bytes, 0, b64Bytes.Length)
    End Function

    ''' <summary>
    ''' Returns True as soon as the connect has been started, not when it succeeds. The outcome is
    ''' handled in ConnectCallback on another thread. The socket is always IPv4, which matches the
    ''' IPv4 preference in the resolution loop.
    ''' </summary>
    Public Function OpenNtrip() As Boolean
        Dim RemEp As IPEndPoint
        Dim AdrIdx As Integer = 0
        Dim setOfAddress As System.Net.IPHostEntry


        Try
            setOfAddress = System.Net.Dns.GetHostEntry(_Ipadr)

            For AdrIdx = 0 To setOfAddress.AddressList.Length - 1
                If setOfAddress.AddressList(AdrIdx).AddressFamily = AddressFamily.InterNetwork Then
                    _Ipadr = setOfAddress.AddressList(AdrIdx).ToString
                End If
            Next

        Catch ex As Exception
        End Try
        Try
            RemEp = New IPEndPoint(IPAddress.Parse(_Ipadr), _Prt)
        Catch
            If Not SilentMode Then MsgBox("Bad address, " & vbCrLf &
                   "Pls check & retry", MsgBoxStyle.Critical,
                   "IRTK")
            Return False
        End Try
        Client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Client.ReceiveBufferSize = 65536
        Client.ReceiveTimeout = 100
        Try
            Client.BeginConnect(RemEp, New AsyncCallback(AddressOf ConnectCallback), Client)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' When the connect did not succeed, EndConnect is skipped and the watchdog is started, so a
    ''' retry follows 60 s later via TmrRaise.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Client = CType(ar.AsyncState, Socket)
        If Client.Connected Then
            Client.EndConnect(ar)
        Else
            Watchdog.Start()
            Exit Sub
        End If
        Connectdone.Set()
        If Client.Connected Then Nsend("NtripReq")
        Connectdone.Set()
    End Sub

    ''' <summary>
    ''' Returns True once BeginSend is accepted; completion is handled in HasSendForAuth or
    ''' RegularSend. Any text other than "NtripReq" is not sent itself: the current GGA is sent,
    ''' followed by a blank line.
    ''' </summary>
    Public Function Nsend(ToSend As String) As Boolean
        Dim dta() As Byte

        If ToSend = "NtripReq" Then
            Dim sArr() As String = _Src.Split(";"c)
            Dim strRequest As String = sArr(1)
            dta = CreateRequest(strRequest)
            Try
                Client.BeginSend(dta, 0, dta.Length, SocketFlags.None, AddressOf HasSendForAuth, Client)
            Catch
                Return False
            End Try
        Else
            Try
                dta = System.Text.Encoding.ASCII.GetBytes(_GGA & vbCrLf & vbCrLf)
                Client.BeginSend(dta, 0, dta.Length, SocketFlags.None, AddressOf RegularSend, Client)
            Catch
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' The reply is upper-cased and tested in order: "END", then "UNAUTHORIZED", then "OK". A
    ''' source-table reply containing both "OK" and "END" therefore reports "Nok". A reply matching
    ''' none of the three raises nothing and queues no further receive. Zero bytes or a socket error
    ''' starts the watchdog.
    ''' </summary>
    Private Sub ConnAuth(ByVal AsynchResult As IAsyncResult)
        Dim bytesRead As Integer
        Dim outbfr As String

        Try
            Client = CType(AsynchResult.AsyncState, Socket)
            bytesRead = Client.EndReceive(AsynchResult)
            Recdone.Set()
            If bytesRead > 0 Then


                outbfr = Encoding.ASCII.GetString(ClientBfr, 0, bytesRead)
                outbfr = outbfr.ToUpper
                If outbfr.Contains("END") Then
                    RaiseEvent NtripAccepted(Me, "Nok", "END")
                ElseIf outbfr.Contains("UNAUTHORIZED") Then
                    RaiseEvent NtripAccepted(Me, "Nok", "UNAUTHORIZED")
                ElseIf outbfr.Contains("OK") Then
                    If Not SilentMode Then RaiseEvent NtripAccepted(Me, "Ok", "AUTHORIZED")
                    Watchdog.Enabled = True
                    If Not _Rsynch Then
                        Client.BeginReceive(ClientBfr, 0, ClientBfr.Length, SocketFlags.None, AddressOf NormalRec, Client)
                    Else
                        ReadSynch = New Thread(AddressOf ReceptSynch)
                        ReadSynch.Start()
                    End If
                End If

            Else
                Watchdog.Start()
            End If
        Catch ex As SocketException
            Watchdog.Start()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The exact bytes read are copied into a new array, so handlers do not see ClientBfr being
    ''' overwritten by the next receive. The next BeginReceive is queued only after the event
    ''' returns. Any exception ends the chain and is only printed.
    ''' </summary>
    Private Sub NormalRec(Asynchresult As IAsyncResult)
        Dim byteread As Integer
        Dim dta() As Byte
        Thread.Sleep(250)

        Try
            Client = CType(Asynchresult.AsyncState, Socket)
            byteread = Client.EndReceive(Asynchresult)
            Recdone.Set()
            If byteread > 0 Then
                ReDim dta(byteread - 1)
                Array.ConstrainedCopy(ClientBfr, 0, dta, 0, byteread)
                RaiseEvent DipRec(Me, dta)
                Watchdog.Stop()
                Watchdog.Start()
            End If

            Client.BeginReceive(ClientBfr, 0, ClientBfr.Length, SocketFlags.None, AddressOf NormalRec, Client)
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Clearing _Rsynch lets the ReceptSynch loop see its exit condition. The thread is aborted
    ''' after 1.5 s, and the flag is restored so the next connection uses the same mode. Socket
    ''' errors during shutdown are swallowed and Client is cleared.
    ''' </summary>
    Public Function CloseDip() As Boolean

        Watchdog.Enabled = False
        If _Rsynch Then
            _Rsynch = False
            Thread.Sleep(1500)
            If ReadSynch IsNot Nothing Then ReadSynch.Abort()
            _Rsynch = True
        End If

        Try
            Client.Shutdown(SocketShutdown.Both)
            Client.Close()
            Client = Nothing
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Once the request is sent, the first reply is read into ClientBfr and handed to ConnAuth. If
    ''' EndSend reports 0 bytes, nothing further happens.
    ''' </summary>
    Private Sub HasSendForAuth(ByVal Asynchresult As IAsyncResult)
        Dim ret As Integer
        Try
            Client = CType(Asynchresult.AsyncState, Socket)
            ret = Client.EndSend(Asynchresult)
            If ret <> 0 Then
                ' Wait for the reply.
                Client.BeginReceive(ClientBfr, 0, ClientBfr.Length, SocketFlags.None, AddressOf ConnAuth, Client)
            End If
        Catch ex As SocketException
            Watchdog.Start()
        Catch
        End Try
    End Sub

    Private Sub RegularSend(AsynchResult As IAsyncResult)
        Dim byteSent As Integer
        Try
            Client = CType(AsynchResult.AsyncState, Socket)
            byteSent = Client.EndSend(AsynchResult)
            SendDone.Set()
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' For NtripAccepted, accept is "Ok" or "Nok", and Motif is "END", "UNAUTHORIZED" or
    ''' "AUTHORIZED" as chosen in ConnAuth.
    ''' </summary>
    Public Delegate Sub NtripAccept(ByVal sender As Object, ByVal accept As String, ByVal Motif As String)
    Public Delegate Sub ArData(ByVal sender As Object, ByVal Dta() As Byte)

    ''' <summary>
    ''' Runs on a timer thread. AutoReset keeps the default, so ticks repeat every 60 s until
    ''' CloseDip disables the timer. The sequence is: close the old socket, pause 500 ms, then start
    ''' a fresh OpenNtrip.
    ''' </summary>
    Private Sub TmrRaise(sender As Object, e As EventArgs)

        ReConnect += 1
        _InfoMsg = "#" & ReConnect.ToString()

        SilentMode = True
        If Client IsNot Nothing Then CloseDip()
        Thread.Sleep(500)
        OpenNtrip()
        SilentMode = False
    End Sub

    ''' <summary>
    ''' Each pass does one blocking Receive into a 65537-byte buffer, where the 100 ms timeout
    ''' yields 0 via the Catch. It then sleeps 5 s, so data is delivered in batches of at most 65537
    ''' bytes per pass.
    ''' </summary>
    Private Sub ReceptSynch()
        Dim byteread As Integer = 0
        Dim bfr(65536) As Byte
        Dim dta() As Byte
        While _Rsynch
            byteread = 0
            Try
                byteread = Client.Receive(bfr)

            Catch

            End Try
            If byteread > 0 Then
                ReDim dta(byteread - 1)
                Array.ConstrainedCopy(bfr, 0, dta, 0, byteread)
                RaiseEvent DipRec(Me, dta)
                Watchdog.Stop()
                Watchdog.Start()
            End If
            Thread.Sleep(5000)
        End While
    End Sub

End Class
