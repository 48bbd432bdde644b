''' <summary>
''' The About box: product name and version.
''' </summary>
Public Class Form2
    Inherits System.Windows.Forms.Form
    Private label1 As New System.Windows.Forms.Label
    Private button1 As New System.Windows.Forms.Button

    Public Sub New()
        label1.Location = New System.Drawing.Point(12, 15)
        label1.Size = New System.Drawing.Size(260, 40)
        label1.Text = "UTLS-Server" & vbNewLine & "Version " & Application.ProductVersion
        button1.Location = New System.Drawing.Point(197, 65)
        button1.Text = "OK"
        AddHandler button1.Click, AddressOf Button1Click
        Me.ClientSize = New System.Drawing.Size(284, 100)
        Me.Controls.AddRange(New Control() {label1, button1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "About"
    End Sub

    Private Sub Button1Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
End Class
