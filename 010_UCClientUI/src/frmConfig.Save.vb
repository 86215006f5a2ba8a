Imports UCActiveX
Imports UCBase
Imports UCClient

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "Component Controls"

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.btnSave_Click")
        Resume Next
L1:
        Dim currUser As String = m_Config.SubPacket("User").OuterXml
        Dim currMachine As String = m_Config.SubPacket("Machine").OuterXml

        ' remove the other device mode settings
        Select Case True
            Case setDeviceMode2.Checked
                m_DevMode = "USER"
                m_Config.SubPacket("Machine\Devices").RemoveFromParent()
            Case Else
                m_DevMode = "MACHINE"
                m_Config.SubPacket("User\Devices").RemoveFromParent()
        End Select
        m_Config.Value("Machine\DeviceMode", Nothing) = m_DevMode

        ' set the device mode
        Dim deviceConfigs As dbPacket = m_Config.SubPacket(m_DevMode & "\Devices", True)

        ' get the CRM config for the current app and save
        If m_CurrPanel = "CRM" Then SetCrmConfig()

        ' set manual integration settings
        m_Config.Value("Machine\Server", Nothing) = setServer.Text
        Dim thisDevice As dbPacket
        If UCase(m_DevType) = "DEVUC" Then
            m_Config.Value(m_DevMode & "\Devices\MainDevice\ShortName", Nothing) = IIf(setSoftphone.Checked, "devITP.Device", "devUC.Device")
            m_Config.Value(m_DevMode & "\Devices\MainDevice\Device", Nothing) = setDeviceAddress.Text
            m_Config.Value(m_DevMode & "\Devices\MainDevice\RingingDevices", Nothing) = setRingingExts.Text
            m_Config.Value("User\Interface\KeyboardActive", Nothing) = Common.GetComboId(setKbActive)
            m_Config.Value("User\Interface\KeyboardLayout", Nothing) = Common.GetComboId(setKbLayout)
            m_Config.Value("User\Username", Nothing) = setUserName.Text
            m_Config.Value("User\Password", Nothing) = setUserPassword.Text
            Select Case True
                Case setUserMode3.Checked
                    m_Config.Value("Machine\UserMode", Nothing) = "NONE"
                Case setUserMode2.Checked
                    m_Config.Value("Machine\UserMode", Nothing) = "SIMPLE"
                Case Else
                    m_Config.Value("Machine\UserMode", Nothing) = "NT"
            End Select
            If m_Mobility Then
                If mobEnable2.Checked Or (Len(mobDevice2.Text) > 0) Then
                    m_Config.Value(m_DevMode & "\Devices\Third\ShortName", Nothing) = "devUC.Device"
                    m_Config.Value(m_DevMode & "\Devices\Third\Device", Nothing) = mobDevice2.Text
                    m_Config.Value(m_DevMode & "\Devices\Third\Mobex", Nothing) = "1"
                    m_Config.Value(m_DevMode & "\Devices\Third\Disabled", Nothing) = IIf(mobEnable2.Checked, "0", "1")
                    If Len(m_Config.Value(m_DevMode & "\Devices\Third\Id", Nothing)) = 0 Then
                        m_Config.Value(m_DevMode & "\Devices\Third\Id", Nothing) = Common.GetGuid(False)
                    End If
                Else
                    m_Config.SubPacket(m_DevMode & "\Devices").Remove("Third")
                End If
                If mobEnable.Checked Or (Len(mobDevice.Text) > 0) Then
                    m_Config.Value(m_DevMode & "\Devices\Second\ShortName", Nothing) = IIf(mobSoftphone.Checked, "devITP.Device", "devUC.Device")
                    m_Config.Value(m_DevMode & "\Devices\Second\Device", Nothing) = mobDevice.Text
                    m_Config.Value(m_DevMode & "\Devices\Second\Disabled", Nothing) = IIf(mobEnable.Checked, "0", "1")
                    If Len(m_Config.Value(m_DevMode & "\Devices\Second\Id", Nothing)) = 0 Then
                        m_Config.Value(m_DevMode & "\Devices\Second\Id", Nothing) = Common.GetGuid(False)
                    End If
                Else
                    m_Config.SubPacket(m_DevMode & "\Devices").Remove("Second")
                End If
            End If
        Else
            ' set device configs
            Dim devValues As dbPacket = m_DevControl.GetValues()
            devValues.Value("ShortName", Nothing) = m_DevType & ".Device"
            m_Config.SubPacket(m_DevMode & "\Devices\MainDevice", True) = devValues.Clone("")
        End If
        ' ensure main device has an ID
        If Len(m_Config.Value(m_DevMode & "\Devices\MainDevice\Id", Nothing)) = 0 Then
            m_Config.Value(m_DevMode & "\Devices\MainDevice\Id", Nothing) = Common.GetGuid(False)
        End If

        ' set user config
        If cmbLanguage.SelectedIndex <= 0 Then
            m_Config.Value("User\Language", True) = ""
        Else
            m_Config.Value("User\Language", True) = cmbLanguage.SelectedItem.Id
        End If
        m_Config.Value("User\Interface\Branding", Nothing) = Choose(cmbBranding.SelectedIndex + 2, "", "", "AERO", "NONE")
        If cmbMode.Items.Count > 0 Then
            ' default to "client"
            If cmbMode.SelectedItem Is Nothing Then cmbMode.SelectedIndex = 0
            m_Config.Value(m_DevMode & "\Mode", Nothing) = CType(cmbMode.SelectedItem, dbPacket).Id
        End If

        m_Config.Value("User\AutoStart", Nothing) = IIf(setSysStartup.Checked, "1", "0")
        m_Config.Value("User\Interface\RingingAction", Nothing) = Common.GetComboId(setRingingAction)
        m_Config.Value("User\Interface\AnswerAction", Nothing) = Common.GetComboId(setAnswerAction)
        m_Config.Value("User\Interface\OutboundAction", Nothing) = Common.GetComboId(setOutboundAction)
        m_Config.Value("User\Interface\Preview", Nothing) = IIf(setPreviewCall.Checked, "1", "0")
        m_Config.Value("User\Interface\PreviewMessage", Nothing) = IIf(setPreviewMsg.Checked, "1", "0")
        m_Config.Value("User\Interface\RingingSound", Nothing) = setRingingSound.Text
        m_Config.Value("User\Interface\WaitingSound", Nothing) = setWaitingSound.Text
        m_Config.Value("User\Interface\MessageSound", Nothing) = setMessageSound.Text
        m_Config.Value("User\Interface\SoundMute", Nothing) = IIf(setSoundMute.Checked, "1", "0")
        m_Config.Value("User\Dialing\ClipboardOn", Nothing) = IIf(setDialClipboard.Checked, "1", "0")
        m_Config.Value("User\Dialing\InternetOn", Nothing) = IIf(setDialWebLink.Checked, "1", "0")
        m_Config.Value("User\Dialing\InternetLinkOn", Nothing) = IIf(setDialWebLink.Checked, "1", "0")
        m_Config.Value("User\Dialing\ApplicationOn", Nothing) = IIf(setDialApp.Checked, "1", "0")
        m_Config.Value("User\Dialing\TapiOn", Nothing) = IIf(setDialTapi.Checked, "1", "0")
        m_Config.SubPacket("User\Dialing\ApplicationTextboxes", True) = GetDialingBoxes()
        m_Config.SubPacket("User\Events\Applications", True) = GetEventBoxes()
        m_Config.Value("User\Dialing\ValidMin", Nothing) = setDialValidMin.Text
        m_Config.Value("User\Dialing\ValidMax", Nothing) = setDialValidMax.Text
        m_Config.Value("User\Dialing\ValidStart", Nothing) = setDialValidStart.Text
        m_Config.Value("User\Recording\UI", Nothing) = IIf(setRecEnable.Checked, "1", "0")
        m_Config.Value("User\Recording\Mute", Nothing) = IIf(setRecMute.Checked, "1", "0")
        m_Config.Value("User\Recording\ResumeDelay", Nothing) = setRecResumeDelay.Text
        m_Config.SubPacket("User\Recording\Applications", True) = GetRecordingBoxes()
        m_Config.Value("Machine\Logging\Enabled", Nothing) = IIf(logEnabled.Checked, "1", "0")

        ' cleanup
        Dim found As Boolean
        Dim i As Integer = 1
        Do
            found = False
            For Each ths As dbPacket In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets
                If UCase(Strings.Left(ths.Name, 3)) = "CRM" Then
                    deviceConfigs.Remove(ths.Name)
                    found = True
                    Exit For
                ElseIf UCase(Strings.Left(ths.Name, 6)) = "SOCIAL" Then
                    deviceConfigs.Remove(ths.Name)
                    found = True
                    Exit For
                End If
            Next
            If Not found Then Exit Do
            i += 1
        Loop While i <= 50

        Dim integrationType As String
        Dim currMode As String = CStr(m_Config.Value(m_DevMode & "\Mode", Nothing))
        i = 0

        ' CRM business
        Dim defInt, BusPrimary As String
        If Common.IsTrue(CStr(m_Config.Value("Operator", Nothing))) Then
            defInt = libBranding.GetBrandingText("OperatorLicenses", "OPERATOR")
        Else
            defInt = libBranding.GetBrandingText("ClientLicenses", "Client,CRM")
        End If

        For Each node As dbPacket In cfgCrm.Values
            i += 1
            node.Rename("CRM" & i)
            deviceConfigs.Append(node)

            ' default to CRM in case we don't have a mode assign
            If cmbMode.Items.Count > 0 Then
                integrationType = "CRM"
                BusPrimary = Mid(node.Value("ShortName", Nothing), InStr(node.Value("ShortName", Nothing) & ".", ".") + 1)

                Select Case UCase(node.Value("ShortName", Nothing))
                    Case "DEVOUTLOOK.DEVICE"
                        If InStr(libBranding.GetBrandingText("CLIENTLICENSES", ""), "OUTLOOK", CompareMethod.Text) > 0 Then
                            integrationType = "OUTLOOK"
                        End If
                End Select

                For Each defIntegration As String In defInt.Split(","c)
                    If InStr(libBranding.GetBrandingText(defIntegration & "-CRM", ""), BusPrimary, CompareMethod.Text) > 0 Then
                        integrationType = defIntegration
                        Exit For
                    End If
                Next

                If integrationType = "CRM" And currMode <> "CRM" And currMode <> "OPERATOR" Then
                    UCClientUi.gTrayMenu.TrayIcon.ShowBalloonTip(5000, Common.gAppDisplayName, UCClientUi.QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM"), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = "CRM"
                ElseIf integrationType <> currMode And currMode <> "CRM" And currMode <> "OPERATOR" And InStr(libBranding.GetBrandingText(currMode & "-CRM", ""), integrationType, CompareMethod.Text) = 0 Then
                    UCClientUi.gTrayMenu.TrayIcon.ShowBalloonTip(5000, Common.gAppDisplayName, UCClientUi.QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & integrationType, integrationType), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = integrationType
                End If
            End If
        Next

        ' social business
        i = 0
        For Each itm As DataGridViewRow In grdSocial.Rows
            ' reset
            thisDevice = Nothing
            thisDevice = CType(itm.Tag, dbPacket)
            i += 1
            thisDevice.Rename("Social" & i)

            deviceConfigs.Append(thisDevice)

            If cmbMode.Items.Count > 0 Then
                integrationType = "OUTLOOK"
                BusPrimary = Mid(thisDevice.Value("ShortName", Nothing), InStr(thisDevice.Value("ShortName", Nothing) & ".", ".") + 1)

                For Each socialIntegration As String In defInt.Split(","c)
                    If InStr(libBranding.GetBrandingText(socialIntegration & "-CRM", ""), BusPrimary, CompareMethod.Text) > 0 Then
                        integrationType = socialIntegration
                        Exit For
                    End If
                Next

                If integrationType = "CRM" And currMode <> "CRM" And currMode <> "OPERATOR" Then
                    UCClientUi.gTrayMenu.TrayIcon.ShowBalloonTip(5000, Common.gAppDisplayName, UCClientUi.QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM"), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = "CRM"
                ElseIf integrationType <> currMode And currMode <> "CRM" And currMode <> "OPERATOR" And InStr(libBranding.GetBrandingText(currMode & "-CRM", ""), integrationType, CompareMethod.Text) = 0 Then
                    UCClientUi.gTrayMenu.TrayIcon.ShowBalloonTip(5000, Common.gAppDisplayName, UCClientUi.QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & integrationType, integrationType), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = integrationType
                End If
            End If
        Next

        ' save session user profile
        If currUser <> m_Config.SubPacket("User").OuterXml And (UCClientUi.gSession.User IsNot Nothing) Then
            Dim thisRow As New dbValues()
            thisRow.Value("Name", Nothing) = "User profile: " & UCClientUi.gSession.User.Value("Name", Nothing)
            thisRow.Append(m_Config.SubPacket("User").Clone("Settings"))
            UCClientUi.gSession.dbSet("USERPROFILE", New UCClient.dbFilter("UserId=" & UCClientUi.gSession.User.Id), thisRow, New UCClient.dbOptions("CanCreate"), "IGNORE")
        End If

        ' set result
        m_Result = New UCClient.dbResult("SUCCESS", m_Config)

        If Not m_Apply Then
            Close()
        End If
    End Sub

    Public Function GetDialingBoxes() As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.GetDialingBoxes")
        Resume Next
L1:
        Dim thisIndex As Integer
        Dim thisDevice As dbPacket
        GetDialingBoxes = New dbPacket("ApplicationTextboxes")
        thisIndex = 1
        For Each row As DataGridViewRow In grdDialing.Rows
            thisDevice = Nothing
            thisDevice = CType(row.Tag, dbPacket)
            GetDialingBoxes.SubPacket("Textbox" & thisIndex, False) = thisDevice
            thisIndex += 1
        Next
    End Function

    Public Function GetRecordingBoxes() As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.GetRecordingBoxes")
        Resume Next
L1:
        Dim thisIndex As Integer
        Dim thisDevice As dbPacket
        GetRecordingBoxes = New dbPacket("Applications")
        thisIndex = 1
        For Each row As DataGridViewRow In grdRecording.Rows
            thisDevice = Nothing
            thisDevice = CType(row.Tag, dbPacket)
            GetRecordingBoxes.SubPacket("Application" & thisIndex, False) = thisDevice
            thisIndex += 1
        Next
    End Function

    Public Function GetEventBoxes() As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.GetEventBoxes")
        Resume Next
L1:
        Dim thisIndex As Integer
        Dim thisDevice As dbPacket
        GetEventBoxes = New dbPacket("Applications")
        thisIndex = 1
        For Each row As DataGridViewRow In grdEvents.Rows
            thisDevice = Nothing
            thisDevice = CType(row.Tag, dbPacket)
            GetEventBoxes.SubPacket("Event" & thisIndex, False) = thisDevice
            thisIndex += 1
        Next
    End Function

    Public Function GetCrmConfig() As Object
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.GetCrmConfig")
        Resume Next
L1:
        Dim ele As System.Windows.Forms.Control
        Dim xml As New dbPacket("Configuration")
        If setAppType.SelectedItem Is Nothing Then Return Nothing

        ' get configs from each control
        Dim thisDevice As dbPacket
        For Each ctrl As System.Windows.Forms.Control In pnlCRMOptions.Controls
            ele = ctrl.Controls(ctrl.Controls.Count - 1)
            thisDevice = Nothing
            thisDevice = CObj(ele).GetValues()
            For Each deviceItem As dbPacket In thisDevice.SubPackets
                xml.Append(deviceItem)
            Next
        Next

        ' add the app details
        xml.Value("ShortName", Nothing) = setAppType.SelectedItem("Name")
        xml.Value("Filename", Nothing) = setAppType.SelectedItem("Filename")
        xml.Value("Name", Nothing) = setAppName.Text

        Return xml
    End Function

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ frmConfig.btnCancel_Click")
        Resume Next
L1:
        Me.Close()
    End Sub

    Private Sub setAppTestTel_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles setAppTestTel.TextChanged
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  frmConfig.setAppTestTel_TextChanged")
        Resume Next
L1:
        setAppTestSearch.Enabled = Len(setAppTestTel.Text) > 0
    End Sub
#End Region

End Class
