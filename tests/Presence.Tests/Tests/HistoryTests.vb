''' <summary>Call History: the device's completed calls, and another extension's or user's calls
''' (OtherHistory, as presence raises it).</summary>
<Collection("Connect")>
Public Class HistoryTests
    Private ReadOnly F As ConnectFixture

    Public Sub New(ByVal oFixture As ConnectFixture)
        F = oFixture
    End Sub

    Private Function Calls(ByVal oForm As Form) As List(Of String)
        Return F.Ui(Function() CType(ConnectFixture.Find(oForm, "History").Controls(0), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Skip(1).Select(Function(s) s.Text))).ToList())
    End Function

    <Fact()>
    Public Sub CallHistory_TheDevicesCompletedCalls_ACallEndedShowsAtOnce()
        F.DoAction("CallHistory")
        Dim oForm As Form = F.OpenForm("frmCallHistory")
        Assert.True(F.Wait(Function() Calls(oForm).Contains("Missed|01632960123|Carol Jones|0:00")), String.Join(" / ", Calls(oForm)))
        Assert.Contains("Internal|202|Bob Sample|1:35", Calls(oForm))
        Dim iCalls As Integer = Calls(oForm).Count
        UCClientUI.UCClientUi.gDevice.MakeCall("0118 496 0000")
        Assert.True(F.Wait(Function() UCClientUI.UCClientUi.gDevice.ConnectedConnectionId <> ""))
        UCClientUI.UCClientUi.gDevice.Hangup("*")
        Assert.True(F.Wait(Function() Calls(oForm).Count = iCalls + 1), "the ended call is not shown")
        Assert.StartsWith("Outbound|0118 496 0000|", Calls(oForm)(0))
        F.CloseAll("frmCallHistory")
    End Sub

    <Fact()>
    Public Sub OtherHistory_FiltersByDeviceOrUser()
        Dim xBob As dbPacket = F.Rows("USER", "ShortName=bob")(0)
        F.Bob.dbCreate("CONNECTIONHISTORY", New dbPacket("Values", "DeviceId=" & F.DeviceId("202") & ",UserId=" & xBob.Id & ",Start=2024-05-03T08:00:00,Direction=O,DurationTotal=61,ContactTel=01134960555,CalledContact\Name=Dan Brown"))
        Dim xDevice As dbPacket = F.Rows("DEVICE", "ShortName=202")(0)
        xDevice.Value("Filter\DeviceId") = xDevice.Id
        F.DoAction("OtherHistory(,Name=Bob Sample)", xDevice)
        Dim oForm As Form = F.OpenForm("frmCallHistory")
        Assert.Equal("Call History: Bob Sample", F.Ui(Function() oForm.Text))
        Assert.True(F.Wait(Function() Calls(oForm).Contains("Outbound|01134960555|Dan Brown|1:01")), String.Join(" / ", Calls(oForm)))
        Assert.DoesNotContain(Calls(oForm), Function(s) s.Contains("Carol Jones"))

        xBob.Value("Filter\UserId") = xBob.Id
        F.DoAction("OtherHistory(,Name=Bob Sample)", xBob)
        Assert.True(F.Wait(Function() Calls(oForm).Count = 1 AndAlso Calls(oForm)(0).Contains("Dan Brown")), String.Join(" / ", Calls(oForm)))
        F.CloseAll("frmCallHistory")
    End Sub
End Class
