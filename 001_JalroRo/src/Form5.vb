Imports System.IO
''' <summary>
''' Shows the log file kept beside the program.
''' </summary>
Public Class Form5
    Inherits System.Windows.Forms.Form
    Private textBox1 As New System.Windows.Forms.TextBox

    Public Sub New()
        Dim LogFile As String = Application.StartupPath & "\Utls.log"
        textBox1.Name = "textBox1"
        textBox1.Multiline = True
        textBox1.ReadOnly = True
        textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        textBox1.Dock = System.Windows.Forms.DockStyle.Fill
        If File.Exists(LogFile) Then textBox1.Text = File.ReadAllText(LogFile)
        Me.ClientSize = New System.Drawing.Size(600, 400)
        Me.Controls.Add(textBox1)
        Me.Text = "Log"
    End Sub
End Class
