Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace DirectIP
''' <summary>
''' TCP server of one channel. Clients may stay raw or ask for a mount as NTRIP clients; with
''' authentication the NTRIP request is checked by NtripChk against Cpy.dat. Events are raised on
''' the thread that called Start; SendData may be called from any thread.
''' </summary>
Public Class DirectIP
    ''' <summary>
    ''' Each event is raised through Raise, so handlers run on the context captured in Start and
    ''' never on the socket callback threads directly.
    ''' </summary>
    Public Event NewConn As NewConnection
    Public Event ArData As ArriveData
    Public Event Clost As ClientLost

    ''' <summary>
    ''' Holds the state of one connection. Bfr is a 4096-byte receive buffer that is reused for
    ''' every BeginReceive. Request gathers the NTRIP header across chunks until the header is
    ''' complete.
    ''' </summary>
    Private Class Client
        Public Skt As Socket
        Public Name As String
        Public Since As Date = Now
        Public Ntrip As Boolean
        Public Request As String = ""
        Public Bfr(4095) As Byte
    End Class

    ''' <summary>
    ''' Clients is touched from thread-pool callbacks (Accepted, Received, Drop), from SendData and
    ''' from the UI thread, so every access below is taken under SyncLock Clients.
    ''' </summary>
    Private ReadOnly Clients As New List(Of Client)
    Private ReadOnly Users As New NtripChk
    Private Listener As TcpListener
    ''' <summary>
    ''' When Start runs on a thread with no context, a plain SynchronizationContext is used. Its
    ''' Post queues work to the thread pool, so in that case events arrive on pool threads and not
    ''' on the starting thread.
    ''' </summary>
    Private Starter As SynchronizationContext
    ''' <summary>
    ''' This defaults to 1, so only a single client is admitted until SetMaxCon raises the limit.
    ''' </summary>
    Private MaxCon As Integer = 1
    Private Auth As Boolean
    ''' <summary>
    ''' CloseAll sets this flag, and Raise then posts nothing. Callbacks that fail after shutdown
    ''' therefore raise no events.
    ''' </summary>
    Private Closed As Boolean
    Private m_channel As String
    Private m_NtripOnly As Boolean
    Private m_IsMirror As Boolean

    Public Property channel() As String
        Get
            Return m_channel
        End Get
        Set(ByVal value As String)
            m_channel = value
        End Set
    End Property

    Public Property NtripOnly() As Boolean
        Get
            Return m_NtripOnly
        End Get
        Set(ByVal value As Boolean)
            m_NtripOnly = value
        End Set
    End Property

    Public Property IsMirror() As Boolean
        Get
            Return m_IsMirror
        End Get
        Set(ByVal value As Boolean)
            m_IsMirror = value
        End Set
    End Property

    WriteOnly Property SetMaxCon As Integer
        Set(value As Integer)
            MaxCon = value
        End Set
    End Property

    ''' <summary>Listens on all addresses; Auth makes NTRIP requests need a Cpy.dat user.</summary>
    Public Sub Start(Port As String, NeedAuth As Boolean)
        Auth = NeedAuth
        Starter = SynchronizationContext.Current
        If Starter Is Nothing Then Starter = New SynchronizationContext
        ' CInt throws if Port is not numeric, and the listener is then never started.
        Listener = New TcpListener(IPAddress.Any, CInt(Port))
        Listener.Start()
        ' Starts the accept chain. Each call to Accepted arms the next accept, so one pending
        ' accept is always outstanding.
        Listener.BeginAcceptSocket(AddressOf Accepted, Nothing)
    End Sub

    Private Sub Accepted(Result As IAsyncResult)
        Dim Cli As New Client
        Try
            Cli.Skt = Listener.EndAcceptSocket(Result)
            ' The next accept is armed before this client is handled, so other clients can connect
            ' meanwhile. After Listener.Stop, EndAcceptSocket throws, Exit Sub ends the chain, and
            ' nothing is re-armed.
            Listener.BeginAcceptSocket(AddressOf Accepted, Nothing)
        Catch ex As Exception
            Exit Sub
        End Try
        Cli.Name = CType(Cli.Skt.RemoteEndPoint, IPEndPoint).Address.ToString
        Dim Count As Integer
        SyncLock Clients
            ' A client over the limit is closed at once and raises no NewConn event. For example,
            ' with MaxCon = 1 a second connection is closed while the first is still in the list.
            If Clients.Count >= MaxCon Then
                Cli.Skt.Close()
                Exit Sub
            End If
            Clients.Add(Cli)
            Count = Clients.Count
        End SyncLock
        ' The count already includes the new client. For example, the first client is reported
        ' with Count = 1.
        Raise(AddressOf RaiseNewConn, Cli.Name, Count)
        Receive(Cli)
    End Sub

    Private Sub Receive(Cli As Client)
        Try
            ' Cli is passed as the async state so Received knows which connection the bytes belong
            ' to.
            Cli.Skt.BeginReceive(Cli.Bfr, 0, Cli.Bfr.Length, SocketFlags.None, AddressOf Received, Cli)
        Catch ex As Exception
            Drop(Cli)
        End Try
    End Sub

    Private Sub Received(Result As IAsyncResult)
        Dim Cli As Client = CType(Result.AsyncState, Client), N As Integer
        Try
            N = Cli.Skt.EndReceive(Result)
        Catch ex As Exception
        End Try
        ' A failed EndReceive leaves N at 0, so a socket error and an orderly close are handled
        ' the same way: the client is dropped.
        If N <= 0 Then
            Drop(Cli)
            Exit Sub
        End If
        Dim Text As String = Encoding.ASCII.GetString(Cli.Bfr, 0, N)
        ' A client becomes an NTRIP client only if a chunk starts with "GET /" before it is marked
        ' Ntrip. After that, a non-empty Request keeps this branch taking the following chunks
        ' until the header's empty line arrives.
        If Not Cli.Ntrip AndAlso (Cli.Request <> "" OrElse Text.StartsWith("GET /")) Then
            ' The request is judged once it is whole: up to its empty line.
            Cli.Request &= Text
            If Not Cli.Request.Contains(vbCrLf & vbCrLf) Then
                Receive(Cli)
                Exit Sub
            End If
            ' Without Auth, any complete GET request is accepted without a check.
            If Auth AndAlso Not Users.ChkPwd(Cli.Request) Then
                Send(Cli, Encoding.ASCII.GetBytes("HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf))
                Drop(Cli)
                Exit Sub
            End If
            ' After a successful check the client is named by the user that NtripChk matched, so
            ' events and GetTableCon show the user instead of the IP address.
            If Auth Then Cli.Name = Users.Lastclient
            Cli.Ntrip = True
            Send(Cli, Encoding.ASCII.GetBytes("ICY 200 OK" & vbCrLf))
        ElseIf Text.StartsWith("$GALLARA,CMD") Then
            Raise(AddressOf RaiseArData, Text, "Admin")
        Else
            Raise(AddressOf RaiseArData, Text, Cli.Name)
        End If
        Receive(Cli)
    End Sub

    ''' <summary>Sends to every client served: NTRIP clients, and raw ones unless NtripOnly.</summary>
    Public Sub SendData(Dta As Byte())
        ' The recipients are copied under the lock and then sent to outside it. Drop takes the
        ' same lock, and a blocking Send would otherwise hold up Accepted and Received.
        Dim Served As New List(Of Client)
        SyncLock Clients
            For Each Cli As Client In Clients
                If Cli.Ntrip Or Not m_NtripOnly Then Served.Add(Cli)
            Next
        End SyncLock
        For Each Cli As Client In Served
            If Not Send(Cli, Dta) Then Drop(Cli)
        Next
    End Sub

    ''' <summary>
    ''' This is a blocking send. It returns False on any exception, and SendData then drops the
    ''' client.
    ''' </summary>
    Private Function Send(Cli As Client, Dta As Byte()) As Boolean
        Try
            Cli.Skt.Send(Dta)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub Drop(Cli As Client)
        Dim Count As Integer
        SyncLock Clients
            ' Both a failed receive and a failed send can reach Drop for the same client. The
            ' Remove check makes the second call return early, so Clost is raised once.
            If Not Clients.Remove(Cli) Then Exit Sub
            Count = Clients.Count
        End SyncLock
        Cli.Skt.Close()
        Raise(AddressOf RaiseClost, Count, Cli.Name)
    End Sub

    ''' <summary>Hands an event's arguments to the thread that called Start, which raises it.</summary>
    Private Sub Raise(Handler As SendOrPostCallback, ByVal ParamArray Args() As Object)
        ' Post queues the call, so the event handlers run later. All the arguments travel as one
        ' Object array, which the Raise* methods read by index.
        If Not Closed Then Starter.Post(Handler, Args)
    End Sub

    Private Sub RaiseNewConn(Args As Object)
        RaiseEvent NewConn(Me, Args(0), Args(1))
    End Sub

    Private Sub RaiseArData(Args As Object)
        RaiseEvent ArData(Me, Args(0), Args(1))
    End Sub

    Private Sub RaiseClost(Args As Object)
        RaiseEvent Clost(Me, Args(0), Args(1))
    End Sub

    ''' <summary>One line per client: name, address and since when it is connected.</summary>
    Public Function GetTableCon() As String
        Dim Table As New List(Of String)
        SyncLock Clients
            For Each Cli As Client In Clients
                Table.Add(Cli.Name & " - " & CType(Cli.Skt.RemoteEndPoint, IPEndPoint).Address.ToString & " - " & Cli.Since.ToString)
            Next
        End SyncLock
        Return String.Join(vbNewLine, Table)
    End Function

    Public Sub CloseAll()
        ' Closed is set before the sockets are closed, so the receive callbacks that fail as a
        ' result post no events. Because the list is cleared here, their Drop finds nothing to
        ' remove and raises no Clost.
        Closed = True
        Listener.Stop()
        SyncLock Clients
            For Each Cli As Client In Clients
                Cli.Skt.Close()
            Next
            Clients.Clear()
        End SyncLock
    End Sub
End Class
End Namespace
