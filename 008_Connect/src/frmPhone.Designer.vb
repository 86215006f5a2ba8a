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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPhone))
        Me.MainPanel = New System.Windows.Forms.Panel()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.labBranding = New System.Windows.Forms.Label()
        Me.btnMin = New Connect.ctlRollover()
        Me.btnClose = New Connect.ctlRollover()
        Me.btnMenu = New Connect.ctlRollover()
        Me.CallPages = New UCClientUI.CallPage()
        Me.MainPanel.SuspendLayout()
        Me.TopPanel.SuspendLayout()
        CType(Me.btnMin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainPanel
        '
        Me.MainPanel.BackColor = System.Drawing.Color.Transparent
        Me.MainPanel.Controls.Add(Me.btnMenu)
        Me.MainPanel.Controls.Add(Me.TopPanel)
        Me.MainPanel.Controls.Add(Me.CallPages)
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(500, 310)
        Me.MainPanel.TabIndex = 1
        '
        'TopPanel
        '
        Me.TopPanel.BackColor = System.Drawing.Color.Transparent
        Me.TopPanel.Controls.Add(Me.labBranding)
        Me.TopPanel.Controls.Add(Me.btnMin)
        Me.TopPanel.Controls.Add(Me.btnClose)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(500, 35)
        Me.TopPanel.TabIndex = 14
        '
        'labBranding
        '
        Me.labBranding.BackColor = System.Drawing.Color.Transparent
        Me.labBranding.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.labBranding.Location = New System.Drawing.Point(140, 8)
        Me.labBranding.Name = "labBranding"
        Me.labBranding.Size = New System.Drawing.Size(200, 20)
        Me.labBranding.TabIndex = 117
        '
        'btnMin
        '
        Me.btnMin.BackColor = System.Drawing.Color.Transparent
        Me.btnMin.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMin.Image = CType(resources.GetObject("btnMin.Image"), System.Drawing.Image)
        Me.btnMin.Location = New System.Drawing.Point(438, 13)
        Me.btnMin.Name = "btnMin"
        Me.btnMin.RolloverImage = "Minimize"
        Me.btnMin.Size = New System.Drawing.Size(14, 14)
        Me.btnMin.TabIndex = 101
        Me.btnMin.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.Transparent
        Me.btnClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnClose.Image = CType(resources.GetObject("btnClose.Image"), System.Drawing.Image)
        Me.btnClose.Location = New System.Drawing.Point(454, 13)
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
        Me.btnMenu.Location = New System.Drawing.Point(12, 16)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.RolloverImage = "Menu"
        Me.btnMenu.Size = New System.Drawing.Size(14, 14)
        Me.btnMenu.TabIndex = 100
        Me.btnMenu.TabStop = False
        '
        'CallPages
        '
        Me.CallPages.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(223, Byte), Integer))
        Me.CallPages.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.CallPages.Location = New System.Drawing.Point(16, 35)
        Me.CallPages.Name = "CallPages"
        Me.CallPages.Size = New System.Drawing.Size(450, 220)
        Me.CallPages.TabIndex = 0
        '
        'frmPhone
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(482, 284)
        Me.Controls.Add(Me.MainPanel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmPhone"
        Me.Text = "Phone"
        Me.MainPanel.ResumeLayout(False)
        Me.TopPanel.ResumeLayout(False)
        CType(Me.btnMin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CallPages As UCClientUI.CallPage
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Public WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents labBranding As System.Windows.Forms.Label
    Friend WithEvents btnMenu As ctlRollover
    Friend WithEvents btnClose As ctlRollover
    Friend WithEvents btnMin As ctlRollover
End Class
