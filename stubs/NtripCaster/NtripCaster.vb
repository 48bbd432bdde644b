' Stand-in for an NTRIP caster (the remote server that RTCMdec/NTRIP read from and that
' CasterConn feeds). Usage: NtripCaster <address> <port> <source password> <user> <password>
' "SOURCE <password> <mount>" is answered "ICY 200 OK" (else "ERROR - Bad Password") and the
' bytes that source sends are relayed to that mount's clients. "GET /" gets the source table;
' "GET /<mount>" with Basic authorization of user:password gets "ICY 200 OK" and the mount's data.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module NtripCaster
    Dim SourcePwd, UserPwd As String
    ReadOnly Mounts As New Dictionary(Of String, List(Of Socket))

    Sub Main(args As String())
        SourcePwd = args(2)
        UserPwd = Convert.ToBase64String(Encoding.ASCII.GetBytes(args(3) & ":" & args(4)))
        Dim Listener As New TcpListener(IPAddress.Parse(args(0)), CInt(args(1)))
        Listener.Start()
        Console.WriteLine("listening")
        Do
            Dim Skt As Socket = Listener.AcceptSocket()
            Dim T As New Thread(Sub() Serve(Skt))
            T.IsBackground = True
            T.Start()
        Loop
    End Sub

    Private Sub Serve(Skt As Socket)
        Dim Bfr(65535) As Byte, Head As String = "", N As Integer
        Try
            Do Until Head.Contains(vbCrLf & vbCrLf)
                N = Skt.Receive(Bfr)
                If N = 0 Then Exit Sub
                Head &= Encoding.ASCII.GetString(Bfr, 0, N)
            Loop
            Dim Words() As String = Head.Split(New Char() {" "c, ControlChars.Cr}, 4)
            If Words(0) = "SOURCE" Then
                If Words(1) <> SourcePwd Then
                    Reply(Skt, "ERROR - Bad Password" & vbCrLf)
                    Skt.Close()
                    Exit Sub
                End If
                Dim Clients As New List(Of Socket)
                SyncLock Mounts
                    Mounts(Words(2)) = Clients
                End SyncLock
                Reply(Skt, "ICY 200 OK" & vbCrLf & vbCrLf)
                Do
                    N = Skt.Receive(Bfr)
                    If N = 0 Then Exit Do
                    SyncLock Mounts
                        For Each Cli As Socket In Clients.ToArray
                            Try
                                Cli.Send(Bfr, N, SocketFlags.None)
                            Catch
                                Clients.Remove(Cli)
                            End Try
                        Next
                    End SyncLock
                Loop
                SyncLock Mounts
                    Mounts.Remove(Words(2))
                End SyncLock
            ElseIf Words(0) = "GET" Then
                Dim Mount As String = Words(1).TrimStart("/"c)
                SyncLock Mounts
                    If Not Mounts.ContainsKey(Mount) Then
                        Reply(Skt, SourceTable())
                    ElseIf Not Head.Contains("Authorization: Basic " & UserPwd & vbCrLf) Then
                        Reply(Skt, "HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf)
                    Else
                        Reply(Skt, "ICY 200 OK" & vbCrLf)
                        Mounts(Mount).Add(Skt)
                        Exit Sub
                    End If
                End SyncLock
            End If
        Catch
        End Try
        Skt.Close()
    End Sub

    Private Function SourceTable() As String
        Dim Table As String = ""
        For Each Mount As String In Mounts.Keys
            ' This stub lists every mount with the same fixed format, systems and zero position. A
            ' caster's table gives each stream's own details.
            Table &= "STR;" & Mount & ";" & Mount & ";RTCM 3;;2;GPS+GLO;;;0.00;0.00;0;0;;none;B;N;0;" & vbCrLf
        Next
        Table &= "ENDSOURCETABLE" & vbCrLf
        Return "SOURCETABLE 200 OK" & vbCrLf & "Content-Length: " & Table.Length & vbCrLf & vbCrLf & Table
    End Function

    Private Sub Reply(Skt As Socket, Text As String)
        Skt.Send(Encoding.ASCII.GetBytes(Text))
    End Sub
End Module
