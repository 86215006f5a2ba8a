''' <summary>
''' Presence window that binds its OwnStatus and PresenceList controls to the shared gDevice on
''' load, forwards list actions to the global DoAction handler, and saves its position and disposes
''' both controls on close.
''' </summary>
Public Class frmPresence

    Private Sub frmPresence_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The GoTo skips the handler block; a later error goes to DealError with this method's
        ' tag, and Resume Next continues at the next statement.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmPresence.FormClosed")
        Resume Next
L1:

        SaveLocation(Me)
        Me.OwnStatus.Dispose()
        Me.PresenceList.Dispose()
    End Sub

    Public Sub FormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmPresence.FormLoad")
        Resume Next
L1:

        RestoreLocation(Me)
        UCClientUI.UCClientUi.Translate(Me)

        Me.OwnStatus.Initialize(gDevice)

        Me.PresenceList.ExtendedSupport = True
        Me.PresenceList.Initialize(gDevice, "LAST")
    End Sub

    Private Sub PresenceList_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket) Handles PresenceList.DoAction
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmPresence.DoAction")
        Resume Next
L1:

        DoAction(sAction, xValues)
    End Sub

    Private Sub frmPresence_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmPresence.Resize")
        Resume Next
L1:

        ' A maximize becomes a full-height window at the top of the primary screen's working area,
        ' keeping the current width.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            Me.Top = 0
            Me.Height = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
        End If
    End Sub

End Class
