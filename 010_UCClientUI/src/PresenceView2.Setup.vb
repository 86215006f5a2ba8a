Imports UCClient

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

    Public ExtendedSupport As Boolean = True
    Public SizeMode As TileSizeMode = TileSizeMode.FitText
    Public AutoWidth As Boolean = True
    Public ShowDuration As Integer = 2
    Public CustomImages As Boolean = False
    Public ShowActions As Boolean = False
    Public ContextDrag As Boolean = True

    Private m_SearchText As String = ""
    Private m_PageIds As String = ""
    Private m_DragTarget As String = ""
    Private m_OperatorMode As Boolean = False
    Private TileHeight As Integer = 38
    Private m_SecondOffset As Integer = 20

    Private m_ActionTel As String = ""
    Private m_CustomIds As String = ""
    Private m_FirstParty As Boolean = False
    Private m_TileWidth As Integer = 160

    Private m_ImageList1 As New ImageList
    Private m_ImageList2 As New ImageList
    Private m_Group As String = ""
    Private m_Sort As String = "colShortName"
    Private m_Fields As String = ""
    Private m_NoRedraw As Boolean = False
    Private m_Cols As Integer = 0
    Private m_Page As Integer = 0
    Private m_LastDdi As String = ""
    Private m_LastDdiId As String = ""
    Private m_Config As New dbPacket
    Private m_NameOffset As Integer = 25

    Private Sub PresenceView_Disposed() Handles Me.Disposed
        On Error GoTo oops

        If m_Devices IsNot Nothing Then m_Devices.Dispose()
        m_Devices = Nothing
        If IsDisposed Then m_Device = Nothing

        If m_ImageList1.Images.Count = 0 OrElse m_ImageList1.Tag & "" = "CUSTOM" Then
            m_ImageList1.Dispose()
            m_ImageList1 = New System.Windows.Forms.ImageList
            m_ImageList1.Tag = "CUSTOM"
            m_ImageList1.ImageSize = New System.Drawing.Size(16, 16)
            m_ImageList1.ColorDepth = ColorDepth.Depth32Bit
        End If
        If m_ImageList2.Images.Count = 0 OrElse m_ImageList2.Tag & "" = "CUSTOM" Then
            m_ImageList2.Dispose()
            m_ImageList2 = New System.Windows.Forms.ImageList
            m_ImageList2.Tag = "CUSTOM"
            m_ImageList2.ImageSize = New System.Drawing.Size(32, 32)
            m_ImageList2.ColorDepth = ColorDepth.Depth32Bit
        End If
        If IsDisposed Then
            m_ImageList1.Dispose()
            m_ImageList2.Dispose()
        End If

        Exit Sub
oops:
        Call DealError(String.Concat(Err.Description, " @ PresenceView.PresenceView_Disposed"))
        Resume Next
    End Sub

    Public Sub Sort(ByVal sColumn As String, ByVal bBlankAtEnd As Boolean)
        On Error GoTo oops

        If UCase$(Microsoft.VisualBasic.Left(sColumn, 3)) = "COL" Then sColumn = Mid$(sColumn, 4)
        sColumn = UCase$(sColumn)
        If sColumn = "SHORTNAME" Then sColumn = "TEL"
        If sColumn = "CURRENTTEL" Then sColumn = "TEL"
        ListView1.ListViewItemSorter = New PresenceComparer(sColumn, bBlankAtEnd)
        ListView1.Sorting = SortOrder.Ascending
        ListView1.Sort()

        Exit Sub
oops:
        Call DealError(Err.Description & "  @  " & "PresenceView.Sort")
        Resume Next
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        colState.Tag = "State" : colDirectionState.Tag = "DirectionState" : colUserState.Tag = "UserState" : colAgentState.Tag = "AgentState"
        colDND.Tag = "DndState" : colForward.Tag = "ForwardState" : colMessageState.Tag = "MessageState"

    End Sub

    Sub Translate()
        On Error GoTo oops

        Toolbar.RightToLeft = gTranslate.RightToLeft
        ListView1.RightToLeft = gTranslate.RightToLeft
        ListView1.RightToLeftLayout = CBool(gTranslate.RightToLeft)

        ' Translate Lookup table must come BEFORE translating data from the DB.
        For n = 0 To ListView1.Columns.Count - 1
            ListView1.Columns(n).Text = gTranslate.Translate(ListView1.Columns(n).Text)
        Next
        gTranslate.TranslateControl(mnuContext)

        Exit Sub
oops:
        Call DealError(Err.Description & "  @  " & "PresenceView.Translate")
        Resume Next
    End Sub

    Private Sub RedrawActions(ByVal sLocalState As String, ByVal xOther As dbPacket, Optional ByVal bTransfer As Boolean = False)
        On Error GoTo oops

        Dim sShortName As String = xOther.Value("ShortName")
        Dim sOtherState As String = xOther.Value("State")
        Dim N As Integer

        mnuMakeCall.Enabled = True

        mnuVM.Visible = IsTrue(m_Caps.Value("VoiceMail"))
        mnuAddPage.Visible = (m_Page = 0) And Not bTransfer
        mnuRemove.Visible = (m_Page <> 0) And Not bTransfer
        mnuAddPage.DropDownItems.Clear()
        N = -1
        For Each O As ToolStripItem In Toolbar.Items
            N = N + 1
            If O Is tsAll Then
                '// Skip
            ElseIf O.Tag Is Nothing Then
                '// Skip
            Else
                Dim mnuItem As ToolStripItem = mnuAddPage.DropDownItems.Add(O.Text, O.Image, New System.EventHandler(AddressOf Me.mnuPage_Click))
                mnuItem.Tag = N
                mnuItem = Nothing
            End If
        Next
        mnuAddPage.DropDownItems.Add(mnuNewPage)

        m_ActionTel = xOther.Value("CurrentTel", xOther.Value("ShortName"))
        mnuDeflect.Visible = False
        If m_DeviceT IsNot Nothing Then
            If Len(m_DeviceT.GetConnectionId("RINGING")) > 0 Then
                '// Consult is not possible on other ringing calls
                sLocalState = "RINGING"
            End If
        End If
        If sOtherState = "RINGING" Then
            mnuDeflect.Text = UCClientUi.Translate("Pickup", False, "", "")
            mnuDeflect.Tag = "Pickup"
            mnuDeflect.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Pickup", "1")) And Not bTransfer
            If gSession IsNot Nothing Then mnuDeflect.Enabled = gSession.HasPolicy("Pickup")
        ElseIf sLocalState = "RINGING" Then
            mnuDeflect.Text = UCClientUi.Translate("Deflect", False, "", "")
            mnuDeflect.Tag = "Deflect"
            mnuDeflect.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Deflect", "1"))
        End If

        '// Don't allow VM transfer during a consult
        If m_DeviceT IsNot Nothing Then
            If Len(m_DeviceT.GetConnectionId("CONNECTED")) > 0 Then
                sLocalState = "OFFHOOK"
            End If
            If Len(m_DeviceT.GetConnectionId("HELDXFER")) > 0 Then
                sLocalState = "HELD"
            End If
        End If

        If sLocalState = "HELD" Or sLocalState = "OFFHOOK" Then
            mnuMakeCall.Text = UCClientUi.Translate("Consult", False, "", "")
            mnuMakeCall.Tag = "Consult"
            mnuTransfer.Enabled = True
            '// Allow VM transfer only if we are on the phone
        Else
            mnuMakeCall.Text = UCClientUi.Translate("Make call", False, "", "")
            mnuMakeCall.Tag = "MakeCall"
            mnuTransfer.Enabled = False
        End If

        mnuVM.Enabled = mnuTransfer.Enabled

        '// Can't do history on a federated name
        mnuHistory.Enabled = Len(xOther.Value("Federation\Domain")) = 0

        mnuTransfer.Tag = "Transfer"
        mnuSendMsg.Tag = "SendMsg"
        mnuShowMap.Visible = mnuHistory.Enabled And Len(xOther.Value("Location\LatLong")) > 0
        If gSession IsNot Nothing Then
            mnuMakeCall.Visible = gSession.HasPolicy("Control")
            mnuTransfer.Visible = gSession.HasPolicy("Control") And IsTrue(m_Caps.Value("BlindTransfer", "1"))
            mnuSendMsg.Visible = gSession.HasPolicy("Messaging") And ExtendedSupport And (gSession.User IsNot Nothing) And Not bTransfer
            mnuHistory.Visible = mnuHistory.Enabled And gSession.HasPolicy("OtherHistory") And ExtendedSupport And (gSession.User IsNot Nothing) And Not bTransfer
            If IsTrue(xOther.Value("Privacy")) Then mnuHistory.Visible = False
        End If
        mnuSendSms.Tag = "SendSms"
        mnuSendSms.Visible = mnuSendMsg.Available And Len(xOther.Value("Mobile")) > 0
        tsProfile.Tag = "Profile"
        tsProfile.Visible = UCase(xOther.Value("Type")) = "USER" And Not bTransfer
        mnuHistory.Tag = "History"

        ToolStripSeparator1.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Forward", "1")) And Not bTransfer
        ToolStripSeparator2.Visible = Not bTransfer
        tsForward.Tag = "FORWARD"
        tsDND.Tag = "DND"
        If Len(xOther.Value("ForwardState", )) > 0 And UCase(xOther.Value("ForwardState")) <> "OFF" Then
            tsForward.Visible = False
            tsDND.Visible = False
            tsForwardCancel.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Forward", "1")) And Not bTransfer
            tsForwardCancel.Text = QT("&Cancel Forward", True, "", "")
            tsForwardCancel.Tag = "FORWARDCANCEL"
        ElseIf IsTrue(xOther.Value("DNDState", "OFF")) Then
            tsForward.Visible = False
            tsDND.Visible = False
            tsForwardCancel.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Dnd", "1")) And Not bTransfer
            tsForwardCancel.Text = QT("&Cancel Do Not Disturb", True, "", "")
            tsForwardCancel.Tag = "DNDCANCEL"
        Else
            tsForward.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Forward", "1")) And Not bTransfer
            tsDND.Visible = (m_FirstParty = False) And IsTrue(m_Caps.Value("Dnd", "1")) And Not bTransfer
            tsForwardCancel.Visible = False
        End If

        Exit Sub
oops:
        Call DealError(Err.Description & "  @  " & "PresenceView.RedrawActions")
        Resume Next
    End Sub

End Class
