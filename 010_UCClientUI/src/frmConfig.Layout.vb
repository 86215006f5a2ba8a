''' <summary>The settings dialog's controls: the navigation at the left, the pages at the right,
''' Delete, Save and Cancel at the bottom.</summary>
Partial Class frmConfig

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            ' the add-in that Test search loaded goes with the dialog
            If disposing AndAlso devTest IsNot Nothing Then devTest.Unload()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        Me.btnClearHints = New System.Windows.Forms.Button
        Me.btnClearRecent = New System.Windows.Forms.Button
        Me.Label37 = New System.Windows.Forms.Label
        Me.cmbLanguage = New System.Windows.Forms.ComboBox
        Me.Label38 = New System.Windows.Forms.Label
        Me.cmbBranding = New System.Windows.Forms.ComboBox
        Me.Label39 = New System.Windows.Forms.Label
        Me.DataGridViewImageColumn4 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.lVersion = New System.Windows.Forms.Label
        Me.Label42 = New System.Windows.Forms.Label
        Me.lProduct = New System.Windows.Forms.Label
        Me.verUrl = New System.Windows.Forms.LinkLabel
        Me.AboutLogo = New System.Windows.Forms.PictureBox
        Me.lCopyright = New System.Windows.Forms.Label
        Me.pnlDevUC = New System.Windows.Forms.Panel
        Me.pnldevOther = New System.Windows.Forms.Panel
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.Label43 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label44 = New System.Windows.Forms.Label
        Me.Label45 = New System.Windows.Forms.Label
        Me.Panel7 = New System.Windows.Forms.Panel
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
        Me.Label46 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.TextBox7 = New System.Windows.Forms.TextBox
        Me.Label55 = New System.Windows.Forms.Label
        Me.Label54 = New System.Windows.Forms.Label
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel
        Me.Label56 = New System.Windows.Forms.Label
        Me.TextBox8 = New System.Windows.Forms.TextBox
        Me.RadioButton7 = New System.Windows.Forms.RadioButton
        Me.RadioButton6 = New System.Windows.Forms.RadioButton
        Me.Panel10 = New System.Windows.Forms.Panel
        Me.pnlUserMode = New System.Windows.Forms.Panel
        Me.cmbMode = New System.Windows.Forms.ComboBox
        Me.lMode = New System.Windows.Forms.Label
        Me.Column10 = New System.Windows.Forms.DataGridViewImageColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.pnlRecording = New System.Windows.Forms.Panel
        Me.setRecExport = New System.Windows.Forms.Button
        Me.Label47 = New System.Windows.Forms.Label
        Me.Label49 = New System.Windows.Forms.Label
        Me.Label50 = New System.Windows.Forms.Label
        Me.setRecResumeDelay = New System.Windows.Forms.TextBox
        Me.Label51 = New System.Windows.Forms.Label
        Me.Label52 = New System.Windows.Forms.Label
        Me.Label53 = New System.Windows.Forms.Label
        Me.Label57 = New System.Windows.Forms.Label
        Me.grdRecording = New System.Windows.Forms.DataGridView
        Me.setRecImport = New System.Windows.Forms.Button
        Me.setRecEdit = New System.Windows.Forms.Button
        Me.setRecDelete = New System.Windows.Forms.Button
        Me.setRecAdd = New System.Windows.Forms.Button
        Me.setRecEnable = New System.Windows.Forms.CheckBox
        Me.setRecMute = New System.Windows.Forms.CheckBox
        Me.pnlEvents = New System.Windows.Forms.Panel
        Me.setEventExport = New System.Windows.Forms.Button
        Me.Label48 = New System.Windows.Forms.Label
        Me.Label62 = New System.Windows.Forms.Label
        Me.Label63 = New System.Windows.Forms.Label
        Me.grdEvents = New System.Windows.Forms.DataGridView
        Me.setEventImport = New System.Windows.Forms.Button
        Me.setEventEdit = New System.Windows.Forms.Button
        Me.setEventDelete = New System.Windows.Forms.Button
        Me.setEventAdd = New System.Windows.Forms.Button
        Me.DataGridViewImageColumn7 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn16 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn18 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn17 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column13 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewImageColumn6 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn13 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn14 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn15 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column14 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.pnlSocial = New System.Windows.Forms.Panel
        Me.Label61 = New System.Windows.Forms.Label
        Me.grdSocial = New System.Windows.Forms.DataGridView
        Me.setSocEdit = New System.Windows.Forms.Button
        Me.setSocDelete = New System.Windows.Forms.Button
        Me.setSocAdd = New System.Windows.Forms.Button
        Me.DataGridViewImageColumn8 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn19 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn20 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn21 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label36 = New System.Windows.Forms.Label
        Me.btnMessagePlay = New System.Windows.Forms.Button
        Me.btnMessageLoad = New System.Windows.Forms.Button
        Me.setMessageSound = New System.Windows.Forms.TextBox
        Me.Label58 = New System.Windows.Forms.Label
        Me.setPreviewMsg = New System.Windows.Forms.CheckBox
        Me.pnlNet35 = New System.Windows.Forms.Panel
        Me.Label59 = New System.Windows.Forms.Label
        Me.Label60 = New System.Windows.Forms.Label
        Me.pnlMessage1 = New System.Windows.Forms.Panel
        Me.pnlMessages1b = New System.Windows.Forms.Panel
        Me.pnlOperator = New System.Windows.Forms.Panel
        Me.setRingingExts = New System.Windows.Forms.TextBox
        Me.Label66 = New System.Windows.Forms.Label
        Me.Label64 = New System.Windows.Forms.Label
        Me.Label65 = New System.Windows.Forms.Label
        Me.pnlMobility = New System.Windows.Forms.Panel
        Me.Panel12 = New System.Windows.Forms.Panel
        Me.mobDevice = New System.Windows.Forms.TextBox
        Me.Label71 = New System.Windows.Forms.Label
        Me.mobEnable = New System.Windows.Forms.CheckBox
        Me.mobEnable2 = New System.Windows.Forms.CheckBox
        Me.Panel8 = New System.Windows.Forms.Panel
        Me.Label67 = New System.Windows.Forms.Label
        Me.mobDevice2 = New System.Windows.Forms.TextBox
        Me.Label68 = New System.Windows.Forms.Label
        Me.Label69 = New System.Windows.Forms.Label
        Me.setSoftphoneConfigure = New System.Windows.Forms.Button
        Me.setSoftphone = New System.Windows.Forms.CheckBox
        Me.mobSoftphoneConfigure = New System.Windows.Forms.Button
        Me.mobSoftphone = New System.Windows.Forms.CheckBox
        Me.Label70 = New System.Windows.Forms.Label
        Me.Label72 = New System.Windows.Forms.Label
        Me.setKbLayout = New System.Windows.Forms.ComboBox
        Me.setKbActive = New System.Windows.Forms.ComboBox
        Me.Label74 = New System.Windows.Forms.Label
        Me.Label73 = New System.Windows.Forms.Label
        Me.setAppTestSearch = New System.Windows.Forms.Button
        Me.setAppTestTel = New System.Windows.Forms.TextBox
        Me.Label112 = New System.Windows.Forms.Label
        Me.PagePanel = New System.Windows.Forms.Panel
        Me.picM = New System.Windows.Forms.PictureBox
        Me.picR = New System.Windows.Forms.PictureBox
        Me.picL = New System.Windows.Forms.PictureBox
        Me.lblPageText = New System.Windows.Forms.Label
        Me.lblPagePic = New System.Windows.Forms.PictureBox
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.setSysStartup = New System.Windows.Forms.CheckBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.grdDialing = New System.Windows.Forms.DataGridView
        Me.verGrid = New System.Windows.Forms.DataGridView
        Me.verCopy = New System.Windows.Forms.Button
        Me.Label16 = New System.Windows.Forms.Label
        Me.logEnabled = New System.Windows.Forms.CheckBox
        Me.logCopy = New System.Windows.Forms.Button
        Me.logGrid = New System.Windows.Forms.DataGridView
        Me.setDeviceAddress = New System.Windows.Forms.TextBox
        Me.Label30 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.setOutboundAction = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.setDialTapi = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.setDialValidStart = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.setDialValidMax = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.setDialValidMin = New System.Windows.Forms.TextBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.pnlCRMTest = New System.Windows.Forms.Panel
        Me.pnlCRMOptions = New System.Windows.Forms.Panel
        Me.setAppName = New System.Windows.Forms.TextBox
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label29 = New System.Windows.Forms.Label
        Me.logDevices = New System.Windows.Forms.DataGridView
        Me.DataGridViewImageColumn5 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn12 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn11 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewImageColumn3 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn8 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label31 = New System.Windows.Forms.Label
        Me.btnDelete = New System.Windows.Forms.Button
        Me.setDialAppExport = New System.Windows.Forms.Button
        Me.dlgExport = New System.Windows.Forms.SaveFileDialog
        Me.dlgImport = New System.Windows.Forms.OpenFileDialog
        Me.setPreviewCall = New System.Windows.Forms.CheckBox
        Me.Label34 = New System.Windows.Forms.Label
        Me.Label35 = New System.Windows.Forms.Label
        Me.btnClearHistory = New System.Windows.Forms.Button
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.NavPanel = New System.Windows.Forms.Panel
        Me.pnlTelephony = New System.Windows.Forms.Panel
        Me.pnlInterface = New System.Windows.Forms.Panel
        Me.pnlDialing = New System.Windows.Forms.Panel
        Me.pnlCRM = New System.Windows.Forms.Panel
        Me.pnlVersions = New System.Windows.Forms.Panel
        Me.pnlLog = New System.Windows.Forms.Panel
        Me.DataGridViewImageColumn2 = New System.Windows.Forms.DataGridViewImageColumn
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column6 = New System.Windows.Forms.DataGridViewImageColumn
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.setDialAppImport = New System.Windows.Forms.Button
        Me.setDialAppEdit = New System.Windows.Forms.Button
        Me.setDialAppDelete = New System.Windows.Forms.Button
        Me.setDialAppAdd = New System.Windows.Forms.Button
        Me.setDeviceMode2 = New System.Windows.Forms.RadioButton
        Me.setDeviceMode1 = New System.Windows.Forms.RadioButton
        Me.Label20 = New System.Windows.Forms.Label
        Me.setAnswerAction = New System.Windows.Forms.ComboBox
        Me.Label33 = New System.Windows.Forms.Label
        Me.setRingingAction = New System.Windows.Forms.ComboBox
        Me.Label32 = New System.Windows.Forms.Label
        Me.btnWaitingPlay = New System.Windows.Forms.Button
        Me.btnRingingPlay = New System.Windows.Forms.Button
        Me.setSoundMute = New System.Windows.Forms.CheckBox
        Me.btnWaitingLoad = New System.Windows.Forms.Button
        Me.setWaitingSound = New System.Windows.Forms.TextBox
        Me.Label41 = New System.Windows.Forms.Label
        Me.btnRingingLoad = New System.Windows.Forms.Button
        Me.setRingingSound = New System.Windows.Forms.TextBox
        Me.Label40 = New System.Windows.Forms.Label
        Me.setDialWebLink = New System.Windows.Forms.CheckBox
        Me.setDialApp = New System.Windows.Forms.CheckBox
        Me.setDialClipboard = New System.Windows.Forms.CheckBox
        Me.setServerDetect = New System.Windows.Forms.Button
        Me.setServer = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.setUserPassword = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.setUserName = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.setUserMode3 = New System.Windows.Forms.RadioButton
        Me.setUserMode2 = New System.Windows.Forms.RadioButton
        Me.setUserMode1 = New System.Windows.Forms.RadioButton
        Me.Label11 = New System.Windows.Forms.Label
        Me.setAppEnable = New System.Windows.Forms.Button
        Me.Label107 = New System.Windows.Forms.Label
        Me.setAppType = New System.Windows.Forms.ComboBox
        Me.setAppTestResult = New System.Windows.Forms.TextBox
        Me.Label106 = New System.Windows.Forms.Label
        Me.setAppTestShow = New System.Windows.Forms.Button
        Me.Label109 = New System.Windows.Forms.Label
        Me.components = New System.ComponentModel.Container()

        ' the handlers tell the controls apart by their names (sender.name)
        For Each oProperty As Reflection.PropertyInfo In GetType(frmConfig).GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
            If GetType(Control).IsAssignableFrom(oProperty.PropertyType) Then CType(oProperty.GetValue(Me, Nothing), Control).Name = oProperty.Name
        Next

        Me.SuspendLayout()
        Me.ClientSize = New System.Drawing.Size(720, 520)
        Me.MinimumSize = New System.Drawing.Size(640, 440)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.CancelButton = Me.btnCancel

        ' Delete (an add-in's entry), Save and Cancel
        Me.Panel4.SetBounds(0, 480, 720, 40)
        Me.Panel4.Dock = DockStyle.Bottom
        Place(Me.Panel4, Me.btnDelete, 10, 8, 90, "&Delete")
        Place(Me.Panel4, Me.btnSave, 530, 8, 85, "&Save")
        Place(Me.Panel4, Me.btnCancel, 625, 8, 85, "Cancel")
        Me.btnSave.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnCancel.Anchor = Me.btnSave.Anchor
        Me.btnDelete.Visible = False

        ' the navigation and the page with its heading
        Me.SplitContainer1.SetBounds(0, 0, 720, 480)
        Me.SplitContainer1.Dock = DockStyle.Fill
        Me.SplitContainer1.FixedPanel = FixedPanel.Panel1
        Me.SplitContainer1.SplitterDistance = 170
        Me.NavPanel.Dock = DockStyle.Fill
        Me.NavPanel.AutoScroll = True
        Me.NavPanel.BackColor = SystemColors.Window
        Me.SplitContainer1.Panel1.Controls.Add(Me.NavPanel)
        Me.PagePanel.Dock = DockStyle.Fill
        Me.SplitContainer1.Panel2.Controls.Add(Me.PagePanel)
        Me.Panel3.Dock = DockStyle.Top
        Me.Panel3.Height = 34
        Place(Me.Panel3, Me.lblPagePic, 8, 9)
        Me.lblPagePic.Size = New System.Drawing.Size(16, 16)
        Me.lblPagePic.SizeMode = PictureBoxSizeMode.Zoom
        Place(Me.Panel3, Me.lblPageText, 30, 9)
        Me.lblPageText.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel3)
        For Each pnl As Panel In New Panel() {pnlTelephony, pnlMobility, pnlInterface, pnlDialing, pnlRecording, pnlSocial, pnlEvents, pnlCRM, pnlVersions, pnlLog}
            pnl.Dock = DockStyle.Fill
            pnl.AutoScroll = True
            pnl.Visible = False
            Me.PagePanel.Controls.Add(pnl)
        Next

        ' Telephony: the UC device (pnlDevUC; pnldevOther holds another device type's page)
        Me.pnlDevUC.SetBounds(0, 0, 520, 305)
        Me.pnldevOther.SetBounds(0, 0, 520, 305)
        Me.pnlTelephony.Controls.Add(Me.pnlDevUC)
        Me.pnlTelephony.Controls.Add(Me.pnldevOther)
        Field(Me.pnlDevUC, Me.Label4, "Server:", Me.setServer, 8, 200)
        Place(Me.pnlDevUC, Me.setServerDetect, 360, 7, 80, "De&tect")
        Field(Me.pnlDevUC, Me.Label30, "Device:", Me.setDeviceAddress, 36, 120)
        Field(Me.pnlDevUC, Me.Label66, "Ringing devices:", Me.setRingingExts, 64, 200)
        Place(Me.pnlDevUC, Me.setSoftphone, 150, 93, 0, "Use the softphone")
        Place(Me.pnlDevUC, Me.setSoftphoneConfigure, 360, 91, 80, "Configure...")
        Me.setSoftphoneConfigure.Enabled = False
        Field(Me.pnlDevUC, Me.Label11, "Log on:", Me.pnlUserMode, 122, 330)
        Me.pnlUserMode.Height = 124
        Place(Me.pnlUserMode, Me.setUserMode1, 0, 0, 0, "As the Windows user")
        Place(Me.pnlUserMode, Me.setUserMode2, 0, 22, 0, "With a user name and password")
        Place(Me.pnlUserMode, Me.setUserMode3, 0, 44, 0, "Without logging on")
        Place(Me.pnlUserMode, Me.Label7, 20, 73, 0, "User name:")
        Place(Me.pnlUserMode, Me.setUserName, 110, 70, 150)
        Place(Me.pnlUserMode, Me.Label5, 20, 101, 0, "Password:")
        Place(Me.pnlUserMode, Me.setUserPassword, 110, 98, 150)
        Me.setUserPassword.UseSystemPasswordChar = True
        Field(Me.pnlDevUC, Me.Label73, "Keyboard when active:", Me.setKbActive, 250, 200)
        Field(Me.pnlDevUC, Me.Label74, "Keyboard layout:", Me.setKbLayout, 278, 200)
        Place(Me.pnlTelephony, Me.Label20, 10, 313, 0, "Keep the devices for:")
        Place(Me.pnlTelephony, Me.setDeviceMode1, 150, 311, 0, "This computer")
        Place(Me.pnlTelephony, Me.setDeviceMode2, 290, 311, 0, "This user")
        Field(Me.pnlTelephony, Me.lMode, "Licence:", Me.cmbMode, 338, 200)

        ' Mobility: two more UC devices
        Place(Me.pnlMobility, Me.mobEnable, 10, 10, 0, "Use a mobile device")
        Field(Me.pnlMobility, Me.Label71, "    Device:", Me.mobDevice, 36, 150)
        Place(Me.pnlMobility, Me.mobSoftphone, 150, 64, 0, "Softphone")
        Place(Me.pnlMobility, Me.mobSoftphoneConfigure, 300, 61, 80, "Configure...")
        Me.mobSoftphoneConfigure.Enabled = False
        Place(Me.pnlMobility, Me.mobEnable2, 10, 100, 0, "Use a second mobile device")
        Field(Me.pnlMobility, Me.Label68, "    Device:", Me.mobDevice2, 126, 150)

        ' Interface
        Field(Me.pnlInterface, Me.Label37, "Language:", Me.cmbLanguage, 8, 200)
        Field(Me.pnlInterface, Me.Label38, "Visual style:", Me.cmbBranding, 36, 200)
        Field(Me.pnlInterface, Me.Label32, "When a call rings:", Me.setRingingAction, 64, 200)
        Field(Me.pnlInterface, Me.Label33, "When a call is answered:", Me.setAnswerAction, 92, 200)
        Field(Me.pnlInterface, Me.Label6, "When I call out:", Me.setOutboundAction, 120, 200)
        For Each cmb As ComboBox In New ComboBox() {cmbLanguage, cmbBranding, setRingingAction, setAnswerAction, setOutboundAction, setKbActive, setKbLayout, cmbMode, setAppType}
            cmb.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        Field(Me.pnlInterface, Me.Label40, "Ringing sound:", Me.setRingingSound, 154, 220)
        Place(Me.pnlInterface, Me.btnRingingLoad, 375, 153, 65, "Load...")
        Place(Me.pnlInterface, Me.btnRingingPlay, 445, 153, 55, "Play")
        Field(Me.pnlInterface, Me.Label41, "Waiting sound:", Me.setWaitingSound, 182, 220)
        Place(Me.pnlInterface, Me.btnWaitingLoad, 375, 181, 65, "Load...")
        Place(Me.pnlInterface, Me.btnWaitingPlay, 445, 181, 55, "Play")
        Field(Me.pnlInterface, Me.Label58, "Message sound:", Me.setMessageSound, 210, 220)
        Place(Me.pnlInterface, Me.btnMessageLoad, 375, 209, 65, "Load...")
        Place(Me.pnlInterface, Me.btnMessagePlay, 445, 209, 55, "Play")
        Place(Me.pnlInterface, Me.setSoundMute, 150, 238, 0, "Mute the computer while on the phone")
        Place(Me.pnlInterface, Me.setSysStartup, 10, 268, 0, "Start when I log on")
        Place(Me.pnlInterface, Me.setPreviewCall, 10, 292, 0, "Preview calls")
        Place(Me.pnlInterface, Me.setPreviewMsg, 10, 316, 0, "Preview messages")
        Place(Me.pnlInterface, Me.btnClearHints, 10, 348, 120, "Clear hints")
        Place(Me.pnlInterface, Me.btnClearRecent, 140, 348, 120, "Clear recent")
        Place(Me.pnlInterface, Me.btnClearHistory, 270, 348, 150, "Clear contact cache")

        ' Dialing: the ways of dialing and the text boxes of applications to dial from
        Place(Me.pnlDialing, Me.setDialClipboard, 10, 8, 0, "Dial numbers copied to the clipboard")
        Place(Me.pnlDialing, Me.setDialWebLink, 10, 32, 0, "Dial telephone links in web pages")
        Place(Me.pnlDialing, Me.setDialTapi, 10, 56, 0, "Dial from TAPI applications")
        Place(Me.pnlDialing, Me.setDialApp, 10, 80, 0, "Dial from these text boxes of applications:")
        Grid(Me.pnlDialing, Me.grdDialing, 104, 150, New DataGridViewColumn() {DataGridViewImageColumn6, DataGridViewTextBoxColumn13, DataGridViewTextBoxColumn14, DataGridViewTextBoxColumn15, Column14}, "Type", "Application", "Form", "Text box")
        ButtonRow(Me.pnlDialing, 260, setDialAppAdd, setDialAppEdit, setDialAppDelete, setDialAppImport, setDialAppExport)
        Field(Me.pnlDialing, Me.Label3, "Fewest digits:", Me.setDialValidMin, 298, 60)
        Field(Me.pnlDialing, Me.Label2, "Most digits:", Me.setDialValidMax, 326, 60)
        Field(Me.pnlDialing, Me.Label1, "Numbers start with:", Me.setDialValidStart, 354, 200)

        ' Recording: the applications that pause the recording
        Place(Me.pnlRecording, Me.setRecEnable, 10, 8, 0, "Show the recording buttons")
        Place(Me.pnlRecording, Me.setRecMute, 10, 32, 0, "Pause the recording while these applications are in front:")
        Grid(Me.pnlRecording, Me.grdRecording, 58, 150, New DataGridViewColumn() {Column10, Column2, Column1, Column8, Column9}, "Type", "Application", "Form", "Title")
        ButtonRow(Me.pnlRecording, 214, setRecAdd, setRecEdit, setRecDelete, setRecImport, setRecExport)
        Field(Me.pnlRecording, Me.Label51, "Resume after (s):", Me.setRecResumeDelay, 252, 60)

        ' Social networking accounts
        Place(Me.pnlSocial, Me.Label61, 10, 8, 0, "Social networking accounts:")
        Grid(Me.pnlSocial, Me.grdSocial, 30, 150, New DataGridViewColumn() {DataGridViewImageColumn8, DataGridViewTextBoxColumn19, DataGridViewTextBoxColumn20, DataGridViewTextBoxColumn21}, "Type", "User name", "State")
        ButtonRow(Me.pnlSocial, 186, setSocAdd, setSocEdit, setSocDelete)

        ' Events: applications run on call events
        Place(Me.pnlEvents, Me.Label48, 10, 8, 0, "Applications to run on call events:")
        Grid(Me.pnlEvents, Me.grdEvents, 30, 150, New DataGridViewColumn() {DataGridViewImageColumn7, DataGridViewTextBoxColumn16, DataGridViewTextBoxColumn18, DataGridViewTextBoxColumn17, Column13}, "Event", "Condition", "Application", "Parameters")
        ButtonRow(Me.pnlEvents, 186, setEventAdd, setEventEdit, setEventDelete, setEventImport, setEventExport)

        ' CRM: an add-in, its own pages (pnlCRMOptions) and a test search
        Field(Me.pnlCRM, Me.Label107, "Type:", Me.setAppType, 8, 250)
        Field(Me.pnlCRM, Me.Label28, "Name:", Me.setAppName, 36, 250)
        Place(Me.pnlCRM, Me.setAppEnable, 410, 35, 90, "S&et")
        Me.pnlCRMOptions.SetBounds(0, 66, 515, 0)
        Me.pnlCRM.Controls.Add(Me.pnlCRMOptions)
        Me.pnlCRMTest.SetBounds(0, 66, 515, 130)
        Me.pnlCRMTest.Visible = False
        Me.pnlCRM.Controls.Add(Me.pnlCRMTest)
        Field(Me.pnlCRMTest, Me.Label112, "Test with a number:", Me.setAppTestTel, 8, 150)
        Place(Me.pnlCRMTest, Me.setAppTestSearch, 310, 7, 90, "Sea&rch")
        Me.setAppTestSearch.Enabled = False
        Field(Me.pnlCRMTest, Me.Label106, "Found:", Me.setAppTestResult, 36, 350)
        Me.setAppTestResult.Multiline = True
        Me.setAppTestResult.ReadOnly = True
        Me.setAppTestResult.ScrollBars = ScrollBars.Vertical
        Me.setAppTestResult.Height = 60
        Place(Me.pnlCRMTest, Me.setAppTestShow, 150, 100, 90, "S&how")
        Me.setAppTestShow.Enabled = False

        ' Versions: the product and the files beside it
        Me.Panel5.SetBounds(0, 0, 520, 100)
        Me.pnlVersions.Controls.Add(Me.Panel5)
        Place(Me.Panel5, Me.AboutLogo, 10, 10)
        Me.AboutLogo.Size = New System.Drawing.Size(64, 64)
        Me.AboutLogo.SizeMode = PictureBoxSizeMode.Zoom
        Place(Me.Panel5, Me.lProduct, 90, 10)
        Me.lProduct.Font = Me.lblPageText.Font
        Place(Me.Panel5, Me.lVersion, 90, 32)
        Place(Me.Panel5, Me.verUrl, 90, 54)
        Me.verUrl.AutoSize = True
        Place(Me.Panel5, Me.lCopyright, 90, 76)
        Grid(Me.pnlVersions, Me.verGrid, 104, 220, New DataGridViewColumn() {DataGridViewImageColumn1, DataGridViewTextBoxColumn1, DataGridViewTextBoxColumn2, DataGridViewTextBoxColumn3}, "File", "Version", "Date")
        Place(Me.pnlVersions, Me.verCopy, 10, 330, 80, "&Copy")

        ' Log: each account's state and its log
        Place(Me.pnlLog, Me.logEnabled, 10, 8, 0, "Logging")
        Grid(Me.pnlLog, Me.logDevices, 32, 100, New DataGridViewColumn() {DataGridViewImageColumn5, DataGridViewTextBoxColumn12, DataGridViewTextBoxColumn11, Column11}, "Account", "Type", "State")
        Grid(Me.pnlLog, Me.logGrid, 138, 186, New DataGridViewColumn() {DataGridViewImageColumn3, DataGridViewTextBoxColumn7, DataGridViewTextBoxColumn8, DataGridViewTextBoxColumn9}, "Time", "Account", "Log")
        Place(Me.pnlLog, Me.logCopy, 10, 330, 80, "&Copy")

        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel4)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>Puts a control on its parent at x, y, with a width (0: its own) and a text.</summary>
    Private Sub Place(ByVal oParent As Control, ByVal oControl As Control, ByVal x As Integer, ByVal y As Integer, Optional ByVal iWidth As Integer = 0, Optional ByVal sText As String = Nothing)
        oControl.Location = New System.Drawing.Point(x, y)
        If iWidth > 0 Then oControl.Width = iWidth
        If sText IsNot Nothing Then oControl.Text = sText
        If TypeOf oControl Is Label OrElse TypeOf oControl Is CheckBox OrElse TypeOf oControl Is RadioButton Then oControl.AutoSize = True
        oParent.Controls.Add(oControl)
    End Sub

    ''' <summary>A field with its label at the left.</summary>
    Private Sub Field(ByVal oParent As Control, ByVal oLabel As Label, ByVal sLabel As String, ByVal oControl As Control, ByVal y As Integer, ByVal iWidth As Integer)
        Place(oParent, oLabel, 10, y + 3, 0, sLabel)
        Place(oParent, oControl, 150, y, iWidth)
    End Sub

    ''' <summary>A read-only list of rows: a picture column, then the headed text columns.</summary>
    Private Sub Grid(ByVal oParent As Control, ByVal oGrid As DataGridView, ByVal y As Integer, ByVal iHeight As Integer, ByVal oColumns() As DataGridViewColumn, ByVal ParamArray sHeadings() As String)
        Place(oParent, oGrid, 10, y, 500)
        oGrid.Height = iHeight
        oGrid.AllowUserToAddRows = False
        oGrid.AllowUserToDeleteRows = False
        oGrid.ReadOnly = True
        oGrid.RowHeadersVisible = False
        oGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        oGrid.MultiSelect = False
        oGrid.BackgroundColor = SystemColors.Window
        oGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        oColumns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        oColumns(0).Width = 24
        For i As Integer = 1 To oColumns.Length - 1
            oColumns(i).HeaderText = sHeadings(i - 1)
        Next
        oGrid.Columns.AddRange(oColumns)
    End Sub

    ''' <summary>The buttons under a list: Add, Edit, Delete, Import, Export.</summary>
    Private Sub ButtonRow(ByVal oParent As Control, ByVal y As Integer, ByVal ParamArray oButtons() As Button)
        Dim sTexts() As String = {"&Add...", "&Edit...", "&Delete", "&Import...", "E&xport..."}
        For i As Integer = 0 To oButtons.Length - 1
            Place(oParent, oButtons(i), 10 + i * 85, y, 80, sTexts(i))
            oButtons(i).Enabled = (i = 0 OrElse i = 3)
        Next
    End Sub
End Class
