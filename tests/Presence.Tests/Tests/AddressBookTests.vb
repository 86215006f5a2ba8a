''' <summary>The Address Book (search by number or name, advanced search, MultiAction, New contact)
''' and ShowContact as the answer event's action.</summary>
<Collection("Connect")>
Public Class AddressBookTests
    Private ReadOnly F As ConnectFixture

    Public Sub New(ByVal oFixture As ConnectFixture)
        F = oFixture
    End Sub

    Private Function Results(ByVal oForm As Form) As List(Of String)
        Return F.Ui(Function() CType(ConnectFixture.Find(oForm, "ABResults").Controls(0), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & "|" & i.SubItems(4).Text).ToList())
    End Function

    Private Sub Search(ByVal oForm As Form, ByVal sWho As String)
        F.Ui(Sub()
                 ConnectFixture.Find(oForm, "txtWho").Text = sWho
                 CType(ConnectFixture.Find(oForm, "btnSearch"), Button).PerformClick()
             End Sub)
    End Sub

    <Fact()>
    Public Sub AddressBook_SearchByNumberNameAndAdvanced_NewContact()
        F.DoAction("Contacts")
        Dim oForm As Form = F.OpenForm("frmAB")
        Assert.Equal(2, Results(oForm).Count)
        Assert.Equal("(All),Shared Address Book", F.Ui(Function() String.Join(",", CType(ConnectFixture.Find(oForm, "cmbDevice"), ComboBox).Items.Cast(Of Object)())))
        Search(oForm, "01632 960123")
        Assert.Equal("Acme Widgets Ltd|Shared Address Book", Assert.Single(Results(oForm)))
        Search(oForm, "Dan Brown")
        Assert.Equal("Northwind Parts|Shared Address Book", Assert.Single(Results(oForm)))

        ' Advanced: what and where, in the device chosen.
        F.Ui(Sub()
                 CType(ConnectFixture.Find(oForm, "pnlAdvanced"), UCClientUI.ctlConfigPanel).Expand()
                 ConnectFixture.Find(oForm, "txtWhat").Text = "Parts"
                 ConnectFixture.Find(oForm, "txtWhere").Text = "Leeds"
                 CType(ConnectFixture.Find(oForm, "cmbDevice"), ComboBox).SelectedIndex = 1
             End Sub)
        Search(oForm, "")
        Assert.Equal("Northwind Parts|Shared Address Book", Assert.Single(Results(oForm)))
        F.Ui(Sub() ConnectFixture.Find(oForm, "txtWhere").Text = "Reading")
        Search(oForm, "")
        Assert.Empty(Results(oForm))

        ' New contact opens the contact form (the user has the EditAB policy).
        Assert.True(F.Ui(Function() ConnectFixture.Find(oForm, "lnkCreate").Visible))
        F.Ui(Sub() ConnectFixture.Member(oForm, "lnkCreate_LinkClicked", Nothing, Nothing))
        F.OpenForm("frmContact")
        F.CloseAll("frmContact")
        F.CloseAll("frmAB")
    End Sub

    <Fact()>
    Public Sub MultiAction_FillsAndRunsTheSearch_AResultOpensTheContact()
        F.DoAction("MultiAction(DeviceId=MAIN201,Tel=01632960123)", New dbPacket("Values", "DeviceId=MAIN201,Tel=01632960123"))
        Dim oForm As Form = F.OpenForm("frmAB")
        Assert.Equal("01632960123", F.Ui(Function() ConnectFixture.Find(oForm, "txtWho").Text))
        Assert.True(F.Ui(Function() CType(ConnectFixture.Find(oForm, "pnlAdvanced"), UCClientUI.ctlConfigPanel).Expanded))
        Assert.Equal("Shared Address Book", F.Ui(Function() CStr(CType(ConnectFixture.Find(oForm, "cmbDevice"), ComboBox).Text)))
        Assert.Equal("Acme Widgets Ltd|Shared Address Book", Assert.Single(Results(oForm)))
        F.Ui(Sub()
                 Dim lvResults As ListView = ConnectFixture.Find(oForm, "ABResults").Controls(0)
                 lvResults.Items(0).Selected = True
                 ConnectFixture.Member(ConnectFixture.Find(oForm, "ABResults"), "ShowContact")
             End Sub)
        Dim oContact As Form = F.OpenForm("frmContact")
        Assert.Equal("Acme Widgets Ltd", F.Ui(Function() ConnectFixture.Find(oContact, "txtCompany").Text))
        F.CloseAll("frmContact")
        F.CloseAll("frmAB")
    End Sub

    <Fact()>
    Public Sub ShowContact_AsTheAnswerAction_OpensTheCallersContact()
        F.Ring("201", "01632 960123")
        Assert.True(F.Wait(Function() UCClientUI.UCClientUi.gDevice.RingingConnectionId <> ""))
        Dim sId As String = F.Ui(Function() UCClientUI.UCClientUi.gDevice.RingingConnectionId)
        Assert.True(F.Wait(Function() UCClientUI.UCClientUi.gDevice.GetConnection(sId).SubPacket("Call\CallerContact\Data\#1").Valid()), "the caller was not looked up")
        UCClientUI.UCClientUi.gDevice.Answer(sId)
        Dim oContact As Form = F.OpenForm("frmContact")
        Assert.Equal("Acme Widgets Ltd", F.Ui(Function() ConnectFixture.Find(oContact, "txtCompany").Text))
        F.CloseAll("frmContact")
        F.Reset()
    End Sub
End Class
