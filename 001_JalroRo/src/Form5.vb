Imports System.IO
''' <summary>
''' Shows the log file kept beside the program.
''' </summary>
Public Class Form5

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The log is read whole, once, when the form is built. Later writes to the file show only
        ' in a newly created form.
        Dim LogFile As String = Application.StartupPath & "\Utls.log"
        If File.Exists(LogFile) Then
            Dim Sin As New FileStream(LogFile, FileMode.Open, FileAccess.Read)
            Dim Sis As New StreamReader(Sin)
            textBox1.Text = Sis.ReadToEnd
            Sis.Close()
            Sis.Dispose()
            Sin.Dispose()
        End If
    End Sub

End Class
