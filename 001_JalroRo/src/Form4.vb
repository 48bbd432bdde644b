''' <summary>
''' Asks for a script parameter: Create shows the prompt of a "$UTCMD,PARAM," line, NewCmd holds the
''' default command and then the one to send; UseDflt is True when the default was kept.
''' </summary>
Public Class Form4

    Private m_Dflt As String

    Property NewCmd As String
        Get
            Return textBox1.Text
        End Get
        Set(value As String)
            m_Dflt = value
            textBox1.Text = value
        End Set
    End Property

    ReadOnly Property UseDflt As Boolean
        Get
            Return textBox1.Text = m_Dflt
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub Create(Directive As String)
        label1.Text = Directive.Substring(Directive.IndexOf("$UTCMD,PARAM,") + 13)
    End Sub

End Class
