Imports UCClient.Interfaces

''' <summary>Address book results: the contacts that the filter (Telephone, Who, What, Where) finds
''' in one contact device, or in every one when none is given. A contact opened (double-click or
''' Enter) is shown by its device.</summary>
Public Class Contacts
    Inherits UserControl

    Public ShowAdd As Boolean = True

    Private WithEvents lvResults As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}

    Public Sub New()
        For Each sColumn As String In New String() {"Name", "Contact", "Telephone", "Town", "Source"}
            lvResults.Columns.Add(sColumn, If(sColumn = "Name", 160, 100))
        Next
        Controls.Add(lvResults)
    End Sub

    Public Sub Initialize(ByVal oDevice As IDevice, ByVal oFilter As dbPacket)
        On Error GoTo Error_Handler
        Dim oDevices As New List(Of IDevice)
        If oDevice IsNot Nothing Then
            oDevices.Add(oDevice)
        Else
            For Each oContacts As IDeviceContacts In New AccountManagement("IDeviceContacts")
                oDevices.Add(oContacts)
            Next
        End If
        If oFilter Is Nothing Then oFilter = New dbFilter
        Cursor = Cursors.WaitCursor
        lvResults.BeginUpdate()
        lvResults.Items.Clear()
        For Each oSource As IDevice In oDevices
            Dim sSource As String = CStr(oSource.GetProperty("ABName"))
            If sSource = "" Then sSource = CStr(oSource.GetProperty("Name"))
            For Each xContact As dbPacket In oSource.Search("CONTACT", oFilter.Clone()).Entities
                Dim sName As String = xContact.Value("DisplayName", xContact.Value("Company", xContact.Value("CompanyName", xContact.Value("ContactName"))))
                Dim sContact As String = xContact.Value("Contact", xContact.Value("ContactName"))
                lvResults.Items.Add(New ListViewItem(New String() {sName, If(sContact = sName, "", sContact), xContact.Value("Telephone\Phone1", xContact.Value("Telephone\Mobile", xContact.Value("Telephone\#1"))), xContact.Value("Address\Main\Town", xContact.Value("Address\Business\Town")), QT(sSource)}) With {.Tag = New Object() {oSource, xContact}})
            Next
        Next
        lvResults.EndUpdate()
        Cursor = Cursors.Default
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  Contacts.Initialize")
        Resume Next
    End Sub

    Private Sub ShowContact()
        On Error GoTo Error_Handler
        If lvResults.SelectedItems.Count = 0 Then Exit Sub
        Dim oTag As Object() = lvResults.SelectedItems(0).Tag
        CType(oTag(0), IDevice).DoAction("ShowContact", CType(oTag(1), dbPacket).Id, oTag(1))
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  Contacts.ShowContact")
        Resume Next
    End Sub

    Private Sub lvResults_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvResults.DoubleClick
        ShowContact()
    End Sub

    Private Sub lvResults_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvResults.KeyDown
        If e.KeyCode = Keys.Enter Then ShowContact()
    End Sub
End Class
