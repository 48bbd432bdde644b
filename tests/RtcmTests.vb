Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Rtcm

''' <summary>
''' Tests the RTCM decoder (RTCMdec) and the NTRIP client against what Stands provides: a caster
''' process, a source socket that feeds one of its mounts, and a pty that plays the receiver. Frame
''' builds RTCM 3 messages with a chosen type and satellite, and Decoder configures an RTCMdec.
''' NextEphemeris plays the receiver's GSV sentences until the decoder raises NewEph, and returns
''' the first non-empty data and message. The decoder has to be started before NextEphemeris, and
''' CloseExtra ends its sending.
''' </summary>
Public Class RtcmTests
    ' A receiver's GSV sentences naming GPS 5 and 7, and GLONASS 67 and 68 (slots 3 and 4).
    Public Shared ReadOnly Gsv As Byte() = Encoding.ASCII.GetBytes("$GPGSV,1,1,03,05,45,120,40,07,30,200,35,20,10,050,30*7A" & vbCrLf &
                                                            "$GLGSV,1,1,02,67,40,100,38,68,20,300,33*6B" & vbCrLf)

    ''' <summary>An RTCM 3 frame of the type for satellite Sv: 0xD3, length, payload, 3 CRC bytes.</summary>
    Shared Function Frame(Type As Integer, Sv As Integer, Length As Integer) As Byte()
        ' The array holds Length+6 bytes: a 3-byte header, the payload at 3 to Length+2, and 3
        ' trailing bytes left at zero; Frame(1019, 5, 61) is 67 bytes with F(1)=0 and F(2)=61.
        Dim F(Length + 5) As Byte
        F(0) = &HD3
        F(1) = CByte(Length >> 8)
        F(2) = CByte(Length And &HFF)
        ' Fills the payload after its first three bytes; the values depend on Sv, so frames for
        ' different satellites differ in content.
        For I As Integer = 6 To Length + 2
            F(I) = CByte((I * 7 + Sv) Mod 200)
        Next
        ' The message number takes the first 12 payload bits and the satellite the next 6; for
        ' 1019 (0x3FB) and Sv 5 the bytes are 0x3F, 0xB1 (0xB0 Or 5>>2) and 0x40 ((5 And 3)<<6).
        F(3) = CByte(Type >> 4)
        F(4) = CByte(((Type And 15) << 4) Or (Sv >> 2))
        F(5) = CByte((Sv And 3) << 6)
        Return F
    End Function

    ''' <summary>An RTCMdec set up as MainForm's Button9Click does, on this caster port and receiver pty.</summary>
    Shared Function Decoder(Port As Integer, Com As String) As RTCMdec
        Dim Dec As New RTCMdec
        Dec.ProvName = "UTLS-Server"
        Dec.Baud = 38400
        Dec.PortName = Com
        Dec.TmrInterval = 2
        Dec.Usr = "user"
        Dec.Pwd = "pass"
        Dec.Port = Port.ToString
        Dec.IpAdr = "127.0.0.1"
        Dec.SrcTc = "Nothing;RTCM3EPH01"
        Return Dec
    End Function

    ''' <summary>The receiver repeats its GSV sentences until the decoder sends frames; what it sent and its report.</summary>
    Shared Function NextEphemeris(Dec As RTCMdec, Com As String) As Tuple(Of Byte(), String)
        Dim Got As Tuple(Of Byte(), String) = Nothing
        ' Keeps only the first event that carries data, so a later send can't replace what the
        ' test checks.
        Dim Handler As RTCMdec.Tsend = Sub(Dta, Msg) If Dta IsNot Nothing AndAlso Dta.Length > 0 AndAlso Got Is Nothing Then Got = Tuple.Create(Dta, Msg)
        AddHandler Dec.NewEph, Handler
        Using Rx As FileStream = Stands.Receiver(Com)
            ' Writes the GSV sentences again about every 400 ms until a frame comes back, with 20
            ' passed instead of WaitFor's default.
            Assert.True(Stands.WaitFor(Function()
                                           Rx.Write(Gsv, 0, Gsv.Length)
                                           Rx.Flush()
                                           Thread.Sleep(400)
                                           Return Got IsNot Nothing
                                       End Function, 20))
        End Using
        ' Removing the handler stops it from running beside a handler added later, such as the
        ' tick counter in the first test.
        RemoveHandler Dec.NewEph, Handler
        Return Got
    End Function

    <Fact>
    Public Sub ExtraCorrectionsSendTheCasterFramesOfTheSatellitesTheReceiverNames()
        Using S As New Stands
            Dim Port As Integer = S.Caster()
            Dim Src As Socket = Stands.Source(Port, "RTCM3EPH01")
            Dim Com As String = S.Pty("COM3")
            Dim Dec As RTCMdec = Decoder(Port, Com)
            Assert.True(Dec.Start())
            Thread.Sleep(1000)
            ' GPS 5 and GLONASS slot 3 are named in Gsv; the GPS 12 frame sent below is not.
            Dim Gps5 As Byte() = Frame(1019, 5, 61), Glo3 As Byte() = Frame(1020, 3, 45)
            ' GPS 5 arrives in two reads; GPS 12 is not in view; a 1004 frame follows the last one.
            Src.Send(Gps5.Take(40).ToArray)
            Thread.Sleep(700)
            ' Sends the other 27 of GPS 5's 67 bytes together with three more frames, so the
            ' decoder has to join them to the 40 bytes it already holds.
            Src.Send(Gps5.Skip(40).Concat(Frame(1019, 12, 61)).Concat(Glo3).Concat(Frame(1004, 1, 20)).ToArray)
            Thread.Sleep(700)

            Dim Got As Tuple(Of Byte(), String) = NextEphemeris(Dec, Com)
            ' The data holds only the in-view satellites' frames, in the order they came, and the
            ' message names them.
            Assert.Equal(Gps5.Concat(Glo3).ToArray, Got.Item1)
            Assert.Equal("GPS : 5, GLO : 3,", Got.Item2)

            ' After CloseExtra no NewEph event arrives within 3 seconds, even though the caster
            ' source is still connected.
            Dec.CloseExtra()
            Dim Ticks As Integer = 0
            AddHandler Dec.NewEph, Sub(Dta, Msg) Ticks += 1
            Thread.Sleep(3000)
            Assert.Equal(0, Ticks)
            Src.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DecoderKeepsAFrameThatEndsTheBufferUntilMoreArrives()
        Using S As New Stands
            ' No caster answers here: TstDta hands the decoder the stream directly.
            Dim Com As String = S.Pty("COM3rules")
            ' A free port means no caster answers there, so all frames reach the decoder through
            ' TstDta.
            Dim Dec As RTCMdec = Decoder(Stands.FreePort(), Com)
            Assert.True(Dec.Start())
            Dim Gps7 As Byte() = Frame(1019, 7, 61)
            ' Bytes without the 0xD3 start give False and the whole frame gives True; a single
            ' byte after it gives False, yet GPS 7's frame is still sent once the receiver names
            ' it.
            Assert.False(Dec.TstDta({1, 2, 3}))
            Assert.True(Dec.TstDta(Gps7))
            Assert.False(Dec.TstDta({0}))
            Assert.Equal(Gps7, NextEphemeris(Dec, Com).Item1)
            Dec.CloseExtra()
        End Using
    End Sub

    <Fact>
    Public Sub NtripReadsTheSourceTableAndIsRefusedWithAWrongPassword()
        Using S As New Stands
            Dim Port As Integer = S.Caster()
            Dim Src As Socket = Stands.Source(Port, "RTCM3EPH01")
            Dim Client As New NTRIP
            Client.IpAdr = "127.0.0.1"
            Client.Port = Port.ToString
            ' GetTable needs only the address and port, with no user set.
            Assert.True(Client.GetTable())
            Assert.StartsWith("SOURCETABLE 200 OK", Client.Table)
            Assert.Contains(vbCrLf & "STR;RTCM3EPH01;", Client.Table)
            Assert.EndsWith(vbCrLf & "ENDSOURCETABLE" & vbCrLf, Client.Table)

            Dim Answer As String = Nothing
            AddHandler Client.NtripAccepted, Sub(Sender, Accept, Motif) Answer = Accept & " " & Motif
            Client.Usr = "user"
            Client.Pwd = "wrong"
            Client.SrcTc = "Nothing;RTCM3EPH01"
            ' OpenNtrip gives True for the connection itself; the refusal arrives later through
            ' NtripAccepted, as Nok with its reason.
            Assert.True(Client.OpenNtrip())
            Assert.True(Stands.WaitFor(Function() Answer IsNot Nothing))
            Assert.Equal("Nok UNAUTHORIZED", Answer)
            ' Closing in synchronous mode before any reader thread started.
            Client.Rsynch = True
            Client.CloseDip()
            Src.Close()
        End Using
    End Sub
End Class
