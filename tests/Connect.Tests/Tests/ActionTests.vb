''' <summary>The tray's and the program's actions on the device, and what the device's events do.</summary>
<Collection("Program")>
Public Class ActionTests
    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(ByVal oProgram As ProgramFixture)
        m_Program = oProgram
    End Sub

    Private Function Wait(ByVal oCheck As Func(Of Boolean)) As Boolean
        Return ProgramFixture.Wait(oCheck)
    End Function

    ''' <summary>A call from the device to an outside number, connected at once; its connection row.</summary>
    Private Function ConnectedCall(ByVal sNumber As String) As dbPacket
        basConnect.DoAction("Dial(" & sNumber & ")", New dbPacket())
        Assert.True(Wait(Function() m_Program.Row("CONNECTION", "Number=" & sNumber & ",State=CONNECTED").Valid()))
        Assert.True(Wait(Function() ClientApp.gDevice.ConnectedConnectionId <> ""))
        Return m_Program.Row("CONNECTION", "Number=" & sNumber)
    End Function

    ''' <summary>Clicks an item of the tray menu's Availability group.</summary>
    Private Sub ClickAvailability(ByVal sText As String)
        Dim oGroup As ToolStripMenuItem = basConnect.gTrayMenu.TrayIcon.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Availability")
        oGroup.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text.Replace("&", "") = sText).PerformClick()
    End Sub

    <Fact()>
    Public Sub Availability_FromTheTrayAndAsFourLetters_ReachesTheUser()
        ClickAvailability("Meeting")
        Assert.True(Wait(Function() CStr(m_Program.Row("USER", "LoginName=root").Value("UserState")) = "BUSY"))
        basConnect.DoAction("SetProfile(Away)", New dbPacket())
        Assert.True(Wait(Function() CStr(m_Program.Row("USER", "LoginName=root").Value("UserState")) = "AWAY"))
        ClickAvailability("Available")
        Assert.True(Wait(Function() CStr(m_Program.Row("USER", "LoginName=root").Value("UserState")) = "AVAILABLE"))
    End Sub

    ''' <summary>The device's state as the tray icon shows it (its text ends with the state the icon is chosen by).</summary>
    Private Function TrayState(ByVal sState As String) As Boolean
        Return Wait(Function() basConnect.gTrayMenu.TrayIcon.Text.EndsWith(": " & sState))
    End Function

    <Fact()>
    Public Sub CallActions_HoldUnholdRecordAndHangup_OnTheLiveCall()
        Dim sId As String = ConnectedCall("5550101").Id
        Assert.True(TrayState("Offhook"))
        basConnect.DoAction("Hold", Nothing)
        Assert.True(Wait(Function() CStr(m_Program.Row("CONNECTION", "Id=" & sId).Value("State")) = "HELD"))
        Assert.True(TrayState("Held"))
        basConnect.DoAction("Unhold", Nothing)
        Assert.True(Wait(Function() CStr(m_Program.Row("CONNECTION", "Id=" & sId).Value("State")) = "CONNECTED"))
        Assert.True(TrayState("Offhook"))
        basConnect.DoAction("RecordSuspend", Nothing)
        Assert.True(Wait(Function() CStr(m_Program.Row("CONNECTION", "Id=" & sId).Value("Recording")) = "SUSPENDED"))
        basConnect.DoAction("RecordResume", Nothing)
        Assert.True(Wait(Function() CStr(m_Program.Row("CONNECTION", "Id=" & sId).Value("Recording")) = "ACTIVE"))
        basConnect.DoAction("Hangup", Nothing)
        Assert.True(Wait(Function() Not m_Program.Row("CONNECTION", "Id=" & sId).Valid()))
        Assert.True(TrayState("Onhook"))
    End Sub

    <Fact()>
    Public Sub Recent_ListsTheEndedCallAndDialsIt()
        Dim sId As String = ConnectedCall("5550103").Id
        basConnect.DoAction("Hangup", Nothing)
        Assert.True(Wait(Function() Not m_Program.Row("CONNECTION", "Id=" & sId).Valid()))
        Dim oEntry As ToolStripItem = Nothing
        Assert.True(Wait(Function()
                             Dim oMenu As ContextMenuStrip = basConnect.gTrayMenu.TrayIcon.ContextMenuStrip
                             oMenu.Show(New Point(600, 400))
                             Dim oRecent As ToolStripMenuItem = oMenu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Recent")
                             oEntry = oRecent.DropDownItems.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.Text.StartsWith("5550103"))
                             oMenu.Close()
                             Return oEntry IsNot Nothing
                         End Function))
        oEntry.PerformClick()
        Assert.True(Wait(Function() m_Program.Row("CONNECTION", "Number=5550103,State=CONNECTED").Valid()))
        Assert.True(Wait(Function() ClientApp.gDevice.ConnectedConnectionId <> ""))
        basConnect.DoAction("Hangup", Nothing)
        Assert.True(Wait(Function() Not m_Program.Row("CONNECTION", "Number=5550103").Valid()))
    End Sub

    <Fact()>
    Public Sub NewSettings_AppliedWhileACallRings()
        ' The settings are applied on the tray's thread while the device's thread brings the call's events to
        ' the tray and the phone window: neither may wait for the other.
        m_Program.Check.Send(New dbPacket("Packet", "Command=Ring,Entity=DEVICE,Destination=201,From=01632960777,RequestId=IGNORE"))
        Assert.True(Wait(Function() ClientApp.gDevice.RingingConnectionId <> ""))
        Dim xConfig As New dbPacket("Configuration")
        xConfig.SubPacket("User", True) = xUserSettings
        xConfig.SubPacket("Machine", True) = xMachineSettings
        For i As Integer = 1 To 3
            UCClientUI.UCClientUi.Reinitialize(xConfig)
            ProgramFixture.Wait(Function() False, 1)
        Next
        Assert.True(Wait(Function() ClientApp.gDevice.RingingConnectionId <> ""))
        ClientApp.gDevice.Hangup(ClientApp.gDevice.RingingConnectionId)
    End Sub

    <Fact()>
    Public Sub Ringing_ShowsThePhoneOnceRunsTheApplicationAndPreviews()
        Dim sOut As String = Path.Combine(m_Program.Folder, "ringing.txt")
        xUserSettings.Value("Interface\RingingAction") = "SHOWPHONEWINDOW"
        xUserSettings.Value("Events\Applications\App1\Id") = "RINGING"
        xUserSettings.Value("Events\Applications\App1\Application") = "/bin/sh"
        xUserSettings.Value("Events\Applications\App1\Parameters") = "-c ""echo %Call\CallerContact\Tel% >> " & sOut & """"
        ClientApp.gfrmPhone.Hide()

        m_Program.Check.Send(New dbPacket("Packet", "Command=Ring,Entity=DEVICE,Destination=201,From=01632960123,RequestId=IGNORE"))
        Assert.True(Wait(Function() ClientApp.gfrmPhone.Visible))
        Assert.True(Wait(Function() File.Exists(sOut) AndAlso File.ReadAllText(sOut).Contains("01632960123")))
        Assert.True(Wait(Function() Application.OpenForms.OfType(Of UCClientUI.frmPreview)().Any(Function(f) f.Visible)))
        Assert.Contains("Ringing", basConnect.gTrayMenu.TrayIcon.Text)

        ' The phone is hidden again: a second event of the same call does not show it a second time.
        ClientApp.gfrmPhone.Hide()
        basConnect.DoAction("Hold", Nothing)
        Dim sId As String = ClientApp.gDevice.RingingConnectionId
        ClientApp.gDevice.Answer(sId)
        Assert.True(Wait(Function() CStr(m_Program.Row("CONNECTION", "Id=" & sId).Value("State")) = "CONNECTED"))
        Assert.False(ClientApp.gfrmPhone.Visible)
        Assert.Single(File.ReadAllLines(sOut))

        ClientApp.gDevice.Hangup(sId)
        Assert.True(Wait(Function() Not Application.OpenForms.OfType(Of UCClientUI.frmPreview)().Any(Function(f) f.Visible)))
        xUserSettings.Remove("Events")
        xUserSettings.Remove("Interface")
    End Sub

    <Fact()>
    Public Sub RingingSound_AMissingFileIsLogged_TheCallRingsOn()
        Dim oLog As New StringWriter()
        Dim oError As TextWriter = Console.Error
        Console.SetError(oLog)
        xUserSettings.Value("Interface\RingingSound") = Path.Combine(m_Program.Folder, "missing.wav")
        m_Program.Check.Send(New dbPacket("Packet", "Command=Ring,Entity=DEVICE,Destination=201,From=01632960888,RequestId=IGNORE"))
        Assert.True(Wait(Function() oLog.ToString().Contains("@  basClientApp.PlaySound")), "the missing file is not logged")
        ProgramFixture.Wait(Function() False, 1)
        Console.SetError(oError)
        xUserSettings.Remove("Interface")
        Assert.True(Wait(Function() ClientApp.gDevice.RingingConnectionId <> ""))
        ClientApp.gDevice.Hangup(ClientApp.gDevice.RingingConnectionId)
    End Sub

    <Fact()>
    Public Sub ConnectionApi_WritesXmlTabAndTemplateFiles_DeletesThemAtTheEnd()
        Dim sDir As String = Path.Combine(m_Program.Folder, "connapi") & "/"
        Directory.CreateDirectory(sDir)
        xMachineSettings.Value("ConnectionAPIDir") = sDir
        For Each sCase As String In New String() {"XML|*|", "TXT|*|", "TXT|Tel=%Call\Contact\Tel%;State=%State%|Tel=5550102;State=CONNECTED"}
            Dim sParts() As String = sCase.Split("|"c)
            xMachineSettings.Value("ConnectionAPIMode") = sParts(0)
            xMachineSettings.Value("ConnectionAPIFormat") = sParts(1)
            ClientApp.gfrmSplash.InitConnectionApi()
            Dim sId As String = ConnectedCall("5550102").Id
            Dim sFile As String = sDir & "Connection-" & sId & "." & sParts(0)
            Assert.True(Wait(Function() File.Exists(sFile) AndAlso File.ReadAllText(sFile).Contains("CONNECTED")))
            Dim sText As String = File.ReadAllText(sFile)
            Select Case sParts(0) & sParts(1)
                Case "XML*" : Assert.Equal("CONNECTIONUPDATE", CStr(StringToPacket(sText).Value("Event")))
                Case "TXT*" : Assert.Equal({"CONNECTED", "5550102", sId, "O"}, sText.Split(vbTab(0)).Skip(1).Take(4))
                Case Else : Assert.Equal(sParts(2), sText)
            End Select
            basConnect.DoAction("Hangup", Nothing)
            Assert.True(Wait(Function() Not File.Exists(sFile)))
        Next
        xMachineSettings.Remove("ConnectionAPIMode")
        ClientApp.gfrmSplash.InitConnectionApi()
    End Sub

    <Fact()>
    Public Sub PeerRequest_AcceptedInItsBox_IsDoneWithOnTheServer()
        m_Program.Check.Send(New dbPacket("Packet", "Command=CreateAndSend,Entity=MESSAGE,Values\Destination=201,Values\ClassType=MR,Values\Body=May I follow you?,RequestId=IGNORE"))
        Dim oBox As Form = Nothing
        Assert.True(Wait(Function()
                             oBox = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                             Return oBox IsNot Nothing
                         End Function), "the request is not shown")
        oBox.Invoke(Sub() oBox.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
        Assert.True(Wait(Function() m_Program.Row("MESSAGE", "ClassType=MA,Destination=bob").Valid() And m_Program.Row("MESSAGE", "ClassType=MR,Destination=bob").Valid()))
        Assert.False(IsTrue(m_Program.Row("MESSAGE", "ClassType=MR,Destination=201").Value("Unread")))
    End Sub

    <Fact()>
    Public Sub WindowPlace_SavedAndRestored()
        basConnect.DoAction("Phone", Nothing)
        Assert.True(Wait(Function() ClientApp.gfrmPhone.Visible))
        ClientApp.gfrmPhone.Location = New Point(120, 140)
        basConnect.SaveLocation(ClientApp.gfrmPhone)
        ClientApp.gfrmPhone.Location = New Point(10, 10)
        basConnect.RestoreLocation(ClientApp.gfrmPhone)
        Assert.Equal(New Point(120, 140), ClientApp.gfrmPhone.Location)
        ClientApp.gfrmPhone.Hide()
    End Sub
End Class
