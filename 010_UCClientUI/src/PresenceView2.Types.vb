Imports UCClient
Imports UCClient.Interfaces
Imports System.Math
Imports System.Drawing
Imports System.Web
Imports System.ComponentModel

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

#Region "Embedded Classes"
    Private Class PresenceComparer
        Implements IComparer
        Private m_Sort As String
        Private m_BAE As Boolean
        Private m_Date As Boolean

        Public Sub New(ByVal sColumn As String, ByVal bBlankAtEnd As Boolean)
            On Error GoTo ErrorHandler
            m_BAE = bBlankAtEnd
            m_Sort = sColumn
            If UCase(m_Sort) = "TEL" Then m_Sort = "SHORTNAME"
            Exit Sub
ErrorHandler:
            DealError(Err.Description & "  @  PresenceComparer.New")
            Resume Next
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            On Error GoTo ErrorHandler
            If Len(m_Sort) = 0 Then Return 0
            Dim LVI1 As ListViewItem = x
            Dim LVI2 As ListViewItem = y
            If m_Date Then
                Dim dt1 As Date = CDate(DirectCast(LVI1.Tag, dbPacket).Value(m_Sort, Now))
                Dim dt2 As Date = CDate(DirectCast(LVI2.Tag, dbPacket).Value(m_Sort, Now))
                Return Date.Compare(dt2, dt1)
            Else
                Dim s1 As String = DirectCast(LVI1.Tag, dbPacket).Value(m_Sort, "")
                Dim s2 As String = DirectCast(LVI2.Tag, dbPacket).Value(m_Sort, "")
                If m_BAE Then
                    If Len(s1) = 0 Then s1 = "ZZZZZZZ"
                    If Len(s2) = 0 Then s2 = "ZZZZZZZ"
                End If
                Return String.Compare(s1, s2)
            End If
            Exit Function
ErrorHandler:
            DealError(Err.Description & "  @  PresenceComparer.Compare")
            Resume Next
        End Function
    End Class

    Public Class CustomRenderer
        Inherits ToolStripProfessionalRenderer

        Protected Overrides Sub OnRenderButtonBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
            MyBase.OnRenderButtonBackground(e)
            If e.Item.Selected Then
                e.Graphics.DrawRectangle(Pens.LightBlue, e.Item.ContentRectangle)
            End If
        End Sub
    End Class

    Public Enum TileSizeMode
        FitText
        FitAll
        Manual
    End Enum

    Public Delegate Sub ConfigurationChangedEventHandler(ByVal xConfig As dbPacket)
    Public Delegate Sub DoActionEventHandler(ByVal sAction As String, ByVal xValues As dbPacket)
    Private Delegate Sub Delegate_Devices_Added(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket)
    Private Delegate Sub Delegate_Removed(ByVal sEntityId As String)
    Private Delegate Sub Delegate_ListUpdated(ByVal sEntityId As String, ByVal Entity As dbPacket, ByVal sChanges As String)
    Private Delegate Sub Delegate_RingTimer_Tick(ByVal Quarter As Integer)
    Public Delegate Sub Delegate_SearchCalled(ByVal ConnId As String, ByVal sCalled As String)
    Public Delegate Sub ItemChangedEventHandler(ByVal sId As String, ByVal Item As ListViewItem)
    Public Delegate Sub Delegate_AddPeer(ByVal sId As String)
    Public Delegate Sub InitializeDev_Delegate(ByVal _Device As IDevice, ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)

#End Region


#Region "Member Variables"
#End Region


#Region "User Events"

    Public Shadows Event ConfigurationChanged As ConfigurationChangedEventHandler
#End Region


#Region "List Processing"

    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click
        On Error GoTo ErrorHandler
        Dim pk As dbPacket = Toolbar.Items.Item(m_Page).Tag
        Dim s As String = pk.Value("Devices")
        Dim i As ListViewItem
        For Each i In ListView1.SelectedItems
            s = Mid(Replace("," & s & ",", "," & i.Tag.id & ",", ","), 2)
            If Len(s) > 0 Then s = Strings.Left(s, Len(s) - 1)
            ListView1.Items.Remove(i)
        Next
        pk.Value("Devices") = s
        Toolbar.Items.Item(m_Page).Tag = pk
        SaveConfig()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ PresenceView.mnuRemove_Click")
        Resume Next
    End Sub


    Public Sub SaveConfig()
        On Error GoTo ErrorHandler
        Dim xp As New dbPacket
        Dim xt As dbPacket = xp.SubPacket("Pages", True)
        Dim TSI As ToolStripItem
        For Each TSI In Toolbar.Items
            If Not (TSI.Tag Is Nothing) Then
                xt.Append(TSI.Tag)
            End If
        Next

        m_Config = xp.Clone()
        m_Config.Value("Sort") = m_Sort
        m_Config.Value("Group", True) = m_Group
        Dim res As dbResult = gSession.dbSet("EXTRADATA", New dbFilter("EntityId=" & gSession.User.Id & ",EntityType=US,Type=OPERATORPRESENCE"), m_Config.XmlElement, New dbOptions("CanCreate"))
        RaiseEvent ConfigurationChanged(m_Config)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  PresenceView.SaveConfig")
        Resume Next
    End Sub


    Private Sub mnuGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGroupDept.Click, mnuGroupNone.Click
        On Error GoTo ErrorHandler
        GroupAndSort(sender.tag, m_Sort)
        SaveConfig()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  PresenceView.mnuGroup_Click")
        Resume Next
    End Sub

    Private Sub mnuSort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortShortName.Click, mnuSortName.Click
        On Error GoTo ErrorHandler
        GroupAndSort(m_Group, sender.tag)
        SaveConfig()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  PresenceView.mnuSort_Click")
        Resume Next
    End Sub

#End Region


End Class
