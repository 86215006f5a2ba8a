Imports UCClient
Imports UCClient.Interfaces

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

    Public Sub Initialize(ByVal _Device As IDevice, ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)
        On Error GoTo failed
        m_Device = _Device
        m_DeviceT = _Device
        Initialize(sEntityType, Filter, sPictureType)
        Exit Sub
failed:
        DealError(Err.Description & "  @  PresenceView.Initialize2")
        Resume Next
    End Sub

    Private Sub PresenceView2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo failed
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.Load")
        Resume Next
    End Sub

    Public Property ToolbarVisible() As Boolean
        Get
            Return Toolbar.Visible
        End Get
        Set(ByVal Value As Boolean)
            On Error GoTo failed
            Toolbar.Visible = Value
            If Value = True Then
                ListView1.Top = Toolbar.Bottom
                ListView1.Height = Me.Height - Toolbar.Bottom
            Else
                ListView1.Top = 0
                ListView1.Height = Me.Height
            End If
            Exit Property
failed:
            DealError(Err.Description & "  @  PresenceView.ToolbarVisible(Set)")
            Resume Next
        End Set
    End Property

    Public Sub AddPage(ByVal xPage As dbPacket)
        On Error GoTo failed
        Dim tsP As ToolStripButton
        If IsTrue(xPage.Value("All")) Then
            tsAll.Tag = xPage
        Else
            tsP = New ToolStripButton
            tsP.Text = xPage.Value("Label")
            tsP.ToolTipText = tsP.Text
            tsP.BackColor = Toolbar.BackColor
            tsP.ImageAlign = ContentAlignment.MiddleLeft
            tsP.Tag = xPage.Clone("Page")
            tsP.DoubleClickEnabled = True
            Toolbar.Items.Insert(Toolbar.Items.Count - 2, tsP)
            Toolbar_Resize(Nothing, Nothing)
            AddHandler tsP.Click, AddressOf tsPage_Click
            AddHandler tsP.DoubleClick, AddressOf tsPage_DoubleClick
        End If
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.AddPage")
        Resume Next
    End Sub

    Public Sub Reinitialize()
        On Error GoTo failed

        BeginInvoke(New InitializeDev_Delegate(AddressOf Initialize), m_Device, m_EntityType, m_Filter, IIf(m_OperatorMode, "Operator", m_PictureType))
        Exit Sub
failed:
        DealError(Err.Description & "  @  PresenceView.Reinitialize")
        Resume Next
    End Sub

    Public Sub Initialize(ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)
        On Error GoTo failed

        Dim sF As String = ""
        If gSession Is Nothing Then Exit Sub

        PresenceView_Disposed()

        If Filter Is Nothing Then Filter = New dbFilter
        If Len(sPictureType) = 0 Then sPictureType = "STATE"

        If Touch Then
            Toolbar.Font = New Font(Toolbar.Font.FontFamily, 12)
            Toolbar.Height = 29
            ListView1.Top = Toolbar.Bottom
            ListView1.Height = Me.Height - ListView1.Top
            mnuContext.Font = Toolbar.Font
        End If

        Translate()
        tsAll.Text = QT("All extensions")

        If m_Device IsNot Nothing Then
            m_Caps = m_Device.GetProperty("Capabilities")
            If m_Caps IsNot Nothing Then If IsTrue(m_Caps.Value("FirstParty")) Then m_FirstParty = True
        End If

        m_PictureType = UCase(sPictureType)
        m_OperatorMode = (m_PictureType = "OPERATOR" Or m_PictureType = "ALL")
        If m_OperatorMode Then
            m_PictureType = "State,UserState,AgentState,DirectionState,MessageState,ForwardState,DndState,Location,AbsenceText,ContactState,Hide,Privacy"
            ChangeView(View.Tile)
            m_ImageList2.ImageSize = New Size(36, TileHeight)
            m_ImageList2.ColorDepth = ColorDepth.Depth32Bit
        End If

        m_Font1 = New Font(Me.Font, FontStyle.Regular)
        m_Font1B = New Font(Me.Font, FontStyle.Bold)
        m_Font2 = New Font(Me.Font.FontFamily, Me.Font.Size - 1)
        ListView1.TileSize = New Size(InitialWidth, TileHeight)

        ListView1.OwnerDraw = m_OperatorMode

        Select Case UCase(sEntityType)
            Case "DEVICE"
                sF = "Id,ShortName,Name,Department," & m_PictureType

            Case "EXTENSION"
                sF = "Id,ShortName,Name,Department," & m_PictureType
                sEntityType = "DEVICE"
                Filter.Value("ClassType") = "DE"

            Case "USER"
                sF = "Id,ShortName,Name,Department,CurrentTel," & m_PictureType

            Case "CUSTOM"
            Case Else
                For Each sT As String In sEntityType.Split(",")
                    Filter.AppendValues("ClassType=" & sT)
                Next
                sEntityType = "DEVICE"
        End Select

        m_Fields = sF
        If m_ImageList1.Tag & "" = "CUSTOM" Then
            ListView1.SmallImageList = m_ImageList1
            ListView1.LargeImageList = m_ImageList2
            ListView1.StateImageList = m_ImageList1
        End If
        ListView1.Items.Clear()

        m_EntityType = sEntityType
        m_Filter = Filter
        m_NoRedraw = True

        If UCase(sEntityType) = "CUSTOM" Then
            For Each sItem As String In m_CustomIds.Split(",")
                If Len(sItem) = 0 Then Continue For
                AddPeer(sItem)
            Next
        ElseIf m_FirstParty = True Or InStr(Command(), "Demo1", CompareMethod.Text) Then
            Dim peers As dbPacket = m_Device.GetPeers(New dbFilter("PeerType", sEntityType))
            Dim device As dbPacket
            m_CustomIds = ""
            For Each device In peers.SubPackets
                AddPeer(device.Id)
            Next
        Else
            If Len(sF) = 0 Then sF = "All"

            Dim Fields As New dbFields(sF)
            Fields.Add("sp_Federation_Domain", "''")
            Fields.Add("Mobile", "")
            m_Devices = gSession.dbGetEntities(sEntityType, Filter, Fields, True)
            If m_Devices IsNot Nothing Then
                For Each Entity As dbPacket In m_Devices
                    Devices_Added(Entity.Id, Entity)
                Next
            End If
        End If

        RingTimer.AttachEvent(AddressOf RingTimer_Tick)

        If gSession.User Is Nothing = False Then
            Dim xR As dbResult
            Dim oItem As ToolStripItem

            For i As Integer = 0 To Toolbar.Items.Count - 1
                If i > Toolbar.Items.Count - 1 Then Exit For
                oItem = Toolbar.Items(i)
                If oItem Is tsAll Then Continue For
                If oItem.Tag IsNot Nothing Then
                    Toolbar.Items.RemoveAt(i)
                    i = i - 1
                End If
            Next

            xR = gSession.dbGet("EXTRADATA", New dbFilter("EntityId=" & gSession.User.Id & ",EntityType=US,Type=OPERATORPRESENCE"))
            m_Config = xR.FirstEntity.Clone("Configuration")
            m_Sort = m_Config.Value("Sort", "ShortName")
            m_Group = m_Config.Value("Group", "Department")
            For Each xPage As dbPacket In m_Config.SubPacket("Pages", False).SubPackets("Page")
                AddPage(xPage)
            Next
        End If

        m_NoRedraw = False
        GroupAndSort(m_Group, m_Sort)
        ResizeTileWidth()
        GroupAndSort(m_Group, m_Sort)
        Exit Sub
failed:
        DealError(Err.Description & "  @  PresenceView.Initialize")
        Resume Next
    End Sub

    Public Property Configuration As dbPacket
        Get
            Return m_Config
        End Get
        Set(ByVal Value As dbPacket)
            m_Config = Value
            If m_Config Is Nothing Then m_Config = New dbPacket
        End Set
    End Property

    Public ReadOnly Property ListView
        Get
            Return ListView1
        End Get
    End Property

    Private Sub Devices_Added(ByVal sEntityId As String, ByVal Entity As dbPacket) Handles m_Devices.Added
        On Error GoTo failed
        Dim itm As ListViewItem

        If Me.InvokeRequired Then
            BeginInvoke(New Delegate_Devices_Added(AddressOf Devices_Added), sEntityId, Entity)
            Exit Sub
        End If

        If Len(m_SearchText) > 0 Then Exit Sub 'When searching, we should not update the 'standard' list. We do this in Devices_Search_Results
        If m_NoRedraw Then
        ElseIf m_Page > 0 Then 'Under a page, no live updating
            Exit Sub
        End If

        itm = New ListViewItem
        If IsTrue(Entity.Value("Hide")) Then Exit Sub

        Entity.Value("Type") = m_EntityType
        itm.Tag = Entity
        For i As Integer = 1 To ListView1.Columns.Count - 1
            itm.SubItems.Add("")
        Next
        RedrawItem(itm)
        ListView1.Items.Add(itm)

        If m_NoRedraw Then Exit Sub

        GroupAndSort(m_Group, m_Sort)

        RaiseEvent ItemChanged(Entity.Id, itm)
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.Devices_Added")
        Resume Next
    End Sub

    Private Sub Devices_Removed(ByVal sEntityId As String) Handles m_Devices.Removed
        On Error GoTo failed
        Dim xItm As ListViewItem

        If Me.InvokeRequired Then
            BeginInvoke(New Delegate_Removed(AddressOf Devices_Removed), sEntityId)
            Exit Sub
        End If

        For Each xItm In ListView1.Items
            If xItm.Tag.id = sEntityId Then
                ListView1.Items.Remove(xItm)
                Exit For
            End If
        Next
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.Devices_Removed")
        Resume Next
    End Sub

    Public Sub UpdateItem(ByVal xItem As dbPacket)
        On Error GoTo failed

        Dim xTarget As ListViewItem

        For Each xTarget In ListView1.Items
            If xTarget.Tag.id = xItem.Id Then
                CType(xTarget.Tag, dbPacket).Merge(xItem)
                RedrawItem(xTarget)
            End If
        Next
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.UpdateItem")
        Resume Next
    End Sub

    Private Sub Devices_Updated(ByVal sEntityId As String, ByVal Entity As dbPacket, ByVal sChanges As String) Handles m_Devices.Updated
        On Error GoTo failed
        Dim xItm As ListViewItem

        If Me.InvokeRequired Then
            BeginInvoke(New Delegate_ListUpdated(AddressOf Devices_Updated), sEntityId, Entity, sChanges)
            Exit Sub
        End If

        For Each xItm In ListView1.Items
            If xItm.Tag.id = sEntityId Then
                If IsTrue(Entity.Value("Hide")) Then
                    ListView1.Items.Remove(xItm)
                    Exit Sub
                End If
                RedrawItem(xItm)
                If Len(m_Group) > 0 And InStr(sChanges, m_Group) > 0 Or Len(m_Sort) > 0 And InStr(sChanges, m_Sort) > 0 Then
                    GroupAndSort(m_Group, m_Sort)
                End If
                RaiseEvent ItemChanged(sEntityId, xItm)
                Exit Sub
            End If
        Next

        Devices_Added(sEntityId, Entity) 'If not found in list, it might be added to the selection
        Exit Sub

failed:
        DealError(Err.Description & "  @  PresenceView.Devices_Updated")
        Resume Next
    End Sub

    Private Sub RingTimer_Tick(ByVal Quarter As Integer)
        On Error GoTo failed
        Dim itm As ListViewItem
        Dim curState As String

        If Me.InvokeRequired Then
            BeginInvoke(New Delegate_RingTimer_Tick(AddressOf RingTimer_Tick), Quarter)
            Exit Sub
        End If

        For Each itm In ListView1.Items
            If itm.Tag IsNot Nothing Then
                curState = ""
                curState = itm.Tag("State")
                If curState = "RINGING" Then
                    Select Case Quarter
                        Case 0
                            curState = "RINGING"
                            itm.ImageIndex = PictureIndex(itm.Tag, curState)
                        Case 1
                        Case 2
                            curState = "UNKNOWN"
                            itm.ImageIndex = PictureIndex(itm.Tag, curState)
                    End Select
                ElseIf curState = "HELD" Then
                    Select Case Quarter
                        Case 0, 2
                            curState = "HELD"
                            itm.ImageIndex = PictureIndex(itm.Tag, curState)
                        Case 1, 3
                            curState = "UNKNOWN"
                            itm.ImageIndex = PictureIndex(itm.Tag, curState)
                    End Select
                End If

                If m_OperatorMode Then
                    If itm.Tag("AltState") <> curState Then
                        itm.Tag("AltState") = curState
                        ListView1.Invalidate(itm.Bounds)
                    ElseIf ShowDuration <> 0 And itm.Tag.HasValue("LastChange") Then
                        ListView1.Invalidate(itm.Bounds)
                    End If
                End If
            End If
        Next
        Exit Sub
failed:
        DealError(Err.Description & "  @  PresenceView.RingTimer_Tick")
        Resume Next
    End Sub

    Public Sub Redraw()
        On Error GoTo failed
        Dim xItm As ListViewItem

        If m_NoRedraw Then Exit Sub

        ListView1.Groups.Clear()
        For Each xItm In ListView1.Items
            RedrawItem(xItm)
        Next
        Exit Sub
failed:
        DealError(Err.Description & " @ PresenceView.Redraw")
        Resume Next
    End Sub

    Private Sub RedrawItem(ByVal itm As ListViewItem)
        On Error GoTo failed
        Dim oItem As dbPacket = itm.Tag
        Dim oGroup As ListViewGroup = Nothing
        Dim bClass As Boolean = False
        Dim sGroupValue As String = ""
        Dim sGroupId As String
        Dim bProper As Boolean = False

        If m_NoRedraw Then Exit Sub

        If Len(m_Group) > 0 Then
            sGroupValue = oItem.Value(m_Group)
            sGroupId = sGroupValue
            If Len(sGroupValue) = 0 Then
                If UCase(m_Group) = "DEPARTMENT" Then sGroupValue = QT("(No department)")
                sGroupId = "zzz"
            End If
            Select Case UCase(m_Group)
                Case "STATE", "USERSTATE", "AGENTSTATE", "DNDSTATE", "FORWARDSTATE", "MESSAGESTATE"
                    bProper = True
                Case "DIRECTIONSTATE"
                    bProper = True
                    Select Case sGroupValue
                        Case "N" : sGroupValue = "Internal"
                        Case "O" : sGroupValue = "Outbound"
                        Case "I" : sGroupValue = "Inbound"
                    End Select
            End Select
            oGroup = ListView1.Groups.Item(sGroupId)
            If oGroup Is Nothing And ListView1.ShowGroups Then
                If bProper Then
                    oGroup = New ListViewGroup(sGroupId, QT(Proper(sGroupValue)))
                Else
                    oGroup = New ListViewGroup(sGroupId, sGroupValue)
                End If
                ListView1.Groups.Add(oGroup)
            End If
        End If

        itm.ImageIndex = PictureIndex(itm.Tag)
        itm.Text = oItem.Value("ShortName", oItem.Value("CurrentTel")) & "  " & oItem.Value("Name")
        If ListView1.View <> View.LargeIcon Then
            If oItem.Value(m_PictureType) <> oItem.Value("LastState", "@@@") Then
                oItem.Value("LastState") = oItem.Value(m_PictureType)
                oItem.Value("LastChange") = Now()
            End If
            For i As Integer = 1 To ListView1.Columns.Count - 1
                itm.SubItems(i).Text = oItem.Value(ListView1.Columns(i).Tag)
            Next

            If ListView1.View <> View.Tile Then
                itm.SubItems(0).Text = oItem.Value("ShortName", oItem.Value("CurrentTel"))
            End If
        End If
        itm.Group = oGroup
        Exit Sub
failed:
        DealError(Err.Description & " @ PresenceView.RedrawItem")
        Resume Next
    End Sub

    Friend Function PictureIndex(ByVal xItem As dbPacket, Optional ByVal sState As String = "") As Integer
        On Error GoTo failed
        Dim sKey As String
        Dim bmp16 As Bitmap = Nothing
        Dim bmp32 As Bitmap = Nothing

        If Len(sState) = 0 Then sState = xItem.Value(m_PictureType)
        sKey = m_PictureType & ":" & IIf(Len(sState) = 0, "(blank)", sState)
        If m_ImageList1.Images.ContainsKey(sKey) Then Return m_ImageList1.Images.IndexOfKey(sKey)

        Dim sFolder As String = IIf(m_PictureType = "STATE", m_EntityType, m_PictureType)
        If CustomImages Then
            If Exist(sFolder & "-" & sState & "16.png") Then
                Using img16 As Image = Image.FromFile(sFolder & "-" & sState & "16.png")
                    bmp16 = New Bitmap(img16)
                End Using
            End If
            If Exist(sFolder & "-" & sState & "32.png") Then
                Using img32 As Image = Image.FromFile(sFolder & "-" & sState & "32.png")
                    bmp32 = New Bitmap(img32)
                End Using
            End If
        End If
        If bmp16 Is Nothing Then bmp16 = EntityPicture(sFolder, sState)
        If bmp32 Is Nothing Then bmp32 = EntityPicture(sFolder, sState, 32)

        If bmp16 Is Nothing Then bmp16 = My.Resources.Blank1
        If bmp32 Is Nothing Then bmp32 = bmp16

        m_ImageList1.Images.Add(sKey, bmp16)
        m_ImageList2.Images.Add(sKey, bmp32)
        Return m_ImageList1.Images.IndexOfKey(sKey)
        Exit Function

failed:
        DealError(Err.Description & " @ PresenceView.PictureIndex")
        Resume Next
    End Function

End Class
