<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChat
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChat))
    Me.Chat1 = New UCClientUI.Chat
    Me.SuspendLayout()
    '
    'Chat1
    '
    Me.Chat1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
    Me.Chat1.BackColor = System.Drawing.SystemColors.Control
    Me.Chat1.Location = New System.Drawing.Point(0, 0)
    Me.Chat1.Name = "Chat1"
    Me.Chat1.SendOnCtrlEnter = True
    Me.Chat1.Size = New System.Drawing.Size(363, 356)
    Me.Chat1.TabIndex = 0
    '
    'frmChat
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(363, 356)
    Me.Controls.Add(Me.Chat1)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "frmChat"
    Me.Text = "Message thread"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents Chat1 As UCClientUI.Chat
End Class
