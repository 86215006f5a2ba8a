Imports UCClient
Imports UCClient.Interfaces

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Private Sub setDialApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setDialAppAdd.Click, setDialAppEdit.Click, setDialAppDelete.Click, setDialAppImport.Click, setDialAppExport.Click
        On Error GoTo eLog								'ignore errors during startup
        GoTo SuppressError
        'ignore errors during startup
eLog:
        Common.DealError(Err.Description & " @ frmConfig.setDialApporWeb_Click")
        Resume Next
SuppressError:
        Select Case UCase(sender.name)
            Case "SETDIALAPPADD"
                Dim xForm As New frmDialDetect

                xForm.Owner = Me
                Dim oResult As dbResult
                Dim xData As dbPacket
                oResult = xForm.AttemptConfigure("", New dbPacket())
                If oResult.Success Then
                    xData = oResult.Packet
                    setDialApp.Checked = IsTrue(xData.Value("Modify\ApplicationOn", setDialApp.Checked))
                    setDialClipboard.Checked = IsTrue(xData.Value("Modify\ClipboardOn", setDialClipboard.Checked))
                    setDialTapi.Checked = IsTrue(xData.Value("Modify\TapiOn", setDialTapi.Checked))
                    setDialWebLink.Checked = IsTrue(xData.Value("Modify\InternetOn", xData.Value("Modify\InternetLinkOn", setDialWebLink.Checked)))
                    Dim xEx As dbPacket
                    Dim n As Integer
                    For Each xEx In xData.SubPacket("Add").SubPackets
                        n = grdDialing.Rows.Add(My.Resources.Blank1)
                        SetDialRow(n, xEx)
                    Next
                End If
            Case "SETDIALAPPEDIT"
                Dim xForm As New frmDialRec

                xForm.Owner = Me
                With grdDialing.SelectedRows(0)
                    Dim xEx As dbPacket = .Tag
                    Dim oResult As dbResult = xForm.AttemptConfigureDial(QT("Edit"), xEx)
                    If oResult.Success Then
                        oResult.Packet.Value("Result") = ""
                        SetDialRow(grdDialing.SelectedRows(0).Index, oResult.Packet)
                    End If
                End With
            Case "SETDIALAPPDELETE"
                grdDialing.Rows.Remove(grdDialing.SelectedRows(0))
                grdDialing_SelectionChanged(Nothing, Nothing)
            Case "SETDIALAPPIMPORT"
                dlgImport.FileName = "dial.settings"
                dlgImport.Filter = QT("Settings file") & "|*.settings"
                dlgImport.Title = QT("Import settings")
                Dim nRslt As DialogResult = dlgImport.ShowDialog
                If nRslt = Windows.Forms.DialogResult.OK Then
                    Dim xIn As dbPacket = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(dlgImport.FileName))
                    If xIn Is Nothing Then Exit Sub
                    If xIn.Valid = False Then Exit Sub
                    Dim xEx As dbPacket
                    Dim n As Integer
                    For Each xEx In xIn.SubPackets
                        n = grdDialing.Rows.Add(My.Resources.Blank1)
                        SetDialRow(n, xEx)
                    Next
                End If
            Case "SETDIALAPPEXPORT"
                dlgExport.FileName = "dial.settings"
                dlgExport.Filter = QT("Settings file") & "|*.settings"
                dlgExport.Title = QT("Export settings")
                Dim nRslt As DialogResult = dlgExport.ShowDialog
                If nRslt = Windows.Forms.DialogResult.OK Then
                    Dim xOut As New dbPacket("Settings")
                    Dim xRow As DataGridViewRow
                    For Each xRow In grdDialing.Rows
                        xOut.Append(xRow.Tag)
                    Next
                    My.Computer.FileSystem.WriteAllText(dlgExport.FileName, xOut.OuterXml, False)
                End If
            Case Else
        End Select
    End Sub

    Public Sub RenderSettingsCrm(ByVal state As Object)
        On Error GoTo eLog								'ignore errors during startup
        GoTo SuppressError
        'ignore errors during startup
eLog:
        Common.DealError(Err.Description & " @ frmConfig.RenderSettingsCrm")
        Resume Next
SuppressError:

        Dim strInclude As String = "," & GetBrandingText("AddinInclude", "*") & ","
        Dim strExclude As String = "," & GetBrandingText("AddinExclude", "*") & ","
        Dim scan As String = ""
        If state Is Nothing Then
            strInclude = xUserSettings.Value("AddinInclude", strInclude)
            strExclude = xUserSettings.Value("AddinExclude", strExclude)
            strInclude = xMachineSettings.Value("AddinInclude", strInclude)
            strExclude = xMachineSettings.Value("AddinExclude", strExclude)
            If InStr(Command, "-beta", CompareMethod.Text) Then
                strInclude = ""
                strExclude = ""
            End If
            Dim str As String
            Dim xAssmbly As Reflection.Assembly
            Dim xType() As Type
            Dim xApp As dbPacket
            Dim xAvail As IDeviceContacts
            Dim name As String
            Dim xApps As New dbPacket
            For Each str In My.Computer.FileSystem.GetFiles(My.Application.Info.DirectoryPath, FileIO.SearchOption.SearchTopLevelOnly, "addin*.dll", "devOutlook.dll")
                If InStr(str, "GALRELIN.", CompareMethod.Text) <= 0 Then
                    xAssmbly = System.Reflection.Assembly.LoadFile(str)
                    On Error Resume Next
                    xType = Nothing
                    xType = xAssmbly.GetExportedTypes
                    On Error GoTo eLog
                    If xType Is Nothing Then
                        name = Mid(str, InStr(str, "addin", CompareMethod.Text) + 5)
                        name = Strings.Left(name, InStr(name & ".", ".") - 1)
                        xApp = New dbPacket("App", "Name=" & name & ",Filename=" & Replace(str, My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar, ""))
                        xApp.Value("Description") = name & " - not installed"
                        xApps.Append(xApp)
                        Continue For
                    End If
                    Dim xT As Type
                    For Each xT In xType
                        If Not (xT.GetInterface("IDeviceContacts", True) Is Nothing) Then
                            If UCase(xT.Name) = "CONTACTSBASE" Then Continue For
                            If Strings.Left(xT.Name, 1) = "_" Then Continue For
                            If InStr(strExclude, "," & xT.Name & ",", CompareMethod.Text) > 0 Then Continue For
                            scan = scan & xT.Name & ","
                            If Len(strInclude) > 3 AndAlso InStr(strInclude, "," & xT.Name & ",", CompareMethod.Text) = 0 Then Continue For
                            xAvail = CreateNetObjectFrom(str, xT.FullName)
                            If xAvail Is Nothing Then Continue For
                            xApp = New dbPacket("App", "Name=" & xT.FullName & ",Filename=" & Replace(str, My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar, ""))
                            name = CStr(xAvail.GetProperty("Name"))
                            If Len(name) = 0 Then name = (xT.Name)
                            xApp.Value("Description") = name
                            xApps.Append(xApp)
                            xAvail = Nothing
                        End If
                    Next
                End If
            Next
            gxAddins = xApps
            If Me.Visible Then BeginInvoke(New Delegate_RenderSettingsCrm(AddressOf RenderSettingsCrm), xApps)
        Else
            Dim xApps As dbPacket = state
            Dim xApp As dbPacket

            setAppType.Items.Clear()
            xApp = New dbPacket("App")
            xApp.Value("Description") = "(" & QT("Please select") & ")"
            xApp.ToStringName = "Description"
            setAppType.Items.Add(xApp)
            For Each xApp In xApps.SubPackets
                xApp.Value("Id") = xApp.Value("Name")
                xApp.Value("Description") = QT(xApp.Value("Description"))
                xApp.ToStringName = "Description"
                setAppType.Items.Add(xApp)
            Next
            setAppType.SelectedIndex = 0
            m_CrmReady = True
            If Len(m_CrmPendingId) > 0 Then
                LoadCrmConfig(m_CrmPendingId)
                m_CrmPendingId = ""
            End If
        End If
    End Sub
    Private Sub setAppEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppEnable.Click
        On Error GoTo eLog								'ignore errors during startup
        GoTo SuppressError
        'ignore errors during startup
eLog:
        Common.DealError(Err.Description & " @ frmConfig.setAppEnable_Click")
        Resume Next
SuppressError:
        setAppType.Enabled = False
        Select Case setAppEnable.Tag
            Case "SET"
                pnlCRM.Tag = UCase(GetGuid(False))
                lblPageText.Text = setAppName.Text
                setAppEnable.Text = QT("Disabl&e", True)
                setAppEnable.Tag = "DISABLE"
                'App settings
                If SetCrmConfig() Then
                    SetApp(setAppType.SelectedItem, CStr(pnlCRM.Tag))
                Else
                    m_CurrPanel = ""
                    ItemClick("CRM")
                End If
                setAppEnable.Enabled = True
            Case "ENABLE"
                setAppEnable.Text = QT("Disabl&e", True)
                setAppEnable.Tag = "DISABLE"
                pnlCRMOptions.Enabled = True
                pnlCRMTest.Enabled = True
            Case "DISABLE"
                setAppEnable.Text = QT("&Enable", True)
                setAppEnable.Tag = "ENABLE"
                pnlCRMOptions.Enabled = False
                pnlCRMTest.Enabled = False
            Case Else
        End Select
    End Sub

    Public Sub SetApp(ByVal xApp As dbPacket, ByVal sId As String)
        On Error GoTo eLog
        GoTo SuppressError
eLog:
        Common.DealError(Err.Description & " @ frmConfig.SetApp")
        Resume Next
SuppressError:
        Dim xCrmModule As IDevice = Nothing
        Dim xConfig As ctlConfigPanel
        Dim xControl As Control, xPage As dbPacket
        Dim yPos As Integer
        Dim sCrmType As String = ""
        Dim xData As dbPacket = Nothing
        If xApp Is Nothing Then Exit Sub
        If Len(xApp.Value("Filename") & "") = 0 Then Exit Sub
        xCrmModule = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & xApp.Value("Filename"), xApp.Value("Name"))
        If xCrmModule Is Nothing Then
            Exit Sub
        End If
        If Not cfgCrm.TryGetValue(sId, xData) Then
            xData = New dbPacket("Configuration")
        End If
        DisposeCrmControls()
        pnlCRMOptions.Height = 0
        xCrmModule.SetProperty("Translation", gTranslate)
        xCrmModule.SetProperty("Branding", Branding)
        For Each xPage In CType(xCrmModule.GetProperty("ConfigurationControls"), dbPacket).SubPackets
            xConfig = New ctlConfigPanel
            xControl = Nothing
            xControl = CType(xCrmModule.GetProperty(xPage.Value("Id")), Control)
            If xControl Is Nothing Then Continue For
            xConfig.Visible = True
            xControl.Visible = True

            xConfig.Parent = pnlCRMOptions
            xConfig.Location = New Point(0, yPos)
            xConfig.Width = pnlCRMOptions.Width
            Application.DoEvents()
            xData.Value("ShowAppointments") = IIf(m_FirstParty, GetBrandingInteger("HasAvailability", "0"), "1")

            xConfig.SetConfigControl(QT(xPage.Value("Name")), xControl, xData)
            AddHandler xConfig.Resize, AddressOf pnlCRMOptions_Resize
            yPos += xConfig.Height
        Next
        pnlCRMOptions_Resize(Nothing, Nothing)
        pnlCRMTest.Visible = True
    End Sub

End Class
