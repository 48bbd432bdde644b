Imports System.Reflection
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports JalroRo

''' <summary>UTLS-Server's jobs, through MainForm as the program starts it.</summary>
Public Class ServerTests
    Implements IDisposable
    ''' <summary>
    ''' Drives UTLS-Server's MainForm the way a user would: controls are found by name, set through
    ''' Text, Checked or SelectedIndex, and clicked with PerformClick. Stands supplies ptys for the
    ''' receivers, caster processes, a record of the dialogs shown and answers for modal ones. The
    ''' constructor clears the files the program reads and writes in Stands.Dir, writes a user list
    ''' and opens the form. Dispose closes each channel still showing Close, turns the web page off
    ''' and closes the form before Stands is disposed. Client sockets play raw, NTRIP and web
    ''' clients, and Listening and Closed check the server's side from outside.
    ''' </summary>
    ReadOnly S As New Stands
    ''' <summary>
    ''' Tests that restart the program put the new form here, so Click, Type and Dispose act on the
    ''' form now open.
    ''' </summary>
    Dim Main As MainForm

    Public Sub New()
        ' Deleting these first means each test starts with no saved settings, log, licence,
        ' config-program choice or UtlsCtrl log; File.Delete does nothing for a missing file.
        For Each Name As String In {"Utls.cfg", "Utls.log", "Cpy.dat", "utls.lic", "UtExCfg.UTI", "netsh.log", "UtlsCtrl.log"}
            File.Delete(Path.Combine(Stands.Dir, Name))
        Next
        ' Two users: rover with password secret and True as last field, and old with pw and False;
        ' the Direct IP limits test expects old to be refused.
        File.WriteAllText(Path.Combine(Stands.Dir, "Cpy.dat"), "rover,x,secret,,,,,True" & vbCrLf & "old,x,pw,,,,,False" & vbCrLf)
        Main = Start()
    End Sub

    Shared Function Start() As MainForm
        ' Dialogs are watched before the form exists, so one shown during startup, such as the
        ' licence notice, is recorded.
        Stands.WatchDialogs()
        Start = New MainForm
        Start.Show()
        ' Lets the messages posted while the form was shown run before the test goes on.
        Application.DoEvents()
    End Function

    Shared Function Ctl(Of T As Control)(Form As Form, Name As String) As T
        ' Searches nested containers too; an unknown name fails at (0), and a control of another
        ' type fails in CType.
        Return CType(Form.Controls.Find(Name, True)(0), T)
    End Function

    Sub Click(Name As String)
        ' Watching is restarted before each click, since a click may open a dialog.
        Stands.WatchDialogs()
        Ctl(Of Button)(Main, Name).PerformClick()
        Application.DoEvents()
    End Sub

    Sub Type(Name As String, Text As String)
        ' Setting Text raises TextChanged as typing would, but no key events.
        Ctl(Of Control)(Main, Name).Text = Text
    End Sub

    ''' <summary>A client of this machine's port; an NTRIP request with user:password when User is given.</summary>
    Shared Function Client(Port As Integer, Optional User As String = Nothing) As Socket
        Dim Skt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' Connect throws a SocketException when nothing listens on the port, which Listening
        ' relies on.
        Skt.Connect(IPAddress.Loopback, Port)
        ' Without User nothing is sent, which plays a raw client; with it, the request asks for
        ' /UTLS with User, given as name:password, Base64-encoded in a Basic header.
        If User IsNot Nothing Then Skt.Send(Encoding.ASCII.GetBytes("GET /UTLS HTTP/1.0" & vbCrLf & "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(User)) & vbCrLf & vbCrLf))
        Return Skt
    End Function

    Function Logged() As String
        ' Waits for the program to create Utls.log, then returns all of it.
        Assert.True(Stands.WaitFor(Function() File.Exists(Path.Combine(Stands.Dir, "Utls.log"))))
        Return File.ReadAllText(Path.Combine(Stands.Dir, "Utls.log"))
    End Function

    Shared Function Listening(Port As Integer) As Boolean
        Try
            ' A refused connection throws; an accepted one is closed at once with nothing sent.
            Client(Port).Close()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Shared Function Closed(Skt As Socket) As Boolean
        Skt.ReceiveTimeout = 2000
        Try
            ' True only if the server closes the connection, so Receive returns 0; a byte of data
            ' gives False, and so does the exception thrown when 2 s pass with nothing received.
            Return Skt.Receive(New Byte(0) {}) = 0
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Main.IsDisposed Then
            ' A button that reads Close has its channel running, and clicking it stops the channel
            ' before the form closes.
            For Each Btn As String In {"button9", "button10", "button13", "button6", "button1", "button2"}
                If Ctl(Of Button)(Main, Btn).Text = "Close" Then Click(Btn)
            Next
            ' checkBox8 runs the web page on port 80 (see the web page test); it is unchecked
            ' before the form closes.
            Ctl(Of CheckBox)(Main, "checkBox8").Checked = False
            Main.Close()
        End If
        S.Dispose()
    End Sub

    <Fact>
    Public Sub StartsAsAnUnregisteredCopyEvenWithAWrongLicence()
        ' The first start, with no licence file, shows exactly this one dialog, and the spelling
        ' is the program's own.
        Assert.Equal("UTLS-Server: Unregistred copy " & vbNewLine & "Use limited to 1 hour", Stands.Dialogs.Single)
        Assert.StartsWith("Unregistered copy", Ctl(Of Label)(Main, "label56").Text)
        Dim Serial As String = Ctl(Of Label)(Main, "label57").Text
        Assert.Matches("^[0-9]+$", Serial)
        Main.Close()

        ' A licence that doesn't match leaves the copy unregistered: label56 doesn't turn green.
        File.WriteAllText(Path.Combine(Stands.Dir, "utls.lic"), "12345" & vbCrLf)
        Dim Again As MainForm = Start()
        Assert.NotEqual(Color.Green, Ctl(Of Label)(Again, "label56").ForeColor)
        ' The serial shown is the same on each start on this machine.
        Assert.Equal(Serial, Ctl(Of Label)(Again, "label57").Text)
        Again.Close()
    End Sub

    <Fact>
    Public Sub SavedSettingsAreRestoredAndDirectIPRestartsByItself()
        ' Sets comboBox8 to 7 and picks comboBox3's sixth item, whose text reads 115200 after the
        ' restart.
        Type("comboBox8", "7")
        Ctl(Of CheckBox)(Main, "checkBox10").Checked = True
        Ctl(Of ComboBox)(Main, "comboBox3").SelectedIndex = 5
        Ctl(Of NumericUpDown)(Main, "numericUpDown1").Value = 9
        Type("textBox14", "UTLS")
        Type("textBox22", "Base 1")
        Dim Port As Integer = StartDip("button9", "textBox17")
        ' A client's admin command turns the IP check off and saves the settings itself.
        Client(Port).Send(Encoding.ASCII.GetBytes("$GALLARA,CMD,OFFCHECK,True"))
        Dim Cfg As String = Path.Combine(Stands.Dir, "Utls.cfg")
        Assert.True(Stands.WaitFor(Function() File.Exists(Cfg) AndAlso File.ReadAllText(Cfg).Contains("ChkIP=True")))
        ' button8 stores the settings while DIP1 is still open, and button9 then closes it; the
        ' test expects the next start to reopen DIP1 on the saved port, since it was open when
        ' saved.
        Click("button8")
        Click("button9")
        Main.Close()

        Main = Start()
        ' Each expected value is compared with the Text of the control in the same position.
        Assert.Equal({Port.ToString, "7", "115200", "9", "UTLS", "Base 1"},
                     {"textBox17", "comboBox8", "comboBox3", "numericUpDown1", "textBox14", "textBox22"}.Select(Function(N) Ctl(Of Control)(Main, N).Text))
        Assert.True(Ctl(Of CheckBox)(Main, "checkBox10").Checked)
        Assert.Equal("Close", Ctl(Of Button)(Main, "button9").Text)
        Assert.True(Listening(Port))
    End Sub

    <Fact>
    Public Sub DirectIPServesRawAndNtripClientsWithinItsLimits()
        ' Opens channel 1's pty, so that receiver data reaches DIP1.
        Dim Ch1 As String = Receiver()
        ' With comboBox8 at 3 and checkBox10 (NTRIP only) checked, DIP1 accepts three clients:
        ' Raw, Rover and Late.
        Type("comboBox8", "3")
        Ctl(Of CheckBox)(Main, "checkBox10").Checked = True
        Dim Port As Integer = StartDip("button9", "textBox17")
        Dim Raw As Socket = Client(Port), Rover As Socket = Client(Port, "rover:secret")
        ' A good login gets ICY 200 OK; rover with a wrong password and old, whose last field is
        ' False, both get 401.
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Rover, 500))
        Assert.Equal("HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf, Stands.ReadText(Client(Port, "rover:bad")))
        Assert.Equal("HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf, Stands.ReadText(Client(Port, "old:pw")))
        ' A request that arrives in two reads is judged whole.
        Dim Late As Socket = Client(Port)
        Late.Send(Encoding.ASCII.GetBytes("GET /UTLS HTTP/1.0" & vbCrLf))
        Threading.Thread.Sleep(300)
        Late.Send(Encoding.ASCII.GetBytes("Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("rover:secret")) & vbCrLf & vbCrLf))
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Late, 500))
        ' The two refused logins don't count toward the three, so the fourth accepted connection
        ' is the one closed.
        Assert.True(Closed(Client(Port)))

        ' NTRIP only: what the receiver sends reaches the NTRIP clients alone.
        Using Rx As FileStream = Stands.Receiver(Ch1)
            Rx.Write({1, 2, 3}, 0, 3)
            Rx.Flush()
            Stands.Pump(1)
        End Using
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, Stands.ReadBytes(Rover, 500))
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, Stands.ReadBytes(Late, 500))
        ' Raw is connected but never logged in over NTRIP, so it gets nothing.
        Assert.Empty(Stands.ReadBytes(Raw, 500))
        Click("button9")
        ' Closing DIP1 also stops its listener.
        Assert.False(Listening(Port))
    End Sub

    <Fact>
    Public Sub TheClientsTableListsEachChannelAndStaysInTheLog()
        ' DIP2 runs from textBox18 and button10; DIP1 stays off, so the table reports it as Not
        ' enabled.
        Dim Rover As Socket = Client(StartDip("button10", "textBox18"), "rover:secret")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Rover, 500))
        Click("button23")
        ' button23 shows the clients table as a dialog; the same client line is written to
        ' Utls.log, and button18's Form5 shows it from there.
        Assert.StartsWith("Info Clients: DIP1 : Not enabled" & vbNewLine & vbNewLine & "DIP2 : " & vbNewLine & "rover - 127.0.0.1 - ", Stands.Dialogs.Last)
        Assert.True(Stands.WaitFor(Function() Logged().Contains("rover - 127.0.0.1 - ")))
        Click("button18")
        Dim Shown As Form5 = Application.OpenForms.OfType(Of Form5).Single
        Assert.Contains("rover - 127.0.0.1 - ", Shown.Controls("textBox1").Text)
        Shown.Close()
    End Sub

    <Fact>
    Public Sub MirrorServesClientsWithoutAuthentication()
        ' The mirror accepts any user and password with ICY 200 OK.
        Dim Port As Integer = StartDip("button13", "textBox21")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Client(Port, "anyone:any"), 500))
        ' Opening the mirror runs a firewall command naming its port, and that command line is
        ' recorded in netsh.log.
        Assert.Contains("firewall set portopening protocol=TCP port=" & Port & " name=", File.ReadAllText(Path.Combine(Stands.Dir, "netsh.log")))
        Click("button13")
        Assert.False(Listening(Port))
    End Sub

    <Fact>
    Public Sub Caster2ConnectsItsMountAndStaysEditableWhenRefused()
        Dim Port As Integer = S.Caster()
        Caster2To(Port)
        Type("textBox16", "300.0.0.1")
        Type("textBox13", "wrong")
        Click("button6")
        Assert.Equal("Error: Bad IPPls check and retry", Stands.Dialogs.Last)
        Type("textBox16", "127.0.0.1")
        ' The caster refuses the password wrong; the button stays Connect and the address box
        ' stays editable, so the user can retry.
        Click("button6")
        Assert.Contains(Stands.Dialogs, Function(D) D.Contains("Connection refused" & vbCrLf & "ERROR - Bad Password"))
        Assert.Equal("Connect", Ctl(Of Button)(Main, "button6").Text)
        Assert.True(Ctl(Of TextBox)(Main, "textBox16").Enabled)

        Type("textBox13", "srcpwd")
        Click("button6")
        ' Once connected the fields lock, and the caster's table lists the mount UTLS taken from
        ' textBox14.
        Assert.Equal("Close", Ctl(Of Button)(Main, "button6").Text)
        Assert.False(Ctl(Of TextBox)(Main, "textBox16").Enabled)
        Dim Caster As New Rtcm.NTRIP
        Caster.IpAdr = "127.0.0.1"
        Caster.Port = Port.ToString
        Caster.GetTable()
        Assert.Contains(vbCrLf & "STR;UTLS;", Caster.Table)
    End Sub

    <Fact>
    Public Sub WebPageShowsTheChannelsAndTheRightUserResetsThem()
        Receiver()
        Dim Port As Integer = StartDip("button9", "textBox17")
        Type("textBox22", "Base 1")
        Type("textBox23", "admin")
        Type("textBox24", "pw")
        ' checkBox8 starts the web page on port 80.
        Ctl(Of CheckBox)(Main, "checkBox8").Checked = True
        ' A browser that leaves before its answer.
        Dim Gone As Socket = Client(80)
        Gone.LingerState = New LingerOption(True, 0)
        Gone.Send(Encoding.ASCII.GetBytes("GET / HTTP/1.0" & vbCrLf & vbCrLf))
        Gone.Close()
        Using Web As New WebClient
            Dim Page As String = Web.DownloadString("http://127.0.0.1/")
            Assert.Contains("Base 1", Page)
            Assert.Contains("Dip channel 1 : Open", Page)
            Assert.Contains("Dip channel 2 : Closed", Page)
            ' DIP1 shows 0/5 while no client is connected.
            Assert.Contains("Dip channel 1 : 0/5", Page)
            ' A wrong password gives 401 and no reset; the user and password set in textBox23 and
            ' textBox24 cause the reset, which is logged while DIP1 keeps running on its port.
            Assert.Contains("401 Unauthorized", Web.DownloadString("http://127.0.0.1/?Usr=admin&Pwd=bad"))
            Assert.DoesNotContain("Reset all connection", Logged())
            Assert.Contains("Server reset done !", Web.DownloadString("http://127.0.0.1/?Usr=admin&Pwd=pw"))
        End Using
        Assert.True(Stands.WaitFor(Function() Logged().Contains("Reset all connection")))
        Assert.Equal("Close", Ctl(Of Button)(Main, "button9").Text)
        Assert.True(Listening(Port))
    End Sub

    <Fact>
    Public Sub OnlyThePasswordOpensTheUserEditorWhoseUsersDirectIPAccepts()
        Dim Pass As String = "wrong"
        ' Fills the password dialog's textBox1 with Pass and clicks its button1; Pass is read when
        ' the dialog appears, so changing it changes the next answer.
        Stands.Answer = Sub(Dialog)
                            Dialog.Controls("textBox1").Text = Pass
                            CType(Dialog.Controls("button1"), Button).PerformClick()
                        End Sub
        Click("button24")
        ' With the wrong password the user editor (Cpy) doesn't stay open and MainForm stays
        ' enabled.
        Assert.True(Stands.WaitFor(Function() Not Application.OpenForms.OfType(Of Cpy).Any))
        Assert.True(Main.Enabled)
        Pass = "CHANGE_ME"
        Click("button24")
        ' With the right password the editor opens without disabling MainForm.
        Dim Editor As Cpy = Application.OpenForms.OfType(Of Cpy).Single
        Assert.True(Editor.Enabled)
        Assert.True(Main.Enabled)
        ' Replacing the list with the single user base means rover is refused by a DirectIP
        ' channel started afterwards.
        Editor.Controls("textBox1").Text = "base,x,n3w,,,,,True"
        CType(Editor.Controls("button1"), Button).PerformClick()
        Editor.Close()

        Dim Port As Integer = StartDip("button9", "textBox17")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Client(Port, "base:n3w"), 500))
        Assert.StartsWith("HTTP/1.0 401", Stands.ReadText(Client(Port, "rover:secret"), 500))
    End Sub

    <Fact>
    Public Sub TheChosenConfigProgramIsStartedAndRemembered()
        Dim Program As String = Path.Combine(Stands.Dir, "UtlsCtrl.exe")
        Stands.Answer = Sub(Dialog)
                            ' The dialog titled UTLS-Server is confirmed with OK, and any other
                            ' dialog is taken for the file chooser and answered with Program.
                            If Dialog.Text = "UTLS-Server" Then Dialog.DialogResult = DialogResult.OK Else ChooseFile(Dialog, Program)
                        End Sub
        ' Records the UtlsCtrl processes already running, so only those started here are killed at
        ' the end.
        Dim Others As New List(Of Integer)(Process.GetProcessesByName("UtlsCtrl").Select(Function(P) P.Id))
        Click("button17")
        ' The button takes the program's name without its extension; the full path is kept in
        ' UtExCfg.UTI and comes back after a restart, and UtlsCtrl.log shows that the program ran.
        Assert.Equal("UtlsCtrl", Ctl(Of Button)(Main, "button17").Text)
        Assert.Equal(Program, File.ReadAllText(Path.Combine(Stands.Dir, "UtExCfg.UTI")))
        Assert.True(Stands.WaitFor(Function() File.Exists(Path.Combine(Stands.Dir, "UtlsCtrl.log"))))
        Main.Close()
        Main = Start()
        Assert.Equal("UtlsCtrl", Ctl(Of Button)(Main, "button17").Text)
        For Each P As Process In Process.GetProcessesByName("UtlsCtrl")
            If Not Others.Contains(P.Id) Then P.Kill()
        Next
    End Sub

    ''' <summary>Answers Mono's file dialog with this path, as a user typing it and clicking Open.</summary>
    Shared Sub ChooseFile(Dialog As Form, FilePath As String)
        Dim All As IEnumerable(Of Control) = Dialog.Controls.Cast(Of Control)
        ' Goes two levels deep: the dialog's controls and their children.
        All = All.Concat(All.SelectMany(Function(C) C.Controls.Cast(Of Control)))
        ' The ComboBox of exactly that type with DropDown style is taken as the file-name box.
        All.OfType(Of ComboBox).First(Function(C) C.GetType Is GetType(ComboBox) AndAlso C.DropDownStyle = ComboBoxStyle.DropDown).Text = FilePath
        ' Mnemonic ampersands are dropped before the text is compared with Open.
        All.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = "Open").PerformClick()
    End Sub

    ''' <summary>Opens channel 1 (or 2) on a receiver pty, as the user picks the port and clicks Open.</summary>
    Function Receiver(Optional Channel As Integer = 1) As String
        ' The pty is named ttyUtls1 or ttyUtls2, and its path is returned for Stands.Receiver.
        Receiver = S.Pty("ttyUtls" & Channel)
        Type(If(Channel = 1, "comboBox1", "comboBox4"), Receiver)
        Click(If(Channel = 1, "button1", "button2"))
    End Function

    ''' <summary>Fills caster 2's fields for the stand-in's mount UTLS on this port.</summary>
    Sub Caster2To(Port As Integer)
        Type("textBox16", "127.0.0.1")
        Type("textBox15", Port.ToString)
        Type("textBox13", "srcpwd")
        Type("textBox14", "UTLS")
    End Sub

    Function StartDip(Button As String, Box As String) As Integer
        ' The function-name variable holds the free port, which is typed into Box before Button
        ' starts the channel.
        StartDip = Stands.FreePort()
        Type(Box, StartDip.ToString)
        Click(Button)
    End Function

    <Fact>
    Public Sub ReceiverDataReachesDirectIPTheMirrorAndCaster2()
        Dim Ch1 As String = Receiver(1), Ch2 As String = Receiver(2)
        Dim Dip1 As Integer = StartDip("button9", "textBox17"), Dip2 As Integer = StartDip("button10", "textBox18"), Mirror As Integer = StartDip("button13", "textBox21")
        Dim Caster As Integer = S.Caster()
        Caster2To(Caster)
        Click("button6")
        ' In order: a raw DIP1 client, an NTRIP DIP1 client, a raw mirror client, a caster client
        ' reading the mount that caster 2 feeds, and a raw DIP2 client; checkBox10 is left off, so
        ' raw clients are served.
        Dim Clients() As Socket = {Client(Dip1), Client(Dip1, "rover:secret"), Client(Mirror), Client(Caster, "user:pass"), Client(Dip2)}
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Clients(1), 300))
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Clients(3), 300))
        Stands.Pump(1)
        ' Data1 is 300 bytes, 0 to 255 and then 0 to 43.
        Dim Data1 As Byte() = Enumerable.Range(0, 300).Select(Function(I) CByte(I Mod 256)).ToArray, Data2 As Byte() = {7, 8, 9}
        Using Rx1 As FileStream = Stands.Receiver(Ch1), Rx2 As FileStream = Stands.Receiver(Ch2)
            Rx1.Write(Data1, 0, Data1.Length)
            Rx1.Flush()
            Rx2.Write(Data2, 0, Data2.Length)
            Rx2.Flush()
            Stands.Pump(1)
        End Using
        ' Channel 1's data reaches the first four clients, while DIP2 gets only channel 2's data.
        For I As Integer = 0 To 3
            Assert.Equal(Data1, Stands.ReadBytes(Clients(I), 300))
        Next
        Assert.Equal(Data2, Stands.ReadBytes(Clients(4), 300))
    End Sub

    <Fact>
    Public Sub ConsoleSendsCommandsAndScriptsAndShowsWhatComesBack()
        Dim Ch1 As String = Receiver()
        Using Rx As FileStream = Stands.Receiver(Ch1)
            Dim Heard As Func(Of String) = Stands.Listen(Rx)
            Type("comboBox12", "get pos")
            ' The command goes out upper-cased with CRLF, and is kept once in the combo box's
            ' list.
            Click("button11")
            Stands.WaitFor(Function() Heard() = "GET POS" & vbCrLf)
            Assert.Equal("GET POS" & vbCrLf, Heard())
            Assert.Equal({"GET POS"}, Ctl(Of ComboBox)(Main, "comboBox12").Items.Cast(Of String))
            ' radioButton2 picks channel 2, whose port isn't open, so the send is refused with a
            ' dialog.
            Ctl(Of RadioButton)(Main, "radioButton2").Checked = True
            Click("button11")
            Assert.Equal("UTLS-Server: Channel 2 serial port" & vbNewLine & "is close", Stands.Dialogs.Last)
            Ctl(Of RadioButton)(Main, "radioButton1").Checked = True

            Dim Script As String = Path.Combine(Stands.Dir, "rate.ucm")
            ' The $UTCMD lines are not sent: PARAM opens Form4 with its question, and the typed
            ' answer goes out in place of the next line, so SET RATE 1 is never sent.
            File.WriteAllText(Script, "$UTCMD,PSE,100" & vbCrLf & "$UTCMD,PARAM,Output rate ?" & vbCrLf & "SET RATE 1" & vbCrLf & "GET POS")
            Stands.Answer = Sub(Dialog)
                                If Not TypeOf Dialog Is Form4 Then
                                    ChooseFile(Dialog, Script)
                                    Return
                                End If
                                Dialog.Controls("textBox1").Text = "SET RATE 5"
                                CType(Dialog.Controls("button1"), Button).PerformClick()
                            End Sub
            Click("button16")
            Assert.True(Stands.WaitFor(Function() Heard() = "GET POS" & vbCrLf & "SET RATE 5" & vbCrLf & "GET POS" & vbCrLf))

            ' The display shows the sent script lines, then what the receiver sends, unless paused.
            Dim Display As TextBox = Ctl(Of TextBox)(Main, "textBox19")
            Rx.Write({65, 13, 10}, 0, 3)
            Rx.Flush()
            Stands.WaitFor(Function() Display.Text.EndsWith("A" & vbCrLf))
            ' The display holds only the script's sent lines, not the earlier GET POS, followed by
            ' the receiver's line.
            Assert.Equal("SET RATE 5" & vbCrLf & "GET POS" & vbCrLf & "A" & vbCrLf, Display.Text)
            ' button22 pauses the display: the B sent meanwhile doesn't appear and the box stays
            ' enabled, and a second click shows it.
            Click("button22")
            Rx.Write({66}, 0, 1)
            Rx.Flush()
            Stands.Pump(2)
            Assert.True(Display.Enabled)
            Assert.EndsWith("A" & vbCrLf, Display.Text)
            Click("button22")
            Assert.True(Stands.WaitFor(Function() Display.Text.EndsWith("B")))
            ' button12 clears the display.
            Click("button12")
            Stands.Pump(1.5)
            Assert.Equal("", Display.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ADirectIPCommandReachesTheReceiverOnlyWhenAccepted()
        Dim Ch1 As String = Receiver()
        ' checkBox3 lets DirectIP clients send commands to the receiver.
        Ctl(Of CheckBox)(Main, "checkBox3").Checked = True
        Dim Port As Integer = StartDip("button9", "textBox17")
        Using Rx As FileStream = Stands.Receiver(Ch1)
            Dim Heard As Func(Of String) = Stands.Listen(Rx)
            Dim Raw As Socket = Client(Port)
            ' The hello line is not passed on; $PASHS, and RST, sent in two pieces, reach the
            ' receiver as one line.
            Raw.Send(Encoding.ASCII.GetBytes("hello" & vbCrLf))
            Stands.Pump(0.5)
            Raw.Send(Encoding.ASCII.GetBytes("$PASHS,"))
            Raw.Send(Encoding.ASCII.GetBytes("RST" & vbCrLf))
            Assert.True(Stands.WaitFor(Function() Heard() = "$PASHS,RST" & vbCrLf))
            Click("button9")
            Ctl(Of CheckBox)(Main, "checkBox3").Checked = False
            Port = StartDip("button9", "textBox17")
            ' With checkBox3 off the command is logged as refused, and the receiver hears nothing
            ' more.
            Client(Port).Send(Encoding.ASCII.GetBytes("$PASHS,OFF" & vbCrLf))
            Assert.True(Stands.WaitFor(Function() Logged().Contains("Refused data fm :127.0.0.1")))
            Assert.Equal("$PASHS,RST" & vbCrLf, Heard())
        End Using
        ' Accepted commands while the receiver's port is closed are refused too.
        Click("button9")
        Ctl(Of CheckBox)(Main, "checkBox3").Checked = True
        ' Clicking button1 again closes channel 1's port, which was open.
        Click("button1")
        Client(StartDip("button9", "textBox17")).Send(Encoding.ASCII.GetBytes("$PASHS,POS" & vbCrLf))
        Assert.True(Stands.WaitFor(Function() Logged().Contains("Receive data DIP1 fm : 127.0.0.1 $PASHS,POS")))
    End Sub

    ''' <summary>Feeds channel 1's receiver until caster 2 gives up and its button shows Connect again.</summary>
    Function FedUntilCaster2GivesUp(Ch1 As String) As Boolean
        ' Writes three bytes on each poll, so that caster 2 has data to forward while the test
        ' waits for its button.
        Using Rx As FileStream = Stands.Receiver(Ch1)
            Return Stands.WaitFor(Function()
                                      Rx.Write({1, 2, 3}, 0, 3)
                                      Rx.Flush()
                                      Return Ctl(Of Button)(Main, "button6").Text = "Connect"
                                  End Function, 20)
        End Using
    End Function

    <Fact>
    Public Sub Caster2LossIsLoggedAndTheButtonReturnsToConnect()
        Dim Ch1 As String = Receiver()
        Dim Caster As Integer = S.Caster()
        Caster2To(Caster)
        ' These two fields at 1 give the two connection attempts counted at the end.
        Type("textBox12", "1")
        Type("textBox11", "1")
        Click("button6")
        Assert.Equal("Close", Ctl(Of Button)(Main, "button6").Text)
        ' Started.Last is the caster process just started, and killing it drops caster 2's
        ' connection.
        S.Started.Last.Kill()
        Assert.True(FedUntilCaster2GivesUp(Ch1))
        Assert.True(Stands.WaitFor(Function() Logged().Contains("- Caster 2 connection lost")))
        Assert.True(Ctl(Of TextBox)(Main, "textBox16").Enabled)

        ' Lost again, now to a caster that never answers: two tries (Tries 1) again, one at a time.
        Type("textBox15", S.Caster().ToString)
        Click("button6")
        S.Started.Last.Kill()
        S.Started.Last.WaitForExit(5000)
        Dim Silent As New TcpListener(IPAddress.Loopback, CInt(Ctl(Of TextBox)(Main, "textBox15").Text))
        ' ReuseAddress lets Silent bind the port the killed caster has just released.
        Silent.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Silent.Start()
        Assert.True(FedUntilCaster2GivesUp(Ch1))
        Dim Tries As New List(Of Socket)
        ' Counts the connections queued while caster 2 retried; exactly two are expected.
        While Silent.Pending
            Tries.Add(Silent.AcceptSocket())
        End While
        Assert.Equal(2, Tries.Count)
        Silent.Stop()
    End Sub

    <Fact>
    Public Sub ExtraCorrectionsReachDirectIPClients()
        ' The caster on 2101 takes this user and password, which the program's extra corrections
        ' connect with.
        S.Caster(2101, "YOUR_USER", "YOUR_PASSWORD")
        Dim Src As Socket = Stands.Source(2101, "RTCM3EPH01")
        ' The pty named COM3 plays the receiver whose GSV sentences decide which satellites'
        ' frames are sent.
        Dim Com As String = S.Pty("COM3")
        ' The other source isn't available yet: Direct IP starts without extra corrections.
        Ctl(Of ComboBox)(Main, "comboBox13").SelectedIndex = 3
        StartDip("button9", "textBox17")
        Assert.Equal("UTLS-Server: Not available yet", Stands.Dialogs.Last)
        Click("button9")
        Assert.True(Ctl(Of ComboBox)(Main, "comboBox13").Enabled)
        Ctl(Of ComboBox)(Main, "comboBox13").SelectedIndex = 1
        Dim Rover As Socket = Client(StartDip("button9", "textBox17"), "rover:secret")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Rover, 300))
        Stands.Pump(1)
        Dim Gps5 As Byte() = RtcmTests.Frame(1019, 5, 61)
        ' Only GPS 5 is named in Gsv; the rover gets exactly its frame and not the 1004 frame.
        Src.Send(Gps5.Concat(RtcmTests.Frame(1004, 1, 20)).ToArray)
        Using Rx As FileStream = Stands.Receiver(Com)
            Assert.True(Stands.WaitFor(Function()
                                           Rx.Write(RtcmTests.Gsv, 0, RtcmTests.Gsv.Length)
                                           Rx.Flush()
                                           Stands.Pump(0.5)
                                           ' Polls until the whole 67-byte frame is waiting at the
                                           ' rover, with 45 passed to WaitFor.
                                           Return Rover.Available >= Gps5.Length
                                       End Function, 45))
        End Using
        Assert.Equal(Gps5, Stands.ReadBytes(Rover, 300))
        ' pictureBox3 has an image once extra corrections are flowing.
        Assert.NotNull(Ctl(Of PictureBox)(Main, "pictureBox3").Image)
        Src.Close()
    End Sub

    <Fact>
    Public Sub NewVersionIsToldOnlyWhenTheServerHasAnother()
        ' The version the programs show and compare is their number alone.
        For Each Program As Type In {GetType(MainForm), GetType(UpnpTest.MainForm)}
            ' Both programs carry the informational version 1.0.0 with no suffix.
            Assert.Equal("1.0.0", Program.Assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute).InformationalVersion)
        Next
        Dim Web As String = Path.Combine(Stands.Dir, "www")
        Directory.CreateDirectory(Web)
        File.WriteAllText(Path.Combine(Web, "cver.php"), "Version is 0.0.1")
        S.Run("python3", "-m http.server 80 --bind 127.0.0.2 --directory " & Web)
        Assert.True(Stands.WaitFor(Function()
                                       Try
                                           Using Probe As New TcpClient("127.0.0.2", 80)
                                           End Using
                                           Return True
                                       Catch ex As SocketException
                                           Return False
                                       End Try
                                   End Function))
        Dim Raw As Socket = Client(StartDip("button9", "textBox17"))
        Raw.Send(Encoding.ASCII.GetBytes("$GALLARA,CMD,NEWVER"))
        ' A different version on the server, even the lower 0.0.1, gives the New version dialog;
        ' after that, the version equal to ProductVersion gives no dialog within 3 s.
        Assert.True(Stands.WaitFor(Function() Stands.Dialogs.Contains("New version: ")))
        Stands.Dialogs.Clear()
        File.WriteAllText(Path.Combine(Web, "cver.php"), "Version is " & Application.ProductVersion)
        Raw.Send(Encoding.ASCII.GetBytes("$GALLARA,CMD,NEWVER"))
        Stands.Pump(3)
        Assert.Empty(Stands.Dialogs)
    End Sub

    <Fact>
    Public Sub TheMirrorStartsAndEndsUtlsCtrl()
        ' Short-lived processes come and go meanwhile, as on a busy machine; each start and close of
        ' the mirror looks through them all.
        S.Run("sh", "-c ""while :; do /bin/true & /bin/true & /bin/true & /bin/true; done""")
        ' Five open and close cycles while checkBox9 is still off, each one running the process
        ' scan the comment describes.
        For I As Integer = 1 To 5
            Click("button13")
            Click("button13")
        Next
        ' checkBox9 makes the mirror start UtlsCtrl with its port, which the UtlsCtrl stub logs as
        ' one line.
        Ctl(Of CheckBox)(Main, "checkBox9").Checked = True
        Dim Port As Integer = StartDip("button13", "textBox21")
        Assert.True(Stands.WaitFor(Function() Process.GetProcessesByName("UtlsCtrl").Any))
        Assert.True(Stands.WaitFor(Function() File.Exists(Path.Combine(Stands.Dir, "UtlsCtrl.log"))))
        Assert.Equal(Port & vbLf, File.ReadAllText(Path.Combine(Stands.Dir, "UtlsCtrl.log")))
        Click("button13")
        ' Closing the mirror ends every UtlsCtrl process.
        Assert.True(Stands.WaitFor(Function() Not Process.GetProcessesByName("UtlsCtrl").Any))
    End Sub

    <Fact>
    Public Sub WatchdogResetsAllWhenDirectIPStopsAnswering()
        Receiver()
        Dim Port As Integer = StartDip("button9", "textBox17")
        Dim Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The watchdog checks every tick (10 s) instead of every 31, and DIP 1's listener dies under
        ' the program, which still shows it running.
        GetType(ChkPrt).GetField("_Divider", Hidden).SetValue(GetType(MainForm).GetField("Chk1", Hidden).GetValue(Main), 0)
        ' CloseAll stops DIP1's listener, while button9 still reads Close.
        CType(GetType(MainForm).GetField("_Dip1", Hidden).GetValue(Main), DirectIP.DirectIP).CloseAll()
        Assert.False(Listening(Port))
        ' Within the 30 passed to WaitFor, the watchdog logs the reset, and DIP1 listens on the
        ' same port again.
        Assert.True(Stands.WaitFor(Function() Logged().Contains("RESET DIP1 ON WATCHDOG REQUEST"), 30))
        Assert.True(Stands.WaitFor(Function() Listening(Port)))
    End Sub
End Class
