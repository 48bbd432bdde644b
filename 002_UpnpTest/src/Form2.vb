Option Strict On
Option Explicit On
''' <summary>
''' The About box: product name and version.
''' </summary>
Public Partial Class Form2
	Public Sub New()
		' The Me.InitializeComponent call is required for Windows Forms designer support.
		Me.InitializeComponent()
		label1.Text = Application.ProductName & vbCrLf & "Version " & Application.ProductVersion
	End Sub
End Class
