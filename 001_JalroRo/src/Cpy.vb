Imports System.IO
''' <summary>
''' Edits Cpy.dat, the NTRIP users of Direct IP (one line each: user, ?, password, ..., enabled as
''' field 7), behind the password dialog.
''' </summary>
Public Class Cpy

    Private ReadOnly CpFile As String = Application.StartupPath & "\Cpy.dat"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub CpyLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Ask As New Pwd
        Ask.ShowDialog()
        If Not Ask.IsPwd Then
            ' Mono ignores Close while the form is being shown.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
            Return
        End If
        If File.Exists(CpFile) Then
            Dim Sin As New FileStream(CpFile, FileMode.Open, FileAccess.Read)
            Dim Sis As New StreamReader(Sin)
            textBox1.Text = Sis.ReadToEnd
            Sis.Close()
            Sis.Dispose()
            Sin.Dispose()
        End If
    End Sub

    Private Sub Button1Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' One line a user, each ended by CR LF; empty lines are dropped.
        Dim Sout As New FileStream(CpFile, FileMode.Create, FileAccess.Write)
        Dim Sou As New StreamWriter(Sout)
        For Each Line As String In Split(textBox1.Text.Replace(vbCr, ""), vbLf)
            If Line <> "" Then Sou.Write(Line & vbCrLf)
        Next
        Sou.Close()
        Sou.Dispose()
        Sout.Dispose()
    End Sub

End Class
