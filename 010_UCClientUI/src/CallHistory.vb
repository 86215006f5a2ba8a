Imports UCClient.Interfaces

''' <summary>Completed calls, a page at a time: the device's own (Initialize with the device; a call
''' completed meanwhile shows at once) or those the Filter picks on the server (Initialize "CALL",
''' e.g. DeviceId or UserId of another extension).</summary>
Public Class CallHistory
    Inherits UserControl

    Private Const PageSize As Integer = 20
    Public ReadOnly Navigation As New Panel With {.Dock = DockStyle.Bottom, .Height = 26}
    Public Property Filter As dbFilter = New dbFilter()

    Private WithEvents m_Device As IDevice
    Private ReadOnly lvCalls As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
    Private ReadOnly btnPrevious As New Button With {.Text = "<", .Dock = DockStyle.Left, .Width = 40}
    Private ReadOnly btnNext As New Button With {.Text = ">", .Dock = DockStyle.Right, .Width = 40}
    Private ReadOnly lblPage As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private m_Page As Integer = 1

    Public Sub New()
        For Each sColumn As String In New String() {"Date", "Direction", "Number", "Name", "Duration"}
            lvCalls.Columns.Add(sColumn, If(sColumn = "Name" Or sColumn = "Date", 130, 90))
        Next
        Navigation.Controls.Add(lblPage)
        Navigation.Controls.Add(btnPrevious)
        Navigation.Controls.Add(btnNext)
        Controls.Add(lvCalls)
        Controls.Add(Navigation)
        AddHandler btnPrevious.Click, Sub() ShowPage(m_Page - 1)
        AddHandler btnNext.Click, Sub() ShowPage(m_Page + 1)
    End Sub

    ''' <summary>The device's own calls.</summary>
    Public Sub Initialize(ByVal oDevice As IDeviceTelephony)
        m_Device = oDevice
        ShowPage(1)
    End Sub

    ''' <summary>The calls ("CALL") that the filter picks.</summary>
    Public Sub Initialize(ByVal sType As String, ByVal oFilter As dbFilter)
        m_Device = Nothing
        Filter = oFilter
        ShowPage(1)
    End Sub

    Private Sub ShowPage(ByVal iPage As Integer)
        On Error GoTo Error_Handler
        If InvokeRequired Then
            BeginInvoke(New Action(Of Integer)(AddressOf ShowPage), iPage)
            Exit Sub
        End If
        Dim Result As dbResult
        If iPage < 1 Then iPage = 1
        If m_Device IsNot Nothing Then
            Result = CType(m_Device, IDeviceTelephony).GetCalls(Filter.Clone(), PageSize, iPage)
        Else
            Result = gSession.dbGet("CONNECTIONHISTORY", Filter, Nothing, New dbSorts("Start", True), New dbOptions("MaxRows=" & PageSize & ",PageNo=" & iPage))
        End If
        m_Page = iPage
        lvCalls.BeginUpdate()
        lvCalls.Items.Clear()
        For Each xCall As dbPacket In Result.Entities
            Dim sDirection As String = UCase(xCall.Value("Direction"))
            Dim sParty As String = If(sDirection = "I", "CallerContact", "CalledContact")
            Dim iSeconds As Integer = Val(xCall.Value("DurationTotal"))
            sDirection = If(IsTrue(xCall.Value("CallHistory\Missed")), "Missed", If(sDirection = "I", "Inbound", If(sDirection = "O", "Outbound", "Internal")))
            lvCalls.Items.Add(New ListViewItem(New String() {NiceDateTime(xCall.Value("Start")), QT(sDirection), xCall.Value("ContactTel"), xCall.Value(sParty & "\Name"), iSeconds \ 60 & ":" & Format(iSeconds Mod 60, "00")}) With {.Tag = xCall})
        Next
        lvCalls.EndUpdate()
        lblPage.Text = QT("Page <1>", False, CStr(m_Page))
        btnPrevious.Enabled = m_Page > 1
        btnNext.Enabled = Result.Entities.Count >= PageSize
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  CallHistory.ShowPage")
        Resume Next
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal xPacket As dbPacket) Handles m_Device.DeviceEvent
        If UCase(xPacket.Value("Event")) = "CONNECTIONCOMPLETE" AndAlso m_Page = 1 Then ShowPage(1)
    End Sub

    Private Sub CallHistory_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        m_Device = Nothing
    End Sub
End Class
