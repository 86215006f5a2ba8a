' Hosts the phone window, which holds an own-status control, a presence list and a calls list, all
' bound to ClientApp.gDevice. The Interface\Branding setting picks one of two layouts: a plain or
' Aero glass frame, or a borderless branded skin. Load applies the layout and column definitions,
' restores the saved location and translates the form, then initializes the three controls and
' sizes the splitter through Calls_Updated. A user close becomes a hide, and only a Windows
' shutdown or Task Manager close disposes the controls and ends the process. Every handler reports
' errors to DealError and resumes at the next statement.
Imports System.Runtime.InteropServices

Public Class frmPhone

    ''' <summary>
    ''' Also called directly from FormClosing with Nothing arguments, which is harmless because
    ''' neither argument is read. Resume Next lets each later Dispose still run if an earlier step
    ''' fails.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo ErrorHandler

        Call SaveLocation(Me)

        OwnStatus.Dispose()
        PresenceList.Dispose()
        Calls.Dispose()

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.FormClosed")
        Resume Next
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo ErrorHandler

        ' "AERO" and "NONE" share one frame layout and differ only in the border width lX; any
        ' other value selects the branded skin.
        Select Case xUserSettings.Value("Interface\Branding", Nothing)

            Case "AERO", "NONE"

                ' For AERO, lX is 3, so mainPanel sits at (3,2) and is 6 pixels narrower and
                ' shorter than the client area; for NONE, lX is 0, so the panel sits at (0,-1) at
                ' full client size.
                Dim lX As Integer = IIf((xUserSettings.Value("Interface\Branding", Nothing)) = "AERO", 3, 0)
                TopPanel.Visible = False
                mainPanel.Location = New Point(lX, lX - 1)
                mainPanel.Size = New Size(ClientSize.Width - lX - lX, ClientSize.Height - lX - lX)
                SplitContainer1.BackColor = Color.Silver
                SplitContainer1.SplitterWidth = 6

                ' The margins are lX on every side and are passed to DWM only on the glass path.
                Dim m As MARGINS


                m.Left = lX
                m.Top = lX
                m.Right = lX
                m.Bottom = lX

                ' Glass needs both the AERO setting and active desktop composition. Because of
                ' PreserveSig:=False, a failing HRESULT turns into an exception that goes to the
                ' handler.
                If (xUserSettings.Value("Interface\Branding", Nothing) = "AERO") AndAlso (DwmIsCompositionEnabled()) Then
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                    ' Resizing the client to the panel's right and bottom plus lX leaves an
                    ' lX-wide strip on every side for the extended glass frame.
                    Me.SetClientSizeCore(mainPanel.Right + lX, mainPanel.Bottom + lX)
                    DwmExtendFrameIntoClientArea(Me.Handle, m)
                Else
                    ' Without glass, the client area shrinks to the panel and the form shows a
                    ' normal title bar with the application name.
                    Me.SetClientSizeCore(mainPanel.Width, mainPanel.Height)
                    Me.Text = gAppDisplayName
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                    Me.BackColor = Color.Silver
                End If


            ' Branded skin: the X/Y branding values are absolute positions that default to the
            ' current ones, while R/B are added to the current size.
            Case Else
                TopPanel.Visible = True

                mainpanel.location = New Point( _
                                        GetBrandingInteger("MainPanelX", mainpanel.Left), _
                                        GetBrandingInteger("MainPanelY", mainpanel.Top))


                mainpanel.size = New Size( _
                                        mainpanel.Width + GetBrandingInteger("MainPanelR", 0), _
                                        mainpanel.Height + GetBrandingInteger("MainPanelB", 0))


                ' Magenta is the transparency key, so any form area the panels leave unpainted
                ' shows through to the desktop.
                Me.BackColor = Color.Magenta
                Me.TransparencyKey = Color.Magenta
                SplitContainer1.BackColor = GetBrandingColor("CommunicatorBackcolor", Color.Silver)
                SplitContainer1.SplitterWidth = 5


                ClientApp.BrandingSetPicture("MenuEnabled", btnMenu, True)
                ClientApp.BrandingSetPicture("Marque", labBranding, False)
                ClientApp.BrandingSetPicture("MinimizeEnabled", btnMin, True)
                ClientApp.BrandingSetPicture("CloseEnabled", btnClose, True)

        End Select

        PresenceList.ExtendedSupport = True
        ' The default column specification applies only when branding supplies no PresenceColumns
        ' text.
        PresenceList.Columns = GetBrandingText("PresenceColumns", "colGroup,0,100;colPicture,1,32;colCurrentTel,2,90;colName,3,140;colDepartment,5,113;colState,6,60;colMessage,4,250;colPhoto,,-1;colDirection,,-1;colUserState,,-1;colMessageState,,-1;colDndState,,-1;colForwardState,,-1;colContactState,,-1")

        Calls.Columns = GetBrandingText("CallColumns", "colStart,,-1;colDevice,,-1;colContactIcon,,-2;colContact,,-2;colFrom,,-1;colTo,,-1;colDirection,,-1;colTrunk,,-1;")
        labBranding.BackColor = GetBrandingColor("CommunicatorFrameColor", labBranding.BackColor)
        btnMenu.BackColor = labBranding.BackColor
        btnMin.BackColor = labBranding.BackColor
        btnClose.BackColor = labBranding.BackColor

        mainpanel.BackColor = GetBrandingColor("CommunicatorMainColor", mainpanel.BackColor)
        ' TopPanel grows just tall enough to contain the lowest of the four header controls.
        TopPanel.Height = Math.Max(Math.Max(btnMenu.Bottom, labBranding.Bottom), Math.Max(btnMin.Bottom, btnClose.Bottom))

        ' RestoreLocation runs after all of the layout sizing above.
        Call RestoreLocation(Me)

        Calls.ShowPanel = False
        Calls.ShowHeaders = False
        Calls.SupportDtmf = False

        UCClientUI.UCClientUi.Translate(Me)

        ' The controls are initialized only after translation and column setup, and all three use
        ' the same device object.
        OwnStatus.Initialize(ClientApp.gDevice)
        PresenceList.Initialize(ClientApp.gDevice, "LAST")
        Calls.Initialize(ClientApp.gDevice)

        ' Invoked once by hand so the splitter minimum is correct before the first Updated event
        ' arrives.
        Calls_Updated(Calls, Nothing)
        btnMenu.Focus()

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.Load")
        Resume Next
    End Sub

    ''' <summary>
    ''' Any key typed on the form moves focus to the presence list. Its error text is labelled Load.
    ''' </summary>
    Private Sub frmMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        On Error GoTo ErrorHandler

        PresenceList.Focus()

        Exit Sub
ErrorHandler:

        Call DealError(Err.Description & "  @  frmPhone.Load")
        Resume Next

    End Sub
    
    Private Sub btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click, btnMenu.Click, btnMin.Click
        On Error GoTo ErrorHandler

        ' Dispatch depends on the uppercased control names, so renaming a button silently stops
        ' its action.
        Select Case UCase(sender.name)
            Case "BTNMENU"
                gTrayMenu.TrayIcon.ContextMenuStrip.Show(btnMenu, New Point(0, 15), ToolStripDropDownDirection.BelowRight)

            Case "BTNMIN"
                Me.WindowState = FormWindowState.Minimized

            Case "BTNCLOSE"

                Dim e1 As MouseEventArgs = TryCast(e, MouseEventArgs)

                ' HIDE sends the window to the tray and shows a hint. Any other value calls Close,
                ' which FormClosing turns into a hide for user closes.
                Select Case UCase(GetSetting("User\Interface\CloseAction", "CLOSE"))
                    Case "HIDE"
                        gTrayMenu.ShowHint("CloseHide", ClientApp.QT("The Phone window has been minimized to the tray. Double click here to show it again.", False, "", ""))
                        Me.WindowState = FormWindowState.Minimized
                        Me.Hide()

                    Case Else
                        Me.Close()
                End Select

        End Select

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.btn_Click")
        Resume Next
    End Sub

    Private Sub MainPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mainPanel.MouseDown, labBranding.MouseDown, TopPanel.MouseDown
        On Error GoTo ErrorHandler

        ' Dragging moves the owner form, so a window without an owner cannot be dragged from these
        ' areas.
        If Owner Is Nothing Then Exit Sub

        Owner.BringToFront()

        Call Win32.ReleaseCapture()
        ' Sending WM_NCLBUTTONDOWN (161) with HTCAPTION (2) after releasing capture makes Windows
        ' treat the press as a caption drag of the owner.
        Call Win32.SendMessage(CInt(Owner.Handle), 161, 2, 0)

        Exit Sub
ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.MainPanel_MouseDown")
        Resume Next
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error GoTo ErrorHandler

        ' The presence layout and window location are saved on every close attempt, including
        ' attempts that are cancelled below.
        PresenceList.SaveCustom()


        Call SaveLocation(Me)

        Select Case e.CloseReason

            Case CloseReason.WindowsShutDown, _
                 CloseReason.TaskManagerClosing

                ' End terminates without raising FormClosed, so the cleanup is run by hand first.
                frmMain_FormClosed(Nothing, Nothing)
                End

            Case CloseReason.FormOwnerClosing, _
                    CloseReason.MdiFormClosing, _
                    CloseReason.UserClosing

                ' The form is cancelled and hidden so it stays alive. Other close reasons are not
                ' listed and let the close proceed.
                e.Cancel = True
                UCClientUI.UCClientUi.HideBrandedForm(Me)

        End Select

        Exit Sub
ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.FormClosing")
        Resume Next

    End Sub

    Private Sub frmMain_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler

        Call Win32.ReleaseCapture()
        Call Win32.SendMessage(CInt(Me.Handle), 161, 2, 0)
        Exit Sub
ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.MouseDown")
        Resume Next
    End Sub

    ''' <summary>
    ''' Presence-list actions are forwarded unchanged to the shared DoAction routine.
    ''' </summary>
    Private Sub PresenceList_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket) Handles PresenceList.DoAction
        On Error GoTo ErrorHandler

        Call DoAction(sAction, xValues)

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.DoAction")
        Resume Next

    End Sub

    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo ErrorHandler

        ' Maximizing is overridden: the form returns to Normal, and the owner (or the form itself)
        ' is stretched to the full primary working-area height from the top, keeping its width.
        If Me.WindowState = FormWindowState.Maximized Then
            Dim xOwner As Form = Me
            If Not Me.Owner Is Nothing Then xOwner = Me.Owner

            Me.WindowState = FormWindowState.Normal
            xOwner.Top = 0
            xOwner.Height = Screen.PrimaryScreen.WorkingArea.Height
        End If

        ' Centres the marquee; for example, a 400-pixel form and a 100-pixel label give Left =
        ' 150.
        labBranding.Left = CInt(Me.Width / 2 - labBranding.Width / 2)

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.Resize")
        Resume Next
    End Sub

    Private Sub lnkCreate_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        On Error GoTo ErrorHandler

        ' Asks the device to run CreateContact with an empty argument and no packet.
        ClientApp.gDevice.DoAction("CreateContact", "", Nothing)

        Exit Sub
ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.lnkCreate_LinkClicked")
        Resume Next
    End Sub

    Private Sub Calls_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calls.Click
        On Error GoTo ErrorHandler


        ' Nothing is previewed without a selected row or when the row's Tag has an empty Id.
        If Calls.Grid.SelectedRows.Count = 0 Then Exit Sub

        Dim sID As String = Calls.Grid.SelectedRows(0).Tag.Id
        If Len(sID) = 0 Then Exit Sub


        gTrayMenu.UpdatePreview(sID, "Connection", Calls.Grid.SelectedRows(0).Tag)

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.Calls_Click")
        Resume Next
    End Sub

    Private Sub Calls_Updated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calls.Updated
        On Error GoTo ErrorHandler


        ' Checked before the minimum changes: a splitter resting at its old minimum is kept pinned
        ' to the new one, while one the user dragged open is left where it is.
        Dim xMinimized As Boolean = (SplitContainer1.SplitterDistance = SplitContainer1.Panel1MinSize)

        If Calls.Grid.RowCount = 0 Then
            SplitContainer1.Panel1MinSize = OwnStatus.Bottom
        Else
            ' For example, OwnStatus.Bottom 40, row height 22 and 2 calls give a minimum of 40 +
            ' 44 + 2 = 86.
            SplitContainer1.Panel1MinSize = OwnStatus.Bottom + Calls.Grid.Rows(0).Height * Calls.CallCount + 2
        End If


        If xMinimized Then SplitContainer1.SplitterDistance = SplitContainer1.Panel1MinSize

        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.Calls_Updated")
        Resume Next
    End Sub

    ''' <summary>
    ''' Field order Left, Right, Top, Bottom matches the native MARGINS layout that
    ''' DwmExtendFrameIntoClientArea expects.
    ''' </summary>
    Public Structure MARGINS
        Dim Left As Int32
        Dim Right As Int32
        Dim Top As Int32
        Dim Bottom As Int32
    End Structure

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Public Shared Sub DwmExtendFrameIntoClientArea( _
                                     ByVal hwnd As IntPtr, _
                                     ByRef margin As MARGINS)
    End Sub

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Public Shared Function DwmIsCompositionEnabled() As Boolean
    End Function

    Private Sub frmPhone_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        On Error GoTo ErrorHandler
        ' Basic mode is recomputed on each visibility change and is on only when the setting under
        ' gDeviceMode & "\Mode" is exactly "CLIENT".
        PresenceList.Basic = (GetSetting(UCClientUI.UCClientUi.gDeviceMode & "\Mode", "") = "CLIENT")
        Exit Sub

ErrorHandler:
        Call DealError(Err.Description & "  @  frmPhone.VisibleChanged")
        Resume Next
    End Sub

End Class
