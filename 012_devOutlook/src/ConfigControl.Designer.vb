<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ConfigControl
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
        Me.TasksFolder = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.MessagesFolder = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.AppointmentsFolder = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.ContactsFolder = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Profile = New System.Windows.Forms.ComboBox
        Me.PLabel = New System.Windows.Forms.Label
        Me.btnTasks = New System.Windows.Forms.Button
        Me.btnMessages = New System.Windows.Forms.Button
        Me.btnAppointments = New System.Windows.Forms.Button
        Me.btnContacts = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'TasksFolder
        '
        Me.TasksFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TasksFolder.BackColor = System.Drawing.SystemColors.Window
        Me.TasksFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.TasksFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TasksFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.TasksFolder.Location = New System.Drawing.Point(101, 108)
        Me.TasksFolder.Name = "TasksFolder"
        Me.TasksFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TasksFolder.Size = New System.Drawing.Size(227, 21)
        Me.TasksFolder.TabIndex = 26
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label4.Location = New System.Drawing.Point(1, 111)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(68, 13)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "&Tasks folder:"
        '
        'MessagesFolder
        '
        Me.MessagesFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessagesFolder.BackColor = System.Drawing.SystemColors.Window
        Me.MessagesFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.MessagesFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.MessagesFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.MessagesFolder.Location = New System.Drawing.Point(101, 81)
        Me.MessagesFolder.Name = "MessagesFolder"
        Me.MessagesFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.MessagesFolder.Size = New System.Drawing.Size(227, 21)
        Me.MessagesFolder.TabIndex = 23
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label3.Location = New System.Drawing.Point(1, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(87, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "&Messages folder:"
        '
        'AppointmentsFolder
        '
        Me.AppointmentsFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AppointmentsFolder.BackColor = System.Drawing.SystemColors.Window
        Me.AppointmentsFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.AppointmentsFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AppointmentsFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.AppointmentsFolder.Location = New System.Drawing.Point(101, 54)
        Me.AppointmentsFolder.Name = "AppointmentsFolder"
        Me.AppointmentsFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AppointmentsFolder.Size = New System.Drawing.Size(227, 21)
        Me.AppointmentsFolder.TabIndex = 20
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label2.Location = New System.Drawing.Point(1, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(81, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Ca&lendar folder:"
        '
        'ContactsFolder
        '
        Me.ContactsFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ContactsFolder.BackColor = System.Drawing.SystemColors.Window
        Me.ContactsFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.ContactsFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ContactsFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.ContactsFolder.Location = New System.Drawing.Point(101, 27)
        Me.ContactsFolder.Name = "ContactsFolder"
        Me.ContactsFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ContactsFolder.Size = New System.Drawing.Size(227, 21)
        Me.ContactsFolder.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(1, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(81, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "&Contacts folder:"
        '
        'Profile
        '
        Me.Profile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Profile.BackColor = System.Drawing.SystemColors.Window
        Me.Profile.Cursor = System.Windows.Forms.Cursors.Default
        Me.Profile.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Profile.Items.AddRange(New Object() {"(Default)"})
        Me.Profile.Location = New System.Drawing.Point(101, 0)
        Me.Profile.Name = "Profile"
        Me.Profile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Profile.Size = New System.Drawing.Size(249, 21)
        Me.Profile.TabIndex = 15
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.BackColor = System.Drawing.Color.Transparent
        Me.PLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.PLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.PLabel.Location = New System.Drawing.Point(0, 3)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PLabel.Size = New System.Drawing.Size(78, 13)
        Me.PLabel.TabIndex = 14
        Me.PLabel.Text = "Outlook &profile:"
        '
        'btnTasks
        '
        Me.btnTasks.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTasks.Image = My.Resources.Resources.FolderSelect16
        Me.btnTasks.Location = New System.Drawing.Point(329, 107)
        Me.btnTasks.Name = "btnTasks"
        Me.btnTasks.Size = New System.Drawing.Size(22, 22)
        Me.btnTasks.TabIndex = 27
        Me.btnTasks.UseVisualStyleBackColor = True
        '
        'btnMessages
        '
        Me.btnMessages.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMessages.Image = My.Resources.Resources.FolderSelect16
        Me.btnMessages.Location = New System.Drawing.Point(329, 80)
        Me.btnMessages.Name = "btnMessages"
        Me.btnMessages.Size = New System.Drawing.Size(22, 22)
        Me.btnMessages.TabIndex = 24
        Me.btnMessages.UseVisualStyleBackColor = True
        '
        'btnAppointments
        '
        Me.btnAppointments.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAppointments.Image = My.Resources.Resources.FolderSelect16
        Me.btnAppointments.Location = New System.Drawing.Point(329, 53)
        Me.btnAppointments.Name = "btnAppointments"
        Me.btnAppointments.Size = New System.Drawing.Size(22, 22)
        Me.btnAppointments.TabIndex = 21
        Me.btnAppointments.UseVisualStyleBackColor = True
        '
        'btnContacts
        '
        Me.btnContacts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContacts.Image = My.Resources.Resources.FolderSelect16
        Me.btnContacts.Location = New System.Drawing.Point(329, 26)
        Me.btnContacts.Name = "btnContacts"
        Me.btnContacts.Size = New System.Drawing.Size(22, 22)
        Me.btnContacts.TabIndex = 18
        Me.btnContacts.UseVisualStyleBackColor = True
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.btnTasks)
        Me.Controls.Add(Me.btnMessages)
        Me.Controls.Add(Me.btnAppointments)
        Me.Controls.Add(Me.btnContacts)
        Me.Controls.Add(Me.TasksFolder)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.MessagesFolder)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.AppointmentsFolder)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ContactsFolder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Profile)
        Me.Controls.Add(Me.PLabel)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(350, 140)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnTasks As System.Windows.Forms.Button
    Friend WithEvents btnMessages As System.Windows.Forms.Button
    Friend WithEvents btnAppointments As System.Windows.Forms.Button
    Friend WithEvents btnContacts As System.Windows.Forms.Button
    Public WithEvents TasksFolder As System.Windows.Forms.ComboBox
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents MessagesFolder As System.Windows.Forms.ComboBox
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents AppointmentsFolder As System.Windows.Forms.ComboBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents ContactsFolder As System.Windows.Forms.ComboBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents Profile As System.Windows.Forms.ComboBox
    Public WithEvents PLabel As System.Windows.Forms.Label
End Class
