' Shows the router's UPnP port-forwarding rules and lets the user add or remove them through one
' shared Upnp instance. Rule lines arrive through the Rfound event in MrFound. The end of the
' device search started at load arrives through FinRec in FinRecherche. After a successful add or
' remove, Button1Click runs again to rebuild the list from a fresh query.
Option Strict On
Option Explicit On
Public Partial Class MainForm
    Private WithEvents UpnpClass As New Upnp
	Private Ic As Integer
	Public Sub New()
		' The Me.InitializeComponent call is required for Windows Forms designer support.

		Me.InitializeComponent()
		AddHandler UpnpClass.FinRec , AddressOf FinRecherche
		AddHandler UpnpClass.Rfound, AddressOf MrFound
	End Sub
	'				*************
	Public Sub MainFormLoad(sender As Object, e As EventArgs)
	progressBar1.Value=0
	timer1.Enabled=True
	Dim Okup As Boolean
	' IsAvailable only starts the search and returns at once; device counts arrive later in
	' FinRecherche.
	Okup=UpnpClass.IsAvailable
	If Okup=False Then
		MsgBox("No UPNP devices found...",MsgBoxStyle.Critical,"Sorry")
		Return
	End If
	button1.Enabled=True
	button2.Enabled=True
	button3.Enabled=True
	Button1Click(Me,e)
	End Sub
	'				**************
	Public Sub Button1Click(sender As Object, e As EventArgs)
listBox1.Items.Clear
Dim Okup As Boolean

' GetRuleS fills listBox1 itself, one Rfound per rule, before returning; False means zero rules or
' an unreadable count.
Okup=UpnpClass.GetRuleS
If (Okup=False) Then
	MsgBox ("No rules found",MsgBoxStyle.Information,"Infos")
	Return
End If
UpnpClass.GetLst
	label1.Text =("There is " & UpnpClass.GetRulesCount & " rules already defined")
	End Sub
	'				**************
	Public Sub Button2Click(sender As Object, e As EventArgs)
Dim Frm1 As New Form1
Frm1.LocIP=UpnpClass.GetPrivateIP
Frm1.ShowDialog
' ToChange decides whether the dialog's values are applied; Frm1 is read after ShowDialog returns
' and disposed only afterwards.
If Frm1.ToChange=True Then
	UpnpClass.Addrules(Frm1.Protocol,Frm1.Port,Frm1.Description)
	listBox1.Items.Clear
	Button1Click(Me,e)
End If
Frm1.Dispose

	End Sub
	'				**************
	Public Sub Button3Click(sender As Object, e As EventArgs)
Dim index As Integer
Dim L_str As String
Dim tmp() As String
index=listBox1.SelectedIndex
If (index=-1) Then
 MsgBox ("Select a rule in the list first.",MsgBoxStyle.Information,"Info")
 Return
 End If
 L_str=listBox1.Items(index).ToString()
' For "Web - x - 8080 - y - 8080 - TCP", the external port is " 8080 " and the protocol " TCP",
' counted from the end, since the description before them may hold hyphens.
tmp=L_str.Split("-"c )
' A line with fewer than four hyphen-separated parts or a non-numeric port throws here and shows
' the error box instead.
Try
UpnpClass.RemoveRules(CInt(tmp(tmp.Length-4)),tmp(tmp.Length-1))
Catch
	MsgBox("Can't remove this rule !",MsgBoxStyle.Critical,"RouterCFG")
 Return
End Try
listBox1.Items.Clear
Button1Click(Me,e)
	label1.Text =("There is " & UpnpClass.GetRulesCount & " rules already defined")
	End Sub
	'				***************
Public Sub Button4Click(sender As Object, e As EventArgs)
   Application.Exit
	End Sub
	'				***************	
Private Sub FinRecherche()
timer1.Enabled=False
progressBar1.Value=0
progressBar1.Enabled=False
label2.Text=""
label3.Text=(UpnpClass.DevFound.ToString() & " UPNP device(s) found")
label4.Text=UpnpClass.DevName
' Button6 shows the non-gateway devices and is enabled only when the search saw more than one
' device.
If UpnpClass.DevFound>1 Then
	button6.Enabled=True
End If
End Sub
Private Sub MrFound(Rle As String)
	listBox1.Items.Add(Rle)
	Ic=Ic+1
End Sub
	Public Sub Timer1Tick(sender As Object, e As EventArgs)
	If progressBar1.Value < 300 Then
		progressBar1.Value=(progressBar1.Value +1)
	End If
	End Sub
	
	Public Sub Button5Click(sender As Object, e As EventArgs)
		Dim Frm As New Form2
		Frm.ShowDialog 
		Frm.Dispose 
	End Sub
	
	Public Sub Button6Click(sender As Object, e As EventArgs)
	
		Dim FRm As New Form3
		FRm.Lst=UpnpClass.OtherList
		FRm.ShowDialog
		FRm.Dispose
	End Sub	
End Class
