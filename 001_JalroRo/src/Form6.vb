''' <summary>
''' Tells that a new version of the program is available.
''' </summary>
Public Class Form6

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
