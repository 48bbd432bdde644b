''' <summary>
''' Asks for a script parameter: Create shows the prompt of a "$UTCMD,PARAM," line, NewCmd holds the
''' default command and then the one to send; UseDflt is True when the default was kept.
''' </summary>
Public Class Form4
    Inherits System.Windows.Forms.Form
    Private label1 As New System.Windows.Forms.Label
    Private textBox1 As New System.Windows.Forms.TextBox
    Private button1 As New System.Windows.Forms.Button
    Private Dflt As String

    Property NewCmd As String
        Get
            Return textBox1.Text
        End Get
        Set(value As String)
            Dflt = value
            textBox1.Text = value
        End Set
    End Property

    ReadOnly Property UseDflt As Boolean
        Get
            Return textBox1.Text = Dflt
        End Get
    End Property

    Public Sub Create(Directive As String)
        label1.Text = Directive.Substring(Directive.IndexOf("$UTCMD,PARAM,") + 13)
    End Sub

    Public Sub New()
        label1.Location = New System.Drawing.Point(12, 12)
        label1.Size = New System.Drawing.Size(360, 30)
        textBox1.Name = "textBox1"
        textBox1.Location = New System.Drawing.Point(12, 48)
        textBox1.Size = New System.Drawing.Size(360, 20)
        button1.Location = New System.Drawing.Point(297, 78)
        button1.Text = "OK"
        button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.AcceptButton = button1
        Me.ClientSize = New System.Drawing.Size(384, 112)
        Me.Controls.AddRange(New Control() {label1, textBox1, button1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "Command parameter"
    End Sub
End Class
