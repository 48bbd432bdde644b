' Checks a remote TCP port on a schedule by connecting, sending a fixed ASCII command and raising
' Plost if the connect or send throws. A Windows Forms timer ticks every 10 seconds, and a static
' counter turns those ticks into a check every _Divider+1 ticks. Port and IPadr must be set before
' start, and Arret stops the checks.
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Net

Public Class ChkPrt
    Inherits EventArgs
    Dim Skt As Socket = Nothing
    Dim Sendpoint As IPEndPoint = Nothing
    Dim _Ip As String 'ip adress
    Dim _Prt As Integer 'port
    Dim Tmr As System.Windows.Forms.Timer = New System.Windows.Forms.Timer 'timer
    Dim Bfr As Byte()
    Dim Blength As Integer
    ''' <summary>
    ''' With the default of 30, a check runs on the 31st tick, about 310 seconds apart.
    ''' </summary>
    Dim _Divider As Integer = 30 'divider represent the time between 2 checks (*10 sec)
#Region "property"
    WriteOnly Property Port() As String
        Set(ByVal value As String)
            _Prt = CInt(value)
        End Set
    End Property
    WriteOnly Property IPadr() As String
        Set(ByVal value As String)
            _Ip = value
        End Set
    End Property
    WriteOnly Property divider() As Integer
        Set(ByVal value As Integer)
            _Divider = value
        End Set
    End Property
#End Region
    Public Event Plost As PorLost
    'start the verification interface
    Public Function start() As Boolean
        Dim asen As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
        ' Built once per start and resent unchanged on every check.
        Bfr = asen.GetBytes("$GALLARA,CMD,TstPrt")

        Try
            ' Forms timer ticks run on the thread that pumps the window's messages.
            Tmr = New System.Windows.Forms.Timer
            AddHandler Tmr.Tick, AddressOf TmrReach
            Tmr.Interval = 10000
            Tmr.Enabled = True
        Catch
            Return False
        End Try
        Return True
    End Function
    'close down tll after close
    Public Function Arret() As Boolean
        Tmr.Enabled = False
        Tmr.Dispose()
        ' Once cleared, only start creates a usable timer again.
        Tmr = Nothing
        Return True
    End Function
    'event to check
    Private Sub TmrReach(ByVal sender As Object, ByVal e As EventArgs)
        Static compteur As Integer 'real counter (10 sec)
        compteur += 1
        ' With _Divider = 2, ticks 1 and 2 only count and tick 3 checks.
        If compteur > _Divider Then
            compteur = 0
            ' connect the tcpip interface
            Try
                Skt = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Skt.Connect(_Ip, _Prt)
                Skt.Send(Bfr)
            Catch ex As Exception
                RaiseEvent Plost(Me) 'raise an error if something goest wring
            End Try
            Skt.Close()
            Skt.Dispose()
        End If
    End Sub

    Public Delegate Sub PorLost(ByVal sender As Object)

End Class
