Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Data.OleDb
Imports UCClient
Imports UCClient.dbOle
Imports UCClient.Interfaces
Imports UCClient.Utils
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "Config Sections"
    Public Sub ItemClick(ByVal sPage As String, Optional ByVal itm As ctlItem = Nothing)
        On Error GoTo sub_error

        Dim sCrmId As Object = UCase(Mid(sPage, InStr(sPage & ":", ":") + 1))

        sPage = UCase(Strings.Left(sPage, InStr(sPage & ":", ":") - 1))
        pnlCRM.Visible = False
        pnlDialing.Visible = False
        pnlInterface.Visible = False
        pnlLog.Visible = False
        pnlTelephony.Visible = False
        pnlVersions.Visible = False
        pnlRecording.Visible = False
        btnDelete.Visible = False
        pnlEvents.Visible = False
        pnlSocial.Visible = False
        pnlMobility.Visible = False

        If m_CurrPanel = "CRM" Then SetCrmConfig()
        m_CurrPanel = sPage

        Dim pnl As Panel

        Select Case sPage
            Case "TELEPHONY" : pnl = pnlTelephony
            Case "MOBILITY" : pnl = pnlMobility
            Case "INTERFACE" : pnl = pnlInterface
            Case "DIALING", "DIALING OPTIONS" : pnl = pnlDialing
            Case "RECORDING" : pnl = pnlRecording
            Case "SOCIAL NETWORKING" : pnl = pnlSocial
            Case "EVENTS" : pnl = pnlEvents
            Case "CRM" : pnl = pnlCRM : setAppEnable.Enabled = False : LoadCrmConfig(sCrmId)

            Case "VERSIONS"

                pnl = pnlVersions

                Dim sRoot As String
                Dim fInfo As dbPacket
                Dim sFile As String
                Dim sBranding As String
                Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

                sRoot = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

                lProduct.Text = gAppDisplayName
                lVersion.Text = CType(Resources.FileVersionInfo("").Value("Version", Nothing), String)
                verUrl.Text = GetBrandingText("ProductUrl", "")
                sBranding = GetBrandingText("Copyright", "Galnotec Ltd")
                lCopyright.Text = QT("Copyright", False, "", "") & " © 2011" & IIf(Len(sBranding) > 0, " - ", "") & sBranding

                sRoot = Replace(sRoot, "file:\", "", , , CompareMethod.Text)
                verGrid.Rows.Clear()
                files = My.Computer.FileSystem.GetFiles(sRoot, FileIO.SearchOption.SearchTopLevelOnly, "*.dll", "*.exe")
                For Each sFile In files
                    fInfo = Resources.FileVersionInfo(sFile)
                    If fInfo IsNot Nothing Then verGrid.Rows.Add(My.Resources.Versions16, fInfo.Value("Name", Nothing), fInfo.Value("Version", Nothing), fInfo.Value("DateModified", ""))
                Next

            Case "LOG"

                pnl = pnlLog

                Dim icon As Image
                Dim acc As IDevice
                Dim sDevice As String
                Dim nLog As dbPacket
                Dim dbp As dbPacket

                logDevices.Rows.Clear()
                logGrid.Rows.Clear()

                If Not gAccounts Is Nothing Then
                    For Each acc In gAccounts
                        If acc Is Nothing Then Continue For

                        icon = Nothing
                        icon = acc.GetPicture("Icon16")
                        If icon Is Nothing Then icon = My.Resources.Telephony16
                        logDevices.Rows.Add(icon, acc.GetProperty("Name"), acc.GetProperty("ShortName"), acc.State)

                        If logEnabled.CheckState = CheckState.Checked Then
                            sDevice = acc.GetProperty("Name")
                            nLog = Nothing
                            nLog = acc.GetProperty("Log")
                            If nLog Is Nothing Then Continue For

                            For Each dbp In nLog.SubPackets
                                logGrid.Rows.Add(My.Resources.Log16, dbp.Value("Time", Nothing), sDevice, dbp.Value("Data", Nothing))
                            Next
                        End If
                    Next
                End If

            Case Else
                Exit Sub
        End Select

        If Not itm Is Nothing Then
            lblPagePic.Image = itm.Pic.Image
            lblPageText.Text = itm.Text
        End If

        pnl.BringToFront()
        pnl.Visible = True

        Exit Sub

sub_error:
        DealError(Err.Description & "  @  frmConfig.ItemClick")
        Resume Next

    End Sub

    Public Function SetCrmConfig() As Boolean

        On Error GoTo sub_error

        If cmbMode.SelectedItem Is Nothing Then cmbMode.SelectedIndex = 0

        Dim sId As String = pnlCRM.Tag
        Dim sApp As String
        Dim sMode As String = CType(cmbMode.SelectedItem, dbPacket).Id
        Dim cfg As dbPacket = CType(GetCrmConfig(), dbPacket)
        Dim sType As String = "CRM"

        If Len(sId) = 0 Or cfg Is Nothing Then Return False

        sApp = Mid(cfg.Value("ShortName", Nothing), InStr(cfg.Value("ShortName", Nothing) & ".", ".") + 1)

        If UCase(cfg.Value("ShortName", Nothing)) = "DEVOUTLOOK.DEVICE" Then
            If InStr(GetBrandingText("CLIENTLICENSES", ""), "OUTLOOK", CompareMethod.Text) > 0 Then sType = "OUTLOOK"
        End If

        For Each sHit In GetBrandingText("CLIENTLICENSES", "").Split(","c)
            If InStr(GetBrandingText(sHit & "-CRM", ""), sApp, CompareMethod.Text) > 0 Then sType = sHit : Exit For
        Next

        If sMode = "OPERATOR" Then sMode = "CRM"

        If sType = "CRM" And sMode <> "CRM" Then

            MsgBox(QT("The '<1>' license is required for this integration.", False, GetBrandingText("License-CRM", "CRM"), ""), MsgBoxStyle.Exclamation, gAppDisplayName)
            If Not cmbMode.Enabled Then Return False
            SetComboId(cmbMode, "CRM")

        ElseIf sType <> sMode And sMode <> "CRM" And InStr(GetBrandingText(sMode & "-CRM", ""), sType, CompareMethod.Text) = 0 Then

            MsgBox(QT("The '<1>' license is required for this integration.", False, GetBrandingText("License-" & sType, sType), ""), MsgBoxStyle.Exclamation, gAppDisplayName)
            If Not cmbMode.Enabled Then Return False
            SetComboId(cmbMode, sType)

        End If

        cfg.Value("Id", Nothing) = sId
        cfg.Value("Name", Nothing) = setAppName.Text
        cfg.Value("Disabled", Nothing) = IIf(setAppEnable.Tag = "ENABLE", "1", "0")

        If cfgCrm.ContainsKey(sId) Then

            cfgCrm(sId) = cfg
            For Each ctl As Control In m_secCrm.ItemPanel.Controls
                If ctl.Tag = "CRM:" & sId Then ctl.Text = setAppName.Text
            Next

        Else
            cfgCrm.Add(sId, cfg)
            m_secCrm.Add("CRM:" & pnlCRM.Tag, setAppName.Text, True)
        End If

        Return True

sub_exit:
        Exit Function

sub_error:
        DealError(Err.Description & " @ frmConfig.SetCrmConfig")
        Resume sub_exit

    End Function

    Public Sub LoadCrmConfig(ByVal sId As String)

        On Error GoTo sub_error

        Dim cfg As dbPacket = Nothing

        If m_CrmReady = False Then
            m_CrmPendingId = sId
            If Len(m_CrmPendingId) = 0 Then m_CrmPendingId = "*"
            Exit Sub
        End If

        If sId = "*" Then sId = ""
        If cfgCrm.TryGetValue(sId, cfg) = False Then cfg = New dbPacket()

        pnlCRMTest.Visible = False
        DisposeCrmControls()
        pnlCRMOptions.Height = 0
        pnlCRM.Tag = sId

        If Len(sId) = 0 Then

            setAppEnable.Text = QT("S&et", True, "", "")
            setAppEnable.Tag = "SET"
            setAppType.Enabled = True
            setAppEnable.Enabled = False

        Else

            If IsTrue(cfg.Value("Disabled", "0")) Then
                setAppEnable.Text = QT("&Enable", True, "", "")
                setAppEnable.Tag = "ENABLE"
                pnlCRMOptions.Enabled = False
                pnlCRMTest.Enabled = False
            Else
                setAppEnable.Text = QT("Disabl&e", True, "", "")
                setAppEnable.Tag = "DISABLE"
                pnlCRMOptions.Enabled = True
                pnlCRMTest.Enabled = True
            End If
            setAppType.Enabled = False
            setAppEnable.Enabled = True
            btnDelete.Visible = True

        End If

        SetComboId(setAppType, cfg.Value("ShortName", Nothing))
        setAppName.Text = cfg.Value("Name", Nothing)
        SetApp(setAppType.SelectedItem, pnlCRM.Tag)

        setAppTestTel.Text = ""
        setAppTestResult.Text = ""

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.LoadCrmConfig")
        Resume sub_exit

    End Sub

    Private Sub setServerDetect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles setServerDetect.Click

        On Error GoTo sub_error

        udp = New Net.Sockets.UdpClient
        Dim data As Byte() = System.Text.Encoding.Unicode.GetBytes("<packet><command>FindServer</command></packet>")

        udp.Send(data, data.Length, GetSetting("Machine\DiscoveryAddress", "127.0.0.1"), 21059)
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Udp_Async, udp)

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.setServerDetect_Click")
        Resume sub_exit

    End Sub

    Public Sub Udp_Async(ByVal state As Object)

        On Error GoTo sub_error

        Dim data As Byte()
        Dim ip As Net.IPEndPoint = Nothing

        Dim client As Net.Sockets.UdpClient = CType(state, Net.Sockets.UdpClient)
        If Not client.Client.Poll(5000000, Net.Sockets.SelectMode.SelectRead) Then GoTo sub_exit
        data = client.Receive(ip)

        BeginInvoke(New Udp_Set_Delegate(AddressOf Udp_Set), ip.Address.ToString())

sub_exit:
        If client IsNot Nothing Then client.Close()
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.Udp_Async")
        Resume sub_exit

    End Sub

    Public Sub Udp_Set(ByVal sAddress As String)

        On Error GoTo sub_error
        setServer.Text = sAddress
sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.Udp_Set")
        Resume sub_exit

    End Sub

    Private Sub setUserMode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles setUserMode3.CheckedChanged, setUserMode2.CheckedChanged, setUserMode1.CheckedChanged

        On Error GoTo sub_error

        setUserName.Enabled = setUserMode2.Checked
        setUserPassword.Enabled = setUserName.Enabled

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & "  @  frmConfig.setUserMode_CheckedChanged")
        Resume sub_exit

    End Sub

#End Region

#Region "Versions"
    Private Sub verCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles verCopy.Click

        On Error GoTo sub_error

        Dim sText As New System.Text.StringBuilder
        For Each r As DataGridViewRow In verGrid.Rows
            sText.AppendLine(r.Cells(1).Value & vbTab & r.Cells(2).Value & vbTab & r.Cells(3).Value)
        Next

        Clipboard.SetText(sText.ToString)

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & "  @  frmConfig.verCopy_Click")
        Resume sub_exit

    End Sub

    Private Sub logCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles logCopy.Click

        On Error GoTo sub_error

        Dim sText As New System.Text.StringBuilder
        For Each r As DataGridViewRow In logGrid.Rows
            sText.AppendLine(r.Cells(1).Value & vbTab & r.Cells(2).Value & vbTab & r.Cells(3).Value)
        Next

        Clipboard.SetText(sText.ToString)

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & "  @  frmConfig.logCopy_Click")
        Resume sub_exit

    End Sub

    Private Sub btnLoadPlay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWaitingPlay.Click, btnRingingPlay.Click, btnWaitingLoad.Click, btnRingingLoad.Click, btnMessagePlay.Click, btnMessageLoad.Click

        On Error GoTo sub_error

        Dim sErr As String = ""
        Dim s As TextBox

        Select Case UCase(Mid(CType(sender, Object).name, 4, 4))
            Case "RING" : s = setRingingSound
            Case "WAIT" : s = setWaitingSound
            Case "MESS" : s = setMessageSound
            Case Else : Exit Sub
        End Select

        If UCase(Strings.Right(CType(sender, Object).name, 4)) = "PLAY" Then

            PlaySound(SoundType.Message, s.Text, sErr)
            If Len(sErr) > 0 Then MsgBox(sErr, MsgBoxStyle.Exclamation, gAppDisplayName)

        Else

            Dim dlg As New OpenFileDialog
            dlg.CheckFileExists = True
            dlg.DefaultExt = "wav"
            dlg.DereferenceLinks = True
            dlg.FileName = s.Text
            dlg.Filter = QT("Sound files", False, "", "") & " (*.wav;*.mid)|*.wav;*.mid|" & QT("All files", False, "", "") & " (*.*)|*.*"
            dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "Sounds"
            dlg.Multiselect = False

            If dlg.ShowDialog() = DialogResult.OK Then
                s.Text = dlg.FileName
            End If

        End If

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.btnLoadPlay_Click")
        Resume sub_exit

    End Sub

    Private Sub setDialApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles setDialApp.CheckedChanged
        On Error GoTo sub_error
        grdDialing.Enabled = setDialApp.Checked
sub_exit:
        Exit Sub
sub_error:
        DealError(Err.Description & " @ frmConfig.setDialApp_CheckedChanged")
        Resume sub_exit
    End Sub

#End Region

End Class
