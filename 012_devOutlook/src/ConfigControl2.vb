' Settings control for choosing an Outlook profile, information store, contacts folder and
' appointments folder, with the lists filled from a DeviceConfig helper. SetValues fills the
' profile list and restores saved choices, and selection changes cascade: a profile reloads the
' stores, and a store reloads the two folder lists. GetValues reads the combos back into a packet.
' m_DeviceConfig is created in SetValues and disposed with the control, so SetValues must run
' before the handlers or CheckClient query it. Every method reports errors through DealError and
' resumes at the next statement.
Imports UCClient.UCDatabase
Public Class ConfigControl2

    Friend m_DeviceConfig As devOutlookSrv.DeviceConfig

    Private m_Config As New UCClient.dbPacket

    Public Function GetValues() As UCClient.dbPacket
        On Error GoTo sh_error

        If AppointmentsFolder.SelectedIndex = 0 Then
            AppointmentsFolder.Text = ""
        End If
        m_Config = New UCClient.dbPacket
        ' Index 0 is always the "(Default)" entry, so it is saved as an empty string. Any other
        ' choice, including the appointments "(None)" entry at index 1, is saved as its display
        ' text.
        m_Config("Profile", True) = IIf(Profile.SelectedIndex = 0, "", Profile.Text)
        m_Config("Store", True) = IIf(Store.SelectedIndex = 0, "", Store.Text)
        m_Config("ContactsFolder", True) = IIf(ContactsFolder.SelectedIndex = 0, "", ContactsFolder.Text)
        m_Config("AppointmentsFolder", True) = IIf(AppointmentsFolder.SelectedIndex = 0, "", AppointmentsFolder.Text)
        Return m_Config
sh_error:
        DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
        Resume Next
    End Function

    Public Sub SetValues(ByVal _Config As UCClient.dbPacket)
        On Error GoTo sh_error
        PLabel.Text = QT("Outlook &profile:", True, "", "")
        ILabel.Text = QT("&Information store:", True, "", "")
        CLabel.Text = QT("&Contacts folder:", True, "", "")
        ALabel.Text = QT("&Appointments:", True, "", "")
        ' A fresh helper is created on each call, and the selection handlers and CheckClient use
        ' it.
        m_DeviceConfig = New devOutlookSrv.DeviceConfig
        m_Config = _Config
        If m_Config Is Nothing Then
            m_Config = New UCClient.dbPacket
        End If

        Profile.Items.Clear()
        Profile.Items.Add(QT("(Default)", False, "", ""))
        Dim xList As New UCClient.dbPacket
        ' When the client is not ready, xList stays an empty packet and only "(Default)" is
        ' offered.
        If CheckClient() Then
            xList = StringToPacket(m_DeviceConfig.GetProfiles())
        End If
        Dim xItem As UCClient.dbPacket
        For Each xItem In xList.SubPackets
            xItem.ToStringName = "Name"
            Profile.Items.Add(xItem)
        Next

        Store.Items.Clear()
        Store.Items.Add(QT("(Default)", False, "", ""))

        ' Restoring Profile first, then Store, then the folders follows the cascade. If
        ' SetComboText changes the selection, the handlers refill Store and then the folder lists
        ' before those combos are restored.
        SetComboText(Profile, m_Config.Value("Profile", Profile.Items.Item(0).ToString))
        SetComboText(Store, m_Config.Value("Store", Store.Items.Item(0).ToString))
        SetComboText(ContactsFolder, m_Config.Value("ContactsFolder", ContactsFolder.Items.Item(0).ToString))
        ' The fallback here is "xxx" rather than the default entry. When nothing matches,
        ' SelectedIndex can stay -1, and the branch below then picks the index.
        SetComboText(AppointmentsFolder, m_Config.Value("AppointmentsFolder", "xxx"))

        If IsTrue(m_Config("ShowAppointments")) Then
            Me.Height = 106
            ALabel.Visible = True
            AppointmentsFolder.Visible = True
            If AppointmentsFolder.SelectedIndex = -1 Then
                ' The setting's number becomes a list index: a value of 2 selects index 1, the
                ' "(None)" entry added by Store_SelectedIndexChanged.
                AppointmentsFolder.SelectedIndex = Val(m_Config("ShowAppointments")) - 1
            End If
        Else
            Me.Height = 77
            ALabel.Visible = False
            AppointmentsFolder.Visible = False
            ' Hidden appointments default to index 1, "(None)", which GetValues then saves as that
            ' text.
            AppointmentsFolder.SelectedIndex = 1
        End If
        Exit Sub
sh_error:
        DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
        Resume Next
    End Sub


    Private Sub Profile_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Profile.SelectedIndexChanged
        On Error GoTo sh_error
        Store.Items.Clear()
        Store.Items.Add(QT("(Default)", False, "", ""))

        ' Both -1 (nothing selected) and 0 ("(Default)") leave only the default store.
        If Profile.SelectedIndex <= 0 Then Exit Sub
        Dim xList As New UCClient.dbPacket
        If CheckClient() Then
            xList = StringToPacket(m_DeviceConfig.GetStores(Profile.SelectedItem.ToString))
        End If
        Dim xItem As UCClient.dbPacket
        For Each xItem In xList.SubPackets
            xItem.ToStringName = "Name"
            Store.Items.Add(xItem)
        Next

        Exit Sub
sh_error:
        DealError(Err.Description & " @ devOutlook.Profile_SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub Store_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Store.SelectedIndexChanged
        On Error GoTo sh_error
        ContactsFolder.Items.Clear()
        AppointmentsFolder.Items.Clear()
        ContactsFolder.Items.Add(QT("(Default)", False, "", ""))
        AppointmentsFolder.Items.Add(QT("(Default)", False, "", ""))
        ' "(None)" exists only for appointments. It sits at index 1, and SetValues relies on that
        ' position.
        AppointmentsFolder.Items.Add(QT("(None)", False, "", ""))

        If Store.SelectedIndex <= 0 Then Exit Sub
        Dim xList As New UCClient.dbPacket
        If CheckClient() Then
            xList = StringToPacket(m_DeviceConfig.GetFolders(Profile.SelectedItem.ToString, Store.SelectedItem.ToString))
        End If
        Dim xItem As UCClient.dbPacket
        For Each xItem In xList.SubPackets
            xItem.ToStringName = "Name"
            ' A folder flagged as Contact goes only to the contacts list, even if it is also
            ' flagged Appointment. Folders with neither flag are skipped.
            If (IsTrue(xItem("Contact"))) Then
                ContactsFolder.Items.Add(xItem)
            ElseIf IsTrue(xItem("Appointment")) Then
                AppointmentsFolder.Items.Add(xItem)
            End If

        Next
        Exit Sub
sh_error:
        DealError(Err.Description & " @ devOutlook.Store_SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub ConfigControl2_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        On Error GoTo sh_error
        m_DeviceConfig.Dispose()
        m_DeviceConfig = Nothing
        Exit Sub
sh_error:
        DealError(Err.Description & " @ devOutlook.ConfigControl2_Disposed")
        Resume Next
    End Sub

    Public Function CheckClient() As Boolean
        On Error GoTo sh_error
        ' If m_DeviceConfig is Nothing, the error handler resumes and the function returns its
        ' default, False.
        CheckClient = m_DeviceConfig.IsReady()
        Exit Function
sh_error:
        DealError(Err.Description & " @ devOutlook.CheckClient")
        Resume Next
    End Function
End Class
