Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "控件设置"

    ''' <summary>Shows the dialog on the settings (Configuration with User and Machine); the result
    ''' carries them, changed, when they are saved, else FAILURE ABORTED.</summary>
    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        On Error GoTo sub_error

        m_Caption = sTitle
        m_Config = xConfig.Clone()
        m_DevMode = UCase(m_Config.Value("Machine\DeviceMode", "MACHINE"))
        ShowDialog()

sub_exit:
        Return m_Result

sub_error:
        DealError(Err.Description & " @ frmConfig.AttemptConfigure")
        Resume sub_exit

    End Function

    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo sub_error

        m_Loading = True
        gTranslate.TranslateControl(Me)
        Text = IIf(Len(m_Caption) > 0, m_Caption, QT("Configuration") & " - " & gAppDisplayName)

        ' the UC device's page; another device type would bring its own control into pnldevOther
        m_Mobility = (UCase(m_DevType) = "DEVUC")
        pnlDevUC.Visible = m_Mobility
        pnldevOther.Visible = Not m_Mobility
        m_FirstParty = IsTrue(xCombinedSettings.Value("FirstParty"))
        ' the options beyond the client need the CRM licence, as the recording's pause does
        m_SocialLicense = "CRM" : m_CitrixLicense = "CRM" : m_SoftphoneLicense = "CRM" : m_MobilityLicense = "CRM"

        ' the licence modes the branding offers
        For Each sMode As String In CStr(IIf(IsTrue(m_Config.Value("Operator")), GetBrandingText("OperatorLicenses", "OPERATOR"), GetBrandingText("ClientLicenses", "Client,CRM"))).Split(","c)
            AddComboItem(cmbMode, UCase(Trim(sMode)), GetBrandingText("License-" & UCase(Trim(sMode)), Trim(sMode)))
        Next
        AddComboItem(cmbLanguage, "", QT("(Default)"))
        Dim sLanguages As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages")
        If IO.Directory.Exists(sLanguages) Then
            For Each sFile As String In IO.Directory.GetFiles(sLanguages, "*.xml")
                AddComboItem(cmbLanguage, IO.Path.GetFileNameWithoutExtension(sFile), IO.Path.GetFileNameWithoutExtension(sFile))
            Next
        End If
        AddComboItem(cmbBranding, "", QT("Branded"))
        AddComboItem(cmbBranding, "AERO", QT("Aero"))
        AddComboItem(cmbBranding, "NONE", QT("None"))
        For Each cmb As ComboBox In New ComboBox() {setRingingAction, setAnswerAction, setOutboundAction}
            AddComboItem(cmb, "", QT("Nothing"))
            AddComboItem(cmb, "SHOWCONTACT", QT("Show the contact"))
        Next
        For Each cmb As ComboBox In New ComboBox() {setKbActive, setKbLayout}
            AddComboItem(cmb, "", QT("(Default)"))
            For Each oLanguage As InputLanguage In InputLanguage.InstalledInputLanguages
                AddComboItem(cmb, oLanguage.LayoutName, oLanguage.LayoutName)
            Next
        Next
        For Each cmb As ComboBox In New ComboBox() {cmbMode, cmbLanguage, cmbBranding, setRingingAction, setAnswerAction, setOutboundAction, setKbActive, setKbLayout}
            cmb.SelectedIndex = 0
        Next

        ' the navigation: the general pages, the add-ins (m_secCrm, filled by LoadConfig), about
        Dim secGeneral As New ctlSection(QT("General"))
        secGeneral.Add("Telephony", QT("Telephony")).Pic.Image = My.Resources.Telephony16
        If m_Mobility Then secGeneral.Add("Mobility", QT("Mobility")).Pic.Image = My.Resources.Handset16
        secGeneral.Add("Interface", QT("Interface")).Pic.Image = My.Resources.Settings16
        secGeneral.Add("Dialing", QT("Dialing")).Pic.Image = My.Resources.MakeCall16
        secGeneral.Add("Recording", QT("Recording")).Pic.Image = My.Resources.Hold16
        secGeneral.Add("Social Networking", QT("Social Networking")).Pic.Image = My.Resources.Presence16
        secGeneral.Add("Events", QT("Events")).Pic.Image = My.Resources.Application16
        m_secCrm = New ctlSection(QT("Contact integration"))
        Dim secAbout As New ctlSection(QT("About"))
        secAbout.Add("Versions", QT("Versions")).Pic.Image = My.Resources.Versions16
        secAbout.Add("Log", QT("Log")).Pic.Image = My.Resources.Log16
        For Each sec As ctlSection In New ctlSection() {secGeneral, m_secCrm, secAbout}
            NavPanel.Controls.Add(sec)
            sec.BringToFront()
        Next

        LoadConfig()
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf RenderSettingsCrm)
        ctlItem.FirstItem.PerformClick()
        m_Loading = False

sub_exit:
        Exit Sub

sub_error:
        DealError(Err.Description & " @ frmConfig.frmConfig_Load")
        Resume Next

    End Sub

    Private Sub AddComboItem(ByVal cmb As ComboBox, ByVal sId As String, ByVal sName As String)
        Dim xItem As New dbPacket("Item")
        xItem.Value("Id", True) = sId
        xItem.Value("Name", True) = sName
        xItem.ToStringName = "Name"
        cmb.Items.Add(xItem)
    End Sub

#End Region

End Class
