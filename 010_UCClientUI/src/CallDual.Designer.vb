<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CallDual
	Inherits System.Windows.Forms.UserControl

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
		Me.components = New System.ComponentModel.Container
		Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(CallDual))
		Me.CallPanel1 = New System.Windows.Forms.Panel
		Me.CallItem1 = New Global.UCClientUI.CallItem
		Me.lblShadow = New System.Windows.Forms.Label
		Me.Caption = New System.Windows.Forms.Label
		Me.calAction1 = New System.Windows.Forms.Label
		Me.calAction2 = New System.Windows.Forms.Label
		Me.calBack2 = New System.Windows.Forms.Panel
		Me.calBack1 = New System.Windows.Forms.Panel
		Me.Back = New System.Windows.Forms.Panel
		Me.Pic = New System.Windows.Forms.Label
		Me.CallPanel1.SuspendLayout()
		Me.calBack2.SuspendLayout()
		Me.calBack1.SuspendLayout()
		Me.Back.SuspendLayout()
		Me.SuspendLayout()
		'
		'CallPanel1
		'
		Me.CallPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CallPanel1.BackColor = System.Drawing.Color.Transparent
		Me.CallPanel1.Controls.Add(Me.CallItem1)
		Me.CallPanel1.Controls.Add(Me.lblShadow)
		Me.CallPanel1.Location = New System.Drawing.Point(0, 29)
		Me.CallPanel1.Name = "CallPanel1"
		Me.CallPanel1.Size = New System.Drawing.Size(245, 108)
		Me.CallPanel1.TabIndex = 28
		'
		'CallItem1
		'
		Me.CallItem1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CallItem1.BackColor = System.Drawing.Color.Transparent
		Me.CallItem1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.CallItem1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CallItem1.Location = New System.Drawing.Point(-1, -1)
		Me.CallItem1.Name = "CallItem1"
		Me.CallItem1.Size = New System.Drawing.Size(251, 114)
		Me.CallItem1.TabIndex = 0
		'
		'lblShadow
		'
		Me.lblShadow.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblShadow.Image = My.Resources.Resources.PanelBack
		Me.lblShadow.Location = New System.Drawing.Point(1, 2)
		Me.lblShadow.Name = "lblShadow"
		Me.lblShadow.Size = New System.Drawing.Size(243, 13)
		Me.lblShadow.TabIndex = 1
		'
		'Caption
		'
		Me.Caption.AutoSize = True
		Me.Caption.BackColor = System.Drawing.Color.Transparent
		Me.Caption.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Caption.Location = New System.Drawing.Point(106, 9)
		Me.Caption.Name = "Caption"
		Me.Caption.Size = New System.Drawing.Size(27, 15)
		Me.Caption.TabIndex = 30
		Me.Caption.Text = "Call"
		Me.Caption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'calAction1
		'
		Me.calAction1.BackColor = System.Drawing.Color.Transparent
		Me.calAction1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.calAction1.Enabled = False
		Me.calAction1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.calAction1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.calAction1.Location = New System.Drawing.Point(0, 0)
		Me.calAction1.Name = "calAction1"
		Me.calAction1.Size = New System.Drawing.Size(122, 31)
		Me.calAction1.TabIndex = 31
		Me.calAction1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'calAction2
		'
		Me.calAction2.BackColor = System.Drawing.Color.Transparent
		Me.calAction2.Dock = System.Windows.Forms.DockStyle.Fill
		Me.calAction2.Enabled = False
		Me.calAction2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.calAction2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.calAction2.Location = New System.Drawing.Point(0, 0)
		Me.calAction2.Name = "calAction2"
		Me.calAction2.Size = New System.Drawing.Size(122, 31)
		Me.calAction2.TabIndex = 32
		Me.calAction2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'calBack2
		'
		Me.calBack2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.calBack2.BackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
		Me.calBack2.BackgroundImage = CType(resources.GetObject("calBack2.BackgroundImage"), System.Drawing.Image)
		Me.calBack2.Controls.Add(Me.calAction2)
		Me.calBack2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.calBack2.Location = New System.Drawing.Point(123, 139)
		Me.calBack2.Name = "calBack2"
		Me.calBack2.Size = New System.Drawing.Size(122, 31)
		Me.calBack2.TabIndex = 34
		'
		'calBack1
		'
		Me.calBack1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.calBack1.BackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
		Me.calBack1.BackgroundImage = CType(resources.GetObject("calBack1.BackgroundImage"), System.Drawing.Image)
		Me.calBack1.Controls.Add(Me.calAction1)
		Me.calBack1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.calBack1.Location = New System.Drawing.Point(0, 139)
		Me.calBack1.Name = "calBack1"
		Me.calBack1.Size = New System.Drawing.Size(122, 31)
		Me.calBack1.TabIndex = 33
		'
		'Back
		'
		Me.Back.BackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
		Me.Back.BackgroundImage = CType(resources.GetObject("Back.BackgroundImage"), System.Drawing.Image)
		Me.Back.Controls.Add(Me.Pic)
		Me.Back.Controls.Add(Me.Caption)
		Me.Back.Dock = System.Windows.Forms.DockStyle.Top
		Me.Back.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Back.Location = New System.Drawing.Point(0, 0)
		Me.Back.Name = "Back"
		Me.Back.Size = New System.Drawing.Size(245, 31)
		Me.Back.TabIndex = 35
		'
		'Pic
		'
		Me.Pic.BackColor = System.Drawing.Color.Transparent
		Me.Pic.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Pic.Image = My.Resources.Resources.DualLeft
		Me.Pic.Location = New System.Drawing.Point(79, 9)
		Me.Pic.Name = "Pic"
		Me.Pic.Size = New System.Drawing.Size(21, 16)
		Me.Pic.TabIndex = 31
		Me.Pic.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'CallDual
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.Controls.Add(Me.Back)
		Me.Controls.Add(Me.CallPanel1)
		Me.Controls.Add(Me.calBack2)
		Me.Controls.Add(Me.calBack1)
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Name = "CallDual"
		Me.Size = New System.Drawing.Size(245, 170)
		Me.CallPanel1.ResumeLayout(False)
		Me.calBack2.ResumeLayout(False)
		Me.calBack1.ResumeLayout(False)
		Me.Back.ResumeLayout(False)
		Me.Back.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents CallPanel1 As System.Windows.Forms.Panel
	Friend WithEvents Caption As System.Windows.Forms.Label
	Friend WithEvents calAction1 As System.Windows.Forms.Label
	Friend WithEvents calAction2 As System.Windows.Forms.Label
	Friend WithEvents CallItem1 As Global.UCClientUI.CallItem
	Friend WithEvents calBack2 As System.Windows.Forms.Panel
	Friend WithEvents calBack1 As System.Windows.Forms.Panel
	Friend WithEvents Back As System.Windows.Forms.Panel
	Friend WithEvents Pic As System.Windows.Forms.Label
	Friend WithEvents lblShadow As System.Windows.Forms.Label

End Class
