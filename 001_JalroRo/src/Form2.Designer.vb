<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form2
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Private label1 As System.Windows.Forms.Label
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
        Me.label1 = New System.Windows.Forms.Label
        Me.button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(12, 15)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(260, 40)
        Me.label1.TabIndex = 0
        '
        'button1
        '
        Me.button1.Location = New System.Drawing.Point(197, 65)
        Me.button1.Name = "button1"
        Me.button1.TabIndex = 1
        Me.button1.Text = "OK"
        AddHandler Me.button1.Click, AddressOf Me.Button1Click
        '
        'Form2
        '
        Me.ClientSize = New System.Drawing.Size(284, 100)
        Me.Controls.Add(Me.button1)
        Me.Controls.Add(Me.label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Form2"
        Me.Text = "About"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
