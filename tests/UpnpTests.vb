Imports UpnpTest

Public Class UpnpTests
    <Fact>
    Public Sub StartFindsTheGatewayAndTheOtherDeviceAndListsTheRules()
        Using S As New Stands
            S.Router()
            ' The rule is added through Upnp before the form is created, so the line the form
            ' lists comes from the gateway's own rules.
            Assert.True(New Upnp().Addrules("TCP", 2101, "Caster"))
            Dim Main As MainForm = Started()
            Assert.Equal("2 UPNP device(s) found", Main.Controls("label3").Text)
            Assert.Equal("Loopback Internet Gateway Device" & vbCrLf & "Stand-in" & vbCrLf & "Router stand-in" & vbCrLf & "SN-LO-1", Main.Controls("label4").Text)
            ' Each listed line joins the description, an address, a port, the address and port
            ' again, and the protocol, with " - " between them.
            Assert.Equal({"Caster - 127.0.0.1 - 2101 - 127.0.0.1 - 2101 - TCP"}, Listed(Main))

            Dim Other As String = Nothing
            ' Answer is given each dialog the form opens. This handler copies the dialog's list
            ' items into Other and then closes the dialog with button1, so Other stays Nothing
            ' unless button6 opens a dialog.
            Stands.Answer = Sub(Dialog)
                                Other = String.Join(";", CType(Dialog.Controls("listBox1"), ListBox).Items.Cast(Of String))
                                CType(Dialog.Controls("button1"), Button).PerformClick()
                            End Sub
            Click(Main, "button6")
            Assert.Equal("Media server,Stand-in", Other)
            Main.Close()
        End Using
    End Sub

    ''' <summary>MainForm as the program starts it, once its search has ended.</summary>
    Shared Function Started() As MainForm
        ' WatchDialogs comes before the form is created and shown, so the watch is already in
        ' place for anything the form opens while it starts.
        Stands.WatchDialogs()
        Dim Main As New MainForm
        Main.Show()
        ' The assertion on WaitFor's result makes a search that never fills label3 fail here,
        ' rather than letting later checks read an empty form.
        Assert.True(Stands.WaitFor(Function() Main.Controls("label3").Text <> ""))
        Return Main
    End Function

    Shared Sub Click(Main As MainForm, Name As String)
        CType(Main.Controls(Name), Button).PerformClick()
        ' DoEvents processes the messages the click queued before the test reads the controls.
        Application.DoEvents()
    End Sub

    Shared Function Listed(Main As MainForm) As IEnumerable(Of String)
        Return CType(Main.Controls("listBox1"), ListBox).Items.Cast(Of String)
    End Function

    <Fact>
    Public Sub AddMapsAPortToThisPcOnlyWhenConfirmed()
        Using S As New Stands
            S.Router()
            Dim Main As MainForm = Started()
            Dim Shown As String = Nothing
            ' button2 is tried first, then button1. The count check after the button2 pass shows
            ' it added nothing, so only the button1 pass maps UDP port 8080.
            For Each Confirm As String In {"button2", "button1"}
                Stands.Answer = Sub(Dialog)
                                    ' Message boxes and other dialogs are left alone, and only
                                    ' Form1 is filled in.
                                    If Not TypeOf Dialog Is Form1 Then Return
                                    Shown = Dialog.Controls("label2").Text
                                    CType(Dialog.Controls("comboBox1"), ComboBox).SelectedItem = "UDP"
                                    CType(Dialog.Controls("numericUpDown1"), NumericUpDown).Value = 8080
                                    Dialog.Controls("textBox1").Text = "Web"
                                    CType(Dialog.Controls(Confirm), Button).PerformClick()
                                End Sub
                Click(Main, "button2")
                Assert.Equal("127.0.0.1", Shown)
                If Confirm = "button2" Then Assert.Equal("0", New Upnp().GetRulesCount)
            Next
            Assert.Equal({"Web - 127.0.0.1 - 8080 - 127.0.0.1 - 8080 - UDP"}, Listed(Main))
            Assert.Equal("1", New Upnp().GetRulesCount)
            Main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RemoveDeletesTheSelectedRuleAndReportsOneTheRouterLacks()
        Using S As New Stands
            S.Router()
            Dim U As New Upnp
            U.Addrules("TCP", 8080, "Web - admin")
            U.Addrules("UDP", 5000, "Game")
            Dim Main As MainForm = Started()
            Click(Main, "button3")
            ' With no rule selected, Remove shows this message and the rule count is unchanged.
            Assert.Equal("Info: Select a rule in the list first.", Stands.Dialogs.Last)
            CType(Main.Controls("listBox1"), ListBox).SelectedIndex = 0
            Click(Main, "button3")
            Assert.Equal({"Game - 127.0.0.1 - 5000 - 127.0.0.1 - 5000 - UDP"}, Listed(Main))
            Assert.Equal("1", U.GetRulesCount)

            ' Another client removed it meanwhile.
            U.RemoveRules(5000, "UDP")
            ' The list still shows the Game rule, so removing it asks the router for a rule it no
            ' longer has, and the form reports an error.
            CType(Main.Controls("listBox1"), ListBox).SelectedIndex = 0
            Click(Main, "button3")
            Assert.Contains(Stands.Dialogs, Function(D) D.StartsWith("Error: Can't remove specified rules..."))
            Main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WithoutGatewayThereAreNoRules()
        ' No Stands or Router is set up here, so Upnp finds no gateway: the count is the string
        ' "0" and GetRuleS returns False.
        Dim U As New Upnp
        Assert.Equal("0", U.GetRulesCount)
        Assert.False(U.GetRuleS)
    End Sub
End Class
