Imports UCClient
Imports UCClient.dbPacket

Partial Public Class PresenceView2
    Inherits UserControl

    Public Sub GroupAndSort(ByVal sGroupBy As String, ByVal sSortBy As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.GroupAndSort") : Resume Next
L1:
        Dim sLastSort As String = ",,,"
        Dim sLastGroup As String = ",,,"

        m_Group = UCase(sGroupBy)
        m_Sort = UCase(sSortBy)

        If UCase(Strings.Left(m_Sort, 3)) = "COL" Then m_Sort = Mid(m_Sort, 4)
        If UCase(Strings.Left(m_Group, 3)) = "COL" Then m_Group = Mid(m_Group, 4)
        If m_Group = m_Sort Then m_Sort = "SHORTNAME"
        Sort(m_Sort, False)
        If Len(m_Group) > 0 Then Sort(m_Group, True)

        mnuGroupDept.Checked = False
        mnuGroupNone.Checked = False

        mnuSortName.Checked = False
        mnuSortShortName.Checked = False

        Select Case UCase(m_Sort)
            Case "NAME" : mnuSortName.Checked = True
            Case Else : mnuSortShortName.Checked = True
        End Select

        Select Case UCase(m_Group)
            Case "DEPARTMENT" : mnuGroupDept.Checked = True
            Case Else : mnuGroupNone.Checked = True
        End Select

        Redraw()
    End Sub

    Public Sub ChangeView(ByVal iView As View)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.ChangeView") : Resume Next
L1:
        ListView1.View = iView
        ListView1.OwnerDraw = (iView = View.Tile And m_OperatorMode)
        SetDoubleBuffered(ListView1.OwnerDraw)
        Redraw()
    End Sub

    Public Sub SetDoubleBuffered(ByVal bEnabled As Boolean)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.SetDoubleBuffered") : Resume Next
L1:
        If SystemInformation.TerminalServerSession Then Exit Sub
        Dim aProp As System.Reflection.PropertyInfo = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        aProp.SetValue(ListView1, bEnabled, Nothing)
    End Sub

    Public Sub ChangePicture(ByVal sPictureType As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.ChangePicture") : Resume Next
L1:
        m_PictureType = sPictureType
        m_OperatorMode = (m_PictureType = "OPERATOR" Or m_PictureType = "ALL")
        ListView1.OwnerDraw = m_OperatorMode
        Redraw()
    End Sub

    Public Sub TextFilter(ByVal sText As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.TextFilter") : Resume Next
L1:
        If m_SearchText = sText Then Exit Sub

        If InStr(sText, m_SearchText, CompareMethod.Text) = 0 Then ' if went backwards then repopulate entire list
            m_SearchText = ""
            RebuildRows()
        End If

        m_SearchText = sText

        For Each aItem As ListViewItem In ListView1.Items
            If InStr(aItem.Text, sText, CompareMethod.Text) = 0 Then
                aItem.Remove()
            End If
        Next
    End Sub

    Public Sub IdFilter(ByVal sIds As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.IdFilter") : Resume Next
L1:
        If m_PageIds = sIds Then Exit Sub
        m_PageIds = sIds
        m_SearchText = ""
        RebuildRows()

        For Each aItem As ListViewItem In ListView1.Items
            If InStr("," & m_PageIds & ",", "," & aItem.Tag.id & ",", CompareMethod.Text) = 0 Then
                aItem.Remove()
            End If
        Next
    End Sub

    Public Sub RebuildRows()
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.TextFilter") : Resume Next
L1:
        ListView1.Items.Clear()
        m_NoRedraw = True
        ListView1.SuspendLayout()
        Dim sId As String

        If UCase(m_EntityType) = "CUSTOM" Then
            For Each sId In m_CustomIds.Split(","c)
                If Len(sId) Then AddPeer(sId)
            Next

        ElseIf m_FirstParty Or InStr(Command(), "Demo1", CompareMethod.Text) Then ' No operator list in first party phone cases...
            Dim aPacket1 As dbPacket = m_Device.GetPeers(New dbFilter("PeerType", m_EntityType))
            Dim aPeer As dbPacket

            m_CustomIds = ""
            For Each aPeer In aPacket1.SubPackets
                AddPeer(aPeer.Id)
            Next

        ElseIf Not m_Devices Is Nothing Then
            Dim aPacket2 As dbPacket
            For Each aPacket2 In m_Devices
                If m_Page > 0 Then
                    If InStr("," & m_PageIds & ",", "," & aPacket2.Id & ",") = 0 Then
                        Continue For ' not on this page
                    End If
                End If

                If Common.IsTrue(aPacket2.Value("Hide", Nothing)) Then Continue For

                Devices_Added(aPacket2.Id, aPacket2)
            Next
        End If

        m_NoRedraw = False
        ListView1.ResumeLayout()
        GroupAndSort(m_Group, m_Sort)
    End Sub

    Private Sub PresenceView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.DragEnter") : Resume Next
L1:
        m_DragTarget = ""
    End Sub

    Private Sub PresenceView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.DragDrop") : Resume Next
L1:
        If Not e.Data.GetDataPresent(GetType(dbPacket)) Then Exit Sub
        Dim aPacket As dbPacket = e.Data.GetData(GetType(dbPacket))
        If aPacket Is Nothing Then Exit Sub
        If Len(aPacket.Id) = 0 Then Exit Sub

        If ContextDrag Then ' drag and drop into action row
            If Not ShowActions Then Exit Sub
            Dim aItem As ListViewItem = ListView1.GetItemAt(e.X - ListView1.PointToScreen(New Point(0, 0)).X, e.Y - ListView1.PointToScreen(New Point(0, 0)).Y)
            If aItem Is Nothing Then Exit Sub
            mnuContext.Tag = aItem.Tag
            RedrawActions(m_Device.State, aItem.Tag, True)
            Dim pos As Point = aItem.Position
            Dim rect As Rectangle = ListView1.GetItemRect(aItem.Index)
            pos = New Point(rect.Left, rect.Bottom)
            pos.Y += ListView1.Top

            mnuContext.Show(Me, pos, ToolStripDropDownDirection.BelowRight)

            Exit Sub
        End If

        ' otherwise, attempt deflect/transfer
        Select Case aPacket.Value("State", Nothing)
            Case "RINGING" : m_DeviceT.Deflect(aPacket.Id, m_DragTarget)
            Case "CONNECTED" : m_DeviceT.TransferBlind(aPacket.Id, m_DragTarget)
            Case "HELD", "HELDXFER" : m_DeviceT.TransferBlind(aPacket.Id, m_DragTarget)
        End Select
    End Sub

    Public Sub SearchCalled(ByVal ConnId As String, ByVal sCalled As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.SearchCalled") : Resume Next
L1:
        If Len(sCalled) = 0 Then Exit Sub

        ' find page with this phone in it
        If sCalled = m_LastDdi And ConnId = m_LastDdiId Then Exit Sub

        If InvokeRequired Then
            BeginInvoke(New Delegate_SearchCalled(AddressOf SearchCalled), ConnId, sCalled)
            Exit Sub
        End If

        m_LastDdi = sCalled
        m_LastDdiId = ConnId

        For Each aItem As ToolStripItem In Toolbar.Items
            If aItem.Tag Is Nothing Then Continue For
            If CType(aItem.Tag, dbPacket).Value("DDI", Nothing) = sCalled Then tsPage_Click(aItem, Nothing) : Exit Sub
        Next
    End Sub

    Public Function GetSuggestionText(ByVal sStart As String) As String
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.GetSuggestionText") : Resume Next
L1:
        If ListView1.SelectedItems.Count = 0 Then Return ""
        Dim aPacket As dbPacket = ListView1.SelectedItems(0).Tag
        If aPacket Is Nothing Then Return ""
        If Not aPacket.Valid() Then Return ""
        Return aPacket.Value("Name", Nothing)
    End Function

    Public Function GetSuggestionPeer() As dbPacket
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.GetSuggestionPeer") : Resume Next
L1:
        If ListView1.SelectedItems.Count = 0 Then Return Nothing
        Return ListView1.SelectedItems(0).Tag
    End Function

    Public Function GetSuggestionTel() As String
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.GetSuggestionTel") : Resume Next
L1:
        If ListView1.SelectedItems.Count = 0 Then Return ""
        Dim aPacket As dbPacket = ListView1.SelectedItems(0).Tag
        If aPacket Is Nothing Then Return ""
        If Not aPacket.Valid() Then Return ""
        Return aPacket.Value("ShortName", Nothing)
    End Function

    Public Sub MoveUpDown(ByVal kUpDown As Integer, ByVal e As System.Windows.Forms.KeyEventArgs)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.MoveUpDown") : Resume Next
L1:
        Dim lParam As Integer = 0
        Win32.SendMessage(ListView1.Handle, &H100, kUpDown, lParam)
        Win32.SendMessage(ListView1.Handle, &H101, kUpDown, lParam - 1073741824)

        ' if multiple are selected, then we'll crash below. guess we have to do it twice
        If ListView1.SelectedItems.Count > 1 Then
            Win32.SendMessage(ListView1.Handle, &H100, kUpDown, lParam)
            Win32.SendMessage(ListView1.Handle, &H101, kUpDown, lParam - 1073741824)
        End If

        ' deselect all but the first item that we just selected
        If ListView1.SelectedItems.Count > 1 Then
            Dim bFirst As Boolean = True

            For Each aItem As ListViewItem In ListView1.SelectedItems
                aItem.Selected = bFirst
                bFirst = False
            Next
        End If
    End Sub

    Public Sub CopyItems(ByVal MasterView As PresenceView2, ByVal sType As String, ByVal sList As String)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.CopyItems") : Resume Next
L1:
        Dim aList As dbPacket = MasterView.GetFilteredList(sType, sList)
        m_CustomIds = ""
        m_NoRedraw = True

        Dim aPacket2 As dbPacket
        For Each aPacket2 In aList.SubPackets
            Devices_Added(aPacket2.Id, aPacket2)
        Next
        m_NoRedraw = False

    End Sub

    Public Function GetFilteredList(ByVal sType As String, ByVal sList As String) As dbPacket
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.GetFilteredList") : Resume Next
L1:
        Dim aList As New dbPacket("List")
        sList = "," & sList & ","

        If Not m_Devices Is Nothing Then
            Dim aPacket As dbPacket
            For Each aPacket In m_Devices
                If InStr(sList, "," & aPacket.Value(sType, Nothing) & ",", CompareMethod.Text) Then aList.Append(aPacket.Clone(""))
            Next
        End If
        Return aList
    End Function

    Private Sub PresenceView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.DoubleClick") : Resume Next
L1:
        If ListView1.SelectedItems.Count = 0 Then Exit Sub
        mnuContext.Tag = ListView1.SelectedItems(0).Tag
        RedrawActions(m_Device.State, ListView1.SelectedItems(0).Tag, False)
        tsAction_Click(mnuMakeCall, Nothing)
    End Sub

    Private Sub Toolbar_ItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemEventArgs) Handles Toolbar.ItemAdded, Toolbar.ItemRemoved
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.Toolbar_ItemChanged") : Resume Next
L1:
        Toolbar_Resize(Nothing, Nothing)
    End Sub

    Private Sub Toolbar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Toolbar.Paint
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.Toolbar_Paint") : Resume Next
L1:
        e.Graphics.DrawLine(Pens.LightBlue, 0, Toolbar.Height - 2, Toolbar.Width + 1, Toolbar.Height - 2)
    End Sub

    Private Sub Toolbar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Toolbar.Resize
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.Toolbar_Resize") : Resume Next
L1:
        Dim iWidth As Integer = Toolbar.Width - 1

        For Each aButton As ToolStripItem In Toolbar.Items
            If aButton Is tsBlank Then Continue For
            iWidth -= aButton.Width
        Next
        tsBlank.Width = iWidth
    End Sub

    Private Sub Listview1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.Resize
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.Listview1_Resize") : Resume Next
L1:

        If m_Cols > 0 Then
            SizeMode = TileSizeMode.Manual
            m_TileWidth = Int(ListView1.ClientSize.Width / m_Cols)
        ElseIf m_Cols = 0 Then
            SizeMode = TileSizeMode.FitText
        Else
            SizeMode = TileSizeMode.FitAll
        End If
        ResizeTileWidth()
    End Sub

    Private Sub tsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsEdit.Click, tsAdd.Click, tsRemove.Click
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.tsButton_Click") : Resume Next
L1:
        Select Case UCase(sender.name)
            Case "TSADD"
                Dim aEdit As New frmEdit
                Dim aPacket As dbPacket = aEdit.ShowPVPageDialog(Nothing)
                If aPacket Is Nothing Then Exit Sub
                AddPage(aPacket)

            Case "TSEDIT"
                Dim aEdit As New frmEdit
                Dim aButton As ToolStripButton = Toolbar.Items(m_Page)
                Dim aPacket As dbPacket = aButton.Tag
                If aPacket Is Nothing Then aPacket = New dbPacket
                If aButton Is tsAll Then
                    aPacket.Value("All", Nothing) = "1"
                    aPacket.Value("Label", Nothing) = QT("All extensions", False, "", "")
                End If
                aPacket = aEdit.ShowPVPageDialog(aPacket)
                If aPacket Is Nothing Then Exit Sub
                aButton.Tag = aPacket.Clone("Page")
                aButton.Text = aPacket.Value("Label", Nothing)
                aButton.ToolTipText = aButton.Text
                tsPage_Click(Toolbar.Items(m_Page), Nothing)
                Toolbar_ItemChanged(Nothing, Nothing)

            Case "TSREMOVE"
                If m_Page > 0 Then
                    Toolbar.Items.RemoveAt(m_Page)
                End If
                tsPage_Click(tsAll, Nothing)
        End Select

        Toolbar.Refresh()
        SaveConfig()
    End Sub

    Private Sub tsPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsAll.Click
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.tsPage_Click") : Resume Next
L1:
        Dim sSearch As String = m_SearchText
        Dim aPacket As dbPacket = Nothing
        Dim iOffset As Integer
        Toolbar.Items(m_Page).BackColor = Toolbar.BackColor
        m_Page = 0
        If sender Is tsAll Then
            tsEdit.Enabled = True
            tsRemove.Enabled = False
            m_PageIds = ""

            tsAll.BackColor = Color.FromArgb(&HFFC2E0FF)
            tsAll.Select()
            aPacket = tsAll.Tag
            If aPacket Is Nothing Then aPacket = New dbPacket

        Else
            ' Bold selected button
            Dim aButton As ToolStripItem
            For Each aButton In Toolbar.Items
                If aButton Is tsBlank Then
                ElseIf aButton Is sender Then
                    aButton.BackColor = Color.FromArgb(&HFFC2E0FF)
                    aButton.Select()
                    m_Page = iOffset
                    aPacket = aButton.Tag
                Else
                    aButton.BackColor = Toolbar.BackColor
                End If
                iOffset += 1
            Next
            If aPacket Is Nothing Then Exit Sub
            tsEdit.Enabled = True
            tsRemove.Enabled = True
            m_PageIds = aPacket.Value("Devices", Nothing)
        End If

        m_Cols = Val(aPacket.Value("Columns", Nothing))
        Listview1_Resize(Nothing, Nothing)
        RebuildRows()
    End Sub

    Private Sub tsPage_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsAll.DoubleClick
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.tsPage_DoubleClick") : Resume Next
L1:
        tsButton_Click(tsEdit, Nothing)
    End Sub

    Private Sub mnuNewPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewPage.Click
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.mnuNewPage_Click") : Resume Next
L1:
        tsButton_Click(tsAdd, Nothing)
        AddSelectedToPage(Toolbar.Items.Count - 3)
        tsPage_Click(Toolbar.Items(Toolbar.Items.Count - 3), Nothing)
    End Sub

    Private Sub mnuPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.mnuPage_Click") : Resume Next
L1:
        AddSelectedToPage(Val(sender.tag))
    End Sub

    Public Sub AddSelectedToPage(ByVal iPage As Integer)
        On Error GoTo L0 : GoTo L1
L0:     Common.DealError(Err.Description & " @ PresenceView.AddSelectedToPage") : Resume Next
L1:
        If iPage = 0 Then Exit Sub
        Dim aPacket As dbPacket = Toolbar.Items(iPage).Tag
        Dim aList As String = aPacket.Value("Devices", Nothing)

        For Each aItem As ListViewItem In ListView1.SelectedItems
            If InStr("," & aList & ",", "," & aItem.Tag.id & ",", CompareMethod.Binary) = 0 Then
                aList &= aItem.Tag.id & ","
            End If
        Next

        aPacket.Value("Devices", Nothing) = aList
        Toolbar.Items(iPage).Tag = aPacket
        SaveConfig()
    End Sub

End Class
