''' <summary>The availability of another user, as the presence list's Availability item sets it:
''' the state and the absence text.</summary>
Public Class frmProfile
    Inherits Form

    Private ReadOnly cmbUserState As New ComboBox With {.Name = "cmbUserState", .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 12), .Width = 190}
    Private ReadOnly txtAbsenceText As New TextBox With {.Name = "txtAbsenceText", .Location = New Point(110, 42), .Width = 190}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .DialogResult = DialogResult.OK, .Location = New Point(144, 76)}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .DialogResult = DialogResult.Cancel, .Location = New Point(225, 76)}

    Public Sub New()
        Name = "frmProfile"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(312, 110)
        Controls.AddRange(New Control() {New Label With {.Text = QT("Availability") & ":", .Location = New Point(10, 15), .AutoSize = True}, cmbUserState,
                                         New Label With {.Text = QT("Absence text") & ":", .Location = New Point(10, 45), .AutoSize = True}, txtAbsenceText, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>SUCCESS with UserState and AbsenceText, or FAILURE ABORTED when cancelled.</summary>
    Public Function AttemptConfigure(ByVal xPacket As dbPacket) As dbResult
        Text = QT("Availability") & ": " & xPacket.Value("Name")
        btnOK.Text = QT("OK")
        btnCancel.Text = QT("Cancel")
        For Each sState As String In New String() {"AVAILABLE", "BUSY", "AWAY", "UNAVAILABLE"}
            Dim xItem As New dbPacket("Item", "Id=" & sState & ",Name=" & QT(Proper(sState, False)))
            xItem.ToStringName = "Name"
            cmbUserState.Items.Add(xItem)
        Next
        SetComboId(cmbUserState, UCase(xPacket.Value("UserState", "AVAILABLE")))
        txtAbsenceText.Text = xPacket.Value("AbsenceText")
        If ShowDialog() <> DialogResult.OK Then Return New dbResult("FAILURE", "ABORTED")
        Return New dbResult("SUCCESS", New dbPacket("Profile", "UserState=" & GetComboId(cmbUserState) & ",AbsenceText=" & Replace(txtAbsenceText.Text, ",", "||")))
    End Function
End Class
