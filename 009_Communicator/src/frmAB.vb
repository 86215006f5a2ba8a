' An address-book search form. On load it fills the device list and runs an unfiltered search into
' ABResults. The Search button builds a dbFilter from the text boxes and reinitializes ABResults
' with it. The device choice and the What/Where fields count only while the advanced panel is
' expanded. Every handler except Resize uses the same pattern: it jumps to Proc_Exit, reports any
' error with the handler's name through DealError, and resumes at the next statement.
Imports UCClient


Public Class frmAB
    Private Sub frmAB_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        On Error GoTo ErrorHandler

        ' Errors raised after Proc_Exit come back to ErrorHandler, and Resume Next returns to the
        ' statement after the failing one, so one failure does not stop the rest of the handler.
        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.FormClosing")
        Resume Next

Proc_Exit:
        SaveLocation(Me)
        ' The location is saved before ABResults is disposed.
        ABResults.Dispose()
    End Sub

    Private Sub frmAB_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error GoTo ErrorHandler

        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.Load")
        Resume Next

Proc_Exit:
        RestoreLocation(Me)
        UCClientUI.UCClientUi.Translate(Me)

        pnlAdvanced.Initialize("Advanced", False)
        txtWho.Focus()

        lnkCreate.Visible = UCClientUI.UCClientUi.gSession.HasPolicy("EditAB")

        ' Load device list
        Dim po As New UCClient.dbPacket("Item", "Id=,Name=" & QT("(All)", False, "", ""))
        po.ToStringName = "Name"
        cmbDevice.Items.Add(po)

        For Each d As UCClient.Interfaces.IDeviceContacts In New UCClient.AccountManagement("IDeviceContacts")
            po = New dbPacket("Item", "Id=" & d.Id)
            po.ToStringName = "Name"
            ' The type name is upper-cased before comparing. That device is listed as the shared
            ' book, followed by clones of each shared address book marked with Server set to "1".
            If UCase(d.GetType.ToString) = "DEVUC.DEVICE" Then
                po("Name", Nothing) = QT("Shared Address Book", False, "", "")
                cmbDevice.Items.Add(po)

                For Each sharedX As dbPacket In UCClientUI.UCClientUi.gAddressBooks.SubPackets
                    po = sharedX.Clone("")
                    po.ToStringName = "Name"
                    po("Server", Nothing) = "1"
                    cmbDevice.Items.Add(po)
                Next

            Else
                po("Name", Nothing) = d.GetProperty("Name")
                cmbDevice.Items.Add(po)
            End If
        Next

        cmbDevice.SelectedIndex = 0

        ' Fire search
        ABResults.Initialize(Nothing, Nothing)
    End Sub

    Sub btnSearch_Click(sender As Object, e As System.EventArgs) Handles btnSearch.Click
        On Error GoTo ErrorHandler

        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.btnSearch_Click")
        Resume Next

Proc_Exit:

        Dim f As New UCClient.dbFilter

        txtWho.Text = Trim(txtWho.Text)
        ' The text counts as a phone number only when it equals its digits-only form: "5551234"
        ' goes to Telephone, while "Ann 55" goes to Who.
        If DigitsOnly(txtWho.Text, True) = txtWho.Text Then
            f("Telephone", Nothing) = txtWho.Text
        Else
            f("Who", Nothing) = txtWho.Text
        End If

        ' When the panel is collapsed, What, Where and the device are ignored and the search
        ' covers all devices.
        If pnlAdvanced.Expanded Then

            f("What", Nothing) = txtWhat.Text
            f("Where", Nothing) = txtWhere.Text

            If cmbDevice.SelectedIndex > 0 Then
                ABResults.Initialize(AccountManagementGlobal.GetDevice(cmbDevice.SelectedItem.id), f)
            Else
                ABResults.Initialize(Nothing, f)
            End If

        Else
            ABResults.Initialize(Nothing, f)
        End If

    End Sub

    Private Sub pnlAdvanced_ExpandCollapse() Handles pnlAdvanced.ExpandCollapse
        On Error GoTo ErrorHandler

        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.pnlAdvanced_ExpandCollapse")
        Resume Next

Proc_Exit:
        ' The results sit directly under the panel and fill the remaining client height.
        ABResults.Top = pnlAdvanced.Bottom
        ABResults.Height = Me.ClientSize.Height - ABResults.Top
    End Sub

    Private Sub lnkCreate_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkCreate.LinkClicked
        On Error GoTo ErrorHandler

        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.lnkCreate_LinkClicked")
        Resume Next

Proc_Exit:
        ' The link that runs this is visible only to sessions with the EditAB policy.
        gDevice.DoAction("CreateContact", "", Nothing)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        On Error GoTo ErrorHandler

        GoTo Proc_Exit

ErrorHandler:
        DealError(Err.Description & "  @  frmAB.btnCancel_Click")
        Resume Next

Proc_Exit:
        Me.Close()
    End Sub

    Private Sub frmAB_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' This handler uses the outer Width and Height minus fixed margins, while ExpandCollapse
        ' uses ClientSize.
        ABResults.Width = Me.Width - 16
        ABResults.Height = Me.Height - ABResults.Top - 35
    End Sub
End Class
