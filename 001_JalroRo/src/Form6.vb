''' <summary>
''' Tells that a new version of the program is available.
''' </summary>
Public Class Form6
    Inherits System.Windows.Forms.Form
    Private label1 As New System.Windows.Forms.Label
    Private button1 As New System.Windows.Forms.Button

    Public Sub New()
        label1.Location = New System.Drawing.Point(12, 15)
        label1.Size = New System.Drawing.Size(260, 40)
        label1.Text = "A new version of UTLS-Server is available."
        button1.Location = New System.Drawing.Point(197, 65)
        button1.Text = "OK"
        button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.AcceptButton = button1
        Me.ClientSize = New System.Drawing.Size(284, 100)
        Me.Controls.AddRange(New Control() {label1, button1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "New version"
    End Sub
End Class
