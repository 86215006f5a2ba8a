''' <summary>
''' Log window of the server: LogAdd adds a line to the list, posting itself through BeginInvoke
''' when called from a non-UI thread. Double-clicking the list clears it, and closing the form runs
''' Quit, which ends the process.
''' </summary>
Public Class frmMain
    Delegate Sub Delegate_LogAdd(ByVal sText As String)

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.frmMain_FormClosed")
        Resume Next
L1:
        Quit()
    End Sub

    Public Sub LogAdd(ByVal sText As String)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.LogAdd")
        Resume Next
L1:
        If Me.InvokeRequired = True Then
            BeginInvoke(New Delegate_LogAdd(AddressOf LogAdd), New Object() {sText})
            Exit Sub
        End If
        List.Items.Add(sText)
    End Sub

    Private Sub List_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles List.DoubleClick
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.List_DoubleClick")
        Resume Next
L1:
        List.Items.Clear()
    End Sub
End Class
