' Runs the main window of a server that takes data from two serial receiver channels and passes it
' on to TCP clients. Timer3Tick polls both serial ports, and Relay hands each batch of bytes to
' that channel's DirectIP listener (Dip1 or Dip2), to the mirror listener on channel 1, and to
' caster 2 when it is connected on that channel; the text is also added to DataRecSerial. Handlers
' only append to the shared Log string, and Timer1Tick shows DataRecSerial, writes Log to Utls.log
' and clears both. The captions of the Start/Close buttons serve as run state: SaveConfig records
' them, and ReadConfig calls the same click handlers at load to restart what was running.
Imports JalroRo.DirectIP
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class MainForm

    ''' <summary>
    ''' Toggles caster 2 based on the button caption. The reconnection settings are passed again on
    ''' every connect, before the address and credentials. If SetIpAndOther returns False, nothing
    ''' changes and no message is shown. Only a failed Connect shows an error.
    ''' </summary>
    Private Sub Button6Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Select Case button6.Text
            Case "Connect"
                Strm2.SetReconnParameter(textBox12.Text, textBox11.Text)
                If Strm2.SetIpAndOther(textBox16.Text, textBox15.Text, textBox13.Text, textBox14.Text) Then
                    If Strm2.Connect Then
                        ' The fields are locked while connected. Relay sends to Strm2 only when
                        ' comboBox6 names the channel, so this also keeps the channel fixed for
                        ' the whole session.
                        textBox11.Enabled = False
                        textBox12.Enabled = False
                        textBox13.Enabled = False
                        textBox14.Enabled = False
                        textBox15.Enabled = False
                        textBox16.Enabled = False
                        comboBox6.Enabled = False
                        ' Relay and Caster2Lost both test for this caption, so it works as the
                        ' connected flag for caster 2.
                        button6.Text = "Close"
                        Log = Log & "- Caster 2 connection : Ok " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                        label45.Enabled = True
                        label45.Text = "Caster 2: sending data"
                    Else
                        MsgBox("Connection Error...", MsgBoxStyle.Critical, Pname)
                    End If
                End If
            Case "Close"
                textBox11.Enabled = True
                textBox12.Enabled = True
                textBox13.Enabled = True
                textBox14.Enabled = True
                textBox15.Enabled = True
                textBox16.Enabled = True
                comboBox6.Enabled = True
                Strm2.CloseConnection()
                button6.Text = "Connect"
                Log = Log & "- Caster 2 connection : close " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                label45.Enabled = False
                label45.Text = "Caster 2: "
        End Select
    End Sub


    Private Sub Button8Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SaveConfig()
    End Sub


    Private Sub Button7Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim form As New Form2
        form.Show()
    End Sub

    ''' <summary>
    ''' Each start builds a new DirectIP object and attaches the handlers to it, because Close drops
    ''' the old object. Starting also opens the port in the firewall, sets the status seen by
    ''' WbReset and starts the Chk1 check on the same port.
    ''' </summary>
    Private Sub Button9Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Start/Close DIP 1

        Select Case button9.Text

            Case "Start"

                Dip1 = New DirectIP.DirectIP

                ' Attacher les events
                AddHandler Dip1.NewConn, AddressOf Me.Dip1NewConn
                AddHandler Dip1.ArData, AddressOf Me.Dip1ArriveData
                AddHandler Dip1.Clost, AddressOf Dip1clost

                ' Check if extra corrections is checked

                If comboBox13.SelectedIndex > 0 Then
                    Extracorr.ProvName = Pname
                    Extracorr.Baud = 38400
                    Extracorr.PortName = "COM3"
                    Extracorr.TmrInterval = 20
                    Extracorr.Usr = "YOUR_USER"
                    Extracorr.Pwd = "YOUR_PASSWORD"
                    Extracorr.Port = "2101"
                    Extracorr.IpAdr = "products.igs-ip.net"
                    If comboBox13.SelectedIndex = 1 Then Extracorr.SrcTc = "Nothing;RTCM3EPH01"
                    If comboBox13.SelectedIndex = 2 Then Extracorr.SrcTc = "Nothing;RTCM3EPH"
                    If comboBox13.SelectedIndex = 3 Then
                        MsgBox("Not available yet", MsgBoxStyle.Critical, Pname)
                    ElseIf Not Extracorr.Start() Then
                        MsgBox("Can't open extra corrections source !", MsgBoxStyle.Critical, Pname)
                        comboBox13.SelectedIndex = 0
                    End If
                End If
                With Dip1
                    ' CInt raises an exception if the combo text is not a number. That happens
                    ' before the listener starts and before the caption changes.
                    .SetMaxCon = CInt(comboBox8.Text)
                    .Start(textBox17.Text, True)
                    .channel = "DIP1"
                    .NtripOnly = checkBox10.Checked
                End With
                button9.Text = "Close"
                textBox17.Enabled = False
                checkBox3.Enabled = False
                comboBox8.Enabled = False
                checkBox10.Enabled = False
                comboBox13.Enabled = False
                ' A form's ToString gives its type name followed by its caption. So this test
                ' matches only when the form itself is the sender and its caption is UTLS-Server.
                ' A real button click always writes the log line.
                If sender.ToString <> "JalroRo.MainForm, Text: UTLS-Server" Then Log = Log & "- Direct IP ch.1 open : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                label46.Enabled = True

                ' Opens the TCP listening port in the firewall under the product name. This
                ' happens on every start and is not undone on Close.
                Dim Xp1 As New JalroRo.XPFireWall
                Xp1.SetPort(XPFireWall.Protocol.TCP, CInt(textBox17.Text), XPFireWall.Mode.Enable, XPFireWall.Scope.All, Application.ProductName)

                WbReset.channel1Status = True
                ' Chk1 is pointed at this machine's private address and the listening port. Its
                ' Plost event was wired to Dip1Plost once, in MainFormLoad.
                Chk1.IPadr = IPM.GetPrivateIP()
                Chk1.Port = textBox17.Text
                Chk1.divider = 30
                Chk1.start()

            Case "Close"

                ' The order is: stop the check on the port, then close extra corrections, then
                ' close every client. Setting Dip1 to Nothing is what makes Relay stop sending on
                ' channel 1 and makes Button23 report the channel as not enabled.
                Chk1.Arret()
                Extracorr.CloseExtra()
                Dip1.CloseAll()

                Dip1 = Nothing

                button9.Text = "Start"
                textBox17.Enabled = True
                checkBox3.Enabled = True
                comboBox8.Enabled = True
                checkBox10.Enabled = True
                comboBox13.Enabled = True

                If sender.ToString <> "JalroRo.MainForm, Text: UTLS-Server" Then Log = Log & "- Direct IP ch.1 close : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                label46.Enabled = False
                WbReset.channel1Status = False

        End Select

    End Sub

    ''' <summary>
    ''' Mirrors the channel 1 handler for channel 2, with its own controls and counters. It has no
    ''' extra corrections step, and Chk2 gets a divider of 31 instead of 30.
    ''' </summary>
    Private Sub Button10Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Start/Close DIP2

        Select Case button10.Text

            Case "Start"

                Dip2 = New DirectIP.DirectIP

                ' Attacher les events
                AddHandler Dip2.NewConn, AddressOf Me.Dip2NewConn
                AddHandler Dip2.ArData, AddressOf Me.Dip2ArriveData
                AddHandler Dip2.Clost, AddressOf Dip2clost

                With Dip2
                    .SetMaxCon = CInt(comboBox11.Text)
                    .Start(textBox18.Text, True)
                    .channel = "DIP2"
                    .NtripOnly = checkBox11.Checked
                End With
                button10.Text = "Close"
                textBox18.Enabled = False
                checkBox4.Enabled = False
                comboBox11.Enabled = False
                checkBox11.Enabled = False
                If sender.ToString <> "JalroRo.MainForm, Text: UTLS-Server" Then Log = Log & "- Direct IP ch.2 open : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                label47.Enabled = True

                Dim Xp1 As New JalroRo.XPFireWall
                Xp1.SetPort(XPFireWall.Protocol.TCP, CInt(textBox18.Text), XPFireWall.Mode.Enable, XPFireWall.Scope.All, Application.ProductName)

                WbReset.channel2Status = True
                Chk2.IPadr = IPM.GetPrivateIP()
                Chk2.Port = textBox18.Text
                Chk2.divider = 31
                Chk2.start()

            Case "Close"

                ' Chk2 is stopped before the clients are closed. Dip2 is then cleared, so
                ' Timer3Tick passes Nothing and Relay skips Direct IP sending for channel 2.
                Chk2.Arret()

                Dip2.CloseAll()


                Dip2 = Nothing

                button10.Text = "Start"
                textBox18.Enabled = True
                checkBox4.Enabled = True
                comboBox11.Enabled = True
                checkBox11.Enabled = True
                If sender.ToString <> "JalroRo.MainForm, Text: UTLS-Server" Then Log = Log & "- Direct IP ch.2 close : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                label47.Enabled = False
                WbReset.channel2Status = False
        End Select
    End Sub

    ''' <summary>
    ''' Sends the typed line, in upper case and ended with CR LF, to the channel chosen by
    ''' radioButton1. Select Case compares the radio state with ch1 = True and ch2 = False. So
    ''' checked means serial port 1 and unchecked means serial port 2; radioButton2 is not read
    ''' here. Each sent line is added to the history list, even if it is already there.
    ''' </summary>
    Private Sub Button11Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ch1 As Boolean = True
        Dim ch2 As Boolean = False

        comboBox12.Text = comboBox12.Text.ToUpper

        Select Case radioButton1.Checked
            Case ch2
                If serialPort2.IsOpen Then
                    serialPort2.Write(comboBox12.Text & vbCrLf)
                    comboBox12.Items.Add(comboBox12.Text)
                Else
                    MsgBox("Channel 2 serial port" & vbNewLine & "is close", MsgBoxStyle.Critical, Pname)
                End If
            Case ch1
                If serialPort1.IsOpen Then
                    serialPort1.Write(comboBox12.Text & vbCrLf)
                    comboBox12.Items.Add(comboBox12.Text)
                Else
                    MsgBox("Channel 1 serial port" & vbNewLine & "is close", MsgBoxStyle.Critical, Pname)
                End If
        End Select

    End Sub


    Private Sub Button12Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textBox19.Text = ""
    End Sub


    ''' <summary>
    ''' Starts or stops the mirror listener. Unlike the Direct IP channels, Start gets False as its
    ''' second argument, IsMirror is set to False, and the start is always logged. Relay feeds this
    ''' listener only from channel 1.
    ''' </summary>
    Private Sub Button13Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Select Case button13.Text
            Case "Start"

                Miror = New DirectIP.DirectIP

                ' Attacher les events
                AddHandler Miror.NewConn, AddressOf Me.MirorNewConn
                AddHandler Miror.ArData, AddressOf Me.MirorArriveData
                AddHandler Miror.Clost, AddressOf Mirorclost

                ' numericUpDown1.Text is converted with CInt, so the client limit comes from the
                ' displayed text, not from Value.
                Miror.SetMaxCon = CInt(numericUpDown1.Text)
                ' This is a Master Server : no auth
                Miror.IsMirror = False
                Miror.Start(textBox21.Text, False)
                button13.Text = "Close"
                textBox21.Enabled = False
                Log = Log & "- Miror function open : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                numericUpDown1.Enabled = False

                Dim Xp1 As New JalroRo.XPFireWall
                Xp1.SetPort(XPFireWall.Protocol.TCP, CInt(textBox21.Text), XPFireWall.Mode.Enable, XPFireWall.Scope.All, Application.ProductName)

                WbReset.MirrorStatus = True
                CtrlChk(3)
            Case "Close"
                Miror.CloseAll()
                ' Clearing Miror makes Timer3Tick pass Nothing to Relay, so channel 1 data stops
                ' going to the mirror.
                Miror = Nothing
                button13.Text = "Start"
                textBox21.Enabled = True
                numericUpDown1.Enabled = True
                Log = Log & "- Miror function closed : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
                WbReset.MirrorStatus = False
                Kill("UtlsCtrl")
        End Select
    End Sub


    ''' <summary>
    ''' Asks the user to confirm, then opens a payment page in the browser. The machine's drive
    ''' serial goes into the item name, and the language comes from the culture name.
    ''' </summary>
    Private Sub Button14Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim result As New MsgBoxResult
        Dim StrLink As String
        result = MsgBox("Before registering UTLS-SERVER" & vbNewLine & "Pls check if your navigator accept cookies", MsgBoxStyle.OkCancel, Pname)
        If result = MsgBoxResult.Cancel Then Exit Sub

        Dim StrPayC As String
        StrPayC = My.Computer.Info.InstalledUICulture.Name
        ' Removes the first three characters of the culture name to keep the region part. For
        ' example, "fr-FR" becomes "FR" and "en-US" becomes "US".
        StrPayC = StrPayC.Remove(0, 3)
        Process.Start("https://www.paypal.com/xclick/business=billing@shop.example&item_name=UtlsServer Serial : " & GetDriveSerial() & "&amount=350.00&name=PayPal&no_shipping=2&return=http://www.shop.example/Inter/UTLS-ACC.html&cancel_return=http://www.shop.example/Inter/UtNak.html&no_note=1&currency_code=EUR&bn=PP-BuyNowBF&lc=" & StrPayC)

        timer2.Enabled = True
        StrLink = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)
    End Sub


    ''' <summary>
    ''' Plays a command file line by line to the selected serial port, with a progress window. Lines
    ''' that contain $UTCMD are directives and are not sent. All other lines are sent with CR LF and
    ''' echoed to the display buffer.
    ''' </summary>
    Private Sub Button16Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim FileCmd As String
        Dim SrLec As FileStream
        Dim Sr As StreamReader
        Dim Sp As SerialPort
        Dim DelayCmd As Long = 0
        Dim Cnt As Integer = 0

        openFileDialog1.FileName = ""
        openFileDialog1.Filter = "Utls cmd files (*.ucm)|*.ucm|All files|*.*"
        openFileDialog1.ShowDialog()
        FileCmd = openFileDialog1.FileName

        ' Cancelling the dialog leaves FileName empty, so nothing is opened.
        If FileCmd = "" Then Return

        ' Open file 
        SrLec = New FileStream(FileCmd, FileMode.Open, FileAccess.Read)
        Sr = New StreamReader(SrLec)

        ' Check port status
        Sp = serialPort1

        ' The radio buttons pick the port, and that port must already be open. Otherwise both
        ' streams are closed before leaving, and the file is never read.
        If radioButton1.Checked And serialPort1.IsOpen Then
            Sp = serialPort1
        ElseIf radioButton2.Checked And serialPort2.IsOpen Then
            Sp = serialPort2
        Else
            MsgBox("selected serial port" & vbNewLine & "must be open !", MsgBoxStyle.Critical, Pname)
            Sr.Close()
            Sr.Dispose()
            SrLec.Close()
            SrLec.Dispose()
            Exit Sub
        End If

        FileCmd = Sr.ReadToEnd
        Sr.Close()
        Sr.Dispose()
        SrLec.Close()
        SrLec.Dispose()

        ' Treat CR erase it

        FileCmd = FileCmd.Replace(Chr(13), "")
        ' The loop leaves out the element after the last line feed, so a last line without one gets it.
        If FileCmd <> "" And Not FileCmd.EndsWith(Chr(10)) Then FileCmd = FileCmd & Chr(10)

        ' After CRs are removed and a final LF is added, splitting on LF always gives an empty
        ' last element. For example, "A" CR LF "B" becomes A LF B LF, which splits into
        ' {"A","B",""} with upper bound 2. The loop covers indexes 0 and 1. An empty file gives
        ' {""}, and the loop does not run.
        Dim ListCmd() As String = FileCmd.Split(Chr(10))
        Dim ListParam() As String
        Dim Frm As New Form3
        Dim F4 As Form4

        ' The maximum equals the number of lines. The value only grows for lines that are sent, so
        ' directive lines leave the bar short of full.
        Frm.MxPro = ListCmd.GetUpperBound(0)

        Frm.Show()


        ' Boucle

        For Cnt = 0 To ListCmd.GetUpperBound(0) - 1
            ' The loop runs on the UI thread and may sleep between lines. DoEvents lets both
            ' windows repaint and react while it runs.
            Application.DoEvents()
            If ListCmd(Cnt).Contains("$UTCMD") Then
                ListParam = ListCmd(Cnt).Split(Chr(44))
                ' A directive needs at least two comma-separated fields. For example,
                ' "$UTCMD,PSE,500" sets a 500 ms wait.
                Select Case ListParam(1)
                    Case "PSE" ' Pause specieid in the file
                        DelayCmd = CLng(ListParam(2))
                    Case "PARAM" ' Need parameter 
                        F4 = New Form4
                        ' Because the loop stops one short of the upper bound, Cnt + 1 always
                        ' exists, even if it is only the trailing empty element. The edited line
                        ' replaces the next entry and is sent on the next pass.
                        F4.NewCmd = ListCmd(Cnt + 1)
                        F4.Create(ListCmd(Cnt)) ' Create windows
                        F4.ShowDialog() ' Display it and get result
                        ' Must apply modif
                        If F4.UseDflt = False Then
                            ListCmd(Cnt + 1) = F4.NewCmd
                        End If
                End Select

            Else
                ' Send data in the buffer of the flux
                Sp.Write(ListCmd(Cnt) & vbCrLf)
                DataRecSerial = DataRecSerial & ListCmd(Cnt) & vbCrLf
                ' The delay starts at 0 and is applied after each sent line. It stays in force
                ' until another PSE directive changes it.
                Thread.Sleep(CInt(DelayCmd))
                Frm.MxValue = Frm.MxValue + 1
            End If
        Next Cnt

        Frm.Hide()
        Frm.Dispose()

    End Sub

    ''' <summary>
    ''' Starts an external configuration program. Its path is kept as the first line of UtExCfg.UTI
    ''' next to the executable. The first time, the user chooses the program, the path is saved, and
    ''' the program is launched. Later clicks only read the path and launch it.
    ''' </summary>
    Private Sub Button17Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim PathUtExcfg As String = Application.StartupPath & "\UtExCfg.UTI"
        If File.Exists(PathUtExcfg) Then
            ' Lecture du path de l'appli
            Dim Sin As New FileStream(PathUtExcfg, FileMode.Open, FileAccess.Read)
            Dim Sis As New StreamReader(Sin)
            Dim BufStr As String = Sis.ReadLine
            Sis.Close()
            Sis.Dispose()
            Sin.Dispose()

            Try
                ' Only this launch is protected. If the saved path no longer points to a program
                ' that can be started, an error message is shown.
                Process.Start(BufStr)
            Catch ex As Exception
                MsgBox("Error application not found", MsgBoxStyle.Critical, Pname)
            End Try
        Else
            ' create link
            Dim result As New MsgBoxResult
            result = MsgBox("There is no configuration software defined." & vbNewLine & "would you like to define one now ?", MsgBoxStyle.OkCancel, Pname)
            If result <> MsgBoxResult.Ok Then Exit Sub

            openFileDialog1.FileName = ""
            openFileDialog1.Filter = "Exe files (*.exe)|*.exe|All files|*.*"
            openFileDialog1.ShowDialog()
            Dim CfgExt As String = openFileDialog1.FileName
            If CfgExt = "" Then Return
            ' The button caption is the file name up to its first dot, so "C:\Tools\Cfg.exe" or
            ' "/opt/Cfg.exe" gives "Cfg" and "my.tool.exe" gives "my".
            Dim Snm() As String = CfgExt.Split("\"c, "/"c)
            Dim NameSoft As String = Snm(Snm.Length - 1)
            Snm = NameSoft.Split("."c)
            button17.Text = Snm(0)


            ' Ecriture du fichier avec ce path
            Dim Sout As New FileStream(PathUtExcfg, FileMode.OpenOrCreate, FileAccess.Write)
            Dim Sou As New StreamWriter(Sout)
            Sou.Write(CfgExt)
            Sou.Close()
            Sou.Dispose()
            Sout.Dispose()
            Process.Start(CfgExt)
        End If
    End Sub

    Private Sub Button18Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim NewFrame As New Form5
        NewFrame.Show()
    End Sub


    Private Sub Button21Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Clipboard.SetText(label57.Text)
    End Sub


    ''' <summary>
    ''' While paused, Timer1Tick does not drain DataRecSerial, so incoming text keeps building up
    ''' until the pause ends. The text box is enabled only while paused. The image shown (index 3 or
    ''' 2) reflects the current state.
    ''' </summary>
    Private Sub Button22Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Pause = Not Pause
        If Pause Then
            button22.Image = imageList1.Images(3)
            textBox19.Enabled = True
        Else
            button22.Image = imageList1.Images(2)
            textBox19.Enabled = False
        End If
    End Sub


    Private Sub Button23Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim str As String

        ' Builds one message listing the client table of each channel that is running. The same
        ' text is also written to the log.
        If Dip1 IsNot Nothing Then
            str = "DIP1 : " & vbNewLine & Dip1.GetTableCon & vbNewLine
        Else
            str = "DIP1 : Not enabled" & vbNewLine & vbNewLine
        End If
        If Dip2 IsNot Nothing Then
            str = str & "DIP2 : " & vbNewLine & Dip2.GetTableCon
        Else
            str = str & "DIP2 : Not enabled"
        End If

        MsgBox(str, MsgBoxStyle.Information, "Info Clients")
        Log = Log & str & vbNewLine
    End Sub


    ''' <summary>
    ''' ConOpen is the client count the listener reports. It is stored locally and passed to WbReset
    ''' for its status.
    ''' </summary>
    Private Sub Dip1NewConn(ByVal sender As Object, ByVal ClientIP As String, ByVal ConOpen As Integer)
        Log = Log & "- New client direct IP Ch.1 (" & ClientIP & ")(N° " & ConOpen.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        Dip1Conopen = ConOpen
        WbReset.chan1conCli = Dip1Conopen
    End Sub

    Dim MsgDp1 As String
    ''' <summary>
    ''' Data from the "Admin" source goes to MgtCmd and is never buffered. Any other source is
    ''' collected in MsgDp1 and sent to serial port 1 only when checkBox3 is checked and the port is
    ''' open.
    ''' </summary>
    Private Sub Dip1ArriveData(ByVal sender As Object, ByVal Cmd As String, ByVal Sfm As String)

        If Sfm = "Admin" Then
            MgtCmd(Cmd)
        Else
            MsgDp1 = MsgDp1 & Cmd
            ' A fragment that starts no command is dropped. Fragments build up until the buffer
            ' starts with "$" and ends with LF. The whole block is then forwarded once, and the
            ' buffer is cleared whether or not the checkbox allows forwarding.
            If Not MsgDp1.StartsWith("$") Then MsgDp1 = ""
            ' For example, "$AB" followed by "C" LF makes one block "$ABC" LF. A fragment such as
            ' "xyz" that arrives with an empty buffer is dropped. The same fragment is kept if it
            ' arrives while the buffer already starts with "$".
            If MsgDp1.StartsWith("$") And MsgDp1.EndsWith(Chr(10)) Then
                Log = Log & "- Command receive fm : " + Sfm + vbNewLine & "On : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine & MsgDp1

                If checkBox3.Checked And serialPort1.IsOpen Then
                    serialPort1.Write(MsgDp1)
                    Log = Log & "Accepted" & vbNewLine
                Else
                    Log = Log & "Refused data fm :" + Sfm + vbNewLine
                End If
                MsgDp1 = ""
            End If

            ' Every fragment is logged as it arrives, whether or not it completed a block.
            Log = Log & "Receive data DIP1 fm : " + Sfm + " " + Cmd + vbNewLine
        End If
    End Sub

    ''' <summary>
    ''' NewClientCount is the count after the loss. It replaces the stored count instead of
    ''' decrementing it.
    ''' </summary>
    Private Sub Dip1clost(ByVal sender As Object, ByVal NewClientCount As Integer, ByVal Cliname As String)
        Log = Log & "- Client lost " & Cliname & " direct IP Ch.1 (" & NewClientCount.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        Dip1Conopen = NewClientCount
        WbReset.chan1conCli = Dip1Conopen
    End Sub

    Dim MsgDp2 As String
    Private Sub Dip2NewConn(ByVal sender As Object, ByVal ClientIP As String, ByVal ConOpen As Integer)
        Log = Log & "- New client direct IP Ch.2 (" & ClientIP & ")(N° " & ConOpen.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        Dip2Conopen = ConOpen
        WbReset.chan2conCli = Dip2Conopen
    End Sub

    ''' <summary>
    ''' Handles channel 2 data the same way as Dip1ArriveData, using MsgDp2, checkBox4 and serial
    ''' port 2. Its refusal line does not name the source.
    ''' </summary>
    Private Sub Dip2ArriveData(ByVal sender As Object, ByVal Cmd As String, ByVal Sfm As String)
        If Sfm = "Admin" Then
            MgtCmd(Cmd)
        Else
            MsgDp2 = MsgDp2 & Cmd
            If Not MsgDp2.StartsWith("$") Then MsgDp2 = ""
            If MsgDp2.StartsWith("$") And MsgDp2.EndsWith(Chr(10)) Then
                Log = Log & "- Command receive fm : " + Sfm + vbNewLine & "On : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine & MsgDp2
                If checkBox4.Checked And serialPort2.IsOpen Then
                    serialPort2.Write(MsgDp2)
                    Log = Log & "Accepted" & vbNewLine
                Else
                    Log = Log & "Refused" & vbNewLine
                End If
                MsgDp2 = ""
            End If
            Log = Log & "Receive data DIP2 fm : " + Sfm + vbNewLine + Cmd + vbNewLine
        End If
    End Sub

    Private Sub Dip2clost(ByVal sender As Object, ByVal NewClientCount As Integer, ByVal Cliname As String)
        Log = Log & "- Client lost" & Cliname & " Direct IP Ch.2 (" & NewClientCount.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        Dip2Conopen = NewClientCount
        WbReset.chan2conCli = Dip2Conopen
    End Sub


    Private Sub MirorNewConn(ByVal sender As Object, ByVal ClientIP As String, ByVal ConOpen As Integer)
        Log = Log & "- New client mirror (" & ClientIP & ")(N° " & ConOpen.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        Mirorconopen = ConOpen
        WbReset.Mirrorconncli = Mirorconopen
    End Sub

    ''' <summary>
    ''' Data sent by mirror clients is ignored.
    ''' </summary>
    Private Sub MirorArriveData(ByVal sender As Object, ByVal Cmd As String, ByVal Sfm As String)

    End Sub

    Private Sub Mirorclost(ByVal sender As Object, ByVal NewClientCount As Integer, ByVal Cliname As String)
        Log = Log & "- Client miror lost (" & NewClientCount.ToString & ") " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        WbReset.Mirrorconncli = NewClientCount
        Mirorconopen = NewClientCount
    End Sub

    ''' <summary>
    ''' The caption is copied to Pname first, because message boxes use it as their title. Events of
    ''' the shared helper objects are attached here only once, while the start buttons reuse those
    ''' objects. ReadConfig runs last, after the ports are listed, so a restored port name and
    ''' restart request find the controls filled.
    ''' </summary>
    Private Sub MainFormLoad(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Pname = Me.Text
        IPM = New IPmail.IPmail
        IPM.Version = Application.ProductVersion
        WbReset = New WebRst.WebRst
        WbReset.RunSince = "Server running since : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString
        AddHandler WbReset.RstDem, AddressOf RstReq
        AddHandler Chk1.Plost, AddressOf Dip1Plost
        AddHandler Chk2.Plost, AddressOf Dip2Plost
        AddHandler Strm2.ConnectionLost, AddressOf Strm2Lost
        AddHandler Extracorr.NewEph, AddressOf ExtraCorNewEph
        LedV = New Bitmap(16, 16)
        Lic = TstLic()
        If Lic Then
            label56.Text = "Registered copy"
            label56.ForeColor = Color.Green
        Else
            label56.Text = "Unregistered copy: use limited to 1 hour"
            ' An unregistered copy gets a one-shot limit of 3,600,000 ms, which is 60 × 60 × 1000,
            ' or one hour. When it fires, LimitTick closes the form.
            Dim Limit As New System.Windows.Forms.Timer
            Limit.Interval = 3600000
            AddHandler Limit.Tick, AddressOf LimitTick
            Limit.Start()
        End If
        label57.Text = GetDriveSerial()
        BtnTitle()
        ListPort()
        ReadConfig()
        timer1.Start()
    End Sub

    Private Sub LimitTick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub ExtraCorNewEph(ByVal Dta() As Byte, ByVal Msg As String)
        ' RTCMdec raises NewEph on a thread-pool thread; ExtraCorArData touches controls.
        BeginInvoke(New Rtcm.RTCMdec.Tsend(AddressOf ExtraCorArData), Dta, Msg)
    End Sub

    Private Sub Strm2Lost(ByVal sender As Object)
        ' Raised on the reconnection timer's thread once the tries have run out.
        BeginInvoke(New MethodInvoker(AddressOf Caster2Lost))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke. The caption test matters because, with "Connect"
    ''' showing, Button6Click would try to connect again instead of unlocking the fields.
    ''' </summary>
    Private Sub Caster2Lost()
        Log = Log & "- Caster 2 connection lost " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString & vbNewLine
        If button6.Text = "Close" Then Button6Click(Me, Nothing)
    End Sub

    ' The settings SaveConfig keeps in Utls.cfg, by control name, besides ChkIP and what was running.
    Private ReadOnly CfgFields() As String = {"comboBox1", "comboBox2", "comboBox4", "comboBox3", "textBox17", "comboBox8", "checkBox3",
        "checkBox10", "comboBox13", "textBox18", "comboBox11", "checkBox4", "checkBox11", "textBox21", "numericUpDown1", "checkBox9",
        "textBox16", "textBox15", "textBox13", "textBox14", "textBox12", "textBox11", "comboBox6", "textBox22", "textBox23", "textBox24"}

    ''' <summary>
    ''' Rewrites Utls.cfg from scratch with one Name=Value line per entry. Check boxes are saved as
    ''' True or False, and other controls as their Text, for example "checkBox3=True". Running state
    ''' comes from the ports' IsOpen and the "Close" captions. Controls.Find searches nested
    ''' containers, and the first match is used.
    ''' </summary>
    Private Sub SaveConfig()
        Dim Sout As New FileStream(Application.StartupPath & "\Utls.cfg", FileMode.Create, FileAccess.Write)
        Dim Sou As New StreamWriter(Sout)
        For Each Name As String In CfgFields
            Dim C As Control = Controls.Find(Name, True)(0)
            If TypeOf C Is CheckBox Then
                Sou.WriteLine(Name & "=" & CType(C, CheckBox).Checked.ToString)
            Else
                Sou.WriteLine(Name & "=" & C.Text)
            End If
        Next
        Sou.WriteLine("ChkIP=" & ChkIP.ToString)
        Sou.WriteLine("Serial1=" & serialPort1.IsOpen.ToString)
        Sou.WriteLine("Serial2=" & serialPort2.IsOpen.ToString)
        Sou.WriteLine("DIP1=" & (button9.Text = "Close").ToString)
        Sou.WriteLine("DIP2=" & (button10.Text = "Close").ToString)
        Sou.WriteLine("Mirror=" & (button13.Text = "Close").ToString)
        Sou.Close()
        Sou.Dispose()
        Sout.Dispose()
    End Sub

    ''' <summary>
    ''' Lines are split only at the first "=", so a value may contain "=". For example,
    ''' "textBox14=a=b" gives the value "a=b". Lines without "=" are skipped, and for a repeated key
    ''' the last line wins. Keys missing from the file leave their controls unchanged.
    ''' </summary>
    Private Sub ReadConfig()
        Dim CfgFile As String = Application.StartupPath & "\Utls.cfg"
        If Not File.Exists(CfgFile) Then Return
        Dim Cfg As New Dictionary(Of String, String)
        Dim Sin As New FileStream(CfgFile, FileMode.Open, FileAccess.Read)
        Dim Sis As New StreamReader(Sin)
        Dim Line As String = Sis.ReadLine
        Do Until Line Is Nothing
            Dim Kv() As String = Split(Line, "=", 2)
            If Kv.Length = 2 Then Cfg(Kv(0)) = Kv(1)
            Line = Sis.ReadLine
        Loop
        Sis.Close()
        Sis.Dispose()
        Sin.Dispose()
        ' ReadingCFG stays True only while the controls are assigned. It is cleared before any
        ' service is restarted.
        ReadingCFG = True
        For Each Name As String In CfgFields
            If Cfg.ContainsKey(Name) Then
                Dim C As Control = Controls.Find(Name, True)(0)
                If TypeOf C Is CheckBox Then
                    CType(C, CheckBox).Checked = CBool(Cfg(Name))
                ElseIf TypeOf C Is NumericUpDown Then
                    ' A NumericUpDown is restored through Value, which expects a number. CDec
                    ' converts the saved text.
                    CType(C, NumericUpDown).Value = CDec(Cfg(Name))
                Else
                    C.Text = Cfg(Name)
                End If
            End If
        Next
        ChkIP = IsOn(Cfg, "ChkIP")
        ReadingCFG = False
        ' The form is the sender, so the Direct IP restarts write no log lines (the mirror's does).
        If IsOn(Cfg, "Serial1") Then Button1Click(Me, Nothing)
        If IsOn(Cfg, "Serial2") Then Button2Click(Me, Nothing)
        If IsOn(Cfg, "DIP1") Then Button9Click(Me, Nothing)
        If IsOn(Cfg, "DIP2") Then Button10Click(Me, Nothing)
        If IsOn(Cfg, "Mirror") Then Button13Click(Me, Nothing)
    End Sub

    ''' <summary>True when the settings read hold this key set to True.</summary>
    Private Function IsOn(ByVal Cfg As Dictionary(Of String, String), ByVal Key As String) As Boolean
        ' A missing key gives False without calling CBool. A value that is not a Boolean text
        ' makes CBool raise an exception.
        Return Cfg.ContainsKey(Key) AndAlso CBool(Cfg(Key))
    End Function

    Private Sub Button1Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OpenOrClose(serialPort1, button1, comboBox1, comboBox2)
    End Sub

    Private Sub Button2Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OpenOrClose(serialPort2, button2, comboBox4, comboBox3)
    End Sub

    ''' <summary>
    ''' Opens a channel's serial port with the chosen port name (a typed device path too) and baud
    ''' rate, or closes it.
    ''' </summary>
    Private Sub OpenOrClose(ByVal Port As SerialPort, ByVal Btn As Button, ByVal PortName As ComboBox, ByVal Baud As ComboBox)
        ' An open port is only closed, so its name and rate are changed only while it is closed.
        ' Any failure, including a baud text that is not a number, leaves the caption at "Open"
        ' and the port closed. SaveConfig then records it as closed.
        If Port.IsOpen Then
            Port.Close()
            Btn.Text = "Open"
            Return
        End If
        Try
            Port.PortName = PortName.Text
            Port.BaudRate = CInt(Baud.Text)
            Port.Open()
            Btn.Text = "Close"
        Catch ex As Exception
            MsgBox("Unable to open " & PortName.Text & vbNewLine & ex.Message, MsgBoxStyle.Critical, Pname)
        End Try
    End Sub

    ''' <summary>
    ''' The log is appended to Utls.log on each tick and then cleared, so handlers only ever add to
    ''' the string in memory. A reset request is carried out here, on the UI thread.
    ''' </summary>
    Private Sub Timer1Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Pause Then
            textBox19.AppendText(DataRecSerial)
            DataRecSerial = ""
        End If
        If ResetReq Then
            ResetReq = False
            ResetAllConn()
        End If
        If Log <> "" Then
            Dim Sout As New FileStream(Application.StartupPath & "\Utls.log", FileMode.Append, FileAccess.Write)
            Dim Sou As New StreamWriter(Sout)
            Sou.Write(Log)
            Sou.Close()
            Sou.Dispose()
            Sout.Dispose()
            Log = ""
        End If
    End Sub

    ' Mono never raises SerialPort.DataReceived, so the channels are polled.
    Private Sub Timer3Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Only channel 1 feeds the mirror, so channel 2 passes Nothing.
        Relay(serialPort1, Dip1, Miror, "Channel 1")
        Relay(serialPort2, Dip2, Nothing, "Channel 2")
    End Sub

    ''' <summary>
    ''' Hands what a channel's receiver sent to its Direct IP clients, the mirror (channel 1) and
    ''' caster 2 when it is connected on that channel, and keeps its text for the display.
    ''' </summary>
    Private Sub Relay(ByVal Port As SerialPort, ByVal Dip As DirectIP.DirectIP, ByVal Mirror As DirectIP.DirectIP, ByVal Channel As String)
        ' Read can return fewer bytes than BytesToRead reported. ReDim Preserve cuts the array to
        ' the number actually read. For example, if 120 bytes are reported and 100 are read, Dta
        ' keeps indexes 0 to 99.
        If Not Port.IsOpen OrElse Port.BytesToRead = 0 Then Return
        Dim Dta(Port.BytesToRead - 1) As Byte
        ReDim Preserve Dta(Port.Read(Dta, 0, Dta.Length) - 1)
        If Dip IsNot Nothing Then Dip.SendData(Dta)
        If Mirror IsNot Nothing Then Mirror.SendData(Dta)
        ' Caster 2 receives the bytes only while connected and when comboBox6 holds this channel's
        ' name, for example "Channel 1".
        If button6.Text = "Close" AndAlso comboBox6.Text = Channel Then Strm2.SendCorr(Dta)
        ' ASCII decoding turns each byte above 127 into "?", so the display shows binary data only
        ' roughly. The bytes relayed to clients are not affected.
        DataRecSerial = DataRecSerial & System.Text.Encoding.ASCII.GetString(Dta)
    End Sub

End Class
