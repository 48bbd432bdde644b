''' <summary>
''' Progress of a command script: MxPro is the number of steps, MxValue the steps done.
''' </summary>
Public Class Form3

    WriteOnly Property MxPro As Integer
        Set(value As Integer)
            progressBar1.Maximum = value
        End Set
    End Property

    Property MxValue As Integer
        Get
            Return progressBar1.Value
        End Get
        Set(value As Integer)
            progressBar1.Value = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
