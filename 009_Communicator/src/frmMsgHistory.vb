''' <summary>
''' Window listing message history: on load it restores its position, translates captions and binds
''' History to the shared gDevice, and on close it saves the position and disposes History. Each
''' action that History raises opens a new chat window seeded with the action's packet.
''' </summary>
Public Class frmMsgHistory
  Private Sub frmMsgHistory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMsgHistory.Load")
    Resume Next
ResumeNext:
    RestoreLocation(Me)

    UCClientUI.UCClientUi.Translate(Me)

    Me.History.Initialize(ClientApp.gDevice)

  End Sub


  Private Sub frmMsgHistory_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMsgHistory.FormClosed")
    Resume Next
ResumeNext:
    SaveLocation(Me)
    History.Dispose()
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMsgHistory.btnCancel_Click")
    Resume Next
ResumeNext:
    Me.Close()
  End Sub

  Private Sub History_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket) Handles History.DoAction
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMsgHistory.History_DoAction")
    Resume Next
ResumeNext:
    ' History may raise actions off the UI thread; the call is re-posted to the form's thread and
    ' this invocation returns.
    If Me.InvokeRequired = True Then
      Me.BeginInvoke(New Delegate_History_DoAction(AddressOf History_DoAction), sAction, xValues)
      Exit Sub
    End If
    ' A chat window opens for every action, whatever sAction holds; TopMost stays on only while it
    ' is shown and initialized, which brings it to the front before it returns to normal stacking.
    Dim frm As New frmChat
    frm.TopMost = True
    frm.Show()

    frm.Initialize(xValues)
    frm.TopMost = False
  End Sub
  Private Delegate Sub Delegate_History_DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)

End Class
