''' <summary>
''' Modal dialog that compares the typed text with a stored password and records the result in
''' IsPwd. Enter or the button closes it with DialogResult OK even when the password is wrong, so
''' callers must check IsPwd.
''' </summary>
Public Class Pwd

    ''' <summary>
    ''' Starts False, so IsPwd stays False if the dialog closes before any check.
    ''' </summary>
    Private m_Pstatus As Boolean = False
    Private m_Password As String = "CHANGE_ME"

    Public ReadOnly Property IsPwd() As Boolean
        Get
            Return m_Pstatus
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub TextBox1KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = ControlChars.Cr Then
            Chkpwd()
        End If
    End Sub

    Public Sub Button1Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Chkpwd()
    End Sub

    Private Sub Chkpwd()
        If textBox1.Text = m_Password Then
            m_Pstatus = True
        Else
            m_Pstatus = False
        End If
        ' Ends the dialog: Mono re-enables the windows ShowDialog disabled only for a DialogResult.
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
