Imports System.Windows.Forms
Imports UCClient

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

    Private af As System.Drawing.Point


    Private Sub tsAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMakeCall.Click, mnuTransfer.Click, mnuVM.Click, mnuHistory.Click, mnuSendMsg.Click, mnuSendSms.Click, tsProfile.Click, tsForward.Click, tsDND.Click, tsForwardCancel.Click, mnuDeflect.Click, tsEditDetails.Click, mnuShowMap.Click
        On Error GoTo hError
        Dim ssActionString As String
        Dim vResult As dbResult
        Dim pWorkPacket As New dbPacket
        Dim pThisPacket As dbPacket

        pThisPacket = mnuContext.Tag
        If pThisPacket Is Nothing Then Return
        If m_DeviceT Is Nothing Then Return
        ssActionString = pThisPacket("ShortName")


        Select Case UCase(sender.tag)
            Case "MAKECALL"
                m_DeviceT.MakeCall(ssActionString, "")
            Case "PICKUP"
                m_DeviceT.Pickup(ssActionString)
            Case "DEFLECT"
                m_DeviceT.Deflect("*", ssActionString)
            Case "CONSULT"
                m_DeviceT.SetupTransfer("*", ssActionString)
            Case "TRANSFER"
                m_DeviceT.TransferBlind("*", ssActionString)
            Case "VM"
                m_DeviceT.TransferVM("*", ssActionString)
            Case "HISTORY"
                Dim ssID As String
                ssID = pThisPacket("Id")
                Select Case UCase(pThisPacket.Value("Type"))
                    Case "DEVICE"
                        pThisPacket.Value("Filter\DeviceId") = ssID
                    Case "USER"
                        pThisPacket.Value("Filter\UserId") = ssID
                    Case "DEVUC.USER"
                        pThisPacket.Value("Filter\UserId") = Mid$(ssID, InStr(ssID & "User:", "User:", CompareMethod.Text) + 5)
                    Case "DEVUC.DEVICE"
                        pThisPacket.Value("Filter\DeviceId") = Mid$(ssID, InStr(ssID & "Device:", "Device:", CompareMethod.Text) + 7)
                    Case Else
                        Return
                End Select
                RaiseEvent DoAction("OtherHistory(,Name=" & pThisPacket("Name") & ")", pThisPacket)
            Case "SENDMSG"
                If pThisPacket Is Nothing Then Return
                Dim ssDomain As String = pThisPacket("Federation\Domain")
                If Len(ssDomain) > 0 Then ssDomain = "@" & ssDomain
                If (UCase(pThisPacket.Value("State")) = "OFFLINE") And (Len(pThisPacket("CurrentTel")) > 0) Then
                    RaiseEvent DoAction("Message(,Destination=" & pThisPacket("CurrentTel") & ssDomain & ")", pThisPacket)
                Else
                    RaiseEvent DoAction("Message(,Destination=" & pThisPacket("ShortName") & ssDomain & ")", pThisPacket)
                End If
            Case "SENDSMS"
                If pThisPacket Is Nothing Then Return
                RaiseEvent DoAction("Message(,Destination=" & pThisPacket("Mobile") & ")", Nothing)
            Case "PROFILE"
                Dim oConfig As Object = New frmProfile
                vResult = oConfig.AttemptConfigure(pThisPacket)
                If vResult.Success Then
                    pWorkPacket.Value("UserState") = vResult.Value("UserState")
                    pWorkPacket.Value("AbsenceText") = vResult.Value("AbsenceText")
                    gSession.dbSet("USER", New dbFilter("Id", pThisPacket("Id")), pWorkPacket)
                End If
            Case "EDIT"
                Dim dlg As New frmEdit
                dlg.ShowExtensionDialog(pThisPacket)
            Case "DND"
                pWorkPacket.Value("Id") = pThisPacket("Id")
                pWorkPacket.Value("Feature") = "DND"
                pWorkPacket.Value("State") = "ON"
                gSession.dbCommand("DEVICE", "Feature", pWorkPacket)
            Case "FORWARDCANCEL"
                pWorkPacket.Value("Id") = pThisPacket("Id")
                pWorkPacket.Value("Feature") = "FORWARD"
                pWorkPacket.Value("State") = "OFF"
                gSession.dbCommand("DEVICE", "Feature", pWorkPacket)
            Case "DNDCANCEL"
                pWorkPacket.Value("Id") = pThisPacket("Id")
                pWorkPacket.Value("Feature") = "DND"
                pWorkPacket.Value("State") = "OFF"
                gSession.dbCommand("DEVICE", "Feature", pWorkPacket)
            Case "MAP"
                Dim ssLatLong As String
                ssLatLong = pThisPacket("Location\LatLong")
                If Len(ssLatLong) = 0 Then Return
                Dim ssCountryCode As String = "com"
                Dim pLocationPacket As dbPacket
                pLocationPacket = m_Device.GetProperty("Location")
                If pLocationPacket IsNot Nothing Then
                    ssCountryCode = LCase(pLocationPacket("Country\CountryCode", "com"))
                    If Len(ssCountryCode) = 0 OrElse ssCountryCode Like "*[!a-z]*" Then ssCountryCode = "com"
                    ' Handle the ambiguity of country names vs purpose names in the last element of the URL
                    Select Case ssCountryCode
                        Case "bw", "ck", "cr", "id", "il", "in", "jp", "ke", "kr", "ls", "ma", "nz", "th", "ug", "uk", "uz", "ve", "vi", "za", "zm", "zw"
                            ssCountryCode = "co." & ssCountryCode
                        Case "af", "ag", "ai", "ar", "au", "bd", "bh", "bn", "bo", "br", "bz", "co", "cu", "do", "ec", "eg", "et", "fj", "gh", "gi", "gt", "gy", "hk", "jm", "ly", "mx", "my", "na", "nf", "ng", "ni", "np", "om", "pa", "pe", "ph", "pk", "pr", "py", "qa", "sa", "sb", "sg", "sv", "tj", "uy", "vc", "vn"
                            ssCountryCode = "com." & ssCountryCode
                    End Select
                End If
                ssLatLong = "http://maps.google." + ssCountryCode + "/maps?ll=" & Uri.EscapeDataString(ssLatLong)
                Process.Start(ssLatLong)
        End Select
hExit:
        Return

hError:
        DealError(Err.Description & "  @  PresenceView.tsAction_Click")
        Resume Next
    End Sub


End Class
