Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form


    Public Sub LoadConfig()
        On Error GoTo err_Renamed

        GoTo skipcode
err_Renamed:
        DealError(Err.Description & " @ frmConfig.LoadConfig")
        Resume Next
skipcode:

        setServer.Text = m_Config.Value("Machine\Server")
        If (IsTrue(xCombinedSettings.Value("Demo"))) Then
            setServer.Text = "localhost"
            setServer.Enabled = False
            setServerDetect.Enabled = False
        End If

        setDeviceAddress.Text = m_Config.Value(m_DevMode & "\Devices\MainDevice\Device")
        setRingingExts.Text = m_Config.Value(m_DevMode & "\Devices\MainDevice\RingingDevices")

        SetComboId(setKbActive, m_Config.Value("User\Interface\KeyboardActive", "*"))
        SetComboId(setKbLayout, m_Config.Value("User\Interface\KeyboardLayout", "*"))
        setSoftphone.Checked = (UCase(m_Config.Value(m_DevMode & "\Devices\MainDevice\ShortName")) = "DEVITP.DEVICE")
        mobSoftphone.Checked = (UCase(m_Config.Value(m_DevMode & "\Devices\Second\ShortName")) = "DEVITP.DEVICE")

        mobDevice.Text = m_Config.Value(m_DevMode & "\Devices\Second\Device")
        mobDevice2.Text = m_Config.Value(m_DevMode & "\Devices\Third\Device")

        mobEnable.Checked = IsFalse(m_Config.Value(m_DevMode & "\Devices\Second\Disabled", "1"))
        mobEnable2.Checked = IsFalse(m_Config.Value(m_DevMode & "\Devices\Third\Disabled", "1"))

        setUserName.Text = m_Config.Value("User\Username")
        setUserPassword.Text = m_Config.Value("User\Password")

        setSysStartup.Checked = IsTrue(m_Config.Value("User\AutoStart", "1"))

        SetComboId(cmbLanguage, m_Config.Value("User\Language"))

        If (cmbMode.Enabled) Then
            If (cmbMode.Items.Count > 0) Then
                SetComboId(cmbMode, m_Config.Value(m_DevMode & "\Mode", cmbMode.Items(0).id))
            End If
        End If

        Select Case m_Config.Value("Machine\UserMode")
            Case "NONE"
                setUserMode3.Checked = True
            Case "SIMPLE"
                setUserMode2.Checked = True
            Case Else
                setUserMode1.Checked = True
        End Select

        Select Case (m_DevMode)
            Case "USER"
                setDeviceMode2.Checked = True
            Case Else
                setDeviceMode1.Checked = True
        End Select

        SetComboId(cmbBranding, m_Config.Value("User\Interface\Branding", "*"))

        SetComboId(setRingingAction, m_Config.Value("User\Interface\RingingAction", "*"))
        SetComboId(setAnswerAction, m_Config.Value("User\Interface\AnswerAction", "*"))
        SetComboId(setOutboundAction, m_Config.Value("User\Interface\OutboundAction", "*"))

        setPreviewCall.Checked = IsTrue(m_Config.Value("User\Interface\Preview", "1"))
        setPreviewMsg.Checked = IsTrue(m_Config.Value("User\Interface\PreviewMessage", "1"))

        setRingingSound.Text = m_Config.Value("User\Interface\RingingSound")
        setWaitingSound.Text = m_Config.Value("User\Interface\WaitingSound")
        setMessageSound.Text = m_Config.Value("User\Interface\MessageSound")

        setSoundMute.Checked = IsTrue(m_Config.Value("User\Interface\SoundMute"))

        setDialClipboard.Checked = IsTrue(m_Config.Value("User\Dialing\ClipboardOn"))
        setDialWebLink.Checked = IsTrue(m_Config.Value("User\Dialing\InternetOn"))
        setDialApp.Checked = IsTrue(m_Config.Value("User\Dialing\ApplicationOn"))
        setDialTapi.Checked = IsTrue(m_Config.Value("User\Dialing\TapiOn"))

        grdDialing.Rows.Clear()
        For Each cfg As UCClient.dbPacket In m_Config.SubPacket("User\Dialing\ApplicationTextboxes").SubPackets
            Dim nr As Integer = grdDialing.Rows.Add(My.Resources.Blank1)
            SetDialRow(nr, cfg)
        Next

        setDialValidMin.Text = m_Config.Value("User\Dialing\ValidMin")
        setDialValidMax.Text = m_Config.Value("User\Dialing\ValidMax")
        setDialValidStart.Text = m_Config.Value("User\Dialing\ValidStart")

        setRecEnable.Checked = IsTrue(m_Config.Value("User\Recording\UI"))
        setRecMute.Checked = IsTrue(m_Config.Value("User\Recording\Mute"))
        setRecResumeDelay.Text = m_Config.Value("User\Recording\ResumeDelay")

        grdRecording.Rows.Clear()
        For Each cfg As UCClient.dbPacket In m_Config.SubPacket("User\Recording\Applications").SubPackets
            Dim nr As Integer = grdRecording.Rows.Add(My.Resources.Blank1)
            SetRecRow(nr, cfg)
        Next


        grdEvents.Rows.Clear()
        For Each cfg As UCClient.dbPacket In m_Config.SubPacket("User\Events\Applications").SubPackets
            Dim nr As Integer = grdEvents.Rows.Add(My.Resources.Blank1)
            SetEventRow(nr, cfg)
        Next

        For Each cfg As UCClient.dbPacket In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets
            If (UCase(Strings.Left(cfg.Name, 6)) <> "SOCIAL") Then Continue For

            Dim nr As Integer = grdSocial.Rows.Add(My.Resources.Blank1)
            SetSocRow(nr, cfg)
        Next

        If Not m_secCrm Is Nothing Then
            cfgCrm.Clear()
            For Each cfg As UCClient.dbPacket In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets
                If (UCase(Strings.Left(cfg.Name, 3)) <> "CRM") Then Continue For
                m_secCrm.Add("CRM:" & UCase(cfg.Id), cfg.Value("Name", cfg.Id))
                cfgCrm.Add(UCase(cfg.Id), cfg)
            Next
            m_secCrm.Add("CRM:", QT("(Add new)"))
        End If

        If Not m_secNet Is Nothing Then
            For Each cfg As UCClient.dbPacket In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets
                If (UCase(Strings.Left(cfg.Name, 7)) <> "NETWORK") Then Continue For
                m_secNet.Add("NETWORK:" & UCase(cfg.Id), cfg.Value("Name", cfg.Id))
                cfgCrm.Add(UCase(cfg.Id), cfg)
            Next
            m_secNet.Add("NETWORK:", QT("(Add new)"))
        End If

        logEnabled.Checked = IsTrue(m_Config.Value("Machine\Logging\Enabled"))
        On Error GoTo 0
    End Sub


End Class
