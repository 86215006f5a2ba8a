''' <summary>The rules the phone's jobs rest on: which party a call shows, how a call command is read
''' and handed on for its number, and what keys do to the typed number.</summary>
<Collection("Phone")>
Public Class RuleTests

    Private ReadOnly App As PhoneApp

    Public Sub New(ByVal oApp As PhoneApp)
        App = oApp
    End Sub

    <Theory()>
    <InlineData("O", "", "0611111111")>
    <InlineData("I", "", "0622222222")>
    <InlineData("N", "1", "0611111111")>
    <InlineData("N", "0", "0622222222")>
    Public Sub CallItem_ShowsTheOtherParty_ByNumberWhenTheNameIsEmpty(ByVal sDirection As String, ByVal sInitiator As String, ByVal sShown As String)
        Dim xCall As New dbPacket("Connection", "Id=1,State=CONNECTED,Direction=" & sDirection & ",Initiator=" & sInitiator)
        xCall.Value("Call\CalledContact\Tel") = "0611111111"
        xCall.Value("Call\CallerContact\Tel") = "0622222222"
        xCall.Value("Call\CallerContact\Name", True) = ""
        Dim sName As String = App.Ui(Function()
                                         Using oItem As New UCClientUI.CallItem()
                                             oItem.Redraw(xCall)
                                             Return oItem.Controls(0).Text
                                         End Using
                                     End Function)
        Assert.Equal(sShown, sName)
    End Sub

    <Theory()>
    <InlineData("MakeCall(Consult,ConnectionId=C1)", "Consult,ConnectionId=C1)", "Consult")>
    <InlineData("MakeCall(Transfer,ConnectionId=C1,HeldConnectionId=C0)", "Transfer,ConnectionId=C1)", "Transfer")>
    <InlineData("MakeCall(Deflect,ConnectionId=C1)", "Deflect,ConnectionId=C1)", "Deflect")>
    <InlineData("SendDigits(,ConnectionId=C1)", "SendDigits,ConnectionId=C1)", "Send digits")>
    <InlineData("MakeCall()", "MakeCall,ConnectionId=*)", "Make call")>
    Public Sub CommandWithoutNumber_IsHandedOnAsTheNumberDialogReadsIt(ByVal sCommand As String, ByVal sHanded As String, ByVal sTitle As String)
        Dim sAction As String = Nothing
        Dim oHandler As UCClientUI.CallPage.DoActionEventHandler = Sub(s, x) sAction = s
        App.DoAction("Phone")
        AddHandler App.Page.DoAction, oHandler
        Dim Result As dbResult = App.Ui(Function() App.Page.ConnectionCommand(sCommand))
        RemoveHandler App.Page.DoAction, oHandler
        Assert.True(Result.Pending)
        Assert.Equal(sHanded, sAction)
        Dim oForm As Form = App.OpenForm("frmMakeCall")
        Assert.Equal(sTitle, App.Ui(Function() oForm.Text))
        App.Ui(Sub() oForm.Close())
    End Sub

    <Fact()>
    Public Sub KeysWithoutCall_BuildTheNumber_BackspaceAndEscape()
        App.DoAction("Phone")
        Dim oDial As Control = App.Ui(Function() PhoneApp.Find(Of Control)(App.Page, "lblDial"))
        App.Type("+4412x3" & ChrW(Keys.Back))
        Assert.Equal("+4412", App.Ui(Function() oDial.Text))
        App.Type(ChrW(Keys.Escape))
        Assert.Equal("", App.Ui(Function() oDial.Text))
        Assert.Empty(App.Calls())
    End Sub
End Class
