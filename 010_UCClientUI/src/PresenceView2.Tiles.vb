Imports UcClient

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

    Private Sub PresenceView_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles ListView1.DrawItem
        On Error GoTo Err_Handler

        Dim bshBack As Brush = Nothing
        Dim bshFore As Brush = Nothing
        Dim bshGray As Brush = Brushes.DarkGray

        Dim LineImage As Image = My.Resources.Blank1

        If e.Item Is Nothing Or e.Item.Tag Is Nothing Then
            e.DrawDefault = True
            Exit Sub
        End If

        If e.Item.Selected Then
            bshBack = New SolidBrush(SystemColors.Highlight)
            bshFore = New SolidBrush(SystemColors.HighlightText)
            bshGray = Brushes.LightGray
            e.Graphics.FillRectangle(bshBack, e.Bounds)
        Else
            bshBack = New SolidBrush(Color.FromArgb(&HFFEDF2F9))
            bshFore = New SolidBrush(ForeColor)
            e.Graphics.DrawImage(My.Resources.PresenceOps, e.Bounds)
            e.Graphics.DrawRectangle(Pens.LightBlue, e.Bounds)
        End If

        ' Get Device State
        Dim oPacket As dbPacket = CType(e.Item.Tag, dbPacket)
        Dim sState As String = CStr(oPacket.Value("State"))
        If Len(sState) = 0 Then sState = "OFFLINE"

        Dim mFont As Font = IIf(UCase(oPacket.Value("UserState", "OFFLINE")) = "OFFLINE", m_Font1, m_Font1B)

        ' Icon
        Dim mImage As Image = EntityPicture(m_EntityType, CStr(oPacket.Value("AltState", sState)), 0)

        ' Name
        Dim iNameWidth As Integer
        Dim iX, iY As Integer
        iX = e.Item.Bounds.X
        iY = e.Item.Bounds.Y
        Dim szSize As SizeF = e.Graphics.MeasureString(CStr(oPacket.Value("ShortName")), mFont, e.Item.Bounds.Width - iX - 20)
        iNameWidth = CInt(szSize.Width + 5)
        If iNameWidth > m_NameOffset Then m_NameOffset = iNameWidth

        If SizeMode = TileSizeMode.FitText Then
            ' see if we need to increase width
            szSize = e.Graphics.MeasureString(CStr(oPacket.Value("Name")), mFont, 1000)
            iNameWidth = CInt(szSize.Width + m_NameOffset + 49)
            If iNameWidth > Me.ListView1.TileSize.Width Then

                Me.ListView1.TileSize = New Size(iNameWidth, Me.ListView1.TileSize.Height)
                ForceResize()
            End If
        End If

        Dim sSecondLine As String = ""

        ' Second line text/icon
        If Len(oPacket.Value("DirectionState")) > 0 Then
            LineImage = EntityPicture("Direction", CStr(oPacket.Value("DirectionState")), 0)
            sSecondLine = CStr(oPacket.Value("ContactState"))

        ElseIf Len(oPacket.Value("ForwardState")) > 0 And UCase(oPacket.Value("ForwardState")) <> "OFF" Then
            LineImage = EntityPicture("Forward", CStr(oPacket.Value("ForwardState")), 0)
            sSecondLine = QT("Forward", False, "", "") & ": " & QT(CStr(oPacket.Value("ForwardState")), False, "", "")

        ElseIf IsTrue(oPacket.Value("DndState")) Then
            LineImage = EntityPicture("Dnd", CStr(oPacket.Value("DndState")), 0)
            sSecondLine = CStr(oPacket.Value("AbsenceText"))

        Else
            LineImage = EntityPicture("Profile", CStr(oPacket.Value("UserState")), 0)
            sSecondLine = CStr(oPacket.Value("AbsenceText"))
        End If

        ' If there's no text and there is a location; display location instead
        If Len(sSecondLine) = 0 AndAlso Len(oPacket.Value("Location\DisplayName")) > 0 Then
            sSecondLine = CStr(oPacket.Value("Location\DisplayName"))
            LineImage = My.Resources.Locate16
        End If

        ' Second line overiddes
        If oPacket.HasValue("SecondLine") Then

            LineImage = GetPicture(CStr(oPacket.Value("SecondPicture")))
            If LineImage Is Nothing Then LineImage = My.Resources.Blank1

            sSecondLine = CStr(oPacket.Value("SecondLine"))
        End If

        Dim iY2 As Integer = CInt(Math.Max((FontHeight - 16) / 2, 0))

        ' First Line
        e.Graphics.DrawImage(mImage, iX + 1, iY + iY2 + 1, mImage.Width, mImage.Height)
        e.Graphics.DrawString(CStr(oPacket.Value("ShortName")), mFont, bshFore, New Rectangle(iX + 21, iY + 3, ListView1.TileSize.Width - 23, m_SecondOffset - 3))

        If ListView1.TileSize.Width >= 80 Then
            e.Graphics.DrawString(CStr(oPacket.Value("Name")), mFont, bshFore, New Rectangle(iX + 21 + m_NameOffset, iY + 3, ListView1.TileSize.Width - 23 - m_NameOffset, m_SecondOffset - 3))
        End If

        ' Second Line
        e.Graphics.DrawString(sSecondLine, m_Font2, bshFore, New Rectangle(iX + 22, iY + m_SecondOffset, ListView1.TileSize.Width - 30, ListView1.TileSize.Height - m_SecondOffset - 5))
        e.Graphics.DrawImage(LineImage, iX + 4, iY + m_SecondOffset + iY2, 16, 16)

        ' Text Message
        If IsTrue(oPacket.Value("MessageState")) = True Then
            e.Graphics.DrawImage(My.Resources.MailOn, e.Item.Bounds.Right - 18, iY + iY2 + 1, 16, 16)
            If Val(oPacket.Value("MessageState")) > 0 Then
                szSize = e.Graphics.MeasureString(CStr(oPacket.Value("MessageState")), m_Font2, 1000)

                iNameWidth = CInt(szSize.Width)
                e.Graphics.FillEllipse(Brushes.Red, New Rectangle(e.Item.Bounds.Right - iNameWidth, iY + iY2, iNameWidth, 14))
                e.Graphics.DrawString(CStr(oPacket.Value("MessageState")), m_Font2, Brushes.White, New Rectangle(e.Item.Bounds.Right - iNameWidth, iY + iY2, iNameWidth, 16))
            End If

        End If


        Dim sPad As String

        If ShowDuration > 0 And oPacket.HasValue("LastChange") Then
            sPad = ""

            If sState = "ONHOOK" Or sState = "ONLINE" Or sState = "FAILED" Or sState = "NOMONITOR" Or sState = "OFFLINE" Or sState = "UNKNOWN" Or Len(sState) = 0 Then
                oPacket.Remove("LastChange")

            ElseIf ShowDuration = 2 Then
                iNameWidth = CInt(DateDiff(DateInterval.Second, CDate(oPacket.Value("LastChange", Now)), Now))

                sPad = CStr(Int(iNameWidth / 60)) & ":" & Strings.Right("00" & CStr(Int(iNameWidth Mod 60)), 2)
            End If

            If Len(sPad) > 0 Then

                szSize = e.Graphics.MeasureString(sPad, m_Font2, 1000)
                iNameWidth = CInt(szSize.Width + 2)

                Dim Rec As New Rectangle(iX + ListView1.TileSize.Width - iNameWidth - 6, iY + m_SecondOffset, iNameWidth, ListView1.TileSize.Height - m_SecondOffset - 5)
                e.Graphics.FillRectangle(bshBack, Rec)
                e.Graphics.DrawString(sPad, m_Font2, bshFore, Rec)
            End If
        End If

        bshBack.Dispose()
        bshFore.Dispose()
        mImage.Dispose()
        LineImage.Dispose()
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  PresenceView.DrawItem")
        Resume Next
    End Sub

    Private Sub PresenceView_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
        On Error GoTo Err_Handler

        m_Font1 = New Font(Font, FontStyle.Regular)
        m_Font1B = New Font(Font, FontStyle.Bold)
        m_Font2 = New Font(Font.FontFamily, Font.Size - 1)

        TileHeight = (FontHeight + 2) * 2 + 2
        m_SecondOffset = FontHeight + 4

        m_NameOffset = 25
        Me.ListView1.TileSize = New Size(InitialWidth, TileHeight)

        ResizeTileWidth()
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  PresenceView.MouseUp")
        Resume Next
    End Sub

    Private Sub PresenceView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView1.MouseUp
        On Error GoTo Err_Handler

        ' If we're not connected
        If m_Device Is Nothing Then Exit Sub

        If ShowActions And (e.Button = System.Windows.Forms.MouseButtons.Right Or Touch) Then

            If ListView1.SelectedItems.Count = 0 Then Exit Sub

            Dim oItem As ListViewItem = ListView1.FocusedItem
            If oItem Is Nothing OrElse Not oItem.Selected Then oItem = ListView1.SelectedItems(0)
            mnuContext.Tag = oItem.Tag
            RedrawActions(m_Device.State, CType(oItem.Tag, dbPacket), False)

            Dim Pos As Point = ListView1.SelectedItems(0).Position
            Dim rc As Rectangle = ListView1.GetItemRect(oItem.Index)
            Pos = New Point(rc.Left, rc.Bottom)
            Pos.Y += ListView1.Top
            mnuContext.Show(Me, Pos, ToolStripDropDownDirection.BelowRight)

        End If

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.MouseUp")
        Resume Next
    End Sub

    Private Sub PresenceView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        On Error GoTo Err_Handler

        If ListView1.SelectedItems.Count Then
            mnuContext.Tag = ListView1.SelectedItems.Item(0).Tag
        Else
            mnuContext.Tag = Nothing
        End If

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo Err_Handler

        Select Case UCase(Packet.Value("Event"))
            Case "READY"
                Reinitialize()

            Case "NOTREADY"

            Case "CONNECTIONUPDATE"
                If Packet.Value("State") = "CONNECTED" Then
                    If Packet.Value("Direction", "I") = "I" Then
                        SearchCalled(Packet.Id, Packet.Value("Call\CalledContact\Tel"))
                        Exit Sub
                    End If
                End If
                m_LastDdiId = ""
            Case "CONNECTIONREMOVE"
                m_LastDdiId = "  "
        End Select

        Exit Sub
Err_Handler:
        DealError(Err.Description & " @ PresenceView.m_Device_DeviceEvent")
        Resume Next
    End Sub

    Private Sub tsForwardDest_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardDest.GotFocus, tsForwardDest.Enter
        On Error GoTo Err_Handler

        tsForwardDest.Text = ""
        SetForwardFont(FontStyle.Regular)
        tsForwardDest.ForeColor = Color.Black
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  PresenceView.tsForwardDest_Enter")
        Resume Next
    End Sub

    Private Sub tsForwardDest_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tsForwardDest.KeyPress
        On Error GoTo Err_Handler

        If e.KeyChar = vbCr Then tsForwardDest_LostFocus(Nothing, Nothing)
        If e.KeyChar = ChrW(27) Then
            tsForwardDest.Text = ""
            tsForwardDest_LostFocus(Nothing, Nothing)
        End If
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.tsForwardDest_KeyPress")
        Resume Next
    End Sub

    Private Sub tsForwardDest_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardDest.LostFocus
        On Error GoTo Err_Handler

        If tsForwardDest.Text = QT("(Enter destination)", False, "", "") Then Exit Sub
        tsForwardDest.Text = Trim(tsForwardDest.Text)


        If Len(tsForwardDest.Text) > 0 Then
            Dim oPacket As New dbPacket
            Dim oOrigPacket As dbPacket = CType(mnuContext.Tag, dbPacket)
            If oOrigPacket Is Nothing Then
                Exit Sub
            End If

            oPacket.Value("Id") = oOrigPacket.Value("Id")
            oPacket.Value("Feature") = "FORWARD"
            oPacket.Value("State") = tsForwardDest.Text

            gSession.dbCommand("DEVICE", "Feature", oPacket)
        End If

        tsForwardDest.Text = QT("(Enter destination)", False, "", "")
        SetForwardFont(FontStyle.Italic)
        tsForwardDest.ForeColor = Color.Gray

        mnuContext.Hide()
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  PresenceView.tsForward_LostFocus")
        Resume Next
    End Sub

    Private m_ForwardDestFont As Font

    Private Sub SetForwardFont(ByVal Style As FontStyle)
        Dim oOldFont As Font = m_ForwardDestFont
        m_ForwardDestFont = New Font(tsForwardDest.Font, Style)
        tsForwardDest.Font = m_ForwardDestFont
        If oOldFont IsNot Nothing Then oOldFont.Dispose()
    End Sub

    Public Property TileWidth() As Integer
        Get
            Return ListView1.TileSize.Width
        End Get
        Set(ByVal Value As Integer)
            m_TileWidth = Value
            If AutoWidth Or SizeMode = TileSizeMode.FitAll Then ResizeTileWidth()
        End Set
    End Property

    Public Sub ResizeTileWidth()
        On Error GoTo Err_Handler

        Static Busy As Boolean

        If Busy Then Exit Sub
        Busy = True

        Dim iNewWidth As Double

        If SizeMode = TileSizeMode.FitAll Then
            If ListView1.Items.Count = 0 Then
                iNewWidth = ListView1.TileSize.Width
            Else
                Dim iHeight As Integer

                If Len(m_Group) > 0 Then
                    iHeight = Math.Max(ListView1.ClientSize.Height - (ListView1.Groups.Count * 40), TileHeight)
                    iNewWidth = Int((ListView1.Items.Count * 1.4) / Int(iHeight / TileHeight) + 0.8)
                Else
                    iNewWidth = Int((ListView1.Items.Count) / Int(ListView1.ClientSize.Height / TileHeight) + 0.8)
                End If

                iNewWidth = Int(((ListView1.Width - iNewWidth - iNewWidth) / iNewWidth)) - iNewWidth - 1
                iNewWidth = Math.Max(70, iNewWidth)
            End If

        ElseIf SizeMode = TileSizeMode.FitText Then
            iNewWidth = ListView1.TileSize.Width
            iNewWidth = Math.Max(iNewWidth, 60)
        Else
            iNewWidth = Math.Max(Int((ListView1.ClientSize.Width / Math.Max(m_TileWidth, 1)) + 0.5), 1)
            iNewWidth = Int((ListView1.ClientSize.Width - 0) / iNewWidth)
            iNewWidth = Math.Max(iNewWidth, 60)
        End If

        If iNewWidth <> ListView1.TileSize.Width Or TileHeight <> ListView1.TileSize.Height Then
            ListView1.TileSize = New Size(CInt(iNewWidth), TileHeight)
            ForceResize()
        End If

        Busy = False

        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  PresenceView.ResizeTileWidth")
        Resume Next
    End Sub

    Private Sub ForceResize()
        On Error GoTo Err_Handler

        Me.Width = Me.Width - 1
        Me.Width = Me.Width + 1
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.ForceResize")
        Resume Next
    End Sub

    Public Sub AddPeers(ByVal sPeerIds As String)
        On Error GoTo Err_Handler

        If InvokeRequired Then
            Invoke(New Delegate_AddPeer(AddressOf AddPeers), New Object() {sPeerIds})
            Exit Sub
        End If

        If Len(sPeerIds) = 0 Then Exit Sub

        Dim PeerIds As String() = sPeerIds.Split(","c)

        Dim sId As String
        For Each sId In PeerIds
            AddPeer(sId)
        Next

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.AddPeers")
        Resume Next
    End Sub

    Public Sub AddPeer(ByVal sId As String)
        On Error GoTo Err_Handler

        If InvokeRequired Then
            Invoke(New Delegate_AddPeer(AddressOf AddPeer), New Object() {sId})
            Exit Sub
        End If

        ' Return if we have already added this one
        If InStr("," & m_CustomIds, "," & sId & ",") > 0 Then
            Exit Sub
        End If

        m_CustomIds &= sId & ","

        Dim Row As New DataGridViewRow

        If Len(sId) = 0 Then Exit Sub

        Dim _Peer As New UCClient.Peer(m_Device, sId, True)

        If IsTrue(_Peer.Value("Hide")) Then
            Exit Sub
        End If

        Peer_Updated(sId, _Peer, "*")

        AddHandler _Peer.Updated, AddressOf Peer_Updated
        AddHandler _Peer.Removed, AddressOf Peer_Removed

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.AddPeer")
        Resume Next
    End Sub

    Public Sub AddPeer(ByVal _Peer As UCClient.Peer)
        On Error GoTo Err_Handler

        If _Peer.Valid Then
            AddPeer(_Peer.Id)
        End If
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  PresenceView.AddPeer2")
        Resume Next
    End Sub

    Private Sub Peer_Removed(ByVal sEntityId As String)
        On Error GoTo Err_Handler

        Devices_Removed(sEntityId)

        Exit Sub
Err_Handler:
        DealError(Err.Description & " @ PresenceView.Peer_Removed")
        Resume Next
    End Sub

    Private Sub Peer_Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
        On Error GoTo Err_Handler

        Devices_Updated(sEntityId, Packet, sChanges)

        Exit Sub
Err_Handler:
        DealError(Err.Description & " @ PresenceView.Peer_Updated")
        Resume Next
    End Sub

End Class
