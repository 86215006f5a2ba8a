''' <summary>
''' Window showing call history through its History control: on load it restores its saved position
''' and translates captions, one of the two Initialize overloads binds History either to a telephony
''' device or to the CALL record type with a filter, and closing saves the position and disposes
''' History.
''' </summary>
Public Class frmCallHistory
  Private Sub frmCallHistory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' If any statement below fails, DealError reports it tagged with this method's name and Resume
    ' Next continues with the following statement, so later steps still run; every handler in
    ' these files works the same way.
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmCallHistory.Load")
    Resume Next
ResumeNext:
    RestoreLocation(Me)

    UCClientUI.UCClientUi.Translate(Me)

    ' When the stored device mode setting is CLIENT, the navigation part of History is hidden.
    If GetSetting(UCClientUI.UCClientUi.gDeviceMode & "\Mode", "") = "CLIENT" Then
      History.Navigation.Visible = False
    End If

  End Sub

  Public Overloads Sub Initialize(ByVal _Device As UCClient.Interfaces.IDeviceTelephony)
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmCallHistory.Initialize")
    Resume Next
ResumeNext:

    Me.Text = QT("Call History", False, "", "")
    Me.History.Initialize(_Device)

  End Sub
  Public Overloads Sub Initialize(ByVal _Filter As UCClient.dbFilter)
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmCallHistory.Initialize")
    Resume Next
ResumeNext:

    Me.History.Initialize("CALL", _Filter)

  End Sub

  Private Sub frmCallHistory_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmCallHistory.FormClosed")
    Resume Next
ResumeNext:

    SaveLocation(Me)
    History.Dispose()

  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmCallHistory.btnCancel_Click")
    Resume Next
ResumeNext:

    Me.Close()

  End Sub
End Class
