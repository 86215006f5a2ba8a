''' <summary>The phone window's jobs, each run in the started program against the stand-in.</summary>
<Collection("Phone")>
Public Class PhoneTests
    Implements IDisposable

    Private ReadOnly App As PhoneApp

    Public Sub New(ByVal oApp As PhoneApp)
        App = oApp
        App.DoAction("Phone")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Clear()
    End Sub

    Private Function Text(ByVal oParent As Control, ByVal sName As String) As String
        Return App.Ui(Function() PhoneApp.Find(Of Control)(oParent, sName).Text)
    End Function

    <Fact()>
    Public Sub PhoneWindow_OpensOnScreen_MenuMinimiseCloseHide()
        Dim oPhone As Form = App.Phone
        App.Ui(Sub()
                   oPhone.Hide()
                   oPhone.Location = New Drawing.Point(5000, 5000)
               End Sub)
        App.DoAction("ShowCall")
        Assert.True(App.Ui(Function() oPhone.Visible AndAlso Screen.PrimaryScreen.WorkingArea.Contains(oPhone.Bounds)))
        App.Ui(Sub() oPhone.Hide())
        App.DoAction("DoubleClick")
        Assert.True(App.Ui(Function() oPhone.Visible))

        App.Click(App.Ui(Function() PhoneApp.Find(Of Control)(oPhone, "btnMenu")))
        Dim oMenu As ContextMenuStrip = App.Ui(Function() UCClientUI.UCClientUi.gTrayMenu.TrayIcon.ContextMenuStrip)
        Assert.True(App.Ui(Function() oMenu.Visible))
        App.Ui(Sub() oMenu.Close())

        ' Mono without a window manager reports Normal for a minimised window: the restore is what is seen.
        App.Click(App.Ui(Function() PhoneApp.Find(Of Control)(oPhone, "btnMin")))
        App.DoAction("Phone")
        Assert.True(App.Ui(Function() oPhone.Visible AndAlso oPhone.WindowState = FormWindowState.Normal))

        App.Click(App.Ui(Function() PhoneApp.Find(Of Control)(oPhone, "btnClose")))
        Assert.False(App.Ui(Function() oPhone.Visible))
        App.DoAction("Phone")
        App.Ui(Sub() Common.xCombinedSettings.Value("User\Interface\CloseAction") = "HIDE")
        App.Click(App.Ui(Function() PhoneApp.Find(Of Control)(oPhone, "btnClose")))
        App.Ui(Sub() Common.xCombinedSettings.Value("User\Interface\CloseAction") = "")
        Assert.False(App.Ui(Function() oPhone.Visible))
        App.DoAction("Phone")
        Assert.True(App.Ui(Function() oPhone.Visible))
    End Sub

    <Fact()>
    Public Sub KeysTypedOnThePhone_DialThenSendDtmf()
        App.Type("0612345678" & vbCr)
        Dim sId As String = App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED" AndAlso CStr(c.Value("Call\CalledContact\Tel")) = "0612345678").Id
        Assert.Equal("", Text(App.Page, "lblDial"))
        App.Type("12#")
        App.WaitCall(Function(c) c.Id = sId AndAlso CStr(c.Value("DTMF")) = "12#")
        Assert.Equal("", Text(App.Page, "lblDial"))
    End Sub

    <Fact()>
    Public Sub MakeCallContactSendDigits_ReachTheCallPage()
        App.DoAction("MakeCall(,Destination=0612345678)")
        Dim sId As String = App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED").Id
        App.DoAction("SendDigits(,Destination=99)")
        App.WaitCall(Function(c) CStr(c.Value("DTMF")) = "99")
        App.DoAction("SendDigits()")
        Assert.Equal("Send digits", App.AnswerMakeCall("7"))
        App.WaitCall(Function(c) CStr(c.Value("DTMF")) = "997")
        App.DoAction("Contact(,ConnectionId=" & sId & ")")
        Dim oContact As Form = App.OpenForm("frmContact")
        Assert.Equal("0612345678", App.Ui(Function() PhoneApp.Find(Of Control)(oContact, "txtPhone1").Text))
    End Sub

    <Fact()>
    Public Sub InboundCall_ShownWithCaller_AnswerHoldUnholdHangup()
        App.Ring("0123456789")
        Assert.True(PhoneApp.Wait(Function() App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items.Count = 1)))
        Assert.True(PhoneApp.Wait(Function() App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items(0).SubItems(1).Text = "Ringing")))
        Assert.Equal("Carol Jones", App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items(0).Text))
        Assert.Equal("Carol Jones", App.Ui(Function() CType(PhoneApp.Find(Of Control)(App.Page, "CallItem1"), UCClientUI.CallItem).Contact.Value("Name")))
        App.ClickAction("actAnswer")
        App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED")
        App.ClickAction("actHold")
        App.WaitCall(Function(c) CStr(c.Value("State")) = "HELD")
        App.ClickAction("actUnhold")
        App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED")
        App.ClickAction("actHangup")
        Assert.True(PhoneApp.Wait(Function() App.Calls().Count = 0 AndAlso App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items.Count = 0)))
    End Sub

    ''' <summary>A call rung from outside and answered on the phone; its id.</summary>
    Private Function AnsweredCall() As String
        Dim sId As String = App.Ring("0123456789")
        App.ClickAction("actAnswer")
        App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED")
        Return sId
    End Function

    ''' <summary>The transfer panel (held and consult call) is in front of the call panel.</summary>
    Private Function PanelInFront() As Boolean
        Dim oPage As UCClientUI.CallPage = App.Page
        Return App.Ui(Function() oPage.Controls.GetChildIndex(PhoneApp.Find(Of Control)(oPage, "pnlDual")) < oPage.Controls.GetChildIndex(PhoneApp.Find(Of Control)(oPage, "pnlCall")))
    End Function

    <Fact()>
    Public Sub SecondCall_TransferPanel_ConsultCancelComplete()
        Dim sHeld As String = AnsweredCall()
        Dim oDual As UCClientUI.CallDual = App.Ui(Function() PhoneApp.Find(Of UCClientUI.CallDual)(App.Page, "dualConsult"))
        For Each sEnd As String In New String() {"calAction1", "calAction2"}
            App.ClickAction("actConsult")
            Assert.Equal("Consult", App.AnswerMakeCall("202"))
            App.WaitCall(Function(c) c.Id = sHeld AndAlso CStr(c.Value("State")) = "HELDXFER")
            Assert.True(PhoneApp.Wait(Function() PanelInFront() AndAlso App.Ui(Function() CStr(oDual.CurrentContact.Value("Tel")) = "202")), "no transfer panel")
            App.Click(App.Ui(Function() PhoneApp.Find(Of Control)(oDual, sEnd)))
            If sEnd = "calAction1" Then App.WaitCall(Function(c) c.Id = sHeld AndAlso CStr(c.Value("State")) = "CONNECTED")
            Assert.True(PhoneApp.Wait(Function() Not PanelInFront()), "the transfer panel stays")
        Next
        Assert.True(PhoneApp.Wait(Function() App.Calls().Count = 0), "the transfer did not complete")
    End Sub

    <Fact()>
    Public Sub TransferPanel_ShowsTheHeldCall_LeavesOnConference_HangupEndsIt()
        Dim sHeld As String = AnsweredCall()
        ' A held side set up once the call is on (a phone window opened then) shows it when it is held.
        Dim oLate As UCClientUI.CallDual = App.Ui(Function()
                                                      Dim oDual As New UCClientUI.CallDual()
                                                      oDual.Initialize(App.Device, True)
                                                      Return oDual
                                                  End Function)
        App.ClickAction("actConsult")
        Assert.Equal("Consult", App.AnswerMakeCall("0612345678"))
        Dim sConsult As String = App.WaitCall(Function(c) c.Id <> sHeld AndAlso CStr(c.Value("State")) = "CONNECTED").Id
        Assert.True(PhoneApp.Wait(AddressOf PanelInFront), "no transfer panel")
        Assert.True(PhoneApp.Wait(Function() App.Ui(Function() oLate.CurrentConnection IsNot Nothing AndAlso oLate.CurrentConnection.Id = sHeld)), "the held call is not on the held side")
        App.Ui(Sub() oLate.Dispose())
        App.Ui(Function() App.Device.ConferenceComplete(sHeld, sConsult))
        App.WaitCall(Function(c) c.Id = sConsult AndAlso CStr(c.Value("State")) = "CONFERENCED")
        Assert.True(PhoneApp.Wait(Function() Not PanelInFront()), "the transfer panel stays")
        App.ClickAction("actHangup")
        Assert.True(PhoneApp.Wait(Function() App.Calls().Count = 0), "the conference did not end")
    End Sub

    <Fact()>
    Public Sub MakeCallForm_DeflectMakeCallSendDigitsTransfer_ReachTheDevice()
        Dim sRinging As String = App.Ring("0123456789")
        App.ClickAction("actDeflect")
        Assert.Equal("Deflect", App.AnswerMakeCall("203"))
        Assert.True(PhoneApp.Wait(Function() App.Calls().Count = 0), "not deflected")
        App.DoAction("MakeCall()")
        Assert.Equal("Make call", App.AnswerMakeCall("0612345678"))
        App.WaitCall(Function(c) CStr(c.Value("State")) = "CONNECTED")
        App.ClickAction("actSendDigits")
        App.AnswerMakeCall("5")
        App.WaitCall(Function(c) CStr(c.Value("DTMF")) = "5")
        App.ClickAction("actTransfer")
        Assert.Equal("Transfer", App.AnswerMakeCall("203"))
        Assert.True(PhoneApp.Wait(Function() App.Calls().Count = 0), "not transferred")
    End Sub

    <Fact()>
    Public Sub CallListAndOwnStatus_FollowTheDevice()
        App.DoAction("Presence")
        Dim oStatus As Control = App.Ui(Function() PhoneApp.Find(Of Control)(App.OpenForm("frmPresence"), "OwnStatus"))
        Assert.True(PhoneApp.Wait(Function() Text(oStatus, "lblState") = "Available  -  Onhook"), Text(oStatus, "lblState"))
        Assert.StartsWith("201 ", Text(oStatus, "lblName"))
        App.Ring("0123456789")
        Dim sSecond As String = App.Ring("0299999999")
        Assert.True(PhoneApp.Wait(Function() App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items.Count = 2)))
        Assert.True(PhoneApp.Wait(Function() Text(oStatus, "lblState") = "Available  -  Ringing"), Text(oStatus, "lblState"))
        App.Ui(Function() App.Device.Hangup(sSecond))
        Assert.True(PhoneApp.Wait(Function() App.Ui(Function() PhoneApp.Find(Of ListView)(App.Page, "lstCalls").Items.Count = 1)))
        App.DoAction("SetProfile(Busy)")
        Assert.True(PhoneApp.Wait(Function() Text(oStatus, "lblState").StartsWith("Busy")), Text(oStatus, "lblState"))
        App.DoAction("SetProfile(Available)")
    End Sub
End Class
