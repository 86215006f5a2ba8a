' Shows and edits one address-book entry (company, contact or individual) and shows its call
' history on a second tab. Load fills the type list, takes the record from the database by Id or
' from a Packet the caller supplied, and copies its fields into the text boxes. Save and Delete
' write to the COMPANY table and then post CONTACTUPDATE or CONTACTREMOVE through m_devUC. The
' history tab queries CONNECTIONHISTORY for calls to or from any of the three phone numbers and
' draws them grouped by day. The caller must set m_devUC, and optionally Id or Packet, before the
' form loads, because Load reads all three.
Imports UCClient

Public Class frmContact

    ''' <summary>
    ''' An empty Id means a new entry, so Save creates a row. A set Id makes Load fetch the record,
    ''' Save update it and Delete remove it.
    ''' </summary>
    Public Id As String = ""
    ''' <summary>
    ''' A Packet from the caller may carry AddTel, a number to merge into a free phone slot. When Id
    ''' is set, Load replaces it with the fetched record. Save starts from its XML, so fields the
    ''' form does not show are kept.
    ''' </summary>
    Public Packet As dbPacket = Nothing
    ''' <summary>
    ''' Every handler uses its session, translator and QT text lookup, so it must be assigned before
    ''' the form is shown.
    ''' </summary>
    Public m_devUC As Device
    Private m_TopDate As Date = #1/1/1999#

    Private Sub frmContact_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each handler reports an error through DealError and then resumes at the next statement,
        ' so one failing field does not stop the rest from filling.
        On Error GoTo Err_Renamed

        Dim oPacket As dbPacket
        Dim sPhone As String = ""

        Tabs.TabIndex = 0
        ' The history tab is removed only when the command line has -beta and the session also
        ' lacks the OtherHistory policy.
        If InStr(Command(), "-beta") > 0 And Not m_devUC.m_Session.HasPolicy("OtherHistory") Then
            Tabs.TabPages.RemoveAt(1)
        End If

        inpType.Items.Clear()
        If Not m_devUC.m_Translate Is Nothing Then m_devUC.m_Translate.TranslateComponent(Me)

        ' Each combo item keeps the untranslated key as its Id and the translated text as its
        ' Name, which is what it displays. The visibility switch and Save both read the English
        ' key.
        Dim sTypes As String = "Company,Contact,Individual"
        For Each sType As String In sTypes.Split(","c)
            oPacket = New dbPacket()
            oPacket.Value("Id") = sType
            oPacket.ToStringName = "Name"
            If Not m_devUC.m_Translate Is Nothing Then
                oPacket.Value("Name") = m_devUC.m_Translate.Translate(sType)
            Else
                oPacket.Value("Name") = sType
            End If
            inpType.Items.Add(oPacket)
        Next

        If Not (Packet Is Nothing) Then
            sPhone = Packet.Value("AddTel")
        End If

        If Len(Id) > 0 Then
            Packet = GetContactData(Id)
        End If

        ' A valid record enables Delete only when it was fetched by Id. If the Id lookup fails, a
        ' placeholder is built whose name is "#" plus the translated "Deleted". With no Id and no
        ' Packet, an empty packet is used. A caller's Packet without an Id is kept as it is.
        If Not (Packet Is Nothing) AndAlso Packet.Valid Then
            btnDelete.Enabled = Len(Id) > 0
        Else
            If Len(Id) > 0 Then
                Packet = New dbPacket("Values")
                Packet.Value("Id") = Id
                Packet.Value("Contact") = "#" + m_devUC.QT("Deleted", False, "", "")
            ElseIf Packet Is Nothing Then
                Packet = New dbPacket
            End If
        End If

        Packet.Rename("Values")

        ' Type falls back to Contact when the record stores none.
        SetComboId(inpType, Packet.Value("Type", "Contact"))
        txtName.Text = Packet.Value("Contact")
        txtCompany.Text = Packet.Value("Company")
        txtPhone1.Text = Packet.Value("Telephone\Phone1")
        txtPhone2.Text = Packet.Value("Telephone\Phone2")
        txtPhone3.Text = Packet.Value("Telephone\Phone3")
        ' The incoming number goes into the first empty slot. For example, if Phone1 is filled and
        ' Phone2 is empty, it lands in Phone2. If all three are filled, a message is shown and the
        ' number is dropped.
        If Len(sPhone) > 0 Then
            If Len(txtPhone1.Text) = 0 Then
                txtPhone1.Text = sPhone
            ElseIf Len(txtPhone2.Text) = 0 Then
                txtPhone2.Text = sPhone
            ElseIf Len(txtPhone3.Text) = 0 Then
                txtPhone3.Text = sPhone
            Else
                MsgBox(m_devUC.QT("Could not add number", False, "", ""))
            End If
        End If

        txtAddress.Text = Packet.Value("Address\Main\Street")
        txtTown.Text = Packet.Value("Address\Main\Town")
        txtZip.Text = Packet.Value("Address\Main\Postalcode")
        txtWeb.Text = Packet.Value("Web")
        txtEmail.Text = Packet.Value("Email")
        txtNotes.Text = Packet.Value("Notes")

        ' Without the EditAB policy, Save and Delete are disabled, whatever was enabled above.
        If Not (m_devUC.m_Session.HasPolicy("EditAB")) Then
            btnDelete.Enabled = False
            btnSave.Enabled = False
        End If

        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.Load"))
        Resume Next
    End Sub

    ''' <summary>
    ''' First looks the Id up in CONTACT. If that query failed, or the entry sits in the fixed
    ''' directory that Save assigns to new entries, the CONTACT entity is returned. Otherwise it
    ''' queries COMPANY with the form's Id and returns that first entity.
    ''' </summary>
    Private Function GetContactData(ByVal sId As String) As dbPacket
        On Error GoTo Err_Renamed

        Dim oResult As dbResult = m_devUC.m_Session.dbGet("CONTACT", New dbFilter("Id", sId))
        If oResult.FirstEntity.Value("DirectoryId") = "10000000-1000-1000-1000-100000000c03" Or Not (oResult.Success) Then
            GetContactData = oResult.FirstEntity
        Else
            oResult = m_devUC.m_Session.dbGet("COMPANY", New dbFilter("Id", Id))
            GetContactData = oResult.FirstEntity
        End If
        Exit Function
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.GetContactData"))
        Resume Next
    End Function

    ''' <summary>
    ''' One handler serves several buttons. It switches on the upper-cased control name, and only
    ''' the three BTNDIAL names place a call, each with its own phone box.
    ''' </summary>
    Private Sub btnDial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDial1.Click, btnDial2.Click, btnDial3.Click, Button2.Click, Button3.Click, Button4.Click
        On Error GoTo Err_Renamed

        Select Case UCase(sender.name)
            Case "BTNDIAL1"
                m_devUC.MakeCall(txtPhone1.Text, "")
            Case "BTNDIAL2"
                m_devUC.MakeCall(txtPhone2.Text, "")
            Case "BTNDIAL3"
                m_devUC.MakeCall(txtPhone3.Text, "")
        End Select

        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.btnDial1_Click"))
        Resume Next
    End Sub

    Private Sub inpType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles inpType.SelectedIndexChanged

        On Error GoTo Err_Renamed
        ' Appending "" turns a missing selection into an empty string, which matches no case.
        ' Company hides the name and email panels, Individual hides company and web, and Contact
        ' shows all four.
        Select Case UCase(CType(inpType.SelectedItem, dbPacket).Id & "")
            Case "COMPANY"
                pnlName.Visible = False
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnEmail.Visible = False
            Case "CONTACT"
                pnlName.Visible = True
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnEmail.Visible = True
            Case "INDIVIDUAL"
                pnlName.Visible = True
                pnlCompany.Visible = False
                pnEmail.Visible = True
                pnlWeb.Visible = False
        End Select
        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.inpType_SelectedIndexChanged"))
        Resume Next
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        On Error GoTo Err_Renamed

        Me.Close()
        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.btnCancel_Click"))
        Resume Next
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        On Error GoTo Err_Renamed

        Dim oResult As dbResult
        Dim oValues As dbValues
        ' Starts from the loaded packet's XML, so stored fields the form has no box for are
        ' written back unchanged.
        oValues = Packet.XmlElement("")

        ' Id is blanked here and filled in only after a successful write, so the posted event
        ' carries the new or existing Id.
        oValues.Value("Id") = ""
        oValues.Value("Type", True) = inpType.SelectedItem.Id
        oValues.Value("Contact", True) = txtName.Text
        oValues.Value("Company", True) = txtCompany.Text
        oValues.Value("Telephone\Phone1", True) = txtPhone1.Text
        oValues.Value("Telephone\Phone2", True) = txtPhone2.Text
        oValues.Value("Telephone\Phone3", True) = txtPhone3.Text
        oValues.Value("Address\Main\Street", True) = txtAddress.Text
        oValues.Value("Address\Main\Town", True) = txtTown.Text
        oValues.Value("Address\Main\PostalCode", True) = txtZip.Text
        oValues.Value("Web", True) = txtWeb.Text
        oValues.Value("Email", True) = txtEmail.Text
        oValues.Value("Notes", True) = txtNotes.Text
        oValues.Value("DisplayName") = ""

        oValues.Rename("Values")

        ' A new entry gets the fixed directory GUID, the same one GetContactData checks to decide
        ' it should read from CONTACT.
        If Len(Id) = 0 Then
            oValues.Value("DirectoryId") = "10000000-1000-1000-1000-100000000c03"
            oResult = m_devUC.m_Session.dbCreate("COMPANY", oValues)
            If oResult.Success Then
                oValues.Value("Id") = oResult.Packet.Id()
                Me.m_devUC.PostEvent("CONTACTUPDATE", oValues)
            End If
        Else
            ' The CanCreate option is passed with the update. The event is posted only when
            ' RowsAffected is above zero, but the form still closes on success with zero rows.
            oResult = m_devUC.m_Session.dbSet("COMPANY", New dbFilter("Id", Id), oValues, New dbOptions("CanCreate"))
            If (oResult.Success And oResult.Value("RowsAffected", 0) > 0) Then
                oValues.Value("Id") = Id
                Me.m_devUC.PostEvent("CONTACTUPDATE", oValues)
            End If
        End If
        If oResult.Success Then
            Me.Close()
        Else
            MsgBox(m_devUC.QT("Could not save", False, "", ""))
        End If

        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.btnSave_Click"))
        Resume Next
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        On Error GoTo Err_Renamed

        ' DefaultButton2 makes No the default, so pressing Enter does not delete.
        If MsgBox(m_devUC.QT("Are you sure you want to delete?", False, "", ""), (MsgBoxStyle.DefaultButton2 + (MsgBoxStyle.YesNo + MsgBoxStyle.Question)), gAppDisplayName) = MsgBoxResult.Yes Then
            Dim oResult As dbResult
            oResult = m_devUC.m_Session.dbDelete("COMPANY", New dbFilter("Id", Id))

            If oResult.Success Then
                m_devUC.PostEvent("CONTACTREMOVE", New dbPacket("Packet", "Id=" & Id))
                Me.Close()
            Else
                MsgBox(m_devUC.QT("Could not delete", False, "", ""))
            End If
        End If
        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.btnDelete_Click"))
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds a URL or mailto string from the matching box, and Process.Start hands it to the
    ''' system's default handler. Buttons whose names match no case leave the string empty, so
    ''' nothing opens.
    ''' </summary>
    Private Sub btnWeb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWeb.Click, btnEmail.Click, btnZip.Click, Button5.Click, Button6.Click

        On Error GoTo Err_Renamed
        Dim sWeb As String = ""
        Dim oLocation As dbPacket

        Select Case UCase(sender.name)
            Case "BTNWEB"
                sWeb = txtWeb.Text
                If Len(sWeb) > 0 And Not (UCase(Mid(sWeb, 1, 7)) = "HTTP://") And Not (UCase(Mid(sWeb, 1, 8)) = "HTTPS://") Then
                    sWeb = "HTTP://" + sWeb
                End If
            Case "BTNEMAIL"
                sWeb = txtEmail.Text
                If Len(sWeb) > 0 Then
                    sWeb = "mailto:" + sWeb
                End If
            Case "BTNZIP"
                If Len(txtZip.Text) > 0 Then
                    oLocation = m_devUC.GetProperty("Location")
                    ' With no Location property the domain stays "com". With a Location but no
                    ' country code, "uk" is assumed. For example, uk becomes co.uk, au becomes
                    ' com.au, and an unlisted code such as fr is used as it is.
                    sWeb = "com"
                    If Not (oLocation Is Nothing) Then
                        sWeb = LCase(oLocation.Value("Country\CountryCode", "uk"))
                        Select Case sWeb
                            Case "bw", "ck", "cr", "id", "il", "in", "jp", "ke", "kr", "ls", "ma", "nz", "th", "ug", "uk", "uz", "ve", "vi", "za", "zm", "zw"
                                sWeb = "co." + sWeb
                            Case "af", "ag", "ai", "ar", "au", "bd", "bh", "bn", "bo", "br", "bz", "co", "cu", "do", "ec", "eg", _
                            "et", "fj", "gh", "gi", "gt", "gy", "hk", "jm", "ly", "mx", "my", "na", "nf", "ng", "ni", "np", "om", _
                            "pa", "pe", "ph", "pk", "pr", "py", "qa", "sa", "sb", "sg", "sv", "tj", "uy", "vc", "vn"
                                sWeb = "com." + sWeb
                        End Select
                    End If
                    sWeb = "http://maps.google." + sWeb
                    ' UrlEncode makes the postcode safe for the query string, so a space becomes
                    ' "+" and "SW1A 1AA" is sent as SW1A+1AA.
                    sWeb = sWeb + "/maps?near=" + System.Web.HttpUtility.UrlEncode(txtZip.Text)
                End If
        End Select

        If Len(sWeb) > 0 Then
            System.Diagnostics.Process.Start(sWeb)
        End If
        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.btnWeb_Click"))
        Resume Next
    End Sub

    Private Sub Tabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tabs.SelectedIndexChanged
        On Error GoTo Err_Renamed

        ' History is loaded only when the tab at index 1 is selected, and it is re-queried on
        ' every selection so it reflects the current phone boxes.
        If Tabs.SelectedIndex <> 1 Then Exit Sub
        Dim oFields As dbFields = New dbFields("Start,Direction,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CalledContact\Id,CalledContact\Name,CallHistory\DurationTotal,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded")
        Dim oFilter As dbFilter = New dbFilter()

        ' Each non-empty number adds two conditions, one as caller and one as called, both passed
        ' through DigitsOnly. Two filled boxes therefore give four conditions.
        If Len(txtPhone1.Text) > 0 Then
            oFilter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone1.Text, False))
            oFilter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone1.Text, False))
        End If
        If Len(txtPhone2.Text) > 0 Then
            oFilter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone2.Text, False))
            oFilter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone2.Text, False))
        End If
        If Len(txtPhone3.Text) > 0 Then
            oFilter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone3.Text, False))
            oFilter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone3.Text, False))
        End If
        ' With no numbers, no query is made and the grid is emptied.
        If oFilter.Count = 0 Then
            grdCalls.Rows.Clear()
            Exit Sub
        End If

        Dim oFilter2 As dbFilter = New dbFilter()
        ' The conditions are renamed to Condition.Or and then nested inside an outer filter, so a
        ' call matches if any one of them holds.
        oFilter.Rename("Condition.Or")
        oFilter2.Append(oFilter)

        ' Results are sorted on Start. RedrawGrid depends on that order, because it adds a date
        ' header only when the date changes from the previous row.
        Dim oResult As dbResult = m_devUC.m_Session.dbGet("CONNECTIONHISTORY", oFilter2, oFields, New dbSorts("Start", True), Nothing)
        RedrawGrid(oResult.Packet.SubPacket("Entities", False))
        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.Tabs_SelectedIndexChanged"))
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the entity list. A bold date header row is added whenever an entry's
    ''' date differs from the one before, followed by one row per call.
    ''' </summary>
    Private Sub RedrawGrid(ByVal Packet As dbPacket)
        On Error GoTo Err_Renamed

        Dim nRow As Int32
        Dim sTitle As String
        Dim sDirection, sDirectionKey, sDuration As String
        Dim dbStart As Date
        Dim sCaller, sCalled As String
        Dim bMissed As Boolean
        Dim nDuration, nDurationTotal As Int32
        Dim bmpDir As Bitmap
        Dim nWidthA As Int32 = 28
        Dim nWidthB As Int32 = 22
        Dim bShowRec As Boolean
        Dim bGridRec As Boolean
        Dim dtGroupDate As Date
        Dim oCellStyle As DataGridViewCellStyle
        ' Falls back to a default Translation when the device has none, so the date and duration
        ' formatting below still works.
        Dim oTranslate As Translation = If(m_devUC.m_Translate, New Translation())
        ' This sentinel makes the first entry get a header, unless its date is 1/1/1999.
        dtGroupDate = #1/1/1999#

        oCellStyle = New DataGridViewCellStyle(grdCalls.DefaultCellStyle)
        oCellStyle.Font = New Font(oCellStyle.Font, FontStyle.Bold)
        ' Header rows keep black on white when selected, so they never look highlighted.
        oCellStyle.SelectionBackColor = Color.White
        oCellStyle.SelectionForeColor = Color.Black
        oCellStyle.Alignment = DataGridViewContentAlignment.BottomLeft
        grdCalls.Rows.Clear()

        ' This runs before the empty check, so m_TopDate takes the fallback date when there are no
        ' entries.
        m_TopDate = CDate(Packet.Value("#1\Start", "00:00:00"))
        m_TopDate = m_TopDate.Date
        If Packet.Count = 0 Then Exit Sub
        bGridRec = False
        For Each oPacket As dbPacket In Packet.SubPackets
            dbStart = CDate(oPacket.Value("Start", "00:00:00"))

            If dtGroupDate <> dbStart.Date Then
                sTitle = oTranslate.TranslateDateTime(dbStart, True)
                nRow = grdCalls.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, sTitle)
                grdCalls.Rows(nRow).Height = nWidthA
                grdCalls.Rows(nRow).DefaultCellStyle = oCellStyle
                ' Header rows carry a dbValues tag with Open=Y, while call rows carry their entry
                ' packet. The tag type tells the two kinds apart.
                grdCalls.Rows(nRow).Tag = New dbValues("Open=Y")
                dtGroupDate = dbStart.Date
            End If

            bMissed = IsTrue(oPacket.Value("CallHistory\Missed"))
            sCaller = ""
            sCalled = ""
            bShowRec = IsTrue(oPacket.Value("CallHistory\Recorded")) And bGridRec
            If bShowRec And Not grdCalls.Columns.Item(1).Visible Then
                grdCalls.Columns.Item(1).Visible = True
            End If
            Select Case UCase(Mid(oPacket.Value("Direction"), 1, 1))
                Case "I"
                    sDirectionKey = IIf(bMissed, "Missed", "In")
                    sCaller = "Caller"
                    sCalled = "Called"
                Case "O"
                    sDirectionKey = IIf(bMissed, "No ans", "Out")
                    sCaller = "Called"
                    sCalled = "Caller"
                Case Else
                    sDirectionKey = IIf(bMissed, "No ans", "Int")
            End Select
            nRow = 0
            sDirection = oTranslate.Translate(sDirectionKey)
            nDuration = Val(oPacket.Value("DurationTotal"))
            nDurationTotal = Val(oPacket.Value("CallHistory\DurationTotal"))
            If ((nDurationTotal > 0) AndAlso (nDurationTotal <> nDuration)) Then
                sDuration = oTranslate.TranslateDuration(nDuration, 1, True) + " (" + oTranslate.TranslateDuration(nDurationTotal, 1, True) + ")"
            Else
                sDuration = oTranslate.TranslateDuration(nDuration, 2, True)
            End If

            ' The Dial fields copy the remote party's number, name and class type, which defaults
            ' to CK. For an outgoing call, sCaller is "Called", so CallHistory\CalledTel is used.
            oPacket.Value("DialTel") = oPacket.Value("CallHistory\" + sCaller + "Tel")
            oPacket.Value("DialName") = oPacket.Value(sCaller + "Contact\Name")
            oPacket.Value("DialClassType") = oPacket.Value(sCaller + "Contact\ClassType", "CK")
            ' The icon resource name is "Direction" plus the key with its spaces removed, so "No
            ' ans" looks up DirectionNoans.
            bmpDir = My.Resources.ResourceManager.GetObject("Direction" + Replace(sDirectionKey, " ", ""))
            nRow = grdCalls.Rows.Add(bmpDir, IIf(bShowRec, My.Resources.Recording, My.Resources.Blank1), NiceDateTime(dbStart.TimeOfDay, False), oPacket.Value("CallHistory\CallerTel") & "  " & oPacket.Value("CallerContact\Name"), oPacket.Value("CallHistory\CalledTel") & "  " & oPacket.Value("CalledContact\Name"), sDirection, oTranslate.TranslateDuration(Val(oPacket.Value("CallHistory\DurationTotal", oPacket.Value("DurationTotal"))), 2, True))
            ' The first row added to the cleared grid is always a date header, so call rows land
            ' after index 0 and get their height and packet tag here.
            If nRow <> 0 Then
                oPacket.Value("CallId") = oPacket.Value("CallHistoryId")
                oPacket.Value("ContactId") = oPacket.Value(sCaller + "Contact\Id")
                grdCalls.Rows(nRow).Height = nWidthB
                grdCalls.Rows(nRow).Tag = oPacket
            End If
        Next

        Exit Sub
Err_Renamed:
        DealError((Err.Description + "  @  frmContact.Redraw"))
        Resume Next
    End Sub


End Class
