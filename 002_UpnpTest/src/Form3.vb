Option Strict On
Option Explicit On
Public Partial Class Form3
    ''' <summary>
    ''' Replaces all items with value; an error while filling is swallowed, leaving the items added
    ''' so far in the list.
    ''' </summary>
    Public WriteOnly Property Lst As List(Of String)
    	Set(ByVal value As List(Of String))
	Try
		listBox1.Items.Clear()
		For Each Item As String In value
			listBox1.Items.Add(Item)
		Next
	Catch
	End Try
	End Set	
    End Property
	Public Sub New()
		' The Me.InitializeComponent call is required for Windows Forms designer support.
		Me.InitializeComponent()		
	End Sub
	Public Sub Button1Click(sender As Object, e As EventArgs)
Me.Close

	End Sub
	
End Class
