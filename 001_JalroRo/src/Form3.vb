''' <summary>
''' Progress of a command script: MxPro is the number of steps, MxValue the steps done.
''' </summary>
Public Class Form3
    Inherits System.Windows.Forms.Form
    Private progressBar1 As New System.Windows.Forms.ProgressBar

    WriteOnly Property MxPro As Integer
        Set(value As Integer)
            progressBar1.Maximum = value
        End Set
    End Property

    Property MxValue As Integer
        Get
            Return progressBar1.Value
        End Get
        Set(value As Integer)
            progressBar1.Value = value
        End Set
    End Property

    Public Sub New()
        progressBar1.Location = New System.Drawing.Point(12, 12)
        progressBar1.Size = New System.Drawing.Size(260, 20)
        Me.ClientSize = New System.Drawing.Size(284, 44)
        Me.Controls.Add(progressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Text = "Sending commands..."
    End Sub
End Class
