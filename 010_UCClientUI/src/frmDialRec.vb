''' <summary>Edits a rule of the settings' lists: a text box of an application to dial from
''' (AttemptConfigureDial) or an application whose window pauses the recording
''' (AttemptConfigureRecording). The application box offers the programs that run now.</summary>
Public Class frmDialRec
    Inherits Form

    Private ReadOnly cmbType As New ComboBox With {.Name = "cmbType", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cmbApplication As New ComboBox With {.Name = "cmbApplication"}
    Private ReadOnly txtForm As New TextBox With {.Name = "txtForm"}
    Private ReadOnly txtField As New TextBox With {.Name = "txtField"}
    Private ReadOnly lblField As New Label With {.AutoSize = True}
    Private ReadOnly chkExclude As New CheckBox With {.Name = "chkExclude", .AutoSize = True}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .DialogResult = DialogResult.OK}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        On Error GoTo sub_error
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(400, 190)
        AcceptButton = btnOK
        CancelButton = btnCancel
        cmbType.Items.AddRange(New Object() {"Windows", "Web"})
        cmbApplication.Items.AddRange(Process.GetProcesses().Select(Function(p) p.ProcessName).Distinct().OrderBy(Function(s) s).ToArray())
        AddField(New Label With {.Text = QT("Type:")}, cmbType, 10, 120)
        AddField(New Label With {.Text = QT("Application:")}, cmbApplication, 38, 280)
        AddField(New Label With {.Text = QT("Form:")}, txtForm, 66, 280)
        AddField(lblField, txtField, 94, 280)
        chkExclude.Text = QT("Do not dial from it")
        chkExclude.Location = New Point(100, 122)
        btnOK.Text = QT("OK")
        btnOK.SetBounds(220, 155, 80, 25)
        btnCancel.Text = QT("Cancel")
        btnCancel.SetBounds(305, 155, 80, 25)
        Controls.AddRange(New Control() {chkExclude, btnOK, btnCancel})
        RightToLeft = gTranslate.RightToLeft
        Exit Sub
sub_error:
        DealError(Err.Description & " @ frmDialRec.New")
        Resume Next
    End Sub

    Private Sub AddField(ByVal lbl As Label, ByVal ctl As Control, ByVal y As Integer, ByVal iWidth As Integer)
        lbl.AutoSize = True
        lbl.Location = New Point(10, y + 3)
        ctl.SetBounds(100, y, iWidth, ctl.Height)
        Controls.Add(lbl)
        Controls.Add(ctl)
    End Sub

    Public Function AttemptConfigureDial(ByVal sTitle As String, ByVal xItem As dbPacket) As dbResult
        lblField.Text = QT("Text box:")
        chkExclude.Visible = True
        Return EditRule(sTitle, xItem, "Textbox")
    End Function

    Public Function AttemptConfigureRecording(ByVal sTitle As String, ByVal xItem As dbPacket) As dbResult
        lblField.Text = QT("Title:")
        chkExclude.Visible = False
        Return EditRule(sTitle, xItem, "Title")
    End Function

    ''' <summary>Shows the rule's values; OK gives a copy of the rule with the new ones.</summary>
    Private Function EditRule(ByVal sTitle As String, ByVal xItem As dbPacket, ByVal sField As String) As dbResult
        On Error GoTo sub_error
        Text = sTitle
        cmbType.SelectedIndex = IIf(UCase(xItem.Value("Type")) = "WEB", 1, 0)
        cmbApplication.Text = xItem.Value("Application")
        txtForm.Text = xItem.Value("Form")
        txtField.Text = xItem.Value(sField)
        chkExclude.Checked = IsTrue(xItem.Value("Exclude"))
        If ShowDialog() <> DialogResult.OK Then Return New dbResult("FAILURE", "ABORTED")

        Dim xRule As dbPacket = xItem.Clone()
        xRule.Value("Type") = cmbType.Text
        xRule.Value("Application") = cmbApplication.Text
        xRule.Value("Form") = txtForm.Text
        xRule.Value(sField) = txtField.Text
        If sField = "Textbox" Then xRule.Value("Exclude") = IIf(chkExclude.Checked, "1", "")
        Return New dbResult("SUCCESS", xRule)

sub_error:
        DealError(Err.Description & " @ frmDialRec.EditRule")
        Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
    End Function
End Class
