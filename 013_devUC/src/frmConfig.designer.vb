<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents OK As System.Windows.Forms.Button
	Public WithEvents Cancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
Me.OK = New System.Windows.Forms.Button
Me.Cancel = New System.Windows.Forms.Button
Me.ConfigControl1 = New ConfigControl
Me.SuspendLayout()
'
'OK
'
Me.OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
Me.OK.BackColor = System.Drawing.Color.White
Me.OK.Cursor = System.Windows.Forms.Cursors.Default
Me.OK.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.OK.ForeColor = System.Drawing.SystemColors.ControlText
Me.OK.Location = New System.Drawing.Point(105, 116)
Me.OK.Name = "OK"
Me.OK.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.OK.Size = New System.Drawing.Size(73, 25)
Me.OK.TabIndex = 7
Me.OK.Text = "OK"
Me.OK.UseVisualStyleBackColor = True
'
'Cancel
'
Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
Me.Cancel.BackColor = System.Drawing.Color.White
Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
Me.Cancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
Me.Cancel.Location = New System.Drawing.Point(184, 116)
Me.Cancel.Name = "Cancel"
Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Cancel.Size = New System.Drawing.Size(73, 25)
Me.Cancel.TabIndex = 8
Me.Cancel.Text = "Cancel"
Me.Cancel.UseVisualStyleBackColor = True
'
'ConfigControl1
'
Me.ConfigControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.ConfigControl1.BackColor = System.Drawing.Color.Transparent
Me.ConfigControl1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
Me.ConfigControl1.Location = New System.Drawing.Point(12, 12)
Me.ConfigControl1.Name = "ConfigControl1"
Me.ConfigControl1.Size = New System.Drawing.Size(335, 82)
Me.ConfigControl1.TabIndex = 9
'
'frmConfig
'
Me.AcceptButton = Me.OK
Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.Color.White
Me.CancelButton = Me.Cancel
Me.ClientSize = New System.Drawing.Size(359, 153)
Me.Controls.Add(Me.ConfigControl1)
Me.Controls.Add(Me.OK)
Me.Controls.Add(Me.Cancel)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.Location = New System.Drawing.Point(112, 117)
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmConfig"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
Me.Text = "Telephone extension"
Me.TopMost = True
Me.ResumeLayout(False)

End Sub
	Friend WithEvents ConfigControl1 As ConfigControl
#End Region 
End Class
