Imports UpnpTest

Public Class UpnpTests
    ''' <summary>The rules Upnp lists, as MainForm's listBox1 gets them through Rfound.</summary>
    Shared Function Rules(U As Upnp) As List(Of String)
        Dim Listed As New List(Of String)
        Dim Handler As m_Rfound = Sub(Rule) Listed.Add(Rule)
        AddHandler U.Rfound, Handler
        U.GetRuleS()
        RemoveHandler U.Rfound, Handler
        Return Listed
    End Function

    <Fact>
    Public Sub StartFindsTheGatewayAndTheOtherDeviceAndListsTheRules()
        Using S As New Stands
            S.Router()
            Assert.True(New Upnp().Addrules("TCP", 2101, "Caster"))
            Stands.WatchDialogs()
            Dim Main As New MainForm
            Main.Show()
            Assert.True(Stands.WaitFor(Function() Main.Controls("label3").Text <> ""))
            Assert.Equal("2 UPNP device(s) found", Main.Controls("label3").Text)
            Assert.Equal("Loopback Internet Gateway Device" & vbCrLf & "Stand-in" & vbCrLf & "Router stand-in" & vbCrLf & "SN-LO-1", Main.Controls("label4").Text)
            Assert.Equal({"Caster - 127.0.0.1 - 2101 - 127.0.0.1 - 2101 - TCP"}, CType(Main.Controls("listBox1"), ListBox).Items.Cast(Of String))

            Dim Other As String = Nothing
            Stands.Answer = Sub(Dialog) Other = String.Join(";", CType(Dialog.Controls("listBox1"), ListBox).Items.Cast(Of String))
            CType(Main.Controls("button6"), Button).PerformClick()
            Assert.Equal("Media server,Stand-in", Other)
            Main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AddMapsTcpAndUdpPortsToThisPcOnlyWhenConfirmed()
        Using S As New Stands
            S.Router()
            Dim U As New Upnp
            For Each Proto As String In {"TCP", "UDP", "Cancelled"}
                Dim Frm1 As New Form1
                Frm1.LocIP = U.GetPrivateIP
                Frm1.Show()
                CType(Frm1.Controls("comboBox1"), ComboBox).SelectedItem = Proto
                CType(Frm1.Controls("numericUpDown1"), NumericUpDown).Value = 8080
                Frm1.Controls("textBox1").Text = "Web " & Proto
                CType(Frm1.Controls(If(Proto = "Cancelled", "button2", "button1")), Button).PerformClick()
                If Frm1.ToChange Then U.Addrules(Frm1.Protocol, Frm1.Port, Frm1.Description)
            Next
            Assert.Equal("2", U.GetRulesCount)
            Assert.Equal({"Web TCP - 127.0.0.1 - 8080 - 127.0.0.1 - 8080 - TCP", "Web UDP - 127.0.0.1 - 8080 - 127.0.0.1 - 8080 - UDP"}, Rules(U))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveDeletesTheSelectedRuleAndReportsOneTheRouterLacks()
        Using S As New Stands
            S.Router()
            Dim U As New Upnp
            U.Addrules("TCP", 8080, "Web")
            U.Addrules("UDP", 5000, "Game")
            ' Button3Click's parse of the selected line.
            Dim Fields() As String = Rules(U)(0).Split("-"c)
            Assert.True(U.RemoveRules(CInt(Fields(2)), Fields(5)))
            Assert.Equal({"Game - 127.0.0.1 - 5000 - 127.0.0.1 - 5000 - UDP"}, Rules(U))

            Stands.WatchDialogs()
            Assert.False(U.RemoveRules(8080, "TCP"))
            Assert.StartsWith("Error: Can't remove specified rules...", Stands.Dialogs.Single)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutGatewayThereAreNoRules()
        Dim U As New Upnp
        Assert.Equal("0", U.GetRulesCount)
        Assert.False(U.GetRuleS)
    End Sub
End Class
