<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPresence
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPresence))
        Me.colPhoto = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colPicture = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colTel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDirection = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUserState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colContact = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PresenceList = New UCClientUI.PresenceList()
        Me.OwnStatus = New UCClientUI.SessionStatus()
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
        'PresenceList
        '
        Me.PresenceList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PresenceList.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PresenceList.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PresenceList.Location = New System.Drawing.Point(-1, 52)
        Me.PresenceList.Name = "PresenceList"
        Me.PresenceList.Size = New System.Drawing.Size(349, 289)
        Me.PresenceList.TabIndex = 5
        '
        'OwnStatus
        '
        Me.OwnStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OwnStatus.BackColor = System.Drawing.SystemColors.Control
        Me.OwnStatus.BackgroundImage = CType(resources.GetObject("OwnStatus.BackgroundImage"), System.Drawing.Image)
        Me.OwnStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OwnStatus.Location = New System.Drawing.Point(0, 0)
        Me.OwnStatus.Name = "OwnStatus"
        Me.OwnStatus.Size = New System.Drawing.Size(347, 51)
        Me.OwnStatus.TabIndex = 6
        '
        'frmPresence
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.ClientSize = New System.Drawing.Size(347, 340)
        Me.Controls.Add(Me.OwnStatus)
        Me.Controls.Add(Me.PresenceList)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(330, 340)
        Me.Name = "frmPresence"
        Me.Text = "Presence"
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
    Friend WithEvents OwnStatus As UCClientUI.SessionStatus
End Class
