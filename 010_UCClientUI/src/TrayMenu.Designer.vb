<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class TrayMenu
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.mnuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuTray.Name = "mnuMain"
        Me.mnuTray.Size = New System.Drawing.Size(62, 4)
        '
        'TrayMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "TrayMenu"
        Me.Size = New System.Drawing.Size(79, 33)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnuTray As System.Windows.Forms.ContextMenuStrip

End Class
