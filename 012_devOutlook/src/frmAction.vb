' A dialog that lets the user pick one of four contact actions. OK puts the chosen text into
' TempVars under "Action" and closes. Cancel only closes, so TempVars stays as it was. Each
' handler sends errors to DealError with a location tag, then continues with the next statement.
Imports UCClient.dbApp

Friend Class frmAction

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo ErrorHandler

        ' A new packet replaces any earlier TempVars, so after OK it holds only the Action key.
        TempVars = New UCClient.dbPacket

        TempVars.Value("Action") = Action.Text

        Me.Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.OK_Click")
        ' Resume Next carries on after the failing statement, so the form still closes even if
        ' storing the action fails.
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo ErrorHandler

        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.Cancel_Click")
        Resume Next
    End Sub

    Private Sub frmAction_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        ' Clearing first keeps the list from getting duplicate entries if the form loads again.
        Action.Items.Clear()
        Action.Items.Add("Show Contact")
        Action.Items.Add("Create mail message")
        Action.Items.Add("Create appointment")
        Action.Items.Add("New contact")
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.Form_Load")
        Resume Next
    End Sub
End Class
