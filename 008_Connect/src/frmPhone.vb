' Hosts the CallPages phone control in a window whose look is chosen at load from gVisualStyle: an
' Aero glass frame, a plain fixed frame, or a skinned window cut out by a magenta transparency
' key. After layout, load restores the saved position, translates the form and initializes
' CallPages with gDevice. A user close is cancelled and the form hidden instead, while shutdown or
' Task Manager runs the closed-time cleanup and ends the process. Mouse-downs on the panels start
' a native window drag, and DoAction requests from CallPages are moved onto the UI thread to open
' the make-call dialog.
Option Strict Off 
Option Explicit On

Imports UCClientUI.UCClientUi
Imports UCClient
Imports System.Runtime.InteropServices

Public Class frmPhone
    ''' <summary>
    ''' With PreserveSig False a failing HRESULT is raised as an exception, which the On Error
    ''' handlers in Load report and then skip past.
    ''' </summary>
    <DllImport("dwmapi.dll", PreserveSig:=False)> Public Shared Sub DwmExtendFrameIntoClientArea(ByVal hwnd As System.IntPtr, ByRef margin As MARGINS)
    End Sub
    <DllImport("dwmapi.dll", PreserveSig:=False)> Public Shared Function DwmIsCompositionEnabled() As Boolean
    End Function

    ''' <summary>
    ''' Field order must stay Left, Right, Top, Bottom because the structure is passed by reference
    ''' to DWM, which reads it in that sequential layout.
    ''' </summary>
    Public Structure MARGINS
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' FormClosing also calls this directly with Nothing for both arguments, so it must never read
    ''' sender or e.
    ''' </summary>
    Private Sub frmPhone_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        On Error GoTo ErrorHandler

        SaveLocation(Me)

        CallPages.Dispose()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.FormClosed")
        Resume Next
    End Sub

    Private Sub frmPhone_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        Dim FrameMargins As MARGINS
        Select Case gVisualStyle
            Case "AERO", "NONE"
                FrameMargins.Left = 10
                FrameMargins.Top = 10
                FrameMargins.Right = 10
                FrameMargins.Bottom = 10

                ' Glass is used only when composition is actually on. With CallPages at 300x400,
                ' MainPanel sits at (10,10) with size 300x400, and the client area becomes
                ' 320x420, leaving a 10-pixel border on each side for the extended frame.
                If gVisualStyle = "AERO" AndAlso DwmIsCompositionEnabled() Then
                    FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
                    MainPanel.Location = New Drawing.Point(10, 10)
                    MainPanel.Size = New Drawing.Size(CallPages.Width, CallPages.Height)
                    CallPages.Location = New Drawing.Point(0, 0)
                    CallPages.BringToFront()
                    MyBase.SetClientSizeCore(MainPanel.Right + 10, MainPanel.Bottom + 10)
                    DwmExtendFrameIntoClientArea(Me.Handle, FrameMargins)
                Else
                    Text = gAppDisplayName
                    FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
                    CallPages.Location = New Drawing.Point(0, 0)
                    CallPages.BringToFront()
                    MyBase.SetClientSizeCore(CallPages.Width, CallPages.Height)
                End If
            Case Else
                ' Magenta pixels become see-through, so the branding images painted on the
                ' controls give the window its shape.
                BackColor = Color.Magenta
                TransparencyKey = Color.Magenta
                MainPanel.Dock = DockStyle.Fill
                BrandingSetPicture("CallPages", CallPages, True)
                BrandingSetPicture("ConnectBase", MainPanel, True)
                BrandingSetPicture("MenuEnabled", btnMenu, True)
                BrandingSetPicture("Marque", labBranding, False)
                BrandingSetPicture("MinimizeEnabled", btnMin, True)
                BrandingSetPicture("CloseEnabled", btnClose, True)
                ' Takes the lowest bottom edge among the marque and the two buttons. For bottoms
                ' of 24, 20 and 22 the height is 24.
                TopPanel.Height = Math.Max(labBranding.Bottom, Math.Max(btnMin.Bottom, btnClose.Bottom))
        End Select
        ' Runs after layout so the restored position applies to the final size, and CallPages is
        ' initialized last, once the form is set up.
        RestoreLocation(Me)
        Translate(Me)
        CallPages.Initialize(gDevice)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.Load")
        Resume Next
    End Sub
    Private Sub frmPhone_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        On Error GoTo ErrorHandler
        CallPages.KeyPressed(e)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.Load")
        Resume Next
    End Sub

    Private Sub btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMenu.Click, btnClose.Click, btnMin.Click
        On Error GoTo ErrorHandler
        ' Uppercasing makes the match independent of how the control names are cased.
        Select Case UCase(sender.name)
            Case "BTNMENU"
                gTrayMenu.TrayIcon.ContextMenuStrip.Show(btnMenu, New Drawing.Point(2, btnMenu.Height - 5), ToolStripDropDownDirection.BelowRight)
            Case "BTNMIN"
                WindowState = FormWindowState.Minimized
            Case "BTNCLOSE"
                ' The setting defaults to CLOSE. HIDE shows a tray hint, then minimizes and hides
                ' the window, while any other value calls Close, which goes through FormClosing.
                Select Case UCase(GetSetting("User\Interface\CloseAction", "CLOSE"))
                    Case "HIDE"
                        gTrayMenu.ShowHint("CloseHide", QT("The Phone window has been minimized to the tray. Double click here to show it again.", False, "", ""))
                        WindowState = FormWindowState.Minimized
                        Hide()
                    Case Else
                        Me.Close()
                End Select
        End Select
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.btn_Click")
        Resume Next
    End Sub

    Private Sub MainPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MainPanel.MouseDown, TopPanel.MouseDown, labBranding.MouseDown
        On Error GoTo ErrorHandler
        ' Only an owned form drags its owner. Without an owner the click does nothing.
        If Me.Owner Is Nothing = True Then Exit Sub
        Me.Owner.BringToFront()
        ReleaseCapture()
        ' Message &HA1 with 2 is a non-client left-button press on the caption, so Windows moves
        ' the window as if its title bar were dragged. ReleaseCapture must come first so the
        ' clicked control gives up the mouse.
        SendMessage(Me.Owner.Handle.ToInt32, &HA1, 2, 0)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.MainPanel_MouseDown")
        Resume Next
    End Sub

    Private Sub frmPhone_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        On Error GoTo ErrorHandler
        SaveLocation(Me)
        ' Shutdown and Task Manager run cleanup and then End the process. An owner closing lets
        ' the close proceed, and user or MDI closes are cancelled and the form is hidden so it can
        ' be shown again.
        Select Case e.CloseReason
            Case CloseReason.WindowsShutDown, CloseReason.TaskManagerClosing
                frmPhone_FormClosed(Nothing, Nothing)
                End
            Case CloseReason.FormOwnerClosing
            Case CloseReason.MdiFormClosing, CloseReason.UserClosing
                e.Cancel = True
                HideBrandedForm(Me)
        End Select
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.FormClosing")
        Resume Next
    End Sub

    Private Sub frmPhone_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler
        ReleaseCapture()
        SendMessage(Me.Handle.ToInt32, &HA1, 2, 0)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.MouseDown")
        Resume Next
    End Sub

    ' A call command that still needs its number: make call, consult, transfer, deflect, send digits.
    Private Sub CallPages_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket) Handles CallPages.DoAction
        On Error GoTo ErrorHandler
        ' The event may come from a worker thread, so it is re-posted asynchronously to this same
        ' method on the UI thread and the current call returns.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_CallPages_DoAction(AddressOf CallPages_DoAction), sAction, xValues)
            Exit Sub
        End If
        Dim frm As New frmMakeCall
        frm.ShowMakeCall(sAction)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmPhone.CallPages_DoAction")
        Resume Next
    End Sub
    ''' <summary>
    ''' The signature must match CallPages_DoAction for BeginInvoke to forward both arguments.
    ''' </summary>
    Private Delegate Sub Delegate_CallPages_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)
End Class
