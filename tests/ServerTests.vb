Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports JalroRo

''' <summary>UTLS-Server's jobs, through MainForm as the program starts it.</summary>
Public Class ServerTests
    Implements IDisposable
    ReadOnly S As New Stands
    Dim Main As MainForm

    Public Sub New()
        For Each Name As String In {"Utls.cfg", "Utls.log", "Cpy.dat", "utls.lic", "UtExCfg.UTI", "netsh.log", "UtlsCtrl.log"}
            File.Delete(Path.Combine(Stands.Dir, Name))
        Next
        File.WriteAllText(Path.Combine(Stands.Dir, "Cpy.dat"), "rover,x,secret,,,,,True" & vbCrLf & "old,x,pw,,,,,False" & vbCrLf)
        Main = Start()
    End Sub

    Shared Function Start() As MainForm
        Stands.WatchDialogs()
        Start = New MainForm
        Start.Show()
        Application.DoEvents()
    End Function

    Shared Function Ctl(Of T As Control)(Form As Form, Name As String) As T
        Return CType(Form.Controls.Find(Name, True)(0), T)
    End Function

    Sub Click(Name As String)
        Ctl(Of Button)(Main, Name).PerformClick()
        Application.DoEvents()
    End Sub

    Sub Type(Name As String, Text As String)
        Ctl(Of Control)(Main, Name).Text = Text
    End Sub

    ''' <summary>A client of this machine's port; an NTRIP request with user:password when User is given.</summary>
    Shared Function Client(Port As Integer, Optional User As String = Nothing) As Socket
        Dim Skt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Skt.Connect(IPAddress.Loopback, Port)
        If User IsNot Nothing Then Skt.Send(Encoding.ASCII.GetBytes("GET /UTLS HTTP/1.0" & vbCrLf & "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(User)) & vbCrLf & vbCrLf))
        Return Skt
    End Function

    Function Logged() As String
        Assert.True(Stands.WaitFor(Function() File.Exists(Path.Combine(Stands.Dir, "Utls.log"))))
        Return File.ReadAllText(Path.Combine(Stands.Dir, "Utls.log"))
    End Function

    Shared Function Listening(Port As Integer) As Boolean
        Try
            Client(Port).Close()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Shared Function Closed(Skt As Socket) As Boolean
        Skt.ReceiveTimeout = 2000
        Try
            Return Skt.Receive(New Byte(0) {}) = 0
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Main.IsDisposed Then
            For Each Btn As String In {"button9", "button10", "button13", "button6", "button1", "button2"}
                If Ctl(Of Button)(Main, Btn).Text = "Close" Then Click(Btn)
            Next
            Ctl(Of CheckBox)(Main, "checkBox8").Checked = False
            Main.Close()
        End If
        S.Dispose()
    End Sub

    <Fact>
    Public Sub StartsAsAnUnregisteredCopyEvenWithAWrongLicence()
        Assert.Equal("UTLS-Server: Unregistred copy " & vbNewLine & "Use limited to 1 hour", Stands.Dialogs.Single)
        Assert.StartsWith("Unregistered copy", Ctl(Of Label)(Main, "label56").Text)
        Dim Serial As String = Ctl(Of Label)(Main, "label57").Text
        Assert.Matches("^[0-9]+$", Serial)
        Main.Close()

        File.WriteAllText(Path.Combine(Stands.Dir, "utls.lic"), "12345" & vbCrLf)
        Dim Again As MainForm = Start()
        Assert.NotEqual(Color.Green, Ctl(Of Label)(Again, "label56").ForeColor)
        Assert.Equal(Serial, Ctl(Of Label)(Again, "label57").Text)
        Again.Close()
    End Sub

    <Fact>
    Public Sub SavedSettingsAreRestoredAndDirectIPRestartsByItself()
        Dim Port As Integer = Stands.FreePort()
        Type("textBox17", Port.ToString)
        Type("comboBox8", "7")
        Ctl(Of CheckBox)(Main, "checkBox10").Checked = True
        Ctl(Of ComboBox)(Main, "comboBox3").SelectedIndex = 5
        Ctl(Of NumericUpDown)(Main, "numericUpDown1").Value = 9
        Type("textBox14", "UTLS")
        Type("textBox22", "Base 1")
        Click("button9")
        Click("button8")
        Click("button9")
        Main.Close()

        Main = Start()
        Assert.Equal({Port.ToString, "7", "115200", "9", "UTLS", "Base 1"},
                     {"textBox17", "comboBox8", "comboBox3", "numericUpDown1", "textBox14", "textBox22"}.Select(Function(N) Ctl(Of Control)(Main, N).Text))
        Assert.True(Ctl(Of CheckBox)(Main, "checkBox10").Checked)
        Assert.Equal("Close", Ctl(Of Button)(Main, "button9").Text)
        Assert.True(Listening(Port))
    End Sub

    <Fact>
    Public Sub DirectIPServesRawAndNtripClientsWithinItsLimits()
        Dim Port As Integer = Stands.FreePort()
        Type("textBox17", Port.ToString)
        Type("comboBox8", "3")
        Ctl(Of CheckBox)(Main, "checkBox10").Checked = True
        Click("button9")
        Dim Raw As Socket = Client(Port), Rover As Socket = Client(Port, "rover:secret")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Rover, 500))
        Assert.Equal("HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf, Stands.ReadText(Client(Port, "rover:bad")))
        Assert.Equal("HTTP/1.0 401 Unauthorized" & vbCrLf & vbCrLf, Stands.ReadText(Client(Port, "old:pw")))
        Dim Third As Socket = Client(Port)
        Assert.True(Closed(Client(Port)))
        Assert.False(Closed(Third))

        ' NTRIP only: what the channel sends reaches the NTRIP client alone.
        Main.ExtraCorArData({1, 2, 3}, "test")
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, Stands.ReadBytes(Rover, 500))
        Assert.Empty(Stands.ReadBytes(Raw, 500))

        Click("button23")
        Assert.Matches("DIP1 : " & vbNewLine & "127.0.0.1 - 127.0.0.1 - .*" & vbNewLine & "rover - 127.0.0.1 - ", Stands.Dialogs.Last)
        Raw.Send(Encoding.ASCII.GetBytes("$GALLARA,CMD,OFFCHECK,True"))
        Dim Cfg As String = Path.Combine(Stands.Dir, "Utls.cfg")
        Assert.True(Stands.WaitFor(Function() File.Exists(Cfg) AndAlso File.ReadAllText(Cfg).Contains("ChkIP=True")))
        Assert.Contains("firewall set portopening protocol=TCP port=" & Port & " name=", File.ReadAllText(Path.Combine(Stands.Dir, "netsh.log")))
        Assert.True(Stands.WaitFor(Function() Logged().Contains("- New client direct IP Ch.1 (127.0.0.1)(N° 2)")))
        Click("button9")
        Assert.False(Listening(Port))

        Dim Port2 As Integer = Stands.FreePort()
        Type("textBox18", Port2.ToString)
        Click("button10")
        Dim Raw2 As Socket = Client(Port2)
        Assert.True(Stands.WaitFor(Function() Logged().Contains("- New client direct IP Ch.2 (127.0.0.1)(N° 1)")))
        Click("button23")
        Assert.Contains("DIP1 : Not enabled" & vbNewLine & vbNewLine & "DIP2 : " & vbNewLine & "127.0.0.1 - 127.0.0.1 - ", Stands.Dialogs.Last)
        Click("button10")
        Assert.False(Listening(Port2))
        Raw2.Close()
    End Sub

    <Fact>
    Public Sub MirrorServesClientsWithoutAuthentication()
        Dim Port As Integer = Stands.FreePort()
        Type("textBox21", Port.ToString)
        Click("button13")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Client(Port, "anyone:any"), 500))
        Click("button13")
        Assert.False(Listening(Port))
    End Sub

    <Fact>
    Public Sub Caster2ConnectsItsMountAndStaysEditableWhenRefused()
        Dim Port As Integer = S.Caster()
        Type("textBox16", "300.0.0.1")
        Type("textBox15", Port.ToString)
        Type("textBox13", "wrong")
        Type("textBox14", "UTLS")
        Click("button6")
        Assert.Equal("Error: Bad IPPls check and retry", Stands.Dialogs.Last)
        Type("textBox16", "127.0.0.1")
        Click("button6")
        Assert.Contains(Stands.Dialogs, Function(D) D.Contains("Connection refused" & vbCrLf & "ERROR - Bad Password"))
        Assert.Equal("Connect", Ctl(Of Button)(Main, "button6").Text)
        Assert.True(Ctl(Of TextBox)(Main, "textBox16").Enabled)

        Type("textBox13", "srcpwd")
        Click("button6")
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
        Type("comboBox1", S.Pty("ttyUtls1"))
        Click("button1")
        Type("textBox17", Stands.FreePort().ToString)
        Click("button9")
        Type("textBox22", "Base 1")
        Type("textBox23", "admin")
        Type("textBox24", "pw")
        Ctl(Of CheckBox)(Main, "checkBox8").Checked = True
        Using Web As New WebClient
            Dim Page As String = Web.DownloadString("http://127.0.0.1/")
            Assert.Contains("Base 1", Page)
            Assert.Contains("Dip channel 1 : Open", Page)
            Assert.Contains("Dip channel 2 : Closed", Page)
            Assert.Contains("Dip channel 1 : 0/5", Page)
            Assert.Contains("401 Unauthorized", Web.DownloadString("http://127.0.0.1/?Usr=admin&Pwd=bad"))
            Assert.DoesNotContain("Reset all connection", Logged())
            Assert.Contains("Server reset done !", Web.DownloadString("http://127.0.0.1/?Usr=admin&Pwd=pw"))
        End Using
        Assert.True(Stands.WaitFor(Function() Logged().Contains("Reset all connection")))
        Assert.Equal("Close", Ctl(Of Button)(Main, "button9").Text)
    End Sub

    <Fact>
    Public Sub OnlyThePasswordOpensTheUserEditorWhoseUsersDirectIPAccepts()
        Dim Pass As String = "wrong"
        Stands.Answer = Sub(Dialog)
                            Dialog.Controls("textBox1").Text = Pass
                            CType(Dialog.Controls("button1"), Button).PerformClick()
                        End Sub
        Click("button24")
        Assert.True(Stands.WaitFor(Function() Not Application.OpenForms.OfType(Of Cpy).Any))
        Pass = "CHANGE_ME"
        Click("button24")
        Dim Editor As Cpy = Application.OpenForms.OfType(Of Cpy).Single
        Editor.Controls("textBox1").Text = "base,x,n3w,,,,,True"
        CType(Editor.Controls("button1"), Button).PerformClick()
        Editor.Close()

        Dim Port As Integer = Stands.FreePort()
        Type("textBox17", Port.ToString)
        Click("button9")
        Assert.StartsWith("ICY 200 OK", Stands.ReadText(Client(Port, "base:n3w"), 500))
        Assert.StartsWith("HTTP/1.0 401", Stands.ReadText(Client(Port, "rover:secret"), 500))
    End Sub

    <Fact>
    Public Sub TheExternalConfigProgramIsRememberedAndStarted()
        File.WriteAllText(Path.Combine(Stands.Dir, "UtExCfg.UTI"), Path.Combine(Stands.Dir, "UtlsCtrl.exe"))
        Main.Close()
        Main = Start()
        Assert.Equal("UtlsCtrl", Ctl(Of Button)(Main, "button17").Text)
        Click("button17")
        Assert.True(Stands.WaitFor(Function() File.Exists(Path.Combine(Stands.Dir, "UtlsCtrl.log"))))
        For Each P As Process In Process.GetProcessesByName("UtlsCtrl")
            P.Kill()
        Next
    End Sub
End Class
