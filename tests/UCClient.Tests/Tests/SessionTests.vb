''' <summary>A Session against the stand-in server: requests, monitors, live entities and calls.</summary>
Public Class SessionTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    Private Function Connect() As Session
        Dim oSession As New Session()
        Dim Result As dbResult = oSession.AutoConnect(m_Server.Server, "UCDevice", "alice", "", "Client")
        Assert.True(Result.Success, Result.ErrorCode & " " & Result.ErrorText)
        Return oSession
    End Function

    Private Shared Function WaitFor(ByVal oCheck As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(10)
        While Not oCheck() AndAlso Now < dEnd
            Threading.Thread.Sleep(50)
        End While
        Return oCheck()
    End Function

    <Fact()>
    Public Sub Login_RequestAndPolicies()
        Dim oSession As Session = Connect()
        Assert.True(oSession.Connected)
        Assert.Equal("alice", CStr(oSession.User.Value("ShortName")))
        Assert.True(oSession.HasPolicy("EditAB"))
        Assert.False(oSession.HasPolicy("NoSuchPolicy"))

        Dim Result As dbResult = oSession.dbGet("DEVICE", New dbFilter("ShortName", "202"), New dbFields("Id,ShortName,Name"))
        Assert.True(Result.Success)
        Assert.Equal(1, Result.Entities.Count)
        Assert.Equal("202", CStr(Result.FirstEntity.Value("ShortName")))
        Assert.NotEqual("", Result.FirstEntity.Id)

        ' A wrong server address fails at once, and requests without a connection say so.
        Dim oNone As New Session()
        Assert.False(oNone.AutoConnect("", "UCDevice", "", "", "Client").Success)
        Assert.Equal("NOSESSION", oNone.dbGet("DEVICE", New dbFilter()).ErrorCode)
        oSession.Close()
    End Sub

    <Fact()>
    Public Sub Entity_UpdatedByAnotherSession()
        Dim oFirst As Session = Connect(), oSecond As Session = Connect()
        Dim oDevice As Entity = oFirst.dbGetEntity("DEVICE", New dbFilter("ShortName", "203"), New dbFields("All"), True)
        Assert.NotNull(oDevice)
        Dim sChanges As String = ""
        AddHandler oDevice.Updated, Sub(sId, xPacket, sChanged) sChanges = sChanged

        Dim Result As dbResult = oSecond.dbSet("DEVICE", New dbFilter("Id", oDevice.Id), New dbValues("UserState=Busy"))
        Assert.Equal(1, CInt(Result.Value("RowsAffected", 0)))
        Assert.True(WaitFor(Function() sChanges <> ""))
        Assert.Contains("UserState", sChanges)
        Assert.Equal("Busy", CStr(oDevice.Value("UserState")))

        ' The list follows rows that are created and deleted.
        Dim oList As Entities = oFirst.dbGetEntities("COMPANY", New dbFilter("Town", "Testtown"), Nothing, True)
        Dim sAdded As String = "", sRemoved As String = ""
        AddHandler oList.Added, Sub(sId, xPacket) sAdded = sId
        AddHandler oList.Removed, Sub(sId) sRemoved = sId
        Dim sNewId As String = oSecond.dbCreate("COMPANY", New dbValues("Name=New Ltd,Town=Testtown")).Packet.Value("Id")
        Assert.True(WaitFor(Function() sAdded = sNewId))
        Assert.Single(oList)
        oSecond.dbDelete("COMPANY", New dbFilter("Id", sNewId))
        Assert.True(WaitFor(Function() sRemoved = sNewId))
        oFirst.Close()
        oSecond.Close()
    End Sub

    <Fact()>
    Public Sub MakeCall_MonitorRowsAndCommandStates()
        Dim oSession As Session = Connect()
        Dim sCaller As String = oSession.dbGet("DEVICE", New dbFilter("ShortName", "201")).FirstEntity.Id
        Dim sCalled As String = oSession.dbGet("DEVICE", New dbFilter("ShortName", "202")).FirstEntity.Id
        Dim oEvents As New Concurrent.ConcurrentQueue(Of String)
        Dim oResponses As New Concurrent.ConcurrentDictionary(Of String, dbResult)
        AddHandler oSession.AsyncMonitor, Sub(sMonitorId, sEvent, xPacket) oEvents.Enqueue(sMonitorId & " " & sEvent & " " & CStr(xPacket.Value("Values\State")) & " " & xPacket.Id)
        AddHandler oSession.AsyncResponse, Sub(sRequestId, Result) oResponses(sRequestId) = Result

        Assert.True(oSession.dbMonitor("CONNECTION", "UC-CONN:" & sCaller, New dbFilter("DeviceId", sCaller), Nothing, New dbFields("All,Call\All"), New dbOptions("InitialValues")).Success)
        Assert.True(oSession.dbMonitor("CONNECTION", "UC-CONN:" & sCalled, New dbFilter("DeviceId", sCalled), Nothing, New dbFields("All,Call\All"), Nothing).Success)
        Assert.True(oSession.dbMonitor("CONNECTIONHISTORY", "UC-COMPLETE:" & sCaller, New dbFilter("DeviceId", sCaller), Nothing, Nothing, Nothing).Success)

        Dim sCallId As String = GetGuid(False)
        Dim xCommand As New dbPacket("Packet", "Command=MakeCall,Entity=DEVICE,Id=" & sCaller & ",Destination=202,NewConnectionId=" & sCallId & ",RequestId=PENDING:1")
        oSession.Send(xCommand)
        Assert.True(WaitFor(Function() oResponses.ContainsKey("PENDING:1")))
        Assert.True(oResponses("PENDING:1").Success)
        Assert.True(WaitFor(Function() oEvents.Any(Function(s) s.StartsWith("UC-CONN:" & sCalled) AndAlso s.Contains(" RINGING "))))
        Assert.Contains(oEvents, Function(s) s = "UC-CONN:" & sCaller & " ADD DIALTONE " & sCallId OrElse s.StartsWith("UC-CONN:" & sCaller & " UPDATE DIALTONE"))
        Dim sRinging As String = oEvents.First(Function(s) s.StartsWith("UC-CONN:" & sCalled) AndAlso s.Contains(" RINGING ")).Split(" "c)(3)

        ' Answer on the called leg connects both; hang-up removes the call into the history.
        oSession.Send(New dbPacket("Packet", "Command=Answer,Entity=CONNECTION,Id=" & sRinging & ",RequestId=PENDING:2"))
        Assert.True(WaitFor(Function() oEvents.Contains("UC-CONN:" & sCaller & " UPDATE CONNECTED " & sCallId)))
        oSession.Send(New dbPacket("Packet", "Command=Hold,Entity=CONNECTION,Id=" & sCallId & ",RequestId=PENDING:3"))
        Assert.True(WaitFor(Function() oEvents.Contains("UC-CONN:" & sCaller & " UPDATE HELD " & sCallId)))
        oSession.Send(New dbPacket("Packet", "Command=Hangup,Entity=CONNECTION,Id=" & sCallId & ",RequestId=PENDING:4"))
        Assert.True(WaitFor(Function() oEvents.Any(Function(s) s.StartsWith("UC-CONN:" & sCaller & " REMOVE"))))
        Assert.True(WaitFor(Function() oEvents.Any(Function(s) s.StartsWith("UC-COMPLETE:" & sCaller & " ADD"))))

        ' A command on a call that is gone fails with its reason.
        oSession.Send(New dbPacket("Packet", "Command=Answer,Entity=CONNECTION,Id=" & sCallId & ",RequestId=PENDING:5"))
        Assert.True(WaitFor(Function() oResponses.ContainsKey("PENDING:5")))
        Assert.False(oResponses("PENDING:5").Success)
        oSession.dbMonitorEnd("UC-CONN:" & sCaller)
        oSession.Close()
    End Sub
End Class
