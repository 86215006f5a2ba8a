''' <summary>The presence list's edit dialog: an extension's or user's details (saved on the server)
''' or a page of the list (label, tile columns, the number whose calls open it).</summary>
Public Class frmEdit
    Inherits Form

    Private ReadOnly tblFields As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(6)}
    Private WithEvents btnOK As New Button With {.DialogResult = DialogResult.OK, .Name = "btnOK"}
    Private WithEvents btnCancel As New Button With {.DialogResult = DialogResult.Cancel, .Name = "btnCancel"}

    Public Sub New()
        Name = "frmEdit"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(320, 150)
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(btnOK)
        Controls.Add(tblFields)
        Controls.Add(pnlButtons)
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>Edits the Name and Department of the extension (or user) and saves them.</summary>
    Public Sub ShowExtensionDialog(ByVal xPacket As dbPacket)
        On Error GoTo Error_Handler
        Dim xValues As dbPacket = ShowFields(xPacket.Value("ShortName") & " " & xPacket.Value("Name"), xPacket, "Name,Department")
        If xValues Is Nothing Then Exit Sub
        Dim Result As dbResult = gSession.dbSet(xPacket.Value("Type", "DEVICE"), New dbFilter("Id", xPacket.Id), xValues)
        If Not Result.Success Then MsgBox(Result.ErrorText, MsgBoxStyle.Exclamation, Text)
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  frmEdit.ShowExtensionDialog")
        Resume Next
    End Sub

    ''' <summary>A page of the presence list, new (Nothing) or to change; Nothing when cancelled.</summary>
    Public Function ShowPVPageDialog(ByVal xPacket As dbPacket) As dbPacket
        If xPacket Is Nothing Then xPacket = New dbPacket("Page")
        Dim xValues As dbPacket = ShowFields(QT("Page"), xPacket, If(IsTrue(xPacket.Value("All")), "Label,Columns", "Label,Columns,DDI"))
        If xValues Is Nothing Then Return Nothing
        xPacket = xPacket.Clone("Page")
        xPacket.Merge(xValues)
        Return xPacket
    End Function

    ''' <summary>A box for each field, filled from the packet; the values when OK is clicked.</summary>
    Private Function ShowFields(ByVal sTitle As String, ByVal xPacket As dbPacket, ByVal sFields As String) As dbPacket
        Text = sTitle
        btnOK.Text = QT("OK")
        btnCancel.Text = QT("Cancel")
        For Each sField As String In sFields.Split(","c)
            tblFields.Controls.Add(New Label With {.Text = QT(sField) & ":", .AutoSize = True, .Anchor = AnchorStyles.Left})
            tblFields.Controls.Add(New TextBox With {.Name = sField, .Text = xPacket.Value(sField), .Width = 200})
        Next
        If ShowDialog() <> DialogResult.OK Then Return Nothing
        Dim xValues As New dbValues
        For Each sField As String In sFields.Split(","c)
            xValues.Value(sField, True) = Trim(tblFields.Controls(sField).Text)
        Next
        Return xValues
    End Function
End Class
