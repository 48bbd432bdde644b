''' <summary>
''' The About box: product name and version.
''' </summary>
Public Class Form2

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        label1.Text = "UTLS-Server" & vbNewLine & "Version " & Application.ProductVersion
    End Sub

    Private Sub Button1Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

End Class
