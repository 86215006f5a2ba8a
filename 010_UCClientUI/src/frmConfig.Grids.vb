Imports System.IO
Imports Microsoft.Win32
Imports System.ComponentModel

Imports UCClient
Imports UCClient.UCEnum
Imports UCClient.Interfaces
Imports UCClientUI.UCClientUi

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Private Sub setAppTestSearch_Click(sender As Object, e As EventArgs) Handles setAppTestSearch.Click
        On Error GoTo vbErr

        Dim xResult As New dbResult("SUCCESS")
        Dim xType As dbPacket
        Dim xConfig As dbPacket

        xType = setAppType.SelectedItem
        xConfig = GetCrmConfig()
        xConfig.Value("Blocking") = "1"
        If devTest IsNot Nothing AndAlso sTest <> xType.Value("Name") & ":" & xConfig.DebugOutput("") Then
            devTest.Unload()
            devTest = Nothing
        End If
        If devTest Is Nothing Then
            sTest = xType.Value("Name") & ":" & xConfig.DebugOutput("")
            devTest = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & xType.Value("Filename"), xType.Value("Name"))

            setAppTestSearch.Enabled = False
            If devTest Is Nothing Then setAppTestSearch.Enabled = True : Exit Sub

            xResult = devTest.Initialize(xConfig)
            setAppTestResult.Text = UCClientUi.QT("Loading", False) & "..."

            If xResult.Success Then xResult = devTest.Load()
        End If
        If xResult.Success Then
            Dim xFilter As New dbFilter("Telephone", Trim(setAppTestTel.Text))
            Dim xLocation As dbPacket = gDevice.GetProperty("Location")
            xFilter.Value("CountryCallingCode") = xLocation.Value("Country\Code")
            xFilter.Value("CountryCode") = xLocation.Value("Country\CountryCode")
            xFilter.Value("LanguageCode") = xLocation.Value("Country\LanguageCode")
            xFilter.Value("MaxRows") = 2

            xResult = devTest.Search("CONTACT", xFilter)
        Else
            devTest.Unload()
            devTest = Nothing
        End If

        setAppTestShow.Enabled = xResult.Success
        If xResult.Success Then
            setAppTestResult.Text = xResult.FirstEntity.DebugOutput("")
            setAppTestResult.Tag = xResult.FirstEntity.OuterXml
        Else
            setAppTestResult.Text = xResult.ErrorText
            setAppTestResult.Tag = ""
        End If

        setAppTestSearch.Enabled = True
        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.setAppTestSearch_Click")
        Resume Next
    End Sub
    Private Sub setAppTestShow_Click(sender As Object, e As EventArgs) Handles setAppTestShow.Click
        On Error GoTo vbErr

        Dim xItem As dbPacket = UCDatabase.StringToPacket(setAppTestResult.Tag)
        Dim xResult As dbResult

        If devTest Is Nothing Then setAppTestShow.Enabled = False : Exit Sub
        xResult = devTest.DoAction("ShowContact", CStr(xItem.Value("Id")))

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.setAppTestShow_Click")
        Resume Next
    End Sub
    Private Sub grdDialing_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdDialing.CellDoubleClick
        On Error GoTo vbErr

        setDialApp_Click(setDialAppEdit, Nothing)

        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdDialing_CellDoubleClick")
        Resume Next
    End Sub
    Private Sub grdDialing_SelectionChanged(sender As Object, e As EventArgs) Handles grdDialing.SelectionChanged
        On Error GoTo vbErr

        setDialAppDelete.Enabled = (grdDialing.SelectedRows.Count > 0)
        setDialAppEdit.Enabled = setDialAppDelete.Enabled
        setDialAppExport.Enabled = setDialAppDelete.Enabled

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdDialing_SelectionChanged")
        Resume Next
    End Sub
    Private Sub grdEvents_DoubleClick(sender As Object, e As EventArgs) Handles grdEvents.DoubleClick
        On Error GoTo vbErr

        If setEventEdit.Enabled Then setEvent_Click(setEventEdit, Nothing)

        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdEvents_DoubleClick")
        Resume Next
    End Sub
    Private Sub grdEvents_SelectionChanged(sender As Object, e As EventArgs) Handles grdEvents.SelectionChanged
        On Error GoTo vbErr

        setEventDelete.Enabled = (grdEvents.SelectedRows.Count > 0)
        setEventEdit.Enabled = setEventDelete.Enabled
        setEventExport.Enabled = setEventDelete.Enabled

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdEvents_SelectionChanged")
        Resume Next
    End Sub
    Private Sub grdRecording_SelectionChanged(sender As Object, e As System.EventArgs) Handles grdRecording.SelectionChanged
        On Error GoTo vbErr

        setRecDelete.Enabled = (grdRecording.SelectedRows.Count > 0)
        setRecEdit.Enabled = setRecDelete.Enabled
        setRecExport.Enabled = setRecDelete.Enabled

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdRecording_SelectionChanged")
        Resume Next
    End Sub
    Private Sub grdSocial_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdSocial.CellDoubleClick
        On Error GoTo vbErr

        setSoc_Click(setSocEdit, Nothing)

        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdSocial_CellDoubleClick")
        Resume Next
    End Sub
    Private Sub grdSocial_SelectionChanged(sender As Object, e As EventArgs) Handles grdSocial.SelectionChanged
        On Error GoTo vbErr

        setSocDelete.Enabled = (grdSocial.SelectedRows.Count > 0)
        setSocEdit.Enabled = setSocDelete.Enabled

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.grdSocial_SelectionChanged")
        Resume Next
    End Sub
    Private Sub setAppType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles setAppType.SelectedIndexChanged, setAppType.Click
        On Error GoTo vbErr

        If Len(setAppName.Text) = 0 Or Len(pnlCRM.Tag) = 0 Then
            'Only just pick the Name of the CRM application directly off the Type
            setAppName.Text = Strings.Left(setAppType.Text, InStr(setAppType.Text & "(", "(") - 1)

            If setAppType.SelectedIndex >= 1 And setAppEnable.Tag = "SET" Then
                'If we are enabling the CRM gateway device then make sure we check for connection
                setAppEnable_Click(Nothing, Nothing)
            End If
        End If

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.setAppType_SelectedIndexChanged")
        Resume Next
    End Sub
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        On Error GoTo vbErr

        Dim xProgId As String = pnlCRM.Tag
        Dim pChild As Control

        'Delete this entry
        If Len(xProgId) = 0 Then Exit Sub
        If cfgCrm.ContainsKey(xProgId) Then
            cfgCrm.Remove(xProgId)
            For Each pChild In m_secCrm.ItemPanel.Controls
                If pChild.Tag = "CRM:" & xProgId Then
                    m_secCrm.ItemPanel.Controls.Remove(pChild)
                End If
            Next
        End If
        m_secCrm.RedrawSize()

        'Go back to the Net item
        m_CurrPanel = ""
        ItemClick(ctlItem.FirstItem.Tag, ctlItem.FirstItem)

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.btnDelete_Click")
        Resume Next
    End Sub
    Private Sub setSoundMute_CheckedChanged(sender As Object, e As EventArgs) Handles setSoundMute.CheckedChanged
        On Error GoTo vbErr

        setRingingSound.Enabled = IIf(setSoundMute.CheckState = CheckState.Checked, False, True)
        setWaitingSound.Enabled = setRingingSound.Enabled

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.setSoundMute_CheckedChanged")
        Resume Next
    End Sub
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClearHistory.Click, btnClearHints.Click, btnClearRecent.Click
        On Error GoTo vbErr

        Select Case UCase(sender.name)
            Case "BTNCLEARHISTORY" : ContactCacheClear("01/01/01")
            Case "BTNCLEARHINTS" : m_Config.Remove("User\Hint")
            Case "BTNCLEARRECENT" : gTrayMenu.ClearRecent()
        End Select

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.btnClear_Click")
        Resume Next
    End Sub
    Private Sub pnlCRMOptions_Resize(sender As Object, e As EventArgs)
        On Error GoTo vbErr

        Dim pChild As Control
        Dim iBottom As Integer

        For Each pChild In pnlCRMOptions.Controls
            iBottom = Math.Max(iBottom, pChild.Bottom)
            pChild.Width = pnlCRMOptions.Width
        Next
        pnlCRMOptions.Height = iBottom
        pnlCRMTest.Top = pnlCRMOptions.Bottom

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.pnlCRMOptions_Resize")
        Resume Next
    End Sub
    Private Sub verUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles verUrl.LinkClicked
        On Error GoTo vbErr

        Process.Start("http://" & verUrl.Text)

        Exit Sub

vbErr:
        DealError(Err.Description & "  @  frmConfig.LinkLabel1_LinkClicked")
        Resume Next
    End Sub
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.RightToLeft = gTranslate.RightToLeft
        Me.RightToLeftLayout = gTranslate.RightToLeft

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub setEvent_Click(sender As Object, e As EventArgs) Handles setEventAdd.Click, setEventEdit.Click, setEventDelete.Click, setEventImport.Click, setEventExport.Click
        On Error GoTo vbErr

        Select Case UCase(sender.name)
            Case "SETEVENTADD"
                Dim xDialog As New frmEvent : xDialog.Owner = Me
                Dim xResult As dbResult = xDialog.AttemptConfigure("", New dbPacket)
                If xResult.Success Then
                    Dim xConfig As dbPacket = xResult.Packet
                    Dim iRow As Integer = grdEvents.Rows.Add(My.Resources.Blank1, "", "", "", "")
                    SetEventRow(iRow, xConfig)
                End If
            Case "SETEVENTEDIT"
                Dim xDialog As New frmEvent : xDialog.Owner = Me
                Dim xConfig As dbPacket = grdEvents.SelectedRows(0).Tag
                Dim xResult As dbResult = xDialog.AttemptConfigure("", xConfig)
                If xResult.Success Then
                    xResult.Packet.Value("Result") = ""
                    SetEventRow(grdEvents.SelectedRows(0).Index, xResult.Packet)
                End If
            Case "SETEVENTDELETE"
                grdEvents.Rows.Remove(grdEvents.SelectedRows(0))
                grdEvents_SelectionChanged(Nothing, Nothing)
            Case "SETEVENTIMPORT"
                dlgImport.FileName = "event.settings"
                dlgImport.Filter = UCClientUi.QT("Settings file") & "|*.settings"
                dlgImport.Title = UCClientUi.QT("Import settings")
                If dlgImport.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim xPacket As dbPacket = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(dlgImport.FileName))
                    If xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub

                    For Each xConfig As dbPacket In xPacket.SubPackets
                        Dim iRow As Integer = grdEvents.Rows.Add(My.Resources.Blank1)
                        SetEventRow(iRow, xConfig)
                    Next
                End If
            Case "SETEVENTEXPORT"
                dlgExport.FileName = "event.settings"
                dlgExport.Filter = UCClientUi.QT("Settings file") & "|*.settings"
                dlgExport.Title = UCClientUi.QT("Export settings")
                If dlgExport.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim xPacket As New dbPacket("Settings")
                    For Each xRow As DataGridViewRow In grdEvents.Rows
                        xPacket.Append(xRow.Tag)
                    Next
                    My.Computer.FileSystem.WriteAllText(dlgExport.FileName, xPacket.OuterXml, False)
                End If
        End Select

        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.setEvent_Click")
        Resume Next
    End Sub

    Public Sub SetEventRow(ByVal iRow As Integer, ByVal xConfig As dbPacket)
        On Error GoTo vbErr

        Dim xBitmap As Bitmap = Nothing
        Dim hIcon As IntPtr
        Dim szFile As String = xConfig.Value("Application")
        Dim hInst As IntPtr = Runtime.InteropServices.Marshal.GetHINSTANCE(Reflection.Assembly.GetExecutingAssembly.GetModules()(0))
        hIcon = Win32.ExtractIcon(hInst, szFile, 0)
        If hIcon <> IntPtr.Zero Then xBitmap = System.Drawing.Bitmap.FromHicon(hIcon)

        If xBitmap Is Nothing Then
            grdEvents.Rows(iRow).Cells(0).Value = My.Resources.Application16
        Else
            grdEvents.Rows(iRow).Cells(0).Value = xBitmap
        End If
        xConfig.Value("Result") = ""
        grdEvents.Rows(iRow).Cells(1).Value = UCClientUi.QT(xConfig.Value("Category")) & ": " & UCClientUi.QT(xConfig.Value("Id"))
        grdEvents.Rows(iRow).Cells(2).Value = xConfig.Value("Condition")
        grdEvents.Rows(iRow).Cells(3).Value = szFile
        grdEvents.Rows(iRow).Cells(4).Value = xConfig.Value("Parameters")

        grdEvents.Rows(iRow).Tag = xConfig

        If hIcon <> IntPtr.Zero Then
            Win32.DestroyIcon(hIcon)
        End If

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.SetEventRow")
        Resume Next
    End Sub

    Public Sub SetDialRow(ByVal iRow As Integer, ByVal xItem As dbPacket)
        On Error GoTo vbErr

        xItem.Value("Result") = ""
        If IsTrue(xItem.Value("Exclude")) Then
            grdDialing.Rows(iRow).Cells(0).Value = IIf(UCase(xItem.Value("Type")) = "WINDOWS", My.Resources.ApplicationX16, My.Resources.ieX16)
        Else
            grdDialing.Rows(iRow).Cells(0).Value = IIf(UCase(xItem.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16)
        End If
        grdDialing.Rows(iRow).Cells(1).Value = UCClientUi.QT(xItem.Value("Type"))
        grdDialing.Rows(iRow).Cells(2).Value = xItem.Value("Application")
        grdDialing.Rows(iRow).Cells(3).Value = xItem.Value("Form")
        grdDialing.Rows(iRow).Cells(4).Value = xItem.Value("Textbox")
        grdDialing.Rows(iRow).Tag = xItem

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.SetDialRow")
        Resume Next
    End Sub
    Public Sub SetRecRow(ByVal iRow As Integer, ByVal xItem As dbPacket)
        On Error GoTo vbErr

        xItem.Value("Result") = ""
        grdRecording.Rows(iRow).Cells(0).Value = IIf(UCase(xItem.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16)
        grdRecording.Rows(iRow).Cells(1).Value = UCClientUi.QT(xItem.Value("Type"))
        grdRecording.Rows(iRow).Cells(2).Value = xItem.Value("Application")
        grdRecording.Rows(iRow).Cells(3).Value = xItem.Value("Form")
        grdRecording.Rows(iRow).Cells(4).Value = xItem.Value("Title")

        grdRecording.Rows(iRow).Tag = xItem

Done:
        Exit Sub
vbErr:
        DealError(Err.Description & "  @  frmConfig.SetRecRow")
        Resume Next
    End Sub

#Region "Components"
    Dim m_Result As New dbResult("FAILURE", "ABORTED")
    Dim m_Config As New dbPacket
    Dim m_DevType As String = "devUC"
    Dim m_DevMode As String = "MACHINE"
    Dim m_CurrPanel As String = ""
    Dim m_Mobility As Boolean = False
    Dim m_Translated As Boolean = False

    Dim m_Caption As String = ""
    Dim m_CrmReady As Boolean = False
    Dim m_FirstParty As Boolean = False
    Dim m_CrmPendingId As String = ""
    Dim m_SocialLicense As String = ""
    Dim m_CitrixLicense As String = ""
    Dim m_SoftphoneLicense As String = ""
    Dim m_MobilityLicense As String = ""
    Dim m_Loading As Boolean = False
    Dim m_Apply As Boolean = False
    Dim cfgCrm As New Dictionary(Of String, dbPacket)
#End Region

End Class
