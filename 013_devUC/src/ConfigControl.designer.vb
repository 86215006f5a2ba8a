<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl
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
        Me.setDeviceAddress = New System.Windows.Forms.TextBox()
        Me.ELabel = New System.Windows.Forms.Label()
        Me.setServerDetect = New System.Windows.Forms.Button()
        Me.setServer = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'setDeviceAddress
        '
        Me.setDeviceAddress.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setDeviceAddress.Location = New System.Drawing.Point(94, 59)
        Me.setDeviceAddress.Name = "setDeviceAddress"
        Me.setDeviceAddress.Size = New System.Drawing.Size(128, 23)
        Me.setDeviceAddress.TabIndex = 48
        '
        'ELabel
        '
        Me.ELabel.AutoSize = True
        Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ELabel.Location = New System.Drawing.Point(0, 62)
        Me.ELabel.Name = "ELabel"
        Me.ELabel.Size = New System.Drawing.Size(60, 15)
        Me.ELabel.TabIndex = 47
        Me.ELabel.Text = "E&xtension:"
        '
        'setServerDetect
        '
        Me.setServerDetect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setServerDetect.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setServerDetect.Image = My.Resources.Resources.Search16
        Me.setServerDetect.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.setServerDetect.Location = New System.Drawing.Point(297, 0)
        Me.setServerDetect.Name = "setServerDetect"
        Me.setServerDetect.Size = New System.Drawing.Size(78, 25)
        Me.setServerDetect.TabIndex = 46
        Me.setServerDetect.Text = "&Detect"
        Me.setServerDetect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.setServerDetect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.setServerDetect.UseVisualStyleBackColor = True
        '
        'setServer
        '
        Me.setServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setServer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setServer.Location = New System.Drawing.Point(94, 1)
        Me.setServer.Name = "setServer"
        Me.setServer.Size = New System.Drawing.Size(200, 23)
        Me.setServer.TabIndex = 45
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label4.Location = New System.Drawing.Point(91, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(218, 29)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Enter the machine name or IP address"
        '
        'SLabel
        '
        Me.SLabel.AutoSize = True
        Me.SLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.SLabel.Location = New System.Drawing.Point(0, 6)
        Me.SLabel.Name = "SLabel"
        Me.SLabel.Size = New System.Drawing.Size(42, 15)
        Me.SLabel.TabIndex = 43
        Me.SLabel.Text = "Ser&ver:"
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.setDeviceAddress)
        Me.Controls.Add(Me.ELabel)
        Me.Controls.Add(Me.setServerDetect)
        Me.Controls.Add(Me.setServer)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.SLabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(374, 82)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents setDeviceAddress As System.Windows.Forms.TextBox
    Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents setServerDetect As System.Windows.Forms.Button
    Friend WithEvents setServer As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents SLabel As System.Windows.Forms.Label

End Class
