' Collects RTCM 3 frames from an NTRIP source, keeps the latest GPS (1019) and GLONASS (1020)
' ephemeris frame per satellite, and periodically republishes the frames of satellites the
' receiver reports in view. NTRIP bytes reach DecodeRtcm through ExtraCorr's DipRec event, and
' DecodeRtcm fills EphGps and EphGlo. NMEA GSV sentences read from Serial1 set flags in SvGPS and
' SvGLO. On each timer tick, TMRTick joins the stored frames of the flagged satellites, raises
' NewEph with them and clears the flags. The setters must run before Start, which opens NTRIP,
' then the serial port, then starts the timer; CloseExtra stops all three.
Option Explicit On
Imports System.Math
Imports System.Timers
Imports System.IO.Ports
Imports System.Threading
Public Class RTCMdec
    ''' <summary>
    ''' Receive buffer for raw RTCM bytes, so a frame split across several deliveries is rejoined
    ''' before it is decoded.
    ''' </summary>
    Dim Bcol As New List(Of Byte)
    ''' <summary>
    ''' Latest whole 1019 frame per GPS satellite, indexed by satellite ID; slots hold Nothing until
    ''' a frame arrives.
    ''' </summary>
    Dim EphGps As New List(Of Byte())
    Dim EphGlo As New List(Of Byte())
    ''' <summary>
    ''' In-view flags set from GSV sentences and cleared each tick; each array has 37 entries,
    ''' indexes 0 to 36.
    ''' </summary>
    Dim SvGPS(36) As Boolean, SvGLO(36) As Boolean
    Dim Pname As String = "Sydarix"
    Private WithEvents TMR As New System.Timers.Timer
    Private WithEvents Serial1 As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Refresh period in seconds; Start multiplies it by 1000 for the timer.
    ''' </summary>
    Dim RefreshEph As Integer = 20
    Dim SerialPort As String = "COM2"
    ''' <summary>
    ''' 115200 baud.
    ''' </summary>
    Dim Bps As Integer = &H1C200
    Dim _Usr As String
    Dim _Pwd As String
    Dim _Ipadr As String
    Dim _Prt As Integer
    Dim _Src As String
    Private WithEvents ExtraCorr As New NTRIP
    Public Delegate Sub Tsend(Ts() As Byte, Msg As String)
    ''' <summary>
    ''' Raised twice per tick: first with Nothing and a timestamp text, then with the joined frames
    ''' and a report such as "GPS : 3,7, GLO : 2,".
    ''' </summary>
    Public Event NewEph As Tsend
    WriteOnly Property ProvName As String
        Set(value As String)
            Pname = value
        End Set
    End Property
    WriteOnly Property TmrInterval As Integer
        Set(value As Integer)
            RefreshEph = value
        End Set
    End Property
    WriteOnly Property PortName As String
        Set(value As String)
            SerialPort = value
        End Set
    End Property
    WriteOnly Property Baud As Integer
        Set(value As Integer)
            Bps = value
        End Set
    End Property
    WriteOnly Property Usr As String
        Set(value As String)
            _Usr = value
        End Set
    End Property
    WriteOnly Property Pwd As String
        Set(value As String)
            _Pwd = value
        End Set
    End Property
    WriteOnly Property IpAdr As String
        Set(value As String)
            _Ipadr = value
        End Set
    End Property
    ''' <summary>
    ''' A non-numeric value shows a message and keeps the previous port, which is 0 at first.
    ''' </summary>
    WriteOnly Property Port As String
        Set(value As String)
            Try
                _Prt = CInt(value)
            Catch ex As Exception
                MsgBox("Invalid port" & vbNewLine & "Pls check & retry", MsgBoxStyle.OkOnly, "TorriRix RTN")
            End Try
        End Set
    End Property
    WriteOnly Property SrcTc As String
        Set(value As String)
            _Src = value
        End Set
    End Property
    ''' <summary>
    ''' Pre-fills 35 Nothing slots so that DecodeRtcm can assign satellite IDs 0 to 34 by index
    ''' without growing the lists.
    ''' </summary>
    Sub New()
        Dim nllRec As Byte() = Nothing
        For I As Integer = 0 To 34
            EphGps.Add(nllRec)
            EphGlo.Add(nllRec)
        Next
        AddHandler TMR.Elapsed, AddressOf TMRTick
        TMR.AutoReset = True
        TMR.Interval = RefreshEph
        Serial1.BaudRate = Bps
        Serial1.PortName = SerialPort
        Serial1.DtrEnable = True
        ' No ReceivedBytesThreshold: Mono's setter throws NotImplementedException.
        AddHandler Serial1.DataReceived, AddressOf SerialPort1DataReceived
        AddHandler ExtraCorr.DipRec, AddressOf ExtraCorArData
        AddHandler ExtraCorr.NtripAccepted, AddressOf RtcmExtraAccepted
    End Sub
    ''' <summary>
    ''' Feeds bytes through the same buffer and decoder that the NTRIP data uses.
    ''' </summary>
    Function TstDta(Dta As Byte()) As Boolean
        Return DecodeRtcm(Dta)
    End Function
    ''' <summary>
    ''' If the serial port fails to open, the NTRIP link that was already opened is closed again, so
    ''' a False result leaves nothing open.
    ''' </summary>
    Function Start() As Boolean
        ExtraCorr.IpAdr = _Ipadr
        ExtraCorr.Port = _Prt.ToString
        ExtraCorr.Usr = _Usr
        ExtraCorr.Pwd = _Pwd
        ExtraCorr.SrcTc = _Src
        ExtraCorr.Rsynch = False
        If ExtraCorr.OpenNtrip = False Then
            MsgBox("Unable to connect to Extra.Corr sources", MsgBoxStyle.Critical + vbOKOnly, Pname)
            Return False
        End If
        Serial1.PortName = SerialPort
        Serial1.BaudRate = Bps
        Serial1.DtrEnable = True
        Try
            Serial1.Open()
        Catch
            MsgBox("Unable to connect 2nd Serial for Extra. Corr.", MsgBoxStyle.Critical + vbOKOnly, Pname)
            ExtraCorr.CloseDip()
            Return False
        End Try
        TMR.Interval = RefreshEph * 1000
        TMR.AutoReset = True
        TMR.Start()
        Return True
    End Function
    Sub CloseExtra()
        TMR.Enabled = False
        Serial1.Close()
        ExtraCorr.CloseDip()
    End Sub
    ''' <summary>
    ''' Appends the bytes to Bcol, then repeatedly locates the first 0xD3 preamble, reads the frame
    ''' length and message type, stores 1019 and 1020 frames and drops the handled frame from Bcol.
    ''' Returns False once no preamble remains, which includes a buffer that has been fully
    ''' consumed. Returns True when it stops because a frame or its header is incomplete.
    ''' </summary>
    Private Function DecodeRtcm(Ttrame() As Byte) As Boolean
        Dim Sv As UShort, Ln As UShort
        Dim B8 As Byte
        Dim DtaCorrige() As Byte
        Dim Idx As Integer
        Dim Entete() As Byte = {&HD3, 0}
        Dim Typerec As UShort
        Bcol.AddRange(Ttrame)
        Typerec = 0
        B8 = &HD3
        Idx = 0
        Dim Btrame As New List(Of Byte)
        Do Until Idx = -1
            Idx = Bcol.IndexOf(B8)
            If Idx = -1 Then Return False
            If Idx <> -1 Then
                Try
                    ' The top 12 bits of bytes 3 and 4 give the type; for example, 3F B0 gives
                    ' 0x3FB0 >> 4 = 0x3FB = 1019.
                    Entete(0) = Bcol(Idx + 3 + 0)
                    Entete(1) = Bcol(Idx + 3 + 1)
                    Typerec = ByteRoll16(Entete, 0, 4)
                    Entete(0) = Bcol(Idx + 1 + 0)
                    Entete(1) = Bcol(Idx + 1 + 1)
                    ' The low 10 bits of bytes 1 and 2 are the payload length; adding 6 covers the
                    ' 3-byte header and the 3-byte CRC. For example, 00 13 gives 19 + 6 = 25.
                    Ln = ByteRoll16(Entete, 6, 6) + 6
                Catch
                    Idx = -1
                    Exit Do
                End Try
                ' The test is strict: with Idx 0, Ln 25 and 25 bytes buffered, the frame waits
                ' until at least one more byte arrives.
                If Ln < Bcol.Count - Idx Then
                    Select Case Typerec
                        Case 1019
                            Btrame.Clear()
                            Btrame.AddRange(Bcol.GetRange(Idx, Ln))
                            DtaCorrige = Btrame.ToArray
                            Entete(0) = DtaCorrige(4)
                            Entete(1) = DtaCorrige(5)
                            ' The 6-bit satellite ID follows the type. For example, bytes B0 40
                            ' give (0xB040 << 4) = 0x0400 after 16-bit truncation, and 0x0400 >>
                            ' 10 = 1.
                            Sv = ByteRoll16(Entete, 4, 10)
                            If Sv < EphGps.Count Then
                                EphGps.Item(Sv) = DtaCorrige
                            End If
                        Case 1020
                            Btrame.Clear()
                            Btrame.AddRange(Bcol.GetRange(Idx, Ln))
                            DtaCorrige = Btrame.ToArray
                            Entete(0) = DtaCorrige(4)
                            Entete(1) = DtaCorrige(5)
                            Sv = ByteRoll16(Entete, 4, 10)
                            If Sv < EphGlo.Count Then
                                EphGlo.Item(Sv) = DtaCorrige
                            End If
                        Case 1004
                        Case 1012
                    End Select
                    ' Every complete frame is removed, including those of types that are not
                    ' stored.
                    Bcol.RemoveRange(Idx, Ln)
                Else
                    Idx = -1
                End If
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Reverses the caller's array in place so that, on a little-endian host, BitConverter reads
    ''' the bytes big-endian. The shift left discards the top bits and the shift right keeps the
    ''' wanted field.
    ''' </summary>
    Private Function ByteRoll16(bfr() As Byte, Sleft As Integer, Sright As Integer) As UInt16
        Dim Uval As UInt16
        Array.Reverse(bfr)
        Uval = BitConverter.ToUInt16(bfr, 0)
        Uval <<= Sleft
        Uval >>= Sright
        Return Uval
    End Function
    Private Function ByteRoll32(Bfr() As Byte, Sleft As Integer, Sright As Integer) As UInt32
        Dim Uval As UInt32
        Array.Reverse(Bfr)
        Uval = BitConverter.ToUInt32(Bfr, 0)
        Uval <<= Sleft
        Uval >>= Sright
        Return Uval
    End Function
    ''' <summary>
    ''' Int64 makes the right shift arithmetic, so the sign bit is copied into the vacated bits.
    ''' </summary>
    Private Function ByteRoll64(Bfr() As Byte, Sleft As Integer, Sright As Integer) As Int64
        Dim Ival As Int64
        Array.Reverse(Bfr)
        Ival = BitConverter.ToInt64(Bfr, 0)
        Ival <<= Sleft
        Ival >>= Sright
        Return Ival
    End Function
    ''' <summary>
    ''' Runs on a timer thread. It polls the serial port, then collects the stored frames of every
    ''' flagged satellite, GPS first and then GLONASS.
    ''' </summary>
    Private Sub TMRTick(sender As Object, e As EventArgs)
        Dim I As Integer, DstBfr As New List(Of Byte)
        Dim DataOut() As Byte, StrRpt As String
        I = 0
        StrRpt = "GPS : "
        RaiseEvent NewEph(Nothing, Now.ToLongTimeString & " Timer Fired")
        ' Mono never raises DataReceived, so the GSV sentences received since the last tick are
        ' read here.
        If Serial1.BytesToRead > 0 Then SerialPort1DataReceived(Serial1, Nothing)
        For Each Eph As Boolean In SvGPS
            ' A satellite is sent only if it was seen since the last tick and an ephemeris frame
            ' for it is stored.
            If Eph = True AndAlso I < EphGps.Count AndAlso EphGps.Item(I) IsNot Nothing Then
                DstBfr.AddRange(EphGps.Item(I))
                StrRpt &= I.ToString & ","
            End If
            I += 1
        Next
        I = 0
        StrRpt &= " GLO : "
        For Each Eph As Boolean In SvGLO
            If Eph = True AndAlso I < EphGlo.Count AndAlso EphGlo.Item(I) IsNot Nothing Then
                DstBfr.AddRange(EphGlo.Item(I))
                StrRpt &= I.ToString & ","
            End If
            I += 1
        Next
        DataOut = DstBfr.ToArray
        ' Only indexes 0 to 35 are cleared, so a flag must be set again by the next GSV sentences
        ' for its satellite to be resent.
        For I = 0 To 35
            SvGPS(I) = False
            SvGLO(I) = False
        Next
        RaiseEvent NewEph(DataOut, StrRpt)
    End Sub
    Private Sub SerialPort1DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        Dim RcvText As String, TabRcv() As String
        Dim Sv As Integer
        Dim Dta As String()
        Thread.Sleep(500) 'Pas trop vite, tempo requise
        Try
            RcvText = Serial1.ReadExisting()
        Catch
            Exit Sub
        End Try

        RcvText = RcvText.Replace(vbCr, "")
        TabRcv = RcvText.Split(vbLf)
        Sv = 0
        For Each TheData In TabRcv
            RcvText = TheData
            If RcvText.Contains("GPGSV") Then
                Dta = RcvText.Split(",")
                ' In a GSV sentence, fields 4, 8, 12 and 16 hold the satellite numbers. Empty or
                ' non-numeric fields make CInt throw, and the exception is ignored.
                For I As Integer = 4 To Dta.Length - 1 Step 4
                    Try
                        Sv = CInt(Dta(I))
                        If Sv < 33 Then
                            SvGPS(Sv) = True
                        End If
                    Catch

                    End Try
                Next
            ElseIf RcvText.Contains("GLGSV") Then
                Dta = RcvText.Split(",")
                For I As Integer = 4 To Dta.Length - 1 Step 4
                    Try
                        ' GLONASS numbers 65 and up map to slot 1 and up; an index outside 0 to 36
                        ' throws, and the exception is ignored.
                        Sv = CInt(Dta(I)) - 64
                        SvGLO(Sv) = True
                    Catch

                    End Try
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' NTRIP payloads go straight into the shared buffer and decoder.
    ''' </summary>
    Private Sub ExtraCorArData(sender As Object, Dta As Byte())
        DecodeRtcm(Dta)
    End Sub
    Private Sub RtcmExtraAccepted(sender As Object, accept As String, Motif As String)
    End Sub
End Class
