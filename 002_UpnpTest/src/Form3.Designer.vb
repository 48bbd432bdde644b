Partial Class Form3
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Designer variable used to keep track of non-visual components.
	''' </summary>
	Private components As System.ComponentModel.IContainer
	
	''' <summary>
	''' Disposes resources used by the form.
	''' </summary>
	''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	Private label1 As System.Windows.Forms.Label
	
	Private button1 As System.Windows.Forms.Button
	
	Private listBox1 As System.Windows.Forms.ListBox
	
	''' <summary>
	''' This method is required for Windows Forms designer support.
	''' Do not change the method contents inside the source code editor. The Forms designer might
	''' not be able to load this method if it was changed manually.
	''' </summary>
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form3))
		Me.listBox1 = New System.Windows.Forms.ListBox
		Me.button1 = New System.Windows.Forms.Button
		Me.label1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'listBox1
		'
		Me.listBox1.FormattingEnabled = True
		Me.listBox1.Location = New System.Drawing.Point(12, 52)
		Me.listBox1.Name = "listBox1"
		Me.listBox1.Size = New System.Drawing.Size(301, 108)
		Me.listBox1.TabIndex = 0
		'
		'button1
		'
		Me.button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.button1.Location = New System.Drawing.Point(252, 170)
		Me.button1.Name = "button1"
		Me.button1.Size = New System.Drawing.Size(60, 20)
		Me.button1.TabIndex = 1
		Me.button1.Text = "Ok"
		Me.button1.UseVisualStyleBackColor = True
		AddHandler Me.button1.Click, AddressOf Button1Click
		'
		'label1
		'
		Me.label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.label1.Location = New System.Drawing.Point(17, 14)
		Me.label1.Name = "label1"
		Me.label1.Size = New System.Drawing.Size(214, 23)
		Me.label1.TabIndex = 2
		Me.label1.Text = "Other UPNP devices found"
		'
		'Form3
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(328, 201)
		Me.Controls.Add(Me.label1)
		Me.Controls.Add(Me.button1)
		Me.Controls.Add(Me.listBox1)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "Form3"
		Me.Text = "UPNP"
		Me.ResumeLayout(False)
	End Sub
End Class
