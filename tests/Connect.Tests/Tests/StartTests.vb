''' <summary>The start: settings, session, device and tray.</summary>
<Collection("Program")>
Public Class StartTests
    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(ByVal oProgram As ProgramFixture)
        m_Program = oProgram
    End Sub

    <Fact()>
    Public Sub Start_LoadsSettingsSessionDeviceAndTray()
        Assert.Equal("1", GetSetting("User\Recording\UI"))
        Assert.True(UCClientUI.UCClientUi.gSession.Connected)
        Assert.Equal("201", CStr(CType(ClientApp.gDevice.GetProperty("Data"), dbPacket).Value("ShortName")))
        Dim oItems As List(Of String) = basConnect.gTrayMenu.TrayIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToList()
        Assert.Contains("Phone", oItems)
        Assert.Contains("Call History", oItems)
        Assert.Contains("Exit Go Communicator", oItems)
    End Sub

    <Fact()>
    Public Sub Dial_FromTheTrayBox_CallsTheNumber()
        basConnect.DoAction("Dial([44202)", New dbPacket())
        Assert.True(ProgramFixture.Wait(Function() m_Program.Row("CONNECTION", "Number=+44202").Valid()))
    End Sub

    <Fact()>
    Public Sub Configuration_OpensOnTheTraysThread()
        ' under Mono a form on a thread of its own hangs when it scrolls
        Dim bSameThread As Boolean? = Nothing
        Dim iThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso TypeOf f Is UCClientUI.frmConfig)
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Stop()
                                    bSameThread = CInt(oForm.Invoke(Function() Threading.Thread.CurrentThread.ManagedThreadId)) = iThread
                                    CType(oForm.Controls.Find("btnCancel", True)(0), Button).PerformClick()
                                End Sub
        oTimer.Start()
        basConnect.DoAction("Settings", New dbPacket())
        Assert.True(ProgramFixture.Wait(Function() bSameThread.HasValue, 30), "the settings did not open")
        Assert.True(bSameThread.Value)
        oTimer.Dispose()
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
