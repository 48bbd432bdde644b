Imports System.IO
''' <summary>
''' Edits Cpy.dat, the NTRIP users of Direct IP (one line each: user, ?, password, ..., enabled as
''' field 7), behind the password dialog.
''' </summary>
Public Class Cpy
    Inherits System.Windows.Forms.Form
    Private textBox1 As New System.Windows.Forms.TextBox
    Private button1 As New System.Windows.Forms.Button
    Private ReadOnly CpFile As String = Application.StartupPath & "\Cpy.dat"

    Public Sub New()
        textBox1.Name = "textBox1"
        textBox1.Multiline = True
        textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        textBox1.Location = New System.Drawing.Point(12, 12)
        textBox1.Size = New System.Drawing.Size(460, 300)
        button1.Name = "button1"
        button1.Location = New System.Drawing.Point(397, 320)
        button1.Text = "Save"
        AddHandler button1.Click, AddressOf Button1Click
        AddHandler Me.Load, AddressOf CpyLoad
        Me.ClientSize = New System.Drawing.Size(484, 355)
        Me.Controls.AddRange(New Control() {textBox1, button1})
        Me.Text = "NTRIP users"
    End Sub

    Private Sub CpyLoad(sender As Object, e As EventArgs)
        Dim Ask As New Pwd
        Ask.ShowDialog()
        If Not Ask.IsPwd Then
            ' Mono ignores Close while the form is being shown.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
            Return
        End If
        If File.Exists(CpFile) Then textBox1.Text = File.ReadAllText(CpFile)
    End Sub

    Private Sub Button1Click(sender As Object, e As EventArgs)
        Dim Lines As IEnumerable(Of String) = textBox1.Text.Replace(vbCr, "").Split(ChrW(10)).Where(Function(L) L <> "")
        File.WriteAllText(CpFile, String.Concat(Lines.Select(Function(L) L & vbCrLf)))
    End Sub
End Class
