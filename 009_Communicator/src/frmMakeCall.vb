' Dialog for entering a number, used either to start a new call or to apply a command to an
' existing call. ShowMakeCall must run first: it parses the action text into sCmds, titles the
' window and shows it owned by the phone window. OK then dispatches on sCmds(0) to the matching
' gDevice call with the entered number.
Imports UCClientUI.UCClientUi
Friend Class frmMakeCall
  ''' <summary>
  ''' sCmds(0) holds the command word and sCmds(1) the id from the action text; ShowMakeCall sets it
  ''' and OK_Click reads it.
  ''' </summary>
  Dim sCmds() As String

  Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMakeCall.OK_Click")
    Resume Next
ResumeNext:

    Select Case UCase(sCmds(0))
      Case "CONSULT"
        gDevice.SetupTransfer(sCmds(1), Me.txtNumber.Text)
      Case "DEFLECT"
        gDevice.Deflect(sCmds(1), Me.txtNumber.Text)
      Case "TRANSFER"
        gDevice.TransferBlind(sCmds(1), Me.txtNumber.Text)
      Case "SENDDIGITS"
        gDevice.SendDTMF(sCmds(1), Me.txtNumber.Text)
      ' Any other command word starts a new call to the entered number.
      Case Else
        gDevice.MakeCall(Me.txtNumber.Text, "")
    End Select
    Me.Close()
  End Sub

  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMakeCall.Cancel_Click")
    Resume Next
ResumeNext:
    Me.Close()
  End Sub

  Public Sub ShowMakeCall(ByVal sAction As String)
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMakeCall.ShowMakeCall")
    Resume Next
ResumeNext:

    sCmds = sAction.Split(","c)
    ' Keeps the text after the first equals sign and strips closing brackets, so "TRANSFER,Id=42)"
    ' gives "TRANSFER" and "42"; with no equals sign the appended one is found and the id becomes
    ' empty.
    sCmds(1) = Replace(Mid(sCmds(1), InStr(sCmds(1) & "=", "=") + 1), ")", "")
    Select Case UCase(sCmds(0))
      Case "DEFLECT", "TRANSFER", "CONSULT"
        Me.Text = QT(Proper(sCmds(0), False), False, "", "")
      Case "SENDDIGITS"
        Me.Text = QT("Send digits", False, "", "")
    End Select

    Me.Show(ClientApp.gfrmPhone)

  End Sub

  Private Sub frmMakeCall_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    On Error GoTo ErrorHandler
    GoTo ResumeNext
ErrorHandler:
    DealError(Err.Description & "  @  frmMakeCall.Load")
    Resume Next
ResumeNext:

    Translate(Me)
    Me.txtNumber.Focus()

  End Sub
End Class
