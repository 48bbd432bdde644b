Option Strict On
Option Explicit On
''' <summary>
''' The About box: product name and version.
''' </summary>
Public Class Form2
	Inherits System.Windows.Forms.Form
	Public Sub New()
		Dim label1 As New System.Windows.Forms.Label
		Dim button1 As New System.Windows.Forms.Button
		label1.Location = New System.Drawing.Point(12, 15)
		label1.Size = New System.Drawing.Size(260, 40)
		label1.Text = Application.ProductName & vbCrLf & "Version " & Application.ProductVersion
		button1.Location = New System.Drawing.Point(197, 65)
		button1.Text = "Ok"
		button1.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.AcceptButton = button1
		Me.ClientSize = New System.Drawing.Size(284, 100)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {label1, button1})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "About"
	End Sub
End Class
