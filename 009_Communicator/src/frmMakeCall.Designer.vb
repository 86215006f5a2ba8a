<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMakeCall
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMakeCall))
    Me.OK = New System.Windows.Forms.Button
    Me.Cancel = New System.Windows.Forms.Button
    Me.Label1 = New System.Windows.Forms.Label
    Me.txtNumber = New System.Windows.Forms.TextBox
    Me.SuspendLayout()
    '
    'OK
    '
    Me.OK.Location = New System.Drawing.Point(95, 54)
    Me.OK.Name = "OK"
    Me.OK.Size = New System.Drawing.Size(87, 23)
    Me.OK.TabIndex = 5
    Me.OK.Text = "OK"
    Me.OK.UseVisualStyleBackColor = True
    '
    'Cancel
    '
    Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Cancel.Location = New System.Drawing.Point(188, 54)
    Me.Cancel.Name = "Cancel"
    Me.Cancel.Size = New System.Drawing.Size(87, 23)
    Me.Cancel.TabIndex = 6
    Me.Cancel.Text = "Cancel"
    Me.Cancel.UseVisualStyleBackColor = True
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.BackColor = System.Drawing.Color.Transparent
    Me.Label1.Location = New System.Drawing.Point(19, 24)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(47, 13)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "&Number:"
    '
    'txtNumber
    '
    Me.txtNumber.Location = New System.Drawing.Point(95, 21)
    Me.txtNumber.Name = "txtNumber"
    Me.txtNumber.Size = New System.Drawing.Size(180, 20)
    Me.txtNumber.TabIndex = 1
    '
    'frmMakeCall
    '
    Me.AcceptButton = Me.OK
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.White
    Me.CancelButton = Me.Cancel
    Me.ClientSize = New System.Drawing.Size(294, 94)
    Me.Controls.Add(Me.txtNumber)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.Cancel)
    Me.Controls.Add(Me.OK)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmMakeCall"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Make call"
    Me.TopMost = True
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents OK As System.Windows.Forms.Button
  Friend WithEvents Cancel As System.Windows.Forms.Button
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents txtNumber As System.Windows.Forms.TextBox
End Class
