''' <summary>The settings dialog's jobs, each through its controls as Connect opens it, on settings
''' with a UC device (201) on the stand-in and one rule in each list.</summary>
Public Class SettingsTests
    Implements IClassFixture(Of ServerFixture), IDisposable

    Private ReadOnly m_Server As ServerFixture
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "settings-tests-" & GetGuid(False))

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
        ' the file dialogs start in the current folder
        Directory.CreateDirectory(m_Folder)
        Environment.CurrentDirectory = m_Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(m_Folder, True)
    End Sub

    Private Function Settings(Optional ByVal sMode As String = "CRM") As dbPacket
        Return StringToPacket("<Configuration><User><Dialing><ApplicationOn>1</ApplicationOn><ApplicationTextboxes><Textbox1><Type>Windows</Type><Application>notepad</Application><Form>Untitled - Notepad</Form><Textbox>Edit1</Textbox></Textbox1></ApplicationTextboxes></Dialing>" &
            "<Recording><Applications><Application1><Type>Web</Type><Application>crm.example.com</Application><Form>Payment</Form><Title>Card payment</Title></Application1></Applications></Recording>" &
            "<Events><Applications><Event1><Category>Call</Category><Id>Ringing</Id><Application>/bin/echo</Application><Parameters>%Tel%</Parameters></Event1></Applications></Events></User>" &
            "<Machine><Server>" & m_Server.Server & "</Server><DeviceMode>MACHINE</DeviceMode><Mode>" & sMode & "</Mode><Devices><MainDevice><ShortName>devUC.Device</ShortName><Device>201</Device><Id>MAIN201</Id></MainDevice></Devices></Machine></Configuration>")
    End Function

    <Fact()>
    Public Sub Cancel_ChangesNothing()
        Dim xConfig As dbPacket = Settings()
        Dim sBefore As String = xConfig.OuterXml
        Dim Result As dbResult = Configure(xConfig, Sub(f)
                                                        Field(Of TextBox)(f, "setServer").Text = ""
                                                        Click(f, "btnCancel")
                                                    End Sub)
        Assert.False(Result.Success)
        Assert.Equal("ABORTED", Result.ErrorCode)
        Assert.Equal(sBefore, xConfig.OuterXml)
    End Sub

    <Fact()>
    Public Sub Telephony_DetectServer_SavedToMainDevice_UsedAfterApply()
        UCClientUi.Initialize("Settings tests", "CRM", Settings(), False)
        Assert.Equal("201", CStr(CType(gAccounts.First(), Interfaces.IDevice).GetProperty("Data").Value("ShortName")))
        Dim Result As dbResult
        Using oDiscovery As New ServerFixture(21059)
            Result = Configure(Settings(), Sub(f)
                                               Dim txtServer As TextBox = Field(Of TextBox)(f, "setServer")
                                               Assert.Equal(m_Server.Server, txtServer.Text)
                                               Click(f, "setServerDetect")
                                               Assert.True(Wait(Function() txtServer.Text = "127.0.0.1"), txtServer.Text)
                                               txtServer.Text = m_Server.Server
                                               Assert.Equal("201", Field(Of TextBox)(f, "setDeviceAddress").Text)
                                               Field(Of TextBox)(f, "setDeviceAddress").Text = "202"
                                               Field(Of RadioButton)(f, "setUserMode3").Checked = True
                                               Click(f, "btnSave")
                                           End Sub)
        End Using
        Assert.True(Result.Success)
        Assert.Equal("202", CStr(Result.Packet.Value("Machine\Devices\MainDevice\Device")))
        Assert.Equal("devUC.Device", CStr(Result.Packet.Value("Machine\Devices\MainDevice\ShortName")))
        Assert.Equal("MAIN201", CStr(Result.Packet.Value("Machine\Devices\MainDevice\Id")))
        Assert.Equal("NONE", CStr(Result.Packet.Value("Machine\UserMode")))

        ' Connect applies the result (ClientApp.Async_Configure): the main device is now 202
        Result.Packet.Value("Machine\UserMode") = "NT"
        UCClientUi.Reinitialize(Result.Packet)
        Assert.Equal("202", CStr(CType(gAccounts.First(), Interfaces.IDevice).GetProperty("Data").Value("ShortName")))
    End Sub

    <Fact()>
    Public Sub Interface_SavedAndReadBack()
        Dim Result As dbResult = Configure(Settings(), Sub(f)
                                                           Page(f, "Interface")
                                                           Field(Of ComboBox)(f, "cmbBranding").SelectedIndex = 2
                                                           Field(Of ComboBox)(f, "setRingingAction").SelectedIndex = 1
                                                           Field(Of TextBox)(f, "setRingingSound").Text = "/tmp/ring.wav"
                                                           Field(Of CheckBox)(f, "setSysStartup").Checked = False
                                                           Field(Of CheckBox)(f, "setPreviewMsg").Checked = False
                                                           Click(f, "btnSave")
                                                       End Sub)
        Assert.Equal("NONE", CStr(Result.Packet.Value("User\Interface\Branding")))
        Assert.Equal("SHOWCONTACT", CStr(Result.Packet.Value("User\Interface\RingingAction")))
        Assert.Equal("/tmp/ring.wav", CStr(Result.Packet.Value("User\Interface\RingingSound")))
        Assert.Equal("0", CStr(Result.Packet.Value("User\AutoStart")))
        Assert.Equal("0", CStr(Result.Packet.Value("User\Interface\PreviewMessage")))
        Assert.Equal("1", CStr(Result.Packet.Value("User\Interface\Preview")))

        Result.Packet.Value("Result") = ""
        Configure(Result.Packet, Sub(f)
                                     Assert.Equal("NONE", GetComboId(Field(Of ComboBox)(f, "cmbBranding")))
                                     Assert.Equal("SHOWCONTACT", GetComboId(Field(Of ComboBox)(f, "setRingingAction")))
                                     Assert.Equal("/tmp/ring.wav", Field(Of TextBox)(f, "setRingingSound").Text)
                                     Assert.False(Field(Of CheckBox)(f, "setSysStartup").Checked)
                                     Assert.False(Field(Of CheckBox)(f, "setPreviewMsg").Checked)
                                     Click(f, "btnCancel")
                                 End Sub)
    End Sub

    <Theory()>
    <InlineData("Dialing", "grdDialing", "setDialApp", "User\Dialing\ApplicationTextboxes", "Edit1")>
    <InlineData("Recording", "grdRecording", "setRec", "User\Recording\Applications", "Card payment")>
    <InlineData("Events", "grdEvents", "setEvent", "User\Events\Applications", "%Tel%")>
    Public Sub RuleList_ExportDeleteImport(ByVal sPage As String, ByVal sGrid As String, ByVal sButtons As String, ByVal sPath As String, ByVal sLast As String)
        Dim sFile As String = Path.Combine(m_Folder, sPage & ".settings")
        Dim Result As dbResult = Configure(Settings(), Sub(f)
                                                           Dim grd As DataGridView = Field(Of DataGridView)(f, sGrid)
                                                           Page(f, sPage)
                                                           grd.Rows(0).Selected = True
                                                           AnswerFile(sFile)
                                                           Click(f, sButtons & "Export")
                                                           Assert.Contains(sLast, File.ReadAllText(sFile))
                                                           Click(f, sButtons & "Delete")
                                                           Assert.Equal(0, grd.Rows.Count)
                                                           AnswerFile(sFile)
                                                           Click(f, sButtons & "Import")
                                                           Assert.Equal(sLast, CStr(Assert.Single(grd.Rows.Cast(Of DataGridViewRow)()).Cells(4).Value))
                                                           Click(f, "btnSave")
                                                       End Sub)
        Assert.Equal(sLast, CStr(Assert.Single(Result.Packet.SubPacket(sPath).SubPackets).Value("#4")))
    End Sub

    <Fact()>
    Public Sub Rules_AddAndEditThroughTheirDialogs()
        Dim Result As dbResult = Configure(Settings(), Sub(f)
                                                           Page(f, "Dialing")
                                                           Answer(Function(d) TypeOf d Is frmDialDetect, Sub(d)
                                                                                                           Field(Of ComboBox)(d, "cmbApplication").Text = "gedit"
                                                                                                           Field(Of TextBox)(d, "txtField").Text = "Number"
                                                                                                           Click(d, "btnOK")
                                                                                                       End Sub)
                                                           Click(f, "setDialAppAdd")
                                                           Dim grd As DataGridView = Field(Of DataGridView)(f, "grdDialing")
                                                           grd.Rows(1).Selected = True
                                                           Answer(Function(d) TypeOf d Is frmDialRec, Sub(d)
                                                                                                        Assert.Equal("gedit", Field(Of ComboBox)(d, "cmbApplication").Text)
                                                                                                        Field(Of CheckBox)(d, "chkExclude").Checked = True
                                                                                                        Click(d, "btnOK")
                                                                                                    End Sub)
                                                           Click(f, "setDialAppEdit")
                                                           Page(f, "Events")
                                                           Answer(Function(d) TypeOf d Is frmEvent, Sub(d)
                                                                                                      Field(Of ComboBox)(d, "cmbEvent").SelectedIndex = 2
                                                                                                      Field(Of TextBox)(d, "txtApplication").Text = "/usr/bin/logger"
                                                                                                      Click(d, "btnOK")
                                                                                                  End Sub)
                                                           Click(f, "setEventAdd")
                                                           Assert.Equal("Call: Missed", CStr(Field(Of DataGridView)(f, "grdEvents").Rows(1).Cells(1).Value))
                                                           Click(f, "btnSave")
                                                       End Sub)
        Assert.Equal("1", CStr(Result.Packet.Value("User\Dialing\ApplicationOn")))
        Assert.Equal("gedit", CStr(Result.Packet.Value("User\Dialing\ApplicationTextboxes\Textbox2\Application")))
        Assert.Equal("Number", CStr(Result.Packet.Value("User\Dialing\ApplicationTextboxes\Textbox2\Textbox")))
        Assert.Equal("1", CStr(Result.Packet.Value("User\Dialing\ApplicationTextboxes\Textbox2\Exclude")))
        Assert.Equal("Missed", CStr(Result.Packet.Value("User\Events\Applications\Event2\Id")))
        Assert.Equal("/usr/bin/logger", CStr(Result.Packet.Value("User\Events\Applications\Event2\Application")))
    End Sub

    <Fact()>
    Public Sub Crm_AddinFromTheScan_ItsPage_TestSearch_SavedAndDeleted()
        Dim Result As dbResult = Configure(Settings(), Sub(f)
                                                           Page(f, "CRM:")
                                                           Dim cmbType As ComboBox = Field(Of ComboBox)(f, "setAppType")
                                                           Assert.True(Wait(Function() cmbType.Items.Count > 1), "no add-in found")
                                                           cmbType.SelectedItem = cmbType.Items.Cast(Of dbPacket)().First(Function(x) x.Id = "addinUC.Directory")
                                                           Dim pnlOptions As Panel = Field(Of Panel)(f, "pnlCRMOptions")
                                                           Assert.IsType(Of ctlConfigPanel)(pnlOptions.Controls(0))
                                                           Field(Of TextBox)(pnlOptions, "setServer").Text = m_Server.Server
                                                           Field(Of TextBox)(pnlOptions, "setDeviceAddress").Text = "203"
                                                           Field(Of TextBox)(f, "setAppTestTel").Text = "01632 960123"
                                                           Click(f, "setAppTestSearch")
                                                           Assert.Contains("Acme Widgets Ltd", Field(Of TextBox)(f, "setAppTestResult").Text)
                                                           Click(f, "btnSave")
                                                       End Sub)
        Dim xAddin As dbPacket = Result.Packet.SubPacket("Machine\Devices\CRM1")
        Assert.Equal("addinUC.Directory", CStr(xAddin.Value("ShortName")))
        Assert.Equal("addinUC.dll", CStr(xAddin.Value("Filename")))
        Assert.Equal("203", CStr(xAddin.Value("Device")))
        Assert.Equal("0", CStr(xAddin.Value("Disabled")))

        Result.Packet.Value("Result") = ""
        Result = Configure(Result.Packet, Sub(f)
                                              Page(f, "CRM:" & UCase(xAddin.Id))
                                              Assert.True(Wait(Function() Field(Of TextBox)(f, "setAppName").Text <> ""))
                                              Click(f, "btnDelete")
                                              Click(f, "btnSave")
                                          End Sub)
        Assert.False(Result.Packet.HasSubPacket("Machine\Devices\CRM1"))
        Assert.True(Result.Packet.HasSubPacket("Machine\Devices\MainDevice"))
    End Sub

    <Fact()>
    Public Sub Licence_ClientModeAsksForCrmLicenceForAnAddin()
        Dim bAsked As Boolean = False
        Dim Result As dbResult = Configure(Settings("CLIENT"), Sub(f)
                                                                   Assert.Equal("CLIENT", GetComboId(Field(Of ComboBox)(f, "cmbMode")))
                                                                   Page(f, "CRM:")
                                                                   Dim cmbType As ComboBox = Field(Of ComboBox)(f, "setAppType")
                                                                   Assert.True(Wait(Function() cmbType.Items.Count > 1), "no add-in found")
                                                                   Answer(Function(d) d.GetType().Name = "MessageBoxForm", Sub(d)
                                                                                                                                bAsked = True
                                                                                                                                d.Close()
                                                                                                                            End Sub)
                                                                   cmbType.SelectedItem = cmbType.Items.Cast(Of dbPacket)().First(Function(x) x.Id = "addinUC.Directory")
                                                                   Click(f, "btnSave")
                                                               End Sub)
        Assert.True(bAsked)
        Assert.Equal("CRM", CStr(Result.Packet.Value("Machine\Mode")))
    End Sub
End Class
