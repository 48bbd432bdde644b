<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm

    Private components As System.ComponentModel.IContainer
    Private label1 As System.Windows.Forms.Label
    Private label2 As System.Windows.Forms.Label
    Private label3 As System.Windows.Forms.Label
    Private label4 As System.Windows.Forms.Label
    Private label5 As System.Windows.Forms.Label
    Private label6 As System.Windows.Forms.Label
    Private label7 As System.Windows.Forms.Label
    Private label8 As System.Windows.Forms.Label
    Private label9 As System.Windows.Forms.Label
    Private label10 As System.Windows.Forms.Label
    Private label11 As System.Windows.Forms.Label
    Private label12 As System.Windows.Forms.Label
    Private label13 As System.Windows.Forms.Label
    Private label14 As System.Windows.Forms.Label
    Private label15 As System.Windows.Forms.Label
    Private label16 As System.Windows.Forms.Label
    Private label17 As System.Windows.Forms.Label
    Private button1 As System.Windows.Forms.Button
    Private button2 As System.Windows.Forms.Button
    Private label46 As System.Windows.Forms.Label
    Private checkBox10 As System.Windows.Forms.CheckBox
    Private comboBox13 As System.Windows.Forms.ComboBox
    Private label47 As System.Windows.Forms.Label
    Private checkBox4 As System.Windows.Forms.CheckBox
    Private checkBox11 As System.Windows.Forms.CheckBox
    Private label45 As System.Windows.Forms.Label
    Private textBox16 As System.Windows.Forms.TextBox
    Private textBox15 As System.Windows.Forms.TextBox
    Private textBox13 As System.Windows.Forms.TextBox
    Private textBox14 As System.Windows.Forms.TextBox
    Private textBox12 As System.Windows.Forms.TextBox
    Private textBox11 As System.Windows.Forms.TextBox
    Private comboBox6 As System.Windows.Forms.ComboBox
    Private button6 As System.Windows.Forms.Button
    Private comboBox12 As System.Windows.Forms.ComboBox
    Private radioButton1 As System.Windows.Forms.RadioButton
    Private radioButton2 As System.Windows.Forms.RadioButton
    Private button11 As System.Windows.Forms.Button
    Private button16 As System.Windows.Forms.Button
    Private button12 As System.Windows.Forms.Button
    Private button22 As System.Windows.Forms.Button
    Private textBox19 As System.Windows.Forms.TextBox
    Private label57 As System.Windows.Forms.Label
    Private button21 As System.Windows.Forms.Button
    Private button14 As System.Windows.Forms.Button
    Private button15 As System.Windows.Forms.Button
    Private button7 As System.Windows.Forms.Button
    Private button8 As System.Windows.Forms.Button
    Private button18 As System.Windows.Forms.Button
    Private button23 As System.Windows.Forms.Button
    Private button24 As System.Windows.Forms.Button
    Private linkLabel1 As System.Windows.Forms.LinkLabel
    Private openFileDialog1 As System.Windows.Forms.OpenFileDialog
    Private imageList1 As System.Windows.Forms.ImageList
    Private timer1 As System.Windows.Forms.Timer
    Private timer3 As System.Windows.Forms.Timer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '''
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.label1 = New System.Windows.Forms.Label
        Me.label2 = New System.Windows.Forms.Label
        Me.label3 = New System.Windows.Forms.Label
        Me.label4 = New System.Windows.Forms.Label
        Me.label5 = New System.Windows.Forms.Label
        Me.label6 = New System.Windows.Forms.Label
        Me.label7 = New System.Windows.Forms.Label
        Me.label8 = New System.Windows.Forms.Label
        Me.label9 = New System.Windows.Forms.Label
        Me.label10 = New System.Windows.Forms.Label
        Me.label11 = New System.Windows.Forms.Label
        Me.label12 = New System.Windows.Forms.Label
        Me.label13 = New System.Windows.Forms.Label
        Me.label14 = New System.Windows.Forms.Label
        Me.label15 = New System.Windows.Forms.Label
        Me.label16 = New System.Windows.Forms.Label
        Me.label17 = New System.Windows.Forms.Label
        Me.comboBox1 = New System.Windows.Forms.ComboBox
        Me.comboBox2 = New System.Windows.Forms.ComboBox
        Me.button1 = New System.Windows.Forms.Button
        Me.comboBox4 = New System.Windows.Forms.ComboBox
        Me.comboBox3 = New System.Windows.Forms.ComboBox
        Me.button2 = New System.Windows.Forms.Button
        Me.label46 = New System.Windows.Forms.Label
        Me.textBox17 = New System.Windows.Forms.TextBox
        Me.label37 = New System.Windows.Forms.Label
        Me.comboBox8 = New System.Windows.Forms.ComboBox
        Me.button9 = New System.Windows.Forms.Button
        Me.checkBox3 = New System.Windows.Forms.CheckBox
        Me.checkBox10 = New System.Windows.Forms.CheckBox
        Me.comboBox13 = New System.Windows.Forms.ComboBox
        Me.label47 = New System.Windows.Forms.Label
        Me.textBox18 = New System.Windows.Forms.TextBox
        Me.comboBox11 = New System.Windows.Forms.ComboBox
        Me.button10 = New System.Windows.Forms.Button
        Me.checkBox4 = New System.Windows.Forms.CheckBox
        Me.checkBox11 = New System.Windows.Forms.CheckBox
        Me.textBox21 = New System.Windows.Forms.TextBox
        Me.numericUpDown1 = New System.Windows.Forms.NumericUpDown
        Me.button13 = New System.Windows.Forms.Button
        Me.checkBox9 = New System.Windows.Forms.CheckBox
        Me.label45 = New System.Windows.Forms.Label
        Me.textBox16 = New System.Windows.Forms.TextBox
        Me.textBox15 = New System.Windows.Forms.TextBox
        Me.textBox13 = New System.Windows.Forms.TextBox
        Me.textBox14 = New System.Windows.Forms.TextBox
        Me.textBox12 = New System.Windows.Forms.TextBox
        Me.textBox11 = New System.Windows.Forms.TextBox
        Me.comboBox6 = New System.Windows.Forms.ComboBox
        Me.button6 = New System.Windows.Forms.Button
        Me.checkBox8 = New System.Windows.Forms.CheckBox
        Me.textBox22 = New System.Windows.Forms.TextBox
        Me.textBox23 = New System.Windows.Forms.TextBox
        Me.textBox24 = New System.Windows.Forms.TextBox
        Me.comboBox12 = New System.Windows.Forms.ComboBox
        Me.radioButton1 = New System.Windows.Forms.RadioButton
        Me.radioButton2 = New System.Windows.Forms.RadioButton
        Me.button11 = New System.Windows.Forms.Button
        Me.button16 = New System.Windows.Forms.Button
        Me.button12 = New System.Windows.Forms.Button
        Me.button22 = New System.Windows.Forms.Button
        Me.textBox19 = New System.Windows.Forms.TextBox
        Me.label56 = New System.Windows.Forms.Label
        Me.label57 = New System.Windows.Forms.Label
        Me.button21 = New System.Windows.Forms.Button
        Me.button14 = New System.Windows.Forms.Button
        Me.button15 = New System.Windows.Forms.Button
        Me.button7 = New System.Windows.Forms.Button
        Me.button8 = New System.Windows.Forms.Button
        Me.button17 = New System.Windows.Forms.Button
        Me.button18 = New System.Windows.Forms.Button
        Me.button23 = New System.Windows.Forms.Button
        Me.button24 = New System.Windows.Forms.Button
        Me.linkLabel1 = New System.Windows.Forms.LinkLabel
        Me.pictureBox3 = New System.Windows.Forms.PictureBox
        Me.serialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.serialPort2 = New System.IO.Ports.SerialPort(Me.components)
        Me.openFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.imageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'imageList1: blank placeholders (2 running, 3 paused)
        '
        Me.imageList1.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.imageList1.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.imageList1.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.imageList1.Images.Add(New System.Drawing.Bitmap(16, 16))
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(10, 13)
        Me.label1.Name = "label1"
        Me.label1.Text = "Channel 1 :"
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(10, 41)
        Me.label2.Name = "label2"
        Me.label2.Text = "Channel 2 :"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(10, 98)
        Me.label3.Name = "label3"
        Me.label3.Text = "Port :"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(10, 149)
        Me.label4.Name = "label4"
        Me.label4.Text = "Extra corr. :"
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(10, 203)
        Me.label5.Name = "label5"
        Me.label5.Text = "Port :"
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Location = New System.Drawing.Point(120, 203)
        Me.label6.Name = "label6"
        Me.label6.Text = "Max. clients :"
        '
        'label7
        '
        Me.label7.AutoSize = True
        Me.label7.Location = New System.Drawing.Point(10, 262)
        Me.label7.Name = "label7"
        Me.label7.Text = "Mirror port :"
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(120, 262)
        Me.label8.Name = "label8"
        Me.label8.Text = "Max. clients :"
        '
        'label9
        '
        Me.label9.AutoSize = True
        Me.label9.Location = New System.Drawing.Point(10, 341)
        Me.label9.Name = "label9"
        Me.label9.Text = "Caster IP :"
        '
        'label10
        '
        Me.label10.AutoSize = True
        Me.label10.Location = New System.Drawing.Point(205, 341)
        Me.label10.Name = "label10"
        Me.label10.Text = "Port :"
        '
        'label11
        '
        Me.label11.AutoSize = True
        Me.label11.Location = New System.Drawing.Point(10, 365)
        Me.label11.Name = "label11"
        Me.label11.Text = "Password :"
        '
        'label12
        '
        Me.label12.AutoSize = True
        Me.label12.Location = New System.Drawing.Point(205, 365)
        Me.label12.Name = "label12"
        Me.label12.Text = "Mount :"
        '
        'label13
        '
        Me.label13.AutoSize = True
        Me.label13.Location = New System.Drawing.Point(10, 389)
        Me.label13.Name = "label13"
        Me.label13.Text = "Delay (s) :"
        '
        'label14
        '
        Me.label14.AutoSize = True
        Me.label14.Location = New System.Drawing.Point(130, 389)
        Me.label14.Name = "label14"
        Me.label14.Text = "Tries :"
        '
        'label15
        '
        Me.label15.AutoSize = True
        Me.label15.Location = New System.Drawing.Point(10, 447)
        Me.label15.Name = "label15"
        Me.label15.Text = "Server name :"
        '
        'label16
        '
        Me.label16.AutoSize = True
        Me.label16.Location = New System.Drawing.Point(205, 447)
        Me.label16.Name = "label16"
        Me.label16.Text = "User :"
        '
        'label17
        '
        Me.label17.AutoSize = True
        Me.label17.Location = New System.Drawing.Point(190, 471)
        Me.label17.Name = "label17"
        Me.label17.Text = "Password :"
        '
        'comboBox1
        '
        Me.comboBox1.Location = New System.Drawing.Point(110, 10)
        Me.comboBox1.Name = "comboBox1"
        Me.comboBox1.Size = New System.Drawing.Size(150, 21)
        '
        'comboBox2
        '
        Me.comboBox2.Location = New System.Drawing.Point(265, 10)
        Me.comboBox2.Name = "comboBox2"
        Me.comboBox2.Size = New System.Drawing.Size(80, 21)
        Me.comboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBox2.Items.AddRange(New Object() {"4800", "9600", "19200", "38400", "57600", "115200", "230400"})
        Me.comboBox2.SelectedIndex = 3
        AddHandler Me.comboBox2.SelectedIndexChanged, AddressOf Me.ComboBox2SelectedIndexChanged
        '
        'button1
        '
        Me.button1.Location = New System.Drawing.Point(350, 9)
        Me.button1.Name = "button1"
        Me.button1.Size = New System.Drawing.Size(70, 23)
        Me.button1.Text = "Open"
        AddHandler Me.button1.Click, AddressOf Me.Button1Click
        '
        'comboBox4
        '
        Me.comboBox4.Location = New System.Drawing.Point(110, 38)
        Me.comboBox4.Name = "comboBox4"
        Me.comboBox4.Size = New System.Drawing.Size(150, 21)
        '
        'comboBox3
        '
        Me.comboBox3.Location = New System.Drawing.Point(265, 38)
        Me.comboBox3.Name = "comboBox3"
        Me.comboBox3.Size = New System.Drawing.Size(80, 21)
        Me.comboBox3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBox3.Items.AddRange(New Object() {"4800", "9600", "19200", "38400", "57600", "115200", "230400"})
        Me.comboBox3.SelectedIndex = 3
        AddHandler Me.comboBox3.SelectedIndexChanged, AddressOf Me.ComboBox3SelectedIndexChanged
        '
        'button2
        '
        Me.button2.Location = New System.Drawing.Point(350, 37)
        Me.button2.Name = "button2"
        Me.button2.Size = New System.Drawing.Size(70, 23)
        Me.button2.Text = "Open"
        AddHandler Me.button2.Click, AddressOf Me.Button2Click
        '
        'label46
        '
        Me.label46.Location = New System.Drawing.Point(10, 75)
        Me.label46.Name = "label46"
        Me.label46.Size = New System.Drawing.Size(200, 16)
        Me.label46.Text = "Direct IP ch.1"
        Me.label46.Enabled = False
        '
        'textBox17
        '
        Me.textBox17.Location = New System.Drawing.Point(50, 95)
        Me.textBox17.Name = "textBox17"
        Me.textBox17.Size = New System.Drawing.Size(60, 20)
        Me.textBox17.Text = "10001"
        '
        'label37
        '
        Me.label37.Location = New System.Drawing.Point(120, 98)
        Me.label37.Name = "label37"
        Me.label37.Size = New System.Drawing.Size(85, 16)
        Me.label37.Text = "Max. clients :"
        '
        'comboBox8
        '
        Me.comboBox8.Location = New System.Drawing.Point(205, 95)
        Me.comboBox8.Name = "comboBox8"
        Me.comboBox8.Size = New System.Drawing.Size(50, 21)
        Me.comboBox8.Items.AddRange(New Object() {"1", "2", "5", "10", "20"})
        Me.comboBox8.Text = "5"
        '
        'button9
        '
        Me.button9.Location = New System.Drawing.Point(350, 94)
        Me.button9.Name = "button9"
        Me.button9.Size = New System.Drawing.Size(70, 23)
        Me.button9.Text = "Start"
        AddHandler Me.button9.Click, AddressOf Me.Button9Click
        '
        'checkBox3
        '
        Me.checkBox3.Location = New System.Drawing.Point(10, 120)
        Me.checkBox3.Name = "checkBox3"
        Me.checkBox3.Size = New System.Drawing.Size(200, 20)
        Me.checkBox3.Text = "Accept commands from clients"
        '
        'checkBox10
        '
        Me.checkBox10.Location = New System.Drawing.Point(215, 120)
        Me.checkBox10.Name = "checkBox10"
        Me.checkBox10.Size = New System.Drawing.Size(100, 20)
        Me.checkBox10.Text = "NTRIP only"
        '
        'comboBox13
        '
        Me.comboBox13.Location = New System.Drawing.Point(120, 146)
        Me.comboBox13.Name = "comboBox13"
        Me.comboBox13.Size = New System.Drawing.Size(180, 21)
        Me.comboBox13.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBox13.Items.AddRange(New Object() {"None", "RTCM3EPH01", "RTCM3EPH", "Other source"})
        Me.comboBox13.SelectedIndex = 0
        '
        'label47
        '
        Me.label47.Location = New System.Drawing.Point(10, 180)
        Me.label47.Name = "label47"
        Me.label47.Size = New System.Drawing.Size(200, 16)
        Me.label47.Text = "Direct IP ch.2"
        Me.label47.Enabled = False
        '
        'textBox18
        '
        Me.textBox18.Location = New System.Drawing.Point(50, 200)
        Me.textBox18.Name = "textBox18"
        Me.textBox18.Size = New System.Drawing.Size(60, 20)
        Me.textBox18.Text = "10002"
        '
        'comboBox11
        '
        Me.comboBox11.Location = New System.Drawing.Point(205, 200)
        Me.comboBox11.Name = "comboBox11"
        Me.comboBox11.Size = New System.Drawing.Size(50, 21)
        Me.comboBox11.Items.AddRange(New Object() {"1", "2", "5", "10", "20"})
        Me.comboBox11.Text = "5"
        '
        'button10
        '
        Me.button10.Location = New System.Drawing.Point(350, 199)
        Me.button10.Name = "button10"
        Me.button10.Size = New System.Drawing.Size(70, 23)
        Me.button10.Text = "Start"
        AddHandler Me.button10.Click, AddressOf Me.Button10Click
        '
        'checkBox4
        '
        Me.checkBox4.Location = New System.Drawing.Point(10, 225)
        Me.checkBox4.Name = "checkBox4"
        Me.checkBox4.Size = New System.Drawing.Size(200, 20)
        Me.checkBox4.Text = "Accept commands from clients"
        '
        'checkBox11
        '
        Me.checkBox11.Location = New System.Drawing.Point(215, 225)
        Me.checkBox11.Name = "checkBox11"
        Me.checkBox11.Size = New System.Drawing.Size(100, 20)
        Me.checkBox11.Text = "NTRIP only"
        '
        'textBox21
        '
        Me.textBox21.Location = New System.Drawing.Point(80, 259)
        Me.textBox21.Name = "textBox21"
        Me.textBox21.Size = New System.Drawing.Size(40, 20)
        Me.textBox21.Text = "10003"
        '
        'numericUpDown1
        '
        Me.numericUpDown1.Location = New System.Drawing.Point(205, 259)
        Me.numericUpDown1.Name = "numericUpDown1"
        Me.numericUpDown1.Size = New System.Drawing.Size(50, 20)
        Me.numericUpDown1.Minimum = 1
        Me.numericUpDown1.Value = 5
        '
        'button13
        '
        Me.button13.Location = New System.Drawing.Point(350, 258)
        Me.button13.Name = "button13"
        Me.button13.Size = New System.Drawing.Size(70, 23)
        Me.button13.Text = "Start"
        AddHandler Me.button13.Click, AddressOf Me.Button13Click
        '
        'checkBox9
        '
        Me.checkBox9.Location = New System.Drawing.Point(10, 284)
        Me.checkBox9.Name = "checkBox9"
        Me.checkBox9.Size = New System.Drawing.Size(200, 20)
        Me.checkBox9.Text = "Start UtlsCtrl"
        '
        'label45
        '
        Me.label45.Location = New System.Drawing.Point(10, 318)
        Me.label45.Name = "label45"
        Me.label45.Size = New System.Drawing.Size(300, 16)
        Me.label45.Text = "Caster 2: "
        Me.label45.Enabled = False
        '
        'textBox16
        '
        Me.textBox16.Location = New System.Drawing.Point(80, 338)
        Me.textBox16.Name = "textBox16"
        Me.textBox16.Size = New System.Drawing.Size(120, 20)
        '
        'textBox15
        '
        Me.textBox15.Location = New System.Drawing.Point(250, 338)
        Me.textBox15.Name = "textBox15"
        Me.textBox15.Size = New System.Drawing.Size(60, 20)
        Me.textBox15.Text = "2101"
        '
        'textBox13
        '
        Me.textBox13.Location = New System.Drawing.Point(80, 362)
        Me.textBox13.Name = "textBox13"
        Me.textBox13.Size = New System.Drawing.Size(120, 20)
        Me.textBox13.UseSystemPasswordChar = True
        '
        'textBox14
        '
        Me.textBox14.Location = New System.Drawing.Point(250, 362)
        Me.textBox14.Name = "textBox14"
        Me.textBox14.Size = New System.Drawing.Size(90, 20)
        '
        'textBox12
        '
        Me.textBox12.Location = New System.Drawing.Point(80, 386)
        Me.textBox12.Name = "textBox12"
        Me.textBox12.Size = New System.Drawing.Size(40, 20)
        Me.textBox12.Text = "10"
        '
        'textBox11
        '
        Me.textBox11.Location = New System.Drawing.Point(195, 386)
        Me.textBox11.Name = "textBox11"
        Me.textBox11.Size = New System.Drawing.Size(40, 20)
        Me.textBox11.Text = "3"
        '
        'comboBox6
        '
        Me.comboBox6.Location = New System.Drawing.Point(250, 386)
        Me.comboBox6.Name = "comboBox6"
        Me.comboBox6.Size = New System.Drawing.Size(90, 21)
        Me.comboBox6.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBox6.Items.AddRange(New Object() {"Channel 1", "Channel 2"})
        Me.comboBox6.SelectedIndex = 0
        '
        'button6
        '
        Me.button6.Location = New System.Drawing.Point(350, 361)
        Me.button6.Name = "button6"
        Me.button6.Size = New System.Drawing.Size(70, 23)
        Me.button6.Text = "Connect"
        AddHandler Me.button6.Click, AddressOf Me.Button6Click
        '
        'checkBox8
        '
        Me.checkBox8.Location = New System.Drawing.Point(10, 420)
        Me.checkBox8.Name = "checkBox8"
        Me.checkBox8.Size = New System.Drawing.Size(200, 20)
        Me.checkBox8.Text = "Web reset"
        AddHandler Me.checkBox8.CheckedChanged, AddressOf Me.CheckBox8CheckedChanged
        '
        'textBox22
        '
        Me.textBox22.Location = New System.Drawing.Point(90, 444)
        Me.textBox22.Name = "textBox22"
        Me.textBox22.Size = New System.Drawing.Size(100, 20)
        '
        'textBox23
        '
        Me.textBox23.Location = New System.Drawing.Point(250, 444)
        Me.textBox23.Name = "textBox23"
        Me.textBox23.Size = New System.Drawing.Size(90, 20)
        Me.textBox23.Text = "Utls"
        '
        'textBox24
        '
        Me.textBox24.Location = New System.Drawing.Point(250, 468)
        Me.textBox24.Name = "textBox24"
        Me.textBox24.Size = New System.Drawing.Size(90, 20)
        Me.textBox24.Text = "Utls"
        Me.textBox24.UseSystemPasswordChar = True
        '
        'comboBox12
        '
        Me.comboBox12.Location = New System.Drawing.Point(430, 10)
        Me.comboBox12.Name = "comboBox12"
        Me.comboBox12.Size = New System.Drawing.Size(250, 21)
        '
        'radioButton1
        '
        Me.radioButton1.Location = New System.Drawing.Point(690, 10)
        Me.radioButton1.Name = "radioButton1"
        Me.radioButton1.Size = New System.Drawing.Size(55, 20)
        Me.radioButton1.Text = "Ch.1"
        Me.radioButton1.Checked = True
        '
        'radioButton2
        '
        Me.radioButton2.Location = New System.Drawing.Point(745, 10)
        Me.radioButton2.Name = "radioButton2"
        Me.radioButton2.Size = New System.Drawing.Size(55, 20)
        Me.radioButton2.Text = "Ch.2"
        '
        'button11
        '
        Me.button11.Location = New System.Drawing.Point(430, 37)
        Me.button11.Name = "button11"
        Me.button11.Size = New System.Drawing.Size(75, 23)
        Me.button11.Text = "Send"
        AddHandler Me.button11.Click, AddressOf Me.Button11Click
        '
        'button16
        '
        Me.button16.Location = New System.Drawing.Point(510, 37)
        Me.button16.Name = "button16"
        Me.button16.Size = New System.Drawing.Size(75, 23)
        Me.button16.Text = "Script"
        AddHandler Me.button16.Click, AddressOf Me.Button16Click
        '
        'button12
        '
        Me.button12.Location = New System.Drawing.Point(590, 37)
        Me.button12.Name = "button12"
        Me.button12.Size = New System.Drawing.Size(75, 23)
        Me.button12.Text = "Clear"
        AddHandler Me.button12.Click, AddressOf Me.Button12Click
        '
        'button22
        '
        Me.button22.Location = New System.Drawing.Point(670, 37)
        Me.button22.Name = "button22"
        Me.button22.Size = New System.Drawing.Size(30, 23)
        Me.button22.Image = Me.imageList1.Images(2)
        AddHandler Me.button22.Click, AddressOf Me.Button22Click
        '
        'textBox19
        '
        Me.textBox19.Location = New System.Drawing.Point(430, 66)
        Me.textBox19.Name = "textBox19"
        Me.textBox19.Size = New System.Drawing.Size(410, 300)
        Me.textBox19.Multiline = True
        Me.textBox19.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.textBox19.Enabled = False
        '
        'label56
        '
        Me.label56.Location = New System.Drawing.Point(430, 380)
        Me.label56.Name = "label56"
        Me.label56.Size = New System.Drawing.Size(200, 16)
        '
        'label57
        '
        Me.label57.Location = New System.Drawing.Point(430, 403)
        Me.label57.Name = "label57"
        Me.label57.Size = New System.Drawing.Size(200, 16)
        '
        'button21
        '
        Me.button21.Location = New System.Drawing.Point(640, 399)
        Me.button21.Name = "button21"
        Me.button21.Size = New System.Drawing.Size(75, 23)
        Me.button21.Text = "Copy"
        AddHandler Me.button21.Click, AddressOf Me.Button21Click
        '
        'button14
        '
        Me.button14.Location = New System.Drawing.Point(430, 428)
        Me.button14.Name = "button14"
        Me.button14.Size = New System.Drawing.Size(75, 23)
        Me.button14.Text = "Buy"
        AddHandler Me.button14.Click, AddressOf Me.Button14Click
        '
        'button15
        '
        Me.button15.Location = New System.Drawing.Point(510, 428)
        Me.button15.Name = "button15"
        Me.button15.Size = New System.Drawing.Size(75, 23)
        Me.button15.Text = "Register"
        AddHandler Me.button15.Click, AddressOf Me.Button15Click
        '
        'button7
        '
        Me.button7.Location = New System.Drawing.Point(430, 468)
        Me.button7.Name = "button7"
        Me.button7.Size = New System.Drawing.Size(75, 23)
        Me.button7.Text = "About"
        AddHandler Me.button7.Click, AddressOf Me.Button7Click
        '
        'button8
        '
        Me.button8.Location = New System.Drawing.Point(510, 468)
        Me.button8.Name = "button8"
        Me.button8.Size = New System.Drawing.Size(75, 23)
        Me.button8.Text = "Save"
        AddHandler Me.button8.Click, AddressOf Me.Button8Click
        '
        'button17
        '
        Me.button17.Location = New System.Drawing.Point(590, 468)
        Me.button17.Name = "button17"
        Me.button17.Size = New System.Drawing.Size(75, 23)
        Me.button17.Text = "Config"
        AddHandler Me.button17.Click, AddressOf Me.Button17Click
        '
        'button18
        '
        Me.button18.Location = New System.Drawing.Point(670, 468)
        Me.button18.Name = "button18"
        Me.button18.Size = New System.Drawing.Size(75, 23)
        Me.button18.Text = "Log"
        AddHandler Me.button18.Click, AddressOf Me.Button18Click
        '
        'button23
        '
        Me.button23.Location = New System.Drawing.Point(750, 468)
        Me.button23.Name = "button23"
        Me.button23.Size = New System.Drawing.Size(75, 23)
        Me.button23.Text = "Clients"
        AddHandler Me.button23.Click, AddressOf Me.Button23Click
        '
        'button24
        '
        Me.button24.Location = New System.Drawing.Point(430, 498)
        Me.button24.Name = "button24"
        Me.button24.Size = New System.Drawing.Size(75, 23)
        Me.button24.Text = "Users"
        AddHandler Me.button24.Click, AddressOf Me.Button24Click
        '
        'linkLabel1
        '
        Me.linkLabel1.Location = New System.Drawing.Point(510, 503)
        Me.linkLabel1.Name = "linkLabel1"
        Me.linkLabel1.Size = New System.Drawing.Size(200, 16)
        Me.linkLabel1.Text = "www.vendor.example"
        AddHandler Me.linkLabel1.LinkClicked, AddressOf Me.LinkLabel1LinkClicked
        '
        'pictureBox3
        '
        Me.pictureBox3.Location = New System.Drawing.Point(820, 503)
        Me.pictureBox3.Name = "pictureBox3"
        Me.pictureBox3.Size = New System.Drawing.Size(16, 16)
        '
        'timer1: shows the received data, runs reset requests and writes the log
        '
        Me.timer1.Interval = 1000
        AddHandler Me.timer1.Tick, AddressOf Me.Timer1Tick
        '
        'timer3: reads the serial channels
        '
        Me.timer3.Enabled = True
        Me.timer3.Interval = 50
        AddHandler Me.timer3.Tick, AddressOf Me.Timer3Tick
        '
        'timer2
        '
        AddHandler Me.timer2.Tick, AddressOf Me.Timer2Tick
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(860, 535)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.label1, Me.label2, Me.label3, Me.label4, Me.label5, Me.label6, Me.label7, Me.label8, Me.label9,
            Me.label10, Me.label11, Me.label12, Me.label13, Me.label14, Me.label15, Me.label16, Me.label17,
            Me.comboBox1, Me.comboBox2, Me.button1, Me.comboBox4, Me.comboBox3, Me.button2, Me.label46, Me.textBox17,
            Me.label37, Me.comboBox8, Me.button9, Me.checkBox3, Me.checkBox10, Me.comboBox13, Me.label47, Me.textBox18,
            Me.comboBox11, Me.button10, Me.checkBox4, Me.checkBox11, Me.textBox21, Me.numericUpDown1, Me.button13, Me.checkBox9,
            Me.label45, Me.textBox16, Me.textBox15, Me.textBox13, Me.textBox14, Me.textBox12, Me.textBox11, Me.comboBox6,
            Me.button6, Me.checkBox8, Me.textBox22, Me.textBox23, Me.textBox24, Me.comboBox12, Me.radioButton1, Me.radioButton2,
            Me.button11, Me.button16, Me.button12, Me.button22, Me.textBox19, Me.label56, Me.label57, Me.button21,
            Me.button14, Me.button15, Me.button7, Me.button8, Me.button17, Me.button18, Me.button23, Me.button24,
            Me.linkLabel1, Me.pictureBox3})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.Text = "UTLS-Server"
        AddHandler Me.Load, AddressOf Me.MainFormLoad
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
