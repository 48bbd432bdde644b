#Region " Imports "

Imports System.Threading
Imports System.Globalization
Imports System.IO

#End Region

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Controls that the routines below read. checkBox3 and label37 supply the texts used by the
    ''' license routines, and textBox17, textBox18 and textBox21 supply the arguments passed to
    ''' UtlsCtrl.
    ''' </summary>
    Private pictureBox3 As System.Windows.Forms.PictureBox
    Private checkBox9 As System.Windows.Forms.CheckBox
    Private checkBox8 As System.Windows.Forms.CheckBox
    Private textBox22 As System.Windows.Forms.TextBox
    Private textBox23 As System.Windows.Forms.TextBox
    Private textBox24 As System.Windows.Forms.TextBox
    Private button17 As System.Windows.Forms.Button
    Private timer2 As System.Windows.Forms.Timer
    Private label56 As System.Windows.Forms.Label
    Private textBox21 As System.Windows.Forms.TextBox
    Private numericUpDown1 As System.Windows.Forms.NumericUpDown
    Private button13 As System.Windows.Forms.Button
    Private checkBox3 As System.Windows.Forms.CheckBox
    Private button9 As System.Windows.Forms.Button
    Private textBox17 As System.Windows.Forms.TextBox
    Private label37 As System.Windows.Forms.Label
    Private comboBox8 As System.Windows.Forms.ComboBox
    Private button10 As System.Windows.Forms.Button
    Private textBox18 As System.Windows.Forms.TextBox
    Private comboBox11 As System.Windows.Forms.ComboBox
    Private serialPort2 As System.IO.Ports.SerialPort
    Private serialPort1 As System.IO.Ports.SerialPort
    Private comboBox4 As System.Windows.Forms.ComboBox
    Private comboBox3 As System.Windows.Forms.ComboBox
    Private comboBox1 As System.Windows.Forms.ComboBox
    Private comboBox2 As System.Windows.Forms.ComboBox

#Region " Fields "
    Dim IPM As IPmail.IPmail
    ''' <summary>
    ''' Dip1 also carries the corrections that ExtraCorArData forwards, besides its own channel
    ''' data.
    ''' </summary>
    Private WithEvents Dip1 As DirectIP.DirectIP
    Private WithEvents Miror As DirectIP.DirectIP
    Dim LedV As Image
    ''' <summary>
    ''' An in-memory log. Each routine appends text ending in a newline.
    ''' </summary>
    Dim Log As String
    Dim Lic As Boolean
    Private WithEvents WbReset As WebRst.WebRst
    ''' <summary>
    ''' Set by RstReq whenever a reset is requested.
    ''' </summary>
    Dim ResetReq As Boolean
    ''' <summary>
    ''' Set by the OFFCHECK command in MgtCmd and then saved by SaveConfig.
    ''' </summary>
    Dim ChkIP As Boolean
    Dim Pname As String
    ''' <summary>
    ''' While this is True, the baudrate warnings in the ComboBox handlers are not shown.
    ''' </summary>
    Dim ReadingCFG As Boolean
    Dim n As Boolean
    Private WithEvents Dip2 As DirectIP.DirectIP
    Dim Strm2 As New CasterConnection.CasterConn
    Dim Extracorr As New Rtcm.RTCMdec
    Dim Chk1 As New ChkPrt
    Dim Chk2 As New ChkPrt
    Dim Dip1Conopen As Integer
    Dim Dip2Conopen As Integer
    Dim Mirorconopen As Integer
    Dim DataRecSerial As String = ""
    Dim Pause As Boolean
#End Region

#Region " Sub Main "

    ''' <summary>
    ''' Builds the expected license line and compares it with the first line of utls.lic. For each
    ''' index i from 1 to the end of the drive string, the character codes of checkBox3's text and
    ''' the drive string are XORed, and the results are joined as decimal numbers. For example, 'A'
    ''' (65) Xor 'C' (67) gives 2, which adds "2".
    ''' </summary>
    Private Function TstLic() As Boolean
        Dim RegNum As String
        RegNum = checkBox3.Text
        Dim Tstr As String
        Dim Netsn As String = GetDriveSerial()
        Dim Llen As Integer = Netsn.Length
        Tstr = ""
        'Lect. clé USB
        If Netsn = "" Then Return False

        ' Index 0 takes no part in the result. checkBox3's text must be at least as long as the
        ' drive string, or Substring throws.
        For i As Integer = 1 To Llen - 1
            'On fait un ou exclusif bit à bit avec le n° série du disque
            Tstr &= Asc(RegNum.Substring(i, 1)) Xor Asc(Netsn.Substring(i, 1))
        Next
        Dim strfile As String
        strfile = Application.StartupPath & "\utls.lic"
        'Verify line
        If File.Exists(strfile) Then
            Dim FS As FileStream
            FS = New FileStream(strfile, FileMode.Open, FileAccess.Read)
            Dim SR As StreamReader
            SR = New StreamReader(FS)
            Dim line As String = SR.ReadLine
            SR.Close()
            If line = Tstr Then
                Return True
            End If
        Else
            MsgBox("Unregistred copy " & vbNewLine & "Use limited to 1 hour", MsgBoxStyle.Information, Pname)
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Late-bound COM calls on Scripting.FileSystemObject find the drive whose letter equals the
    ''' first character of the executable's path. That drive's serial number is taken as a decimal
    ''' string, and then masked against label37's text by ANDing the character codes at each index
    ''' from 1 up.
    ''' </summary>
    Private Function GetDriveSerial() As String
        Dim MyFso As Object
        Dim DriveCollection As Object
        Dim AdrDevice As String, NetNs As String = ""
        Dim DeviceType As Integer
        '' Scripting.FileSystemObject : ProgID FSO
        MyFso = CreateObject("Scripting.FileSystemObject")
        ' Only the first character of the executable's path is compared. If no drive letter
        ' matches it, NetNs stays "", and the result is "".
        Dim ess As String = Application.ExecutablePath.Substring(0, 1)
        ''Collecte des disques durs
        DriveCollection = MyFso.GetType.InvokeMember("Drives", System.Reflection.BindingFlags.GetProperty, Nothing, MyFso, Nothing)
        ''Boucle sur tous les disques
        Dim y As Object
        For Each y In DriveCollection
            DeviceType = y.GetType.InvokeMember("DriveType", System.Reflection.BindingFlags.GetProperty, Nothing, y, Nothing)

            AdrDevice = DirectCast(y.GetType.InvokeMember("DriveLetter", System.Reflection.BindingFlags.GetProperty, Nothing, y, Nothing), String)
            ''Comparaison avec la lettre du disque de l'application
            If AdrDevice = ess Then
                ''Récupération du numéro de série du disque
                Dim NumSerie As Integer
                ' SerialNumber is a signed Integer, so a serial number can yield a leading "-" in
                ' the string.
                NumSerie = DirectCast(y.GetType.InvokeMember("SerialNumber", System.Reflection.BindingFlags.GetProperty, Nothing, y, Nothing), Integer)
                ''Conversion du numéro de série en chaîne de caractères
                NetNs = NumSerie.ToString

                ''Si le numéro de série du disque est connu

                If Not NetNs = "0" Then
                    Exit For
                Else
                    ' Application.Exit only asks the message loop to end, so the function still
                    ' returns. The string is "0", one character long, so the mask loop does not
                    ' run and the result is "".
                    MsgBox("This USB key can not be used !" & vbNewLine & _
                    "Pls try another key.", MsgBoxStyle.Critical, Pname)
                    Application.Exit()
                    Exit For
                End If
            End If
        Next
        Dim Msk, chain As String
        chain = label37.Text
        Msk = ""
        For i As Integer = 1 To NetNs.Length - 1
            ' Each AND of two codes is appended as a decimal number. For example, '5' (53) And '7'
            ' (55) gives 53, which appends "53".
            Msk &= Asc(chain.Substring(i, 1)) And Asc(NetNs.Substring(i, 1))

        Next
        Return Msk
    End Function

    ''' <summary>
    ''' Sets button17's label to the file name, without extension, found on the first line of
    ''' UtExCfg.UTI. For example, "C:\Tools\Logger.exe" splits on \ and / to give "Logger.exe", then
    ''' on "." to give "Logger". Returns False if the file is missing.
    ''' </summary>
    Private Function BtnTitle() As Boolean
        Dim PathUtExcfg As String
        PathUtExcfg = Application.StartupPath & "\UtExCfg.UTI"
        Dim Fd As FileStream
        Dim Sr As StreamReader
        Dim line As String
        Dim Arrst() As String
        Dim Arin() As String
        Dim Rx As Integer
        If File.Exists(PathUtExcfg) Then
            Fd = New FileStream(PathUtExcfg, FileMode.Open, FileAccess.Read)
            Sr = New StreamReader(Fd)
            line = Sr.ReadLine
            Sr.Close()
            Sr.Dispose()
            Fd.Dispose()
            Arrst = line.Split("\"c, "/"c)
            Rx = Arrst.Length - 1
            Arin = Arrst(Rx).Split(".")
            Button17.Text = Arin(0)
            Return True
        End If
        Return False
    End Function

    Private Function IsRunning(ProcName As String) As Boolean
        Dim Pstate As Boolean = False
        Dim Procs() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
        Dim r As Integer
        For r = 0 To UBound(Procs)
            'Get name of the Process
            Try
                ' Process names carry no ".exe", so ProcName must be given without an extension.
                ' Both sides are upper-cased before they are compared.
                If Procs(r).ProcessName.ToUpper(New CultureInfo("fr-FR", False)) = ProcName.ToUpper Then
                    Pstate = True
                    Exit For
                End If
            Catch ex As InvalidOperationException
                ' Ended since the list was taken: Mono reads the name only now.
            End Try
        Next
        Return Pstate
    End Function

    ''' <summary>
    ''' Starts UtlsCtrl.exe from the program folder only when checkBox9 is checked and UtlsCtrl is
    ''' not already running. Idx 1, 2 or 3 selects which text box supplies the command line, and any
    ''' other value gives an empty argument. When the If is skipped, the function returns Boolean's
    ''' default, False.
    ''' </summary>
    Private Function CtrlChk(Idx As Integer) As Boolean
        If CheckBox9.Checked And Not IsRunning("UtlsCtrl") Then
            Dim ss As String
            ss = ""
            If Idx = 1 Then
                ss = TextBox17.Text
            ElseIf Idx = 2 Then
                ss = TextBox18.Text
            ElseIf Idx = 3 Then
                ss = TextBox21.Text
            End If
            Dim Pt As String
            Dim Pstate As Boolean
            Pt = Application.StartupPath & "\UtlsCtrl.exe"
            Pstate = False
            Try
                Process.Start(Pt, ss)
                Pstate = True
            Catch x As Exception
                Pstate = False
            End Try
            Return Pstate
        End If
    End Function

    ''' <summary>
    ''' Only the first matching process is handled. Kill follows CloseMainWindow straight away
    ''' without waiting for the window to close.
    ''' </summary>
    Private Function Kill(ToKill As String) As Boolean
        Dim Pstate As Boolean = False
        Dim Procs() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
        Dim r As Integer
        For r = 0 To UBound(Procs)
            'Get name of the Process
            Try
                If Procs(r).ProcessName.ToUpper(New CultureInfo("fr-FR", False)) = ToKill.ToUpper Then
                    Procs(r).CloseMainWindow()
                    Procs(r).Kill()
                    Pstate = True
                    Return Pstate
                End If
            Catch ex As InvalidOperationException
                ' Ended since the list was taken: Mono reads the name only now.
            End Try
        Next
        Return Pstate
    End Function

    Private Sub LinkLabel1LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start("http://www.vendor.example/")
    End Sub

    ''' <summary>
    ''' Polls while Timer2 is enabled, which Button15Click turns on. It looks in the Cookies folder
    ''' for the first file that ConTuTil matches. Once that file contains "Accepted", the license
    ''' line is computed as in TstLic and written, the file is checked, the cookie is deleted and
    ''' polling stops.
    ''' </summary>
    Private Sub Timer2Tick(sender As Object, e As EventArgs)
        Dim filepath As String
        filepath = System.Environment.GetFolderPath(Environment.SpecialFolder.Cookies)

        Dim aFiles() As String
        aFiles = Directory.GetFiles(filepath)
        Dim F1 As String
        F1 = Array.Find(aFiles, AddressOf ConTuTil)
        ' Array.Find returns Nothing when no file matches, and in VB Nothing = "" is True, so the
        ' tick does nothing in that case.
        If Not F1 = "" Then
            Dim Fd As FileStream
            Fd = New FileStream(F1, FileMode.Open, FileAccess.Read)
            Dim Rd As StreamReader
            Rd = New StreamReader(Fd)
            Dim sXh As String
            sXh = Rd.ReadToEnd
            If sXh.Contains("Accepted") Then
                Rd.Close()
                Rd.Dispose()
                '' Lecture du numéro du produit
                Dim RegNum As String
                RegNum = CheckBox3.Text

                Dim Tstr As String
                'Lect. clé USB
                Dim Netsn As String
                Netsn = GetDriveSerial()
                Tstr = ""
                Dim i As Integer
                'Création du numéro de licence
                For i = 1 To Netsn.Length - 1
                    'On fait un ou exclusif bit à bit avec le n° série du disque
                    Tstr &= Asc(RegNum.Substring(i, 1)) Xor Asc(Netsn.Substring(i, 1))
                Next

                Dim strfile As String
                strfile = Application.StartupPath & "\Utls.lic"
                Dim FS As FileStream
                ' OpenOrCreate does not truncate, so bytes of a longer old file can remain after
                ' the new text. TstLic reads only the first line, which the new line ending closes
                ' off.
                FS = New FileStream(strfile, FileMode.OpenOrCreate, FileAccess.Write)
                Dim WS As StreamWriter
                WS = New StreamWriter(FS)
                WS.Write(Tstr & vbNewLine)
                WS.Flush()
                WS.Close()
                WS.Dispose()
                If TstLic() Then MsgBox("Registration successful !", MsgBoxStyle.Exclamation, Pname)
                File.Delete(F1)
                Timer2.Enabled = False
                label56.ForeColor = Color.Green
                ' Lic is taken from a fresh TstLic call, which reads back the file just written.
                Lic = TstLic()
            End If
        End If

    End Sub

    Private Function ConTuTil(Cel As String) As Boolean
        If Cel.Contains("sydarix") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The third comma-separated field selects the action. For example, "$X,Y,OFFCHECK,True" sets
    ''' ChkIP to True and saves the configuration. A command with fewer than three fields makes
    ''' Fields(2) throw, and an unknown keyword does nothing.
    ''' </summary>
    Private Sub MgtCmd(Cmd As String)
        Dim Fields() As String
        Fields = Split(Cmd, ",")
        Dim r As String
        r = Fields(2)
        Select Case r
            Case "OFFCHECK"
                ChkIP = CBool(Fields(3))
                SaveConfig()
            Case "NEWVER"
                IPM.TestVersion()
        End Select
    End Sub

    Private Sub Button15Click(sender As Object, e As EventArgs)
        System.Diagnostics.Process.Start("http://www.activation.example/register.html")
        Timer2.Enabled = True
    End Sub

    ''' <summary>
    ''' Checking the box opens TCP port 80 in the firewall, locks the credential boxes, passes the
    ''' server settings and starts the web reset server. If StartSvr fails, unchecking the box
    ''' re-enters this handler with Checked False, which unlocks the boxes and stops the server.
    ''' </summary>
    Private Sub CheckBox8CheckedChanged(sender As Object, e As EventArgs)
        If CheckBox8.Checked Then
            Dim Frw As New XPFireWall
            Frw.SetPort(XPFireWall.Protocol.TCP, 80, XPFireWall.Mode.Enable, XPFireWall.Scope.All, Application.ProductName)
            TextBox22.Enabled = False
            TextBox23.Enabled = False
            TextBox24.Enabled = False
            WbReset.ServeurName = TextBox22.Text
            WbReset.User = TextBox23.Text
            WbReset.Password = TextBox24.Text
            ' CInt throws if a combo box text is not numeric, and the server is then not started.
            WbReset.channel1MaxCli = CInt(ComboBox8.Text)
            WbReset.channel2MaxCli = CInt(ComboBox11.Text)
            WbReset.MirrorMaxCli = CType(numericUpDown1.Value, Integer)
            If Not WbReset.StartSvr Then
                CheckBox8.Checked = False
            End If

        Else
            TextBox22.Enabled = True
            TextBox23.Enabled = True
            TextBox24.Enabled = True


            ' Errors are ignored here, for example when the server was never started.
            Try
                WbReset.StopServer()
            Catch
            End Try

        End If
    End Sub

    Private Sub RstReq(sender As Object, Fm As String)
        ResetReq = True
    End Sub

    ''' <summary>
    ''' Each connection whose button reads "Close" is toggled off and back on with a 2.5 s pause,
    ''' and the serial ports are closed and reopened around those clicks. The pauses block the UI
    ''' thread, so with all three connections open the call takes at least 7.5 s.
    ''' </summary>
    Private Function ResetAllConn() As Boolean
        Dim e As EventArgs = Nothing
        If button9.Text = "Close" Then
            Button9Click(Me, e)
            serialPort1.Close()
            Application.DoEvents()
            Thread.Sleep(2500)
            Button9Click(Me, e)
            serialPort1.Open()
            Application.DoEvents()
        End If
        If button10.Text = "Close" Then
            Button10Click(Me, e)
            serialPort2.Close()
            Application.DoEvents()
            Thread.Sleep(2500)
            Button10Click(Me, e)
            serialPort2.Open()
            Application.DoEvents()
        End If
        If button13.Text = "Close" Then
            Button13Click(Me, e)
            Application.DoEvents()
            Thread.Sleep(2500)
            Button13Click(Me, e)
            Application.DoEvents()
        End If
        Log &= "Reset all connection " & Now.ToShortDateString & " " & Now.ToLongTimeString & vbNewLine
        Return True
    End Function

    Private Sub ListPort()
        Dim a() As String
        a = System.IO.Ports.SerialPort.GetPortNames()
        ' Both lists are cleared first, so repeated calls do not add duplicate port names.
        comboBox1.Items.Clear()
        comboBox4.Items.Clear()
        Dim i As Integer
        For i = 0 To a.Length - 1

            comboBox1.Items.Add(a(i))
            comboBox4.Items.Add(a(i))
        Next
    End Sub

    Private Sub ComboBox2SelectedIndexChanged(sender As Object, e As EventArgs)
        If comboBox2.Text = "230400" And Not ReadingCFG Then MsgBox("Make sure 230400 is supported by your hardware" & vbNewLine & _
            "Otherwise please use a lower baudrate", MsgBoxStyle.Information, Pname)
    End Sub

    Private Sub ComboBox3SelectedIndexChanged(sender As Object, e As EventArgs)
        If comboBox3.Text = "230400" And Not ReadingCFG Then MsgBox("Make sure 230400Bps is supported by your hardware" & vbNewLine & _
            "Otherwise please use a lower baudrate", MsgBoxStyle.Information, Pname)
    End Sub

    ''' <summary>
    ''' A watchdog on any single channel resets all three connections, not only its own.
    ''' </summary>
    Private Sub Dip1Plost(sender As Object)
        Log &= "RESET DIP1 ON WATCHDOG REQUEST !  " & Now.ToString & vbNewLine & _
            "=====================" & vbNewLine
        ResetAllConn()
    End Sub

    Private Sub Dip2Plost(sender As Object)
        Log &= "RESET DIP2 ON WATCHDOG REQUEST !  " & Now.ToString & vbNewLine & _
            "=====================" & vbNewLine
        ResetAllConn()
    End Sub

    Private Sub MirPlost(sender As Object)
        Log &= "RESET Miror ON WATCHDOG REQUEST !  " & Now.ToString & vbNewLine & _
            "=====================" & vbNewLine
        ResetAllConn()
    End Sub

    Public Sub Button24Click(sender As Object, e As EventArgs)
        Dim CCopy As New Cpy
        ' The form is shown modeless, and its Load handler asks for the password before any users
        ' are shown.
        CCopy.Show()
    End Sub

    Public Sub ExtraCorArData(Dta() As Byte, Msg As String)
        ' The lamp is set on every call, including calls that only carry a message.
        PictureBox3.Image = LedV
        If Dta IsNot Nothing Then
            ' Exceptions are ignored, for example when Dip1 has not been created yet, so the
            ' message is still logged.
            Try
                Dip1.SendData(Dta)
            Catch
            End Try
            Log &= Now.ToLongTimeString & " New Eph received " & vbNewLine
            Log &= Msg & vbNewLine
        Else
            Log &= Msg & vbNewLine
        End If
    End Sub

#End Region

End Class
