''' <summary>Edits an event application: on which call event (Category Call, Id Ringing,
''' Connected, Missed or Completed) and under which Condition (Path=Value pairs) the Application
''' runs with its Parameters (%Path% stands for the call's value; see UCClientUi.DoAppAction).</summary>
Public Class frmEvent
    Inherits Form

    Private ReadOnly cmbEvent As New ComboBox With {.Name = "cmbEvent", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCondition As New TextBox With {.Name = "txtCondition"}
    Private ReadOnly txtApplication As New TextBox With {.Name = "txtApplication"}
    Private ReadOnly txtParameters As New TextBox With {.Name = "txtParameters"}
    Private WithEvents btnBrowse As New Button With {.Name = "btnBrowse"}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .DialogResult = DialogResult.OK}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        On Error GoTo sub_error
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(430, 165)
        AcceptButton = btnOK
        CancelButton = btnCancel
        For Each sEvent As String In New String() {"Ringing", "Connected", "Missed", "Completed"}
            Dim xEvent As New dbPacket("Event", "Id=" & sEvent & ",Name=" & QT(sEvent))
            xEvent.ToStringName = "Name"
            cmbEvent.Items.Add(xEvent)
        Next
        AddField(QT("Call event:"), cmbEvent, 10, 150)
        AddField(QT("Condition:"), txtCondition, 38, 300)
        AddField(QT("Application:"), txtApplication, 66, 230)
        btnBrowse.Text = QT("Browse...")
        btnBrowse.SetBounds(340, 65, 80, 25)
        AddField(QT("Parameters:"), txtParameters, 94, 300)
        btnOK.Text = QT("OK")
        btnOK.SetBounds(250, 130, 80, 25)
        btnCancel.Text = QT("Cancel")
        btnCancel.SetBounds(340, 130, 80, 25)
        Controls.AddRange(New Control() {btnBrowse, btnOK, btnCancel})
        RightToLeft = gTranslate.RightToLeft
        Exit Sub
sub_error:
        DealError(Err.Description & " @ frmEvent.New")
        Resume Next
    End Sub

    Private Sub AddField(ByVal sLabel As String, ByVal ctl As Control, ByVal y As Integer, ByVal iWidth As Integer)
        Controls.Add(New Label With {.Text = sLabel, .AutoSize = True, .Location = New Point(10, y + 3)})
        ctl.SetBounds(120, y, iWidth, ctl.Height)
        Controls.Add(ctl)
    End Sub

    ''' <summary>Shows the event application; OK gives a copy of it with the new values.</summary>
    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        On Error GoTo sub_error
        Text = IIf(Len(sTitle) > 0, sTitle, QT("Event application"))
        cmbEvent.SelectedIndex = 0
        SetComboId(cmbEvent, xConfig.Value("Id"))
        txtCondition.Text = xConfig.Value("Condition")
        txtApplication.Text = xConfig.Value("Application")
        txtParameters.Text = xConfig.Value("Parameters")
        If ShowDialog() <> DialogResult.OK Then Return New dbResult("FAILURE", "ABORTED")

        Dim xEvent As dbPacket = xConfig.Clone("Event")
        xEvent.Value("Category") = "Call"
        xEvent.Value("Id") = GetComboId(cmbEvent)
        xEvent.Value("Condition") = txtCondition.Text
        xEvent.Value("Application") = txtApplication.Text
        xEvent.Value("Parameters") = txtParameters.Text
        Return New dbResult("SUCCESS", xEvent)

sub_error:
        DealError(Err.Description & " @ frmEvent.AttemptConfigure")
        Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
    End Function

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        On Error GoTo sub_error
        Using dlg As New OpenFileDialog With {.FileName = txtApplication.Text, .CheckFileExists = True}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtApplication.Text = dlg.FileName
        End Using
        Exit Sub
sub_error:
        DealError(Err.Description & " @ frmEvent.btnBrowse_Click")
        Resume Next
    End Sub
End Class
