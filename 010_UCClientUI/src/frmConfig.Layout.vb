''' <summary>The settings dialog's controls. (Issue 8 lays them out.)</summary>
Partial Class frmConfig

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
        Me.Controls.Add(Me.btnClearHints)
        Me.Controls.Add(Me.btnClearRecent)
        Me.Controls.Add(Me.Label37)
        Me.Controls.Add(Me.cmbLanguage)
        Me.Controls.Add(Me.Label38)
        Me.Controls.Add(Me.cmbBranding)
        Me.Controls.Add(Me.Label39)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.lVersion)
        Me.Controls.Add(Me.Label42)
        Me.Controls.Add(Me.lProduct)
        Me.Controls.Add(Me.verUrl)
        Me.Controls.Add(Me.AboutLogo)
        Me.Controls.Add(Me.lCopyright)
        Me.Controls.Add(Me.pnlDevUC)
        Me.Controls.Add(Me.pnldevOther)
        Me.Controls.Add(Me.Panel6)
        Me.Controls.Add(Me.Label43)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label44)
        Me.Controls.Add(Me.Label45)
        Me.Controls.Add(Me.Panel7)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Controls.Add(Me.Label46)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.TextBox7)
        Me.Controls.Add(Me.Label55)
        Me.Controls.Add(Me.Label54)
        Me.Controls.Add(Me.TableLayoutPanel4)
        Me.Controls.Add(Me.Label56)
        Me.Controls.Add(Me.TextBox8)
        Me.Controls.Add(Me.RadioButton7)
        Me.Controls.Add(Me.RadioButton6)
        Me.Controls.Add(Me.Panel10)
        Me.Controls.Add(Me.pnlUserMode)
        Me.Controls.Add(Me.cmbMode)
        Me.Controls.Add(Me.lMode)
        Me.Controls.Add(Me.pnlRecording)
        Me.Controls.Add(Me.setRecExport)
        Me.Controls.Add(Me.Label47)
        Me.Controls.Add(Me.Label49)
        Me.Controls.Add(Me.Label50)
        Me.Controls.Add(Me.setRecResumeDelay)
        Me.Controls.Add(Me.Label51)
        Me.Controls.Add(Me.Label52)
        Me.Controls.Add(Me.Label53)
        Me.Controls.Add(Me.Label57)
        Me.Controls.Add(Me.grdRecording)
        Me.Controls.Add(Me.setRecImport)
        Me.Controls.Add(Me.setRecEdit)
        Me.Controls.Add(Me.setRecDelete)
        Me.Controls.Add(Me.setRecAdd)
        Me.Controls.Add(Me.setRecEnable)
        Me.Controls.Add(Me.setRecMute)
        Me.Controls.Add(Me.pnlEvents)
        Me.Controls.Add(Me.setEventExport)
        Me.Controls.Add(Me.Label48)
        Me.Controls.Add(Me.Label62)
        Me.Controls.Add(Me.Label63)
        Me.Controls.Add(Me.grdEvents)
        Me.Controls.Add(Me.setEventImport)
        Me.Controls.Add(Me.setEventEdit)
        Me.Controls.Add(Me.setEventDelete)
        Me.Controls.Add(Me.setEventAdd)
        Me.Controls.Add(Me.pnlSocial)
        Me.Controls.Add(Me.Label61)
        Me.Controls.Add(Me.grdSocial)
        Me.Controls.Add(Me.setSocEdit)
        Me.Controls.Add(Me.setSocDelete)
        Me.Controls.Add(Me.setSocAdd)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label36)
        Me.Controls.Add(Me.btnMessagePlay)
        Me.Controls.Add(Me.btnMessageLoad)
        Me.Controls.Add(Me.setMessageSound)
        Me.Controls.Add(Me.Label58)
        Me.Controls.Add(Me.setPreviewMsg)
        Me.Controls.Add(Me.pnlNet35)
        Me.Controls.Add(Me.Label59)
        Me.Controls.Add(Me.Label60)
        Me.Controls.Add(Me.pnlMessage1)
        Me.Controls.Add(Me.pnlMessages1b)
        Me.Controls.Add(Me.pnlOperator)
        Me.Controls.Add(Me.setRingingExts)
        Me.Controls.Add(Me.Label66)
        Me.Controls.Add(Me.Label64)
        Me.Controls.Add(Me.Label65)
        Me.Controls.Add(Me.pnlMobility)
        Me.Controls.Add(Me.Panel12)
        Me.Controls.Add(Me.mobDevice)
        Me.Controls.Add(Me.Label71)
        Me.Controls.Add(Me.mobEnable)
        Me.Controls.Add(Me.mobEnable2)
        Me.Controls.Add(Me.Panel8)
        Me.Controls.Add(Me.Label67)
        Me.Controls.Add(Me.mobDevice2)
        Me.Controls.Add(Me.Label68)
        Me.Controls.Add(Me.Label69)
        Me.Controls.Add(Me.setSoftphoneConfigure)
        Me.Controls.Add(Me.setSoftphone)
        Me.Controls.Add(Me.mobSoftphoneConfigure)
        Me.Controls.Add(Me.mobSoftphone)
        Me.Controls.Add(Me.Label70)
        Me.Controls.Add(Me.Label72)
        Me.Controls.Add(Me.setKbLayout)
        Me.Controls.Add(Me.setKbActive)
        Me.Controls.Add(Me.Label74)
        Me.Controls.Add(Me.Label73)
        Me.Controls.Add(Me.setAppTestSearch)
        Me.Controls.Add(Me.setAppTestTel)
        Me.Controls.Add(Me.Label112)
        Me.Controls.Add(Me.PagePanel)
        Me.Controls.Add(Me.picM)
        Me.Controls.Add(Me.picR)
        Me.Controls.Add(Me.picL)
        Me.Controls.Add(Me.lblPageText)
        Me.Controls.Add(Me.lblPagePic)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.setSysStartup)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.grdDialing)
        Me.Controls.Add(Me.verGrid)
        Me.Controls.Add(Me.verCopy)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.logEnabled)
        Me.Controls.Add(Me.logCopy)
        Me.Controls.Add(Me.logGrid)
        Me.Controls.Add(Me.setDeviceAddress)
        Me.Controls.Add(Me.Label30)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.setOutboundAction)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.Label22)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.Label21)
        Me.Controls.Add(Me.setDialTapi)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.setDialValidStart)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.setDialValidMax)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.setDialValidMin)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.Label27)
        Me.Controls.Add(Me.pnlCRMTest)
        Me.Controls.Add(Me.pnlCRMOptions)
        Me.Controls.Add(Me.setAppName)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.Label29)
        Me.Controls.Add(Me.logDevices)
        Me.Controls.Add(Me.Label31)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.setDialAppExport)
        Me.Controls.Add(Me.setPreviewCall)
        Me.Controls.Add(Me.Label34)
        Me.Controls.Add(Me.Label35)
        Me.Controls.Add(Me.btnClearHistory)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.NavPanel)
        Me.Controls.Add(Me.pnlTelephony)
        Me.Controls.Add(Me.pnlInterface)
        Me.Controls.Add(Me.pnlDialing)
        Me.Controls.Add(Me.pnlCRM)
        Me.Controls.Add(Me.pnlVersions)
        Me.Controls.Add(Me.pnlLog)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.setDialAppImport)
        Me.Controls.Add(Me.setDialAppEdit)
        Me.Controls.Add(Me.setDialAppDelete)
        Me.Controls.Add(Me.setDialAppAdd)
        Me.Controls.Add(Me.setDeviceMode2)
        Me.Controls.Add(Me.setDeviceMode1)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.setAnswerAction)
        Me.Controls.Add(Me.Label33)
        Me.Controls.Add(Me.setRingingAction)
        Me.Controls.Add(Me.Label32)
        Me.Controls.Add(Me.btnWaitingPlay)
        Me.Controls.Add(Me.btnRingingPlay)
        Me.Controls.Add(Me.setSoundMute)
        Me.Controls.Add(Me.btnWaitingLoad)
        Me.Controls.Add(Me.setWaitingSound)
        Me.Controls.Add(Me.Label41)
        Me.Controls.Add(Me.btnRingingLoad)
        Me.Controls.Add(Me.setRingingSound)
        Me.Controls.Add(Me.Label40)
        Me.Controls.Add(Me.setDialWebLink)
        Me.Controls.Add(Me.setDialApp)
        Me.Controls.Add(Me.setDialClipboard)
        Me.Controls.Add(Me.setServerDetect)
        Me.Controls.Add(Me.setServer)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.setUserPassword)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.setUserName)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.setUserMode3)
        Me.Controls.Add(Me.setUserMode2)
        Me.Controls.Add(Me.setUserMode1)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.setAppEnable)
        Me.Controls.Add(Me.Label107)
        Me.Controls.Add(Me.setAppType)
        Me.Controls.Add(Me.setAppTestResult)
        Me.Controls.Add(Me.Label106)
        Me.Controls.Add(Me.setAppTestShow)
        Me.Controls.Add(Me.Label109)
    End Sub

    ''' <summary>Shows the dialog on the settings and returns them, changed, when it is saved.</summary>
    Public Function AttemptConfigure(ByVal sPage As String, ByVal xConfig As dbPacket) As dbResult
        m_Config = xConfig.Clone()
        ShowDialog()
        Return m_Result
    End Function
End Class
