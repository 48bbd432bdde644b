<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Cpy
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Private textBox1 As System.Windows.Forms.TextBox
    Private button1 As System.Windows.Forms.Button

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
        Me.textBox1 = New System.Windows.Forms.TextBox
        Me.button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'textBox1
        '
        Me.textBox1.Location = New System.Drawing.Point(12, 12)
        Me.textBox1.Multiline = True
        Me.textBox1.Name = "textBox1"
        Me.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.textBox1.Size = New System.Drawing.Size(460, 300)
        Me.textBox1.TabIndex = 0
        '
        'button1
        '
        Me.button1.Location = New System.Drawing.Point(397, 320)
        Me.button1.Name = "button1"
        Me.button1.TabIndex = 1
        Me.button1.Text = "Save"
        AddHandler Me.button1.Click, AddressOf Me.Button1Click
        '
        'Cpy
        '
        Me.ClientSize = New System.Drawing.Size(484, 355)
        Me.Controls.Add(Me.button1)
        Me.Controls.Add(Me.textBox1)
        Me.Name = "Cpy"
        Me.Text = "NTRIP users"
        AddHandler Me.Load, AddressOf Me.CpyLoad
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
