''' <summary>The rules the actions rest on.</summary>
Public Class RuleTests
    <Fact()>
    Public Sub GetParam_ReadsANamedValueOfAnAction()
        Assert.Equal("42", UCClientUI.UCClientUi.GetParam("Hangup(ConnectionId=42,HeldConnectionId=7)", "ConnectionId"))
        Assert.Equal("7", UCClientUI.UCClientUi.GetParam("Hangup(ConnectionId=42,HeldConnectionId=7)", "HeldConnectionId"))
        Assert.Equal("x", UCClientUI.UCClientUi.GetParam("MultiAction(DeviceId=x)", "deviceid"))
        Assert.Equal("", UCClientUI.UCClientUi.GetParam("Hangup(ConnectionId=42)", "DeviceId"))
    End Sub
End Class
