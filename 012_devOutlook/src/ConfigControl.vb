' Moves Outlook settings between a dbPacket and the panel's combo boxes for profile and folders.
' SetValues fills the Profile list from the current user's registry profile subkeys, then shows
' the stored values. GetValues reads the boxes back into a new packet. Both methods report errors
' through DealError and then go on with the next statement.
Imports UCClient
Imports Microsoft.Win32

Public Class ConfigControl
    Private m_Config As New dbPacket
    Public Function GetValues() As dbPacket
        On Error GoTo hell
        GoTo skipErr
hell:
        DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
        Resume Next
skipErr:
        If m_Config Is Nothing Then
            m_Config = New dbPacket
        End If
        ' The "(Default)" placeholder becomes an empty string. The combo's own text is changed as
        ' well, so the box shows blank afterwards.
        If Me.Profile.Text = "(Default)" Then Me.Profile.Text = ""
        If Me.ContactsFolder.Text = "(Default)" Then Me.ContactsFolder.Text = ""
        If Me.AppointmentsFolder.Text = "(Default)" Then Me.AppointmentsFolder.Text = ""
        If Me.TasksFolder.Text = "(Default)" Then Me.TasksFolder.Text = ""
        If Me.MessagesFolder.Text = "(Default)" Then Me.MessagesFolder.Text = ""
        ' Each call builds a fresh packet, so any keys passed to SetValues beyond these six are
        ' not returned.
        m_Config = New dbPacket
        m_Config.Value("Caption") = "Microsoft Outlook"

        m_Config.Value("Profile") = Me.Profile.Text
        m_Config.Value("ContactsFolder") = Me.ContactsFolder.Text
        m_Config.Value("AppointmentsFolder") = Me.AppointmentsFolder.Text
        m_Config.Value("TasksFolder") = Me.TasksFolder.Text
        m_Config.Value("MessagesFolder") = Me.MessagesFolder.Text

        Return m_Config

    End Function
    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo hell
        GoTo skipErr
hell:
        DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
        Resume Next
skipErr:
        m_Config = _Config

        If m_Config Is Nothing Then
            m_Config = New dbPacket
        End If
        Me.Profile.Items.Clear()

        ' Each subkey name under this key becomes one profile choice, and Clear above stops
        ' repeated calls from duplicating entries.
        With My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles")
            Dim instances() As String = .GetSubKeyNames
            Dim instance As String

            For Each instance In instances
                Me.Profile.Items.Add(instance)
            Next

            .Close()
        End With
        ' A missing key shows as "(Default)", which GetValues turns back into an empty string.
        SetComboText(Me.Profile, m_Config.Value("Profile", "(Default)"))
        SetComboText(Me.ContactsFolder, m_Config.Value("ContactsFolder", "(Default)"))
        SetComboText(Me.AppointmentsFolder, m_Config.Value("AppointmentsFolder", "(Default)"))
        SetComboText(Me.MessagesFolder, m_Config.Value("MessagesFolder", "(Default)"))
        SetComboText(Me.TasksFolder, m_Config.Value("TasksFolder", "(Default)"))
    End Sub
End Class
