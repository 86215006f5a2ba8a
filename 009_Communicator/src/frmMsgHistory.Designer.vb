<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgHistory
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsgHistory))
    Me.btnCancel = New System.Windows.Forms.Button
    Me.History = New UCClientUI.MessageHistory
    Me.SuspendLayout()
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Location = New System.Drawing.Point(287, 252)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(1, 1)
    Me.btnCancel.TabIndex = 27
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'History
    '
    Me.History.Dock = System.Windows.Forms.DockStyle.Fill
    Me.History.Location = New System.Drawing.Point(0, 0)
    Me.History.Name = "History"
    Me.History.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.History.Size = New System.Drawing.Size(584, 462)
    Me.History.TabIndex = 47
    '
    'frmMsgHistory
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(584, 462)
    Me.Controls.Add(Me.History)
    Me.Controls.Add(Me.btnCancel)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MinimumSize = New System.Drawing.Size(350, 350)
    Me.Name = "frmMsgHistory"
    Me.Text = "Messaging"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents History As UCClientUI.MessageHistory
End Class
