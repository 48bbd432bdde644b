<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form3
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Private progressBar1 As System.Windows.Forms.ProgressBar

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
        Me.progressBar1 = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'progressBar1
        '
        Me.progressBar1.Location = New System.Drawing.Point(12, 12)
        Me.progressBar1.Name = "progressBar1"
        Me.progressBar1.Size = New System.Drawing.Size(260, 20)
        Me.progressBar1.TabIndex = 0
        '
        'Form3
        '
        Me.ClientSize = New System.Drawing.Size(284, 44)
        Me.Controls.Add(Me.progressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Form3"
        Me.Text = "Sending commands..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
