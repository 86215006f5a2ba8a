''' <summary>
''' Message thread window built around the Chat1 control: Initialize binds Chat1 to the shared
''' gDevice and a starting packet, and Chat1's events do the rest. They rename the window after the
''' current destination, close it on Escape, and for each received message restore a minimized
''' window and issue a SetRead action for that message id.
''' </summary>
Public Class frmChat

  Public Overloads Sub Initialize(ByVal xMessage As UCClient.dbPacket)
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmChat.Initialize")
    Resume Next
ResumeNext:

    ' Layout is suspended while Chat1 is set up and bound, so the form lays out once at the end;
    ' Ctrl+Enter is switched off as a send shortcut.
    Me.SuspendLayout()
    Me.Chat1.SendOnCtrlEnter = False
    Me.Chat1.Initialize(gDevice, xMessage)
    Me.ResumeLayout()

  End Sub

  Private Sub Chat1_DestinationChanged(ByVal sDestination As String, ByVal Destinations() As UCClientUI.Chat.MessageDestination) Handles Chat1.DestinationChanged
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmChat.Chat1_DestinationChanged")
    Resume Next
ResumeNext:

    Me.Text = QT("Message thread", False, "", "") & ": " & sDestination

  End Sub

  Private Sub Chat1_EscapePressed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Chat1.EscapePressed
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmChat.Chat1_EscapePressed")
    Resume Next
ResumeNext:

    Me.Close()

  End Sub

  Private Sub Chat1_MessageReceived(ByVal sId As String, ByVal xMessage As UCClient.dbPacket) Handles Chat1.MessageReceived
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmChat.Chat1_MessageReceived")
    Resume Next
ResumeNext:
    ' Chat1 may raise this event off the UI thread; the handler re-posts itself to the form's
    ' thread with BeginInvoke and returns, so the window state change and DoAction below only run
    ' on the UI thread.
    If Me.InvokeRequired = True Then
      Me.BeginInvoke(New Delegate_Chat1_MessageReceived(AddressOf Chat1_MessageReceived), sId, xMessage)
      Exit Sub
    End If
    If Me.WindowState = FormWindowState.Minimized Then
      Me.WindowState = FormWindowState.Normal
    End If
    DoAction("SetRead(Id=" & sId & ")", xMessage)

  End Sub
  Private Delegate Sub Delegate_Chat1_MessageReceived(ByVal sId As String, ByVal xMessage As UCClient.dbPacket)

End Class
