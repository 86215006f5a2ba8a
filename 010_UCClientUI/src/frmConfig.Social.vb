Option Strict Off
Option Explicit On 
Imports System.IO
Imports System.Windows.Forms
Imports UCClient
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Delegate Sub Delegate_RenderSettingsCrm(ByVal state As Object)
    Delegate Sub Udp_Set_Delegate(sAddress As String)

#Region "Social"
    Public Sub SetSocRow(iRow As Integer, xItem As dbPacket)
outta:
        On Error GoTo hell
        GoTo as_if
hell:        : DealError(Err.Description & "  @  frmConfig.SetSocRow")
        Resume Next
as_if:
        If cmbMode.SelectedItem Is Nothing Then cmbMode.SelectedIndex = 0
        Dim xAccount As Interfaces.IDeviceSocial
        Dim xBmp As Bitmap
        Dim sMode As String = CType(cmbMode.SelectedItem, UCClient.dbPacket).Id
        If sMode = "OPERATOR" Then sMode = "CRM"
        If sMode <> m_SocialLicense And sMode <> "CRM" Then
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" + m_SocialLicense, m_SocialLicense)), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, m_SocialLicense)
        End If
        xAccount = gAccounts(xItem.Id)
        xBmp = GetPicture("osc" + Replace(xItem.Value("Type"), " ", ""))
        xItem.Value("Result") = ""
        If xAccount Is Nothing Then
            For Each xRow As DataGridViewRow In grdSocial.Rows
                If xRow.Tag Is Nothing OrElse xRow.Index = iRow Then Continue For
                If UCase(CType(xRow.Tag, dbPacket).Value("Type")) = UCase(xItem.Value("Type")) Then
                    MsgBox(QT("You cannot add more than one account of this type."), MsgBoxStyle.Exclamation, gAppDisplayName)
                    Exit Sub
                End If
            Next
        End If
        If xBmp Is Nothing Then xBmp = My.Resources.New16
        grdSocial.Rows(iRow).Cells(0).Value = xBmp
        grdSocial.Rows(iRow).Cells(1).Value = xItem.Value("Type")
        grdSocial.Rows(iRow).Cells(2).Value = xItem.Value("Username")
        If Not xAccount Is Nothing Then
            grdSocial.Rows(iRow).Cells(3).Value = QT(xAccount.State)
        Else
            grdSocial.Rows(iRow).Cells(3).Value = QT("Created")
        End If
        grdSocial.Rows(iRow).Tag = xItem
    End Sub
    Private Sub setRec_Click(sender As System.Object, e As System.EventArgs) Handles setRecImport.Click, setRecDelete.Click, setRecAdd.Click, setRecEdit.Click, setRecExport.Click
outta:
        On Error GoTo hell
        GoTo as_if
hell:        : DealError(Err.Description & "  @  frmConfig.setRec_Click")
        Resume Next
as_if:
        Select Case UCase(sender.name)
            Case "SETRECADD"
                Dim xDialog As New frmRecDetect
                Dim xResult As dbResult
                Dim xPacket As dbPacket
                xDialog.Owner = Me
                xResult = xDialog.AttemptConfigure("", New dbPacket())
                If xResult.Success Then
                    xPacket = xResult.Packet
                    setRecMute.Checked = IsTrue(xPacket.Value("Modify\MuteOn", setRecMute.Checked))
                    For Each xSub As dbPacket In xPacket.SubPacket("Add", False).SubPackets
                        Dim iRow As Integer
                        iRow = grdRecording.Rows.Add(IIf(UCase(xSub.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16), QT(xSub.Value("Type")), xSub.Value("Application"), xSub.Value("Form"), xSub.Value("Title"))
                        grdRecording.Rows(iRow).Tag = xSub
                    Next
                End If
            Case "SETRECEDIT"
                Dim xDialog As New frmDialRec
                Dim xResult As dbResult
                Dim xPacket As dbPacket
                xDialog.Owner = Me
                xPacket = grdRecording.SelectedRows(0).Tag
                xResult = xDialog.AttemptConfigureRecording(QT("Edit"), xPacket)
                If xResult.Success Then
                    xResult.Packet.Value("Result") = ""
                    SetRecRow(grdRecording.SelectedRows(0).Index, xResult.Packet)
                End If
            Case "SETRECDELETE"
                grdRecording.Rows.Remove(grdRecording.SelectedRows(0))
                grdRecording_SelectionChanged(Nothing, Nothing)
            Case "SETRECIMPORT"
                Dim xResult As DialogResult
                Dim xData As dbPacket
                dlgImport.FileName = "recording.settings"
                dlgImport.Filter = QT("Settings file") & "|*.settings"
                dlgImport.Title = QT("Import settings")
                xResult = dlgImport.ShowDialog()
                If xResult = Windows.Forms.DialogResult.OK Then
                    xData = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(dlgImport.FileName))
                    If xData Is Nothing OrElse Not xData.Valid() Then Exit Sub
                    For Each xSub As dbPacket In xData.SubPackets
                        Dim iRow As Integer
                        iRow = grdRecording.Rows.Add(IIf(UCase(xSub.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16), QT(xSub.Value("Type")), xSub.Value("Application"), xSub.Value("Form"), xSub.Value("Title"))
                        grdRecording.Rows(iRow).Tag = xSub
                    Next
                End If
            Case "SETRECEXPORT"
                Dim xResult As DialogResult
                Dim xData As dbPacket
                dlgExport.FileName = "recording.settings"
                dlgExport.Filter = QT("Settings file") & "|*.settings"
                dlgExport.Title = QT("Export settings")
                xResult = dlgExport.ShowDialog()
                If xResult = Windows.Forms.DialogResult.OK Then
                    xData = New dbPacket("Settings")
                    For Each xRow As DataGridViewRow In grdRecording.Rows
                        xData.Append(xRow.Tag)
                    Next
                    My.Computer.FileSystem.WriteAllText(dlgExport.FileName, xData.OuterXml, False)
                End If
        End Select
    End Sub
    Private Sub setRecMute_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles setRecMute.CheckedChanged
outta:
        On Error GoTo hell
        GoTo as_if
hell:        : DealError(Err.Description & "  @  frmConfig.setRecEnable_CheckedChanged")
        Resume Next
as_if:
        If cmbMode.SelectedItem Is Nothing Then cmbMode.SelectedIndex = 0
        Dim sMode As String = CType(cmbMode.SelectedItem, UCClient.dbPacket).Id
        If sMode = "OPERATOR" Then sMode = "CRM"
        If sMode <> "CRM" And setRecMute.Checked = True Then
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM")), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, "CRM")
        End If
    End Sub
    Private Sub setSoc_Click(sender As System.Object, e As System.EventArgs) Handles setSocAdd.Click, setSocDelete.Click, setSocEdit.Click
outta:
        On Error GoTo hell
        GoTo as_if
hell:        : DealError(Err.Description & "  @  frmConfig.setSoc_Click")
        Resume Next
as_if:
        Select Case UCase(sender.name)
            Case "SETSOCADD"
                Dim xDialog As UCClient.Interfaces.IDevice
                Dim xResult As dbResult
                Dim iRow As Integer
                xDialog = CreateNetObjectFrom(My.Application.Info.DirectoryPath + "\devOSC.dll", "devOSC.device")
                If xDialog Is Nothing Then Exit Sub
                xDialog.SetProperty("Translation", gTranslate)
                xDialog.SetProperty("Branding", libBranding.Branding)
                xResult = xDialog.Configure(Nothing)
                If xResult.Success Then
                    iRow = grdSocial.Rows.Add(My.Resources.Blank1)
                    xResult.Packet.Value("Id") = GetGuid()
                    xResult.Packet.Value("ShortName") = "devOSC.device"
                    xResult.Packet.Value("Caption") = ""
                    SetSocRow(iRow, xResult.Packet)
                    If grdSocial.Rows(iRow).Tag Is Nothing Then grdSocial.Rows.RemoveAt(iRow)
                End If
            Case "SETSOCEDIT"
                Dim xDevice As UCClient.Interfaces.IDevice
                Dim xPacket As dbPacket
                Dim xResult As dbResult
                xDevice = CreateNetObjectFrom(My.Application.Info.DirectoryPath + "\devOSC.dll", "devOSC.device")
                If xDevice Is Nothing Then Exit Sub
                xPacket = grdSocial.SelectedRows(0).Tag
                xResult = xDevice.Configure(xPacket)
                If xResult.Success Then
                    xResult.Packet.Value("Id") = xPacket.Id
                    xResult.Packet.Value("ShortName") = "devOSC.device"
                    xResult.Packet.Value("Caption") = ""
                    SetSocRow(grdSocial.SelectedRows(0).Index, xResult.Packet)
                End If
            Case "SETSOCDELETE"
                grdSocial.Rows.Remove(grdSocial.SelectedRows(0))
                grdSocial_SelectionChanged(Nothing, Nothing)
        End Select
    End Sub
    Sub DisposeCrmControls()
outta:
        On Error GoTo hell
        GoTo as_if
hell:        : DealError(Err.Description & "  @  frmConfig.DisposeCrmControls")
        Resume Next
as_if:
        For iControl As Integer = pnlCRMOptions.Controls.Count - 1 To 0 Step -1
            Dim xControl As Control = pnlCRMOptions.Controls(iControl)
            For iSub As Integer = xControl.Controls.Count - 1 To 0 Step -1
                xControl.Controls(iSub).Dispose()
            Next
            xControl.Dispose()
        Next
        pnlCRMOptions.Controls.Clear()
    End Sub


#End Region
#Region "Mobile"

    Private Sub mobDevice_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mobDevice.TextChanged, mobDevice2.TextChanged
        On Error GoTo hell
        GoTo outta
hell:
        DealError(Err.Description & "  @  frmConfig.mobMobexDevice_TextChanged")
        Resume Next
outta:
        mobEnable2.Checked = Len(mobDevice2.Text) > 0
        mobEnable.Checked = Len(mobDevice.Text) > 0
    End Sub
#End Region
#Region "SoftPhone"

    Private Sub setSoftphone_CheckStateChanged(sender As System.Object, e As System.EventArgs) Handles setSoftphone.CheckStateChanged, mobSoftphone.CheckedChanged
        On Error GoTo hell
        GoTo outta
hell:
        DealError(Err.Description + "  @  frmConfig.setSoftphone_CheckStateChanged")
        Resume Next
outta:
        If sender.checked And Not m_Loading Then
            Dim sMode As String = CType(cmbMode.SelectedItem, UCClient.dbPacket).Id
            If sMode <> m_SoftphoneLicense And sMode <> "CRM" Then
                MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" + m_SoftphoneLicense, m_SoftphoneLicense)), MsgBoxStyle.Exclamation, gAppDisplayName)
                SetComboId(cmbMode, m_SoftphoneLicense)
            Else
                MsgBox(QT("A '<1>' license is require on the telephone system to use this feature.", False, "Softphone"), MsgBoxStyle.Exclamation, gAppDisplayName)
            End If
        End If
        setSoftphoneConfigure.Enabled = setSoftphone.Checked
        mobSoftphoneConfigure.Enabled = mobSoftphone.Checked
        mobSoftphone.Enabled = Not setSoftphone.Checked
        If Not mobSoftphone.Enabled Then  mobSoftphone.Checked = False
    End Sub

#End Region
    Private Sub mobEnable_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles mobEnable.CheckedChanged, mobEnable2.CheckedChanged
        On Error GoTo hell
        GoTo outta
hell:
        DealError(Err.Description & "  @  frmConfig.mobEnable_CheckedChanged")
        Resume Next
outta:
        If m_Loading Then Exit Sub
        Dim sMode As String = CType(cmbMode.SelectedItem, UCClient.dbPacket).Id
        If (sender.checked AndAlso sMode <> m_MobilityLicense) And sMode <> "CRM" Then
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" + m_MobilityLicense, m_MobilityLicense)), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, m_MobilityLicense)
        End If

    End Sub

    Private Sub setDeviceMode2_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles setDeviceMode2.CheckedChanged
        On Error GoTo hell
        GoTo outta
hell:
        DealError(Err.Description & "  @  frmConfig.setDeviceMode2_CheckedChanged")
        Resume Next
outta:
        If Not setDeviceMode2.Checked Then Exit Sub
        Dim sMode As String = CType(cmbMode.SelectedItem, UCClient.dbPacket).Id
        If sMode <> m_CitrixLicense And sMode <> "CRM" Then
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" + m_CitrixLicense, m_CitrixLicense)), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, m_CitrixLicense)
        End If
    End Sub

    Private Sub Label35_Click(sender As System.Object, e As System.EventArgs) Handles Label35.Click
    End Sub

    Private Sub Label34_Click(sender As System.Object, e As System.EventArgs) Handles Label34.Click

    End Sub
End Class
