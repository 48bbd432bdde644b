Partial Class Form1
	Inherits System.Windows.Forms.Form
	
	Private label1 As System.Windows.Forms.Label
	Private label2 As System.Windows.Forms.Label
	Private label3 As System.Windows.Forms.Label
	Private label4 As System.Windows.Forms.Label
	Private label5 As System.Windows.Forms.Label
	Private comboBox1 As System.Windows.Forms.ComboBox
	Private numericUpDown1 As System.Windows.Forms.NumericUpDown
	Private textBox1 As System.Windows.Forms.TextBox
	Private button1 As System.Windows.Forms.Button
	Private button2 As System.Windows.Forms.Button
	
	Private Sub InitializeComponent()
		Me.label1 = New System.Windows.Forms.Label
		Me.label2 = New System.Windows.Forms.Label
		Me.label3 = New System.Windows.Forms.Label
		Me.label4 = New System.Windows.Forms.Label
		Me.label5 = New System.Windows.Forms.Label
		Me.comboBox1 = New System.Windows.Forms.ComboBox
		Me.numericUpDown1 = New System.Windows.Forms.NumericUpDown
		Me.textBox1 = New System.Windows.Forms.TextBox
		Me.button1 = New System.Windows.Forms.Button
		Me.button2 = New System.Windows.Forms.Button
		Me.SuspendLayout()
		Me.label1.Location = New System.Drawing.Point(12, 15)
		Me.label1.Size = New System.Drawing.Size(90, 16)
		Me.label1.Text = "Local IP :"
		Me.label2.Location = New System.Drawing.Point(110, 15)
		Me.label2.Name = "label2"
		Me.label2.Size = New System.Drawing.Size(150, 16)
		Me.label3.Location = New System.Drawing.Point(12, 45)
		Me.label3.Size = New System.Drawing.Size(90, 16)
		Me.label3.Text = "Protocol :"
		Me.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.comboBox1.Items.AddRange(New Object() {"TCP", "UDP"})
		Me.comboBox1.Location = New System.Drawing.Point(110, 42)
		Me.comboBox1.Name = "comboBox1"
		Me.comboBox1.Size = New System.Drawing.Size(80, 21)
		Me.label4.Location = New System.Drawing.Point(12, 75)
		Me.label4.Size = New System.Drawing.Size(90, 16)
		Me.label4.Text = "Port :"
		Me.numericUpDown1.Location = New System.Drawing.Point(110, 72)
		Me.numericUpDown1.Maximum = 65535
		Me.numericUpDown1.Minimum = 1
		Me.numericUpDown1.Name = "numericUpDown1"
		Me.numericUpDown1.Size = New System.Drawing.Size(80, 20)
		Me.numericUpDown1.Value = 2101
		Me.label5.Location = New System.Drawing.Point(12, 105)
		Me.label5.Size = New System.Drawing.Size(90, 16)
		Me.label5.Text = "Description :"
		Me.textBox1.Location = New System.Drawing.Point(110, 102)
		Me.textBox1.Name = "textBox1"
		Me.textBox1.Size = New System.Drawing.Size(170, 20)
		Me.button1.Location = New System.Drawing.Point(124, 140)
		Me.button1.Name = "button1"
		Me.button1.Size = New System.Drawing.Size(75, 23)
		Me.button1.Text = "Ok"
		AddHandler Me.button1.Click, AddressOf Me.Button1Click
		Me.button2.Location = New System.Drawing.Point(205, 140)
		Me.button2.Name = "button2"
		Me.button2.Size = New System.Drawing.Size(75, 23)
		Me.button2.Text = "Cancel"
		AddHandler Me.button2.Click, AddressOf Me.Button2Click
		Me.AcceptButton = Me.button1
		Me.CancelButton = Me.button2
		Me.ClientSize = New System.Drawing.Size(292, 175)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.label1, Me.label2, Me.label3, Me.comboBox1, Me.label4, Me.numericUpDown1, Me.label5, Me.textBox1, Me.button1, Me.button2})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Form1"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "New rule"
		Me.ResumeLayout(False)
	End Sub
End Class
