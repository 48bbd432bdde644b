Option Strict On
Option Explicit On
''' <summary>
''' Asks for a new port-mapping rule to this PC's address; ToChange is True only when Ok is clicked.
''' </summary>
Public Partial Class Form1
	Private m_ToChange As Boolean = False
	Public WriteOnly Property LocIP As String
		Set(ByVal value As String)
			label2.Text = value
		End Set
	End Property
	Public ReadOnly Property Protocol As String
		Get
			Return comboBox1.Text
		End Get
	End Property
	Public ReadOnly Property Port As Integer
		Get
			Return CInt(numericUpDown1.Value)
		End Get
	End Property
	Public ReadOnly Property Description As String
		Get
			Return textBox1.Text
		End Get
	End Property
	Public ReadOnly Property ToChange As Boolean
		Get
			Return m_ToChange
		End Get
	End Property
	Public Sub New()
		Me.InitializeComponent()
		comboBox1.SelectedIndex = 0
	End Sub
	Public Sub Button1Click(sender As Object, e As EventArgs)
		m_ToChange = True
		Me.Close
	End Sub
	Public Sub Button2Click(sender As Object, e As EventArgs)
		Me.Close
	End Sub
End Class
