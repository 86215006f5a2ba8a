<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPhone
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPhone))
        Me.colPhoto = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colPicture = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colTel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDirection = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUserState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colContact = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mainPanel = New System.Windows.Forms.Panel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.OwnStatus = New UCClientUI.SessionStatus()
        Me.Calls = New UCClientUI.CallList()
        Me.Presence = New System.Windows.Forms.Panel()
        Me.PresenceList = New UCClientUI.PresenceList()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.labBranding = New System.Windows.Forms.Label()
        Me.btnMin = New Communicator.ctlRollover()
        Me.btnClose = New Communicator.ctlRollover()
        Me.btnMenu = New Communicator.ctlRollover()
        Me.mainPanel.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Presence.SuspendLayout()
        Me.TopPanel.SuspendLayout()
        CType(Me.btnMin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'colPhoto
        '
        Me.colPhoto.DataPropertyName = "Photo"
        Me.colPhoto.HeaderText = "Photo"
        Me.colPhoto.Name = "colPhoto"
        Me.colPhoto.ReadOnly = True
        Me.colPhoto.Visible = False
        Me.colPhoto.Width = 40
        '
        'colPicture
        '
        Me.colPicture.DataPropertyName = "Picture"
        Me.colPicture.HeaderText = ""
        Me.colPicture.Name = "colPicture"
        Me.colPicture.ReadOnly = True
        Me.colPicture.Width = 32
        '
        'colTel
        '
        Me.colTel.DataPropertyName = "CurrentTel"
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colTel.DefaultCellStyle = DataGridViewCellStyle1
        Me.colTel.HeaderText = "Telephone"
        Me.colTel.Name = "colTel"
        Me.colTel.ReadOnly = True
        Me.colTel.Width = 80
        '
        'colName
        '
        Me.colName.DataPropertyName = "Name"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 140
        '
        'colState
        '
        Me.colState.DataPropertyName = "State"
        Me.colState.HeaderText = "State"
        Me.colState.Name = "colState"
        Me.colState.ReadOnly = True
        Me.colState.Width = 60
        '
        'colDirection
        '
        Me.colDirection.DataPropertyName = "Direction"
        Me.colDirection.HeaderText = "Direction"
        Me.colDirection.Name = "colDirection"
        Me.colDirection.ReadOnly = True
        Me.colDirection.Width = 60
        '
        'colUserState
        '
        Me.colUserState.DataPropertyName = "UserState"
        Me.colUserState.HeaderText = "User state"
        Me.colUserState.Name = "colUserState"
        Me.colUserState.ReadOnly = True
        '
        'colContact
        '
        Me.colContact.DataPropertyName = "Contact"
        Me.colContact.HeaderText = "Contact"
        Me.colContact.Name = "colContact"
        Me.colContact.ReadOnly = True
        Me.colContact.Visible = False
        Me.colContact.Width = 140
        '
        'colMessage
        '
        Me.colMessage.DataPropertyName = "Message"
        Me.colMessage.HeaderText = "Message"
        Me.colMessage.Name = "colMessage"
        Me.colMessage.ReadOnly = True
        Me.colMessage.Width = 250
        '
        'mainPanel
        '
        Me.mainPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mainPanel.BackColor = System.Drawing.Color.Silver
        Me.mainPanel.Controls.Add(Me.SplitContainer1)
        Me.mainPanel.Location = New System.Drawing.Point(6, 26)
        Me.mainPanel.Name = "mainPanel"
        Me.mainPanel.Size = New System.Drawing.Size(330, 508)
        Me.mainPanel.TabIndex = 9
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BackColor = System.Drawing.Color.Silver
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(-1, -1)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.OwnStatus)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Calls)
        Me.SplitContainer1.Panel1MinSize = 60
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Presence)
        Me.SplitContainer1.Size = New System.Drawing.Size(332, 510)
        Me.SplitContainer1.SplitterDistance = 60
        Me.SplitContainer1.SplitterWidth = 2
        Me.SplitContainer1.TabIndex = 101
        '
        'OwnStatus
        '
        Me.OwnStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OwnStatus.BackColor = System.Drawing.SystemColors.Control
        Me.OwnStatus.BackgroundImage = CType(resources.GetObject("OwnStatus.BackgroundImage"), System.Drawing.Image)
        Me.OwnStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OwnStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.OwnStatus.ForeColor = System.Drawing.Color.Black
        Me.OwnStatus.Location = New System.Drawing.Point(-1, 0)
        Me.OwnStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.OwnStatus.Name = "OwnStatus"
        Me.OwnStatus.Size = New System.Drawing.Size(332, 60)
        Me.OwnStatus.TabIndex = 99
        '
        'Calls
        '
        Me.Calls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Calls.Location = New System.Drawing.Point(-1, 59)
        Me.Calls.Margin = New System.Windows.Forms.Padding(4)
        Me.Calls.Name = "Calls"
        Me.Calls.Size = New System.Drawing.Size(332, 0)
        Me.Calls.TabIndex = 11
        '
        'Presence
        '
        Me.Presence.BackColor = System.Drawing.Color.Silver
        Me.Presence.Controls.Add(Me.PresenceList)
        Me.Presence.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Presence.Location = New System.Drawing.Point(0, 0)
        Me.Presence.Name = "Presence"
        Me.Presence.Size = New System.Drawing.Size(330, 446)
        Me.Presence.TabIndex = 19
        '
        'PresenceList
        '
        Me.PresenceList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PresenceList.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PresenceList.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PresenceList.Location = New System.Drawing.Point(-1, 0)
        Me.PresenceList.Margin = New System.Windows.Forms.Padding(4)
        Me.PresenceList.Name = "PresenceList"
        Me.PresenceList.Size = New System.Drawing.Size(332, 447)
        Me.PresenceList.TabIndex = 5
        '
        'TopPanel
        '
        Me.TopPanel.BackColor = System.Drawing.Color.Transparent
        Me.TopPanel.Controls.Add(Me.labBranding)
        Me.TopPanel.Controls.Add(Me.btnMin)
        Me.TopPanel.Controls.Add(Me.btnClose)
        Me.TopPanel.Controls.Add(Me.btnMenu)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(350, 26)
        Me.TopPanel.TabIndex = 15
        '
        'labBranding
        '
        Me.labBranding.BackColor = System.Drawing.Color.Transparent
        Me.labBranding.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.labBranding.Location = New System.Drawing.Point(73, 5)
        Me.labBranding.Name = "labBranding"
        Me.labBranding.Size = New System.Drawing.Size(200, 20)
        Me.labBranding.TabIndex = 117
        '
        'btnMin
        '
        Me.btnMin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMin.BackColor = System.Drawing.Color.Transparent
        Me.btnMin.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMin.Image = CType(resources.GetObject("btnMin.Image"), System.Drawing.Image)
        Me.btnMin.Location = New System.Drawing.Point(306, 10)
        Me.btnMin.Name = "btnMin"
        Me.btnMin.RolloverImage = "Minimize"
        Me.btnMin.Size = New System.Drawing.Size(14, 14)
        Me.btnMin.TabIndex = 101
        Me.btnMin.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.Transparent
        Me.btnClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnClose.Image = CType(resources.GetObject("btnClose.Image"), System.Drawing.Image)
        Me.btnClose.Location = New System.Drawing.Point(323, 10)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.RolloverImage = "Close"
        Me.btnClose.Size = New System.Drawing.Size(14, 14)
        Me.btnClose.TabIndex = 102
        Me.btnClose.TabStop = False
        '
        'btnMenu
        '
        Me.btnMenu.BackColor = System.Drawing.Color.Transparent
        Me.btnMenu.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMenu.Image = CType(resources.GetObject("btnMenu.Image"), System.Drawing.Image)
        Me.btnMenu.Location = New System.Drawing.Point(6, 10)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.RolloverImage = "Menu"
        Me.btnMenu.Size = New System.Drawing.Size(14, 14)
        Me.btnMenu.TabIndex = 100
        Me.btnMenu.TabStop = False
        '
        'frmPhone
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Magenta
        Me.ClientSize = New System.Drawing.Size(350, 549)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.mainPanel)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(300, 340)
        Me.Name = "frmPhone"
        Me.Text = "Presence"
        Me.TransparencyKey = System.Drawing.Color.Magenta
        Me.mainPanel.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.Presence.ResumeLayout(False)
        Me.TopPanel.ResumeLayout(False)
        CType(Me.btnMin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents colPhoto As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colPicture As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colTel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDirection As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUserState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colContact As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMessage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PresenceList As UCClientUI.PresenceList
    Friend WithEvents mainPanel As System.Windows.Forms.Panel
    Friend WithEvents Calls As UCClientUI.CallList
    Public WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents labBranding As System.Windows.Forms.Label
    Friend WithEvents btnMin As Communicator.ctlRollover
    Friend WithEvents btnClose As Communicator.ctlRollover
    Friend WithEvents btnMenu As Communicator.ctlRollover
    Friend WithEvents Presence As System.Windows.Forms.Panel
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents OwnStatus As UCClientUI.SessionStatus
End Class
