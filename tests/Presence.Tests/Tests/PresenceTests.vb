Imports UCClientUI

''' <summary>The Presence window: own status, the extensions with live states, pages, sort, group and
''' operator tiles, and the context menu's items.</summary>
<Collection("Connect")>
Public Class PresenceTests
    Private ReadOnly F As ConnectFixture

    Public Sub New(ByVal oFixture As ConnectFixture)
        F = oFixture
    End Sub

    Private Function OpenView() As PresenceView2
        F.DoAction("Presence")
        Dim oForm As Form = F.OpenForm("frmPresence")
        Return F.Ui(Function() CType(ConnectFixture.Find(oForm, "PresenceList").Controls(0), PresenceView2))
    End Function

    Private Shared Function Rows(ByVal oView As PresenceView2) As List(Of ListViewItem)
        Return CType(oView.ListView, ListView).Items.Cast(Of ListViewItem)().ToList()
    End Function

    Private Shared Function Row(ByVal oView As PresenceView2, ByVal sShortName As String) As ListViewItem
        Return Rows(oView).FirstOrDefault(Function(i) CStr(i.Tag.Value("ShortName")) = sShortName)
    End Function

    ''' <summary>Right-clicks the extension's row as a user does and clicks the context menu's item.</summary>
    Private Sub ContextAction(ByVal oView As PresenceView2, ByVal sShortName As String, ByVal sItem As String)
        Dim oItem As ToolStripItem = F.Ui(Function()
                                              Dim oRow As ListViewItem = Row(oView, sShortName)
                                              CType(oView.ListView, ListView).SelectedItems.Clear()
                                              oRow.Selected = True
                                              oRow.Focused = True
                                              ConnectFixture.Member(oView, "PresenceView_MouseUp", oView.ListView, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                                              Return CType(ConnectFixture.Member(oView, sItem), ToolStripItem)
                                          End Function)
        Assert.True(F.Ui(Function() oItem.Available And oItem.Enabled), sItem & " is not offered")
        F.Post(Sub()
                   oItem.PerformClick()
                   CType(ConnectFixture.Member(oView, "mnuContext"), ContextMenuStrip).Close()
               End Sub)
    End Sub

    <Fact()>
    Public Sub Presence_OwnStatusAndExtensionsWithLiveStates()
        Dim oView As PresenceView2 = OpenView()
        Dim oForm As Form = F.OpenForm("frmPresence")
        Assert.True(F.Wait(Function() Rows(oView).Count = 3))
        Assert.Contains("201 Alice Example", F.Ui(Function() String.Join("|", ConnectFixture.Find(oForm, "OwnStatus").Controls.Cast(Of Control)().Select(Function(c) c.Text))))
        Assert.Equal("ONHOOK", F.Ui(Function() Row(oView, "202").SubItems(3).Text))
        F.Ring("202", "0123456789")
        Assert.True(F.Wait(Function() Row(oView, "202").SubItems(3).Text = "RINGING" And Row(oView, "202").SubItems(4).Text = "I"), "202 is not shown ringing")
        F.Reset()
        Assert.True(F.Wait(Function() Row(oView, "202").SubItems(3).Text = "ONHOOK"))

        ' Another session sets 202's availability and do-not-disturb: the row shows both.
        F.Bob.dbSet("DEVICE", New dbFilter("ShortName", "202"), New dbValues("UserState=BUSY,DndState=1"))
        Assert.True(F.Wait(Function() Row(oView, "202").SubItems(5).Text = "BUSY" And Row(oView, "202").SubItems(7).Text = "1"), "202's presence is not shown")
        F.Bob.dbSet("DEVICE", New dbFilter("ShortName", "202"), New dbValues("UserState=AVAILABLE,DndState="))
        F.CloseAll("frmPresence")
    End Sub

    ''' <summary>Clicks the item of the view's menu (the arrow at the toolbar's end) by its path of tags.</summary>
    Private Sub MenuClick(ByVal oView As PresenceView2, ByVal ParamArray sTags() As String)
        F.Ui(Sub()
                 Dim oItems As ToolStripItemCollection = oView.tsMenu.DropDownItems
                 Dim oItem As ToolStripMenuItem = Nothing
                 For Each sTag As String In sTags
                     oItem = oItems.OfType(Of ToolStripMenuItem)().First(Function(i) CStr(i.Tag) = sTag Or i.Text.Replace("&", "") = sTag)
                     oItems = oItem.DropDownItems
                 Next
                 oItem.PerformClick()
             End Sub)
    End Sub

    <Fact()>
    Public Sub Presence_PagesSortGroupAndOperatorTiles()
        Dim oView As PresenceView2 = OpenView()
        Assert.True(F.Wait(Function() Rows(oView).Count = 3))
        Dim oList As ListView = F.Ui(Function() CType(oView.ListView, ListView))
        MenuClick(oView, "Group", "None")
        MenuClick(oView, "Sort", "NAME")
        Assert.Equal("201,203,202", F.Ui(Function() String.Join(",", Rows(oView).Select(Function(i) i.Tag.Value("ShortName")))))
        Assert.True(F.Ui(Function() Rows(oView).All(Function(i) i.Group Is Nothing)))
        MenuClick(oView, "Group", "DEPARTMENT")
        Assert.Equal("Sales", F.Ui(Function() Row(oView, "201").Group.Header))
        Assert.Equal("NAME", CStr(F.Rows("EXTRADATA", "Type=OPERATORPRESENCE")(0).Value("Sort")))

        ' A new page holds the extensions added to it; it is kept on the server.
        F.Post(Sub() CType(ConnectFixture.Member(oView, "tsAdd"), ToolStripItem).PerformClick())
        Dim oEdit As Form = F.OpenForm("frmEdit")
        F.Ui(Sub()
                 ConnectFixture.Find(oEdit, "Label").Text = "Sales team"
                 CType(ConnectFixture.Find(oEdit, "btnOK"), Button).PerformClick()
             End Sub)
        Dim oToolbar As ToolStrip = ConnectFixture.Member(oView, "Toolbar")
        Assert.True(F.Wait(Function() oToolbar.Items.Cast(Of ToolStripItem)().Any(Function(i) i.Text = "Sales team")))
        ContextAction(oView, "201", "mnuAddPage")
        F.Ui(Sub() CType(ConnectFixture.Member(oView, "mnuAddPage"), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Sales team").PerformClick())
        F.Ui(Sub() oToolbar.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Sales team").PerformClick())
        Assert.True(F.Wait(Function() Rows(oView).Count = 1 AndAlso Row(oView, "201") IsNot Nothing))
        Assert.Contains(F.DeviceId("201"), CStr(F.Rows("EXTRADATA", "Type=OPERATORPRESENCE")(0).Value("Pages\Page\Devices")))
        F.Ui(Sub() CType(ConnectFixture.Member(oView, "tsAll"), ToolStripItem).PerformClick())
        Assert.True(F.Wait(Function() Rows(oView).Count = 3))

        ' Operator tiles, kept as the view the window opens with next time.
        MenuClick(oView, "View", "OPERATOR")
        Assert.True(F.Wait(Function() oList.View = View.Tile And oList.OwnerDraw And Rows(oView).Count = 3))
        F.CloseAll("frmPresence")
        oView = OpenView()
        Assert.Equal(View.Tile, F.Ui(Function() CType(oView.ListView, ListView).View))
        MenuClick(oView, "View", "EXTENSION")
        Assert.Equal("EXTENSION", Common.GetSetting("User\Presence\View"))
        F.CloseAll("frmPresence")
    End Sub

    <Fact()>
    Public Sub Presence_CallItemsReachTheDevice()
        Dim oView As PresenceView2 = OpenView()
        Assert.True(F.Wait(Function() Rows(oView).Count = 3))
        Dim Calls As Func(Of String, String, Boolean) = Function(sExtension, sState) F.Rows("CONNECTION", "DeviceId=" & F.DeviceId(sExtension)).Any(Function(c) CStr(c.Value("State")) = sState)
        Dim PickUp202 As Action = Sub()
                                      F.Ring("202", "0123456789")
                                      Assert.True(F.Wait(Function() Row(oView, "202").SubItems(3).Text = "RINGING"))
                                      ContextAction(oView, "202", "mnuDeflect")
                                      Assert.True(F.Wait(Function() UCClientUi.gDevice.ConnectedConnectionId <> ""), "no pickup")
                                  End Sub

        ContextAction(oView, "202", "mnuMakeCall")
        Assert.True(F.Wait(Function() Calls("202", "RINGING")), "no call to 202")
        F.Reset()

        PickUp202()
        ContextAction(oView, "203", "mnuMakeCall")
        Assert.True(F.Wait(Function() Calls("203", "RINGING") And Calls("201", "HELD")), "no consult call")
        F.Reset()

        PickUp202()
        ContextAction(oView, "203", "mnuTransfer")
        Assert.True(F.Wait(Function() Calls("203", "RINGING") And UCClientUi.gDevice.ConnectionsCount = 0), "no transfer")
        F.Reset()

        PickUp202()
        ContextAction(oView, "202", "mnuVM")
        Assert.True(F.Wait(Function() F.Rows("CONNECTION", "DeviceId=" & F.DeviceId("202")).Any(Function(c) IsTrue(c.Value("Voicemail")))), "no voice mail transfer")
        F.Reset()

        F.Ring("201", "0123456789")
        Assert.True(F.Wait(Function() UCClientUi.gDevice.RingingConnectionId <> ""))
        ContextAction(oView, "203", "mnuDeflect")
        Assert.True(F.Wait(Function() Calls("203", "RINGING") And UCClientUi.gDevice.ConnectionsCount = 0), "no deflect")
        F.Reset()

        ContextAction(oView, "203", "tsDND")
        Assert.True(F.Wait(Function() IsTrue(F.Rows("DEVICE", "ShortName=203")(0).Value("DndState"))), "no DND")
        F.Bob.dbCommand("DEVICE", "Feature", New dbPacket("Packet", "Id=203,Feature=DND,State=OFF"))
        Assert.True(F.Wait(Function() Row(oView, "203").SubItems(7).Text = ""), "DND is still shown")
        ' Escape leaves the destination box without forwarding
        ContextAction(oView, "203", "tsForward")
        F.Ui(Sub()
                 Dim oDest As ToolStripTextBox = ConnectFixture.Member(oView, "tsForwardDest")
                 oDest.Text = "202"
                 ConnectFixture.Member(oView, "tsForwardDest_KeyPress", oDest, New KeyPressEventArgs(ChrW(27)))
             End Sub)
        Assert.NotEqual("202", CStr(F.Rows("DEVICE", "ShortName=203")(0).Value("ForwardState")))
        ContextAction(oView, "203", "tsForward")
        F.Ui(Sub()
                 Dim oDest As ToolStripTextBox = ConnectFixture.Member(oView, "tsForwardDest")
                 oDest.Text = "202"
                 ConnectFixture.Member(oView, "tsForwardDest_KeyPress", oDest, New KeyPressEventArgs(vbCr))
             End Sub)
        Assert.True(F.Wait(Function() CStr(F.Rows("DEVICE", "ShortName=203")(0).Value("ForwardState")) = "202"), "no forward")
        F.Bob.dbCommand("DEVICE", "Feature", New dbPacket("Packet", "Id=203,Feature=FORWARD,State=OFF"))
        F.CloseAll("frmPresence")
    End Sub

    <Fact()>
    Public Sub Presence_ItemsOpenTheirWindows()
        Dim oView As PresenceView2 = OpenView()
        Assert.True(F.Wait(Function() Rows(oView).Count = 3))
        ContextAction(oView, "202", "mnuHistory")
        Dim oHistory As Form = F.OpenForm("frmCallHistory")
        Assert.Equal("Call History: Bob Sample", F.Ui(Function() oHistory.Text))
        F.CloseAll("frmCallHistory")
        ContextAction(oView, "202", "mnuSendMsg")
        Dim oChat As Form = F.OpenForm("frmChat")
        Assert.True(F.Wait(Function() oChat.Text.Contains("(202)")), "no chat with 202")
        F.CloseAll("frmChat")
        ContextAction(oView, "202", "mnuSendSms")
        oChat = F.OpenForm("frmChat")
        Assert.True(F.Wait(Function() oChat.Text.Contains("07700900202")), "no chat with 202's mobile")
        F.CloseAll("frmChat")

        ContextAction(oView, "203", "tsEditDetails")
        Dim oEdit As Form = F.OpenForm("frmEdit")
        F.Ui(Sub()
                 ConnectFixture.Find(oEdit, "Department").Text = "Lobby"
                 CType(ConnectFixture.Find(oEdit, "btnOK"), Button).PerformClick()
             End Sub)
        Assert.True(F.Wait(Function() Row(oView, "203").SubItems(2).Text = "Lobby"), "the change is not on the server")

        MenuClick(oView, "View", "USER")
        Assert.True(F.Wait(Function() Row(oView, "bob") IsNot Nothing))
        ContextAction(oView, "bob", "tsProfile")
        Dim oProfile As Form = F.OpenForm("frmProfile")
        F.Ui(Sub()
                 SetComboId(ConnectFixture.Find(oProfile, "cmbUserState"), "AWAY")
                 ConnectFixture.Find(oProfile, "txtAbsenceText").Text = "At lunch"
                 CType(ConnectFixture.Find(oProfile, "btnOK"), Button).PerformClick()
             End Sub)
        Assert.True(F.Wait(Function() CStr(F.Rows("USER", "ShortName=bob")(0).Value("UserState")) = "AWAY"), "no availability set")
        Assert.Equal("At lunch", CStr(F.Rows("USER", "ShortName=bob")(0).Value("AbsenceText")))
        MenuClick(oView, "View", "EXTENSION")
        F.CloseAll("frmPresence")
    End Sub
End Class
