' A configuration dialog built around the cConfig control. On load, the values in TempVars are
' pushed into cConfig. OK replaces TempVars with cConfig.GetValues() and closes. Cancel closes
' without writing back, so TempVars keeps its earlier values. Errors go to DealError, and
' execution then resumes.
Imports UCClient.dbApp

Friend Class frmConfig

    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        ' TempVars must already hold the current settings before the form loads, or the control
        ' shows nothing useful.
        cConfig.SetValues(TempVars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.Form_Load")
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        On Error GoTo ErrorHandler

        Me.Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.Cancel_Click")
        Resume Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrorHandler

        ' TempVars now points to the packet from GetValues. Callers should read it after the form
        ' closes.
        TempVars = cConfig.GetValues()

        Me.Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.OK_Click")
        Resume Next
    End Sub

    Private Sub btnMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


End Class
