Imports System.ComponentModel
Imports System.Text.RegularExpressions

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

#Region "Properties"
    Private m_DeviceT As UCClient.Interfaces.IDeviceTelephony

    Private m_EntityType As String
    Private m_PictureType As String

    Private m_Filter As UCClient.dbFilter

    Private m_Font1 As Font
    Private m_Font1B As Font
    Private m_Font2 As Font
    Private m_Caps As UCClient.dbPacket
#End Region
#Region "Events"
    Public Event ItemChanged As ItemChangedEventHandler
    Public Event DoAction As DoActionEventHandler
#End Region

    Private Const InitialWidth As Integer = 60

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PresenceView2))
        Me.Toolbar = New System.Windows.Forms.ToolStrip()
        Me.tsAll = New System.Windows.Forms.ToolStripButton()
        Me.tsBlank = New System.Windows.Forms.ToolStripLabel()
        Me.tsMenu = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortShortName = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortName = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupDept = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupNone = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.colTel = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDepartment = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colState = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDirectionState = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colUserState = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colAgentState = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDND = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colForward = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colMessageState = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLastChange = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDeflect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMakeCall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTransfer = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVM = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendMsg = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendSms = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsEditDetails = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsForwardDest = New System.Windows.Forms.ToolStripTextBox()
        Me.tsDND = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsForwardCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.Toolbar.SuspendLayout()
        Me.mnuContext.SuspendLayout()
        Me.SuspendLayout()
        '
        'Toolbar
        '
        Me.Toolbar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Toolbar.AutoSize = False
        Me.Toolbar.Dock = System.Windows.Forms.DockStyle.None
        Me.Toolbar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.Toolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsAll, Me.tsBlank, Me.tsMenu})
        Me.Toolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.Toolbar.Location = New System.Drawing.Point(0, 0)
        Me.Toolbar.Name = "Toolbar"
        Me.Toolbar.Size = New System.Drawing.Size(426, 24)
        Me.Toolbar.Stretch = True
        Me.Toolbar.TabIndex = 13
        '
        'tsAll
        '
        Me.tsAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.tsAll.DoubleClickEnabled = True
        Me.tsAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsAll.Name = "tsAll"
        Me.tsAll.Size = New System.Drawing.Size(104, 24)
        Me.tsAll.Text = "All extensions"
        Me.tsAll.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsAll.ToolTipText = "All extensions"
        '
        'tsBlank
        '
        Me.tsBlank.AutoSize = False
        Me.tsBlank.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsBlank.Name = "tsBlank"
        Me.tsBlank.Size = New System.Drawing.Size(0, 100)
        '
        'tsMenu
        '
        Me.tsMenu.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsPage, Me.SortToolStripMenuItem, Me.GroupToolStripMenuItem})
        Me.tsMenu.Image = My.Resources.Resources.PresenceView16
        Me.tsMenu.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsMenu.Name = "tsMenu"
        Me.tsMenu.Size = New System.Drawing.Size(29, 20)
        '
        'tsPage
        '
        Me.tsPage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsAdd, Me.tsEdit, Me.tsRemove})
        Me.tsPage.Name = "tsPage"
        Me.tsPage.Size = New System.Drawing.Size(119, 24)
        Me.tsPage.Text = "&Page"
        '
        'tsAdd
        '
        Me.tsAdd.Name = "tsAdd"
        Me.tsAdd.Size = New System.Drawing.Size(132, 24)
        Me.tsAdd.Text = "&Add"
        '
        'tsEdit
        '
        Me.tsEdit.Name = "tsEdit"
        Me.tsEdit.Size = New System.Drawing.Size(132, 24)
        Me.tsEdit.Text = "&Edit"
        '
        'tsRemove
        '
        Me.tsRemove.Enabled = False
        Me.tsRemove.Name = "tsRemove"
        Me.tsRemove.Size = New System.Drawing.Size(132, 24)
        Me.tsRemove.Text = "&Remove"
        '
        'SortToolStripMenuItem
        '
        Me.SortToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSortShortName, Me.mnuSortName})
        Me.SortToolStripMenuItem.Name = "SortToolStripMenuItem"
        Me.SortToolStripMenuItem.Size = New System.Drawing.Size(119, 24)
        Me.SortToolStripMenuItem.Text = "&Sort"
        '
        'mnuSortShortName
        '
        Me.mnuSortShortName.Name = "mnuSortShortName"
        Me.mnuSortShortName.Size = New System.Drawing.Size(132, 24)
        Me.mnuSortShortName.Tag = "SHORTNAME"
        Me.mnuSortShortName.Text = "&Number"
        '
        'mnuSortName
        '
        Me.mnuSortName.Name = "mnuSortName"
        Me.mnuSortName.Size = New System.Drawing.Size(132, 24)
        Me.mnuSortName.Tag = "NAME"
        Me.mnuSortName.Text = "Na&me"
        '
        'GroupToolStripMenuItem
        '
        Me.GroupToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGroupDept, Me.mnuGroupNone})
        Me.GroupToolStripMenuItem.Name = "GroupToolStripMenuItem"
        Me.GroupToolStripMenuItem.Size = New System.Drawing.Size(119, 24)
        Me.GroupToolStripMenuItem.Text = "&Group"
        '
        'mnuGroupDept
        '
        Me.mnuGroupDept.Name = "mnuGroupDept"
        Me.mnuGroupDept.Size = New System.Drawing.Size(158, 24)
        Me.mnuGroupDept.Tag = "DEPARTMENT"
        Me.mnuGroupDept.Text = "&Department"
        '
        'mnuGroupNone
        '
        Me.mnuGroupNone.Name = "mnuGroupNone"
        Me.mnuGroupNone.Size = New System.Drawing.Size(158, 24)
        Me.mnuGroupNone.Text = "&None"
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTel, Me.colName, Me.colDepartment, Me.colState, Me.colDirectionState, Me.colUserState, Me.colAgentState, Me.colDND, Me.colForward, Me.colMessageState, Me.colLastChange})
        Me.ListView1.Location = New System.Drawing.Point(0, 28)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.OwnerDraw = True
        Me.ListView1.Size = New System.Drawing.Size(425, 310)
        Me.ListView1.TabIndex = 14
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'colTel
        '
        Me.colTel.Tag = "Tel"
        Me.colTel.Text = "Tel"
        Me.colTel.Width = 80
        '
        'colName
        '
        Me.colName.Tag = "Name"
        Me.colName.Text = "Name"
        Me.colName.Width = 150
        '
        'colDepartment
        '
        Me.colDepartment.Tag = "Department"
        Me.colDepartment.Text = "Department"
        Me.colDepartment.Width = 150
        '
        'colState
        '
        Me.colState.Text = "State"
        '
        'colDirectionState
        '
        Me.colDirectionState.Text = "Direction"
        '
        'colUserState
        '
        Me.colUserState.Text = "User state"
        '
        'colAgentState
        '
        Me.colAgentState.Text = "Agent state"
        '
        'colDND
        '
        Me.colDND.Text = "DND"
        '
        'colForward
        '
        Me.colForward.Text = "Forward"
        '
        'colMessageState
        '
        Me.colMessageState.Text = "Voice mail"
        '
        'colLastChange
        '
        Me.colLastChange.Tag = "LastChange"
        Me.colLastChange.Text = "Last changed"
        Me.colLastChange.Width = 120
        '
        'mnuContext
        '
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeflect, Me.mnuMakeCall, Me.mnuTransfer, Me.mnuVM, Me.mnuHistory, Me.mnuSendMsg, Me.mnuSendSms, Me.mnuShowMap, Me.ToolStripSeparator1, Me.mnuEdit, Me.ToolStripSeparator2, Me.mnuAddPage, Me.mnuRemove})
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(207, 280)
        '
        'mnuDeflect
        '
        Me.mnuDeflect.Image = My.Resources.Resources.Deflect16
        Me.mnuDeflect.Name = "mnuDeflect"
        Me.mnuDeflect.Size = New System.Drawing.Size(206, 24)
        Me.mnuDeflect.Text = "Deflect"
        '
        'mnuMakeCall
        '
        Me.mnuMakeCall.Image = My.Resources.Resources.MakeCall16
        Me.mnuMakeCall.Name = "mnuMakeCall"
        Me.mnuMakeCall.Size = New System.Drawing.Size(206, 24)
        Me.mnuMakeCall.Text = "Make call"
        '
        'mnuTransfer
        '
        Me.mnuTransfer.Image = My.Resources.Resources.Transfer16
        Me.mnuTransfer.Name = "mnuTransfer"
        Me.mnuTransfer.Size = New System.Drawing.Size(206, 24)
        Me.mnuTransfer.Text = "Transfer"
        '
        'mnuVM
        '
        Me.mnuVM.Image = CType(resources.GetObject("mnuVM.Image"), System.Drawing.Image)
        Me.mnuVM.Name = "mnuVM"
        Me.mnuVM.Size = New System.Drawing.Size(206, 24)
        Me.mnuVM.Tag = "VM"
        Me.mnuVM.Text = "Voice mail transfer"
        '
        'mnuHistory
        '
        Me.mnuHistory.Image = My.Resources.Resources.CallHistory16
        Me.mnuHistory.Name = "mnuHistory"
        Me.mnuHistory.Size = New System.Drawing.Size(206, 24)
        Me.mnuHistory.Text = "Call History"
        Me.mnuHistory.Visible = False
        '
        'mnuSendMsg
        '
        Me.mnuSendMsg.Image = My.Resources.Resources.Message16
        Me.mnuSendMsg.Name = "mnuSendMsg"
        Me.mnuSendMsg.Size = New System.Drawing.Size(206, 24)
        Me.mnuSendMsg.Text = "Send Message"
        Me.mnuSendMsg.Visible = False
        '
        'mnuSendSms
        '
        Me.mnuSendSms.Image = My.Resources.Resources.Message16
        Me.mnuSendSms.Name = "mnuSendSms"
        Me.mnuSendSms.Size = New System.Drawing.Size(206, 24)
        Me.mnuSendSms.Text = "Send SMS"
        Me.mnuSendSms.Visible = False
        '
        'mnuShowMap
        '
        Me.mnuShowMap.Image = My.Resources.Resources.Locate16
        Me.mnuShowMap.Name = "mnuShowMap"
        Me.mnuShowMap.Size = New System.Drawing.Size(206, 24)
        Me.mnuShowMap.Tag = "MAP"
        Me.mnuShowMap.Text = "Show on &map"
        Me.mnuShowMap.Visible = False
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(203, 6)
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsProfile, Me.tsEditDetails, Me.tsForward, Me.tsDND, Me.tsForwardCancel})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(206, 24)
        Me.mnuEdit.Text = "&Edit"
        '
        'tsProfile
        '
        Me.tsProfile.Image = My.Resources.Resources.Profile16
        Me.tsProfile.Name = "tsProfile"
        Me.tsProfile.Size = New System.Drawing.Size(204, 24)
        Me.tsProfile.Text = "&Availability"
        Me.tsProfile.Visible = False
        '
        'tsEditDetails
        '
        Me.tsEditDetails.Image = My.Resources.Resources.Edit16
        Me.tsEditDetails.Name = "tsEditDetails"
        Me.tsEditDetails.Size = New System.Drawing.Size(204, 24)
        Me.tsEditDetails.Tag = "EDIT"
        Me.tsEditDetails.Text = "&Edit details"
        '
        'tsForward
        '
        Me.tsForward.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsForwardDest})
        Me.tsForward.Image = My.Resources.Resources.ForwardAll16
        Me.tsForward.Name = "tsForward"
        Me.tsForward.Size = New System.Drawing.Size(204, 24)
        Me.tsForward.Text = "Set Forward &All"
        '
        'tsForwardDest
        '
        Me.tsForwardDest.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsForwardDest.ForeColor = System.Drawing.Color.Gray
        Me.tsForwardDest.Name = "tsForwardDest"
        Me.tsForwardDest.Size = New System.Drawing.Size(120, 27)
        Me.tsForwardDest.Text = "(Enter destination)"
        '
        'tsDND
        '
        Me.tsDND.Image = My.Resources.Resources.Dnd16
        Me.tsDND.Name = "tsDND"
        Me.tsDND.Size = New System.Drawing.Size(204, 24)
        Me.tsDND.Text = "&Set Do Not Disturb"
        '
        'tsForwardCancel
        '
        Me.tsForwardCancel.Image = My.Resources.Resources.ForwardNone16
        Me.tsForwardCancel.Name = "tsForwardCancel"
        Me.tsForwardCancel.Size = New System.Drawing.Size(204, 24)
        Me.tsForwardCancel.Text = "&Cancel"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(203, 6)
        '
        'mnuAddPage
        '
        Me.mnuAddPage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewPage})
        Me.mnuAddPage.Image = My.Resources.Resources.Add16
        Me.mnuAddPage.Name = "mnuAddPage"
        Me.mnuAddPage.Size = New System.Drawing.Size(206, 24)
        Me.mnuAddPage.Text = "Add to page"
        '
        'mnuNewPage
        '
        Me.mnuNewPage.Name = "mnuNewPage"
        Me.mnuNewPage.Size = New System.Drawing.Size(156, 24)
        Me.mnuNewPage.Text = "(New page)"
        '
        'mnuRemove
        '
        Me.mnuRemove.Image = My.Resources.Resources.Remove16
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(206, 24)
        Me.mnuRemove.Text = "&Remove from page"
        Me.mnuRemove.Visible = False
        '
        'PresenceView2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.Toolbar)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "PresenceView2"
        Me.Size = New System.Drawing.Size(425, 338)
        Me.Toolbar.ResumeLayout(False)
        Me.Toolbar.PerformLayout()
        Me.mnuContext.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Toolbar As System.Windows.Forms.ToolStrip
    Friend WithEvents tsAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBlank As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tsPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuMakeCall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTransfer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendSms As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsForwardDest As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents tsDND As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsForwardCancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SortToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortShortName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupDept As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupNone As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeflect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsEditDetails As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents colTel As System.Windows.Forms.ColumnHeader
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDepartment As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLastChange As System.Windows.Forms.ColumnHeader
    Friend WithEvents colState As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDirectionState As System.Windows.Forms.ColumnHeader
    Friend WithEvents colUserState As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAgentState As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDND As System.Windows.Forms.ColumnHeader
    Friend WithEvents colForward As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMessageState As System.Windows.Forms.ColumnHeader

End Class
