''' <summary>The telephony jobs: each command goes to the stand-in and its result comes back as the
''' device's connection events.</summary>
Public Class CallTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    Private Function Alice() As UCDevice
        Return New UCDevice(m_Server.Server, "201")
    End Function

    Private Function Bob() As UCDevice
        Return New UCDevice(m_Server.Server, "202", "bob")
    End Function

    ''' <summary>201 calls 202 and 202 answers; the connection ids of 201 and of 202.</summary>
    Private Shared Function Connect(ByVal a As UCDevice, ByVal b As UCDevice) As String()
        Dim Result As dbResult = a.Tel.MakeCall("202")
        Assert.True(a.WaitPending(Result).Success)
        Dim sCaller As String = CStr(Result.Value("NewConnectionId"))
        Dim sCalled As String = CStr(b.WaitState("", "RINGING").Value("ConnectionId"))
        Assert.True(b.WaitPending(b.Tel.Answer(sCalled)).Success)
        a.WaitState(sCaller, "CONNECTED")
        b.WaitState(sCalled, "CONNECTED")
        Return {sCaller, sCalled}
    End Function

    <Fact()>
    Public Sub MakeCall_AnswerHoldUnholdHangup_History()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            Dim Result As dbResult = a.Tel.MakeCall("202")
            Assert.True(a.WaitPending(Result).Success)
            Dim sCaller As String = CStr(Result.Value("NewConnectionId"))
            a.WaitState(sCaller, "DIALTONE")
            Assert.Equal("202", CStr(a.WaitState(sCaller, "RINGBACK").Value("Call\CalledTel")))
            a.WaitFor("STATEUPDATE", Function(p) CStr(p.Value("State")) = "OFFHOOK")
            Dim sCalled As String = CStr(b.WaitState("", "RINGING").Value("ConnectionId"))
            b.WaitFor("STATEUPDATE", Function(p) CStr(p.Value("State")) = "RINGING")

            Assert.True(b.WaitPending(b.Tel.Answer(sCalled)).Success)
            a.WaitState(sCaller, "CONNECTED")
            Assert.True(a.WaitPending(a.Tel.Hold(sCaller)).Success)
            a.WaitState(sCaller, "HELD")
            Assert.True(a.WaitPending(a.Tel.Unhold(sCaller)).Success)
            a.WaitState(sCaller, "CONNECTED")

            Assert.True(a.WaitPending(a.Tel.Hangup(sCaller)).Success)
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sCaller)
            b.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sCalled)
            Dim xComplete As dbPacket = a.WaitFor("CONNECTIONCOMPLETE")
            Assert.Equal("202", CStr(xComplete.Value("CallHistory\CalledTel")))
            Dim xCalls As dbResult = a.Tel.GetCalls(Nothing, 10, 1)
            Assert.True(xCalls.Success)
            Assert.Equal(CStr(xComplete.Value("CallHistoryId")), CStr(xCalls.FirstEntity.Value("CallHistoryId")))
        End Using
    End Sub

    <Fact()>
    Public Sub InboundCall_RungByServer_Answered()
        Using a As UCDevice = Alice()
            Dim sLeg As String = a.RingFrom("0123456789")
            Dim xRinging As dbPacket = a.WaitState(sLeg, "RINGING")
            Assert.Equal("I", CStr(xRinging.Value("Direction")))
            Assert.Equal("0123456789", CStr(xRinging.Value("Call\CallerTel")))
            Assert.Equal(sLeg, a.Tel.RingingConnectionId)
            Assert.True(a.WaitPending(a.Tel.Answer(sLeg)).Success)
            a.WaitState(sLeg, "CONNECTED")
        End Using
    End Sub

    <Fact()>
    Public Sub TransferBlind_CallLeavesAndFarEndRingsTarget()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            Dim sIds() As String = Connect(a, b)
            Assert.True(a.WaitPending(a.Tel.TransferBlind(sIds(0), "203")).Success)
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sIds(0))
            Assert.Equal("203", CStr(b.WaitState(sIds(1), "RINGBACK").Value("Call\CalledTel")))
        End Using
    End Sub

    <Fact()>
    Public Sub ConsultTransfer_CancelRestores_CompleteJoins()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            Dim sIds() As String = Connect(a, b)
            Assert.True(a.WaitPending(a.Tel.SetupTransfer(sIds(0), "203")).Success)
            a.WaitState(sIds(0), "HELDXFER")
            Dim sConsult As String = CStr(a.WaitState("", "RINGBACK").Value("ConnectionId"))
            Assert.True(a.WaitPending(a.Tel.TransferCancel(sIds(0), sConsult)).Success)
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sConsult)
            a.WaitState(sIds(0), "CONNECTED")

            Assert.True(a.WaitPending(a.Tel.SetupTransfer(sIds(0), "203")).Success)
            a.WaitState(sIds(0), "HELDXFER")
            sConsult = CStr(a.WaitState("", "RINGBACK").Value("ConnectionId"))
            Assert.True(a.WaitPending(a.Tel.TransferComplete(sIds(0), sConsult)).Success)
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sIds(0))
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sConsult)
            Assert.Equal("203", CStr(b.WaitState(sIds(1), "RINGBACK").Value("Call\CalledTel")))
        End Using
    End Sub

    <Fact()>
    Public Sub Conference_HeldCallJoinsConsultCall()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            Dim sIds() As String = Connect(a, b)
            Assert.True(a.WaitPending(a.Tel.SetupConference(sIds(0), "0123456789")).Success)
            a.WaitState(sIds(0), "HELD")
            Dim sConsult As String = CStr(a.WaitFor("CONNECTIONUPDATE", Function(p) CStr(p.Value("State")) = "CONNECTED" AndAlso CStr(p.Value("ConnectionId")) <> sIds(0)).Value("ConnectionId"))
            Assert.True(a.WaitPending(a.Tel.ConferenceComplete(sIds(0), sConsult)).Success)
            a.WaitState(sConsult, "CONFERENCED")
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sIds(0))
            b.WaitState(sIds(1), "CONFERENCED")
        End Using
    End Sub

    <Fact()>
    Public Sub Deflect_RingingCallMovesToAnotherDevice()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            a.Tel.MakeCall("202")
            Dim sRinging As String = CStr(b.WaitState("", "RINGING").Value("ConnectionId"))
            Assert.True(b.WaitPending(b.Tel.Deflect(sRinging, "203")).Success)
            b.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sRinging)
            Assert.Equal(sRinging, b.Session.dbGet("CONNECTION", New dbFilter("Device.ShortName", "203")).FirstEntity.Id)
        End Using
    End Sub

    <Fact()>
    Public Sub Pickup_RingingCallOfAnotherDevice()
        Using a As UCDevice = Alice(), b As UCDevice = Bob()
            Dim sCaller As String = CStr(a.Tel.MakeCall("203").Value("NewConnectionId"))
            a.WaitState(sCaller, "RINGBACK")
            Assert.True(b.WaitPending(b.Tel.Pickup("203")).Success)
            b.WaitState("", "CONNECTED")
            a.WaitState(sCaller, "CONNECTED")
        End Using
    End Sub

    <Fact()>
    Public Sub DtmfRecordAndHangup_OnTheCallGivenAsStar()
        Using a As UCDevice = Alice()
            Dim sCall As String = CStr(a.Tel.MakeCall("0123456789").Value("NewConnectionId"))
            a.WaitState(sCall, "CONNECTED")
            Assert.True(a.WaitPending(a.Tel.SendDTMF(sCall, "12#")).Success)
            a.WaitFor("CONNECTIONUPDATE", Function(p) CStr(p.Value("DTMF")) = "12#")
            Assert.True(a.WaitPending(a.Tel.RecordSuspend("*")).Success)
            a.WaitFor("CONNECTIONUPDATE", Function(p) CStr(p.Value("Recording")) = "SUSPENDED")
            Assert.True(a.WaitPending(a.Tel.RecordResume("*")).Success)
            a.WaitFor("CONNECTIONUPDATE", Function(p) CStr(p.Value("Recording")) = "ACTIVE")
            Assert.True(a.WaitPending(a.Tel.Hangup("*")).Success)
            a.WaitFor("CONNECTIONREMOVE", Function(p) CStr(p.Value("ConnectionId")) = sCall)
        End Using
    End Sub

    <Fact()>
    Public Sub FeatureDnd_OnAndOff_UpdatesTheAccount()
        Using a As UCDevice = Alice()
            Assert.True(a.WaitPending(a.Tel.Feature("DND", "ON")).Success)
            a.WaitFor("ACCOUNTUPDATE", Function(p) IsTrue(p.Value("DndState")))
            Assert.True(a.WaitPending(a.Tel.Feature("DND", "OFF")).Success)
            a.WaitFor("ACCOUNTUPDATE", Function(p) Not IsTrue(p.Value("DndState")))
        End Using
    End Sub
End Class
