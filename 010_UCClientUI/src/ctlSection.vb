''' <summary>A section of the settings dialog's navigation: a heading over a list of items, each of
''' which opens its page (frmConfig.ItemClick with the item's tag).</summary>
Public Class ctlSection
    Inherits UserControl

    Public ReadOnly ItemPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
    Private ReadOnly lblTitle As New Label With {.Dock = DockStyle.Top, .Height = 22, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}

    Public Sub New(Optional ByVal sTitle As String = "")
        Controls.Add(ItemPanel)
        Controls.Add(lblTitle)
        lblTitle.Text = sTitle
        Dock = DockStyle.Top
        RedrawSize()
    End Sub

    ''' <summary>Adds an item; bSelect opens its page at once.</summary>
    Public Function Add(ByVal sTag As String, ByVal sText As String, Optional ByVal bSelect As Boolean = False) As ctlItem
        Dim oItem As New ctlItem With {.Tag = sTag, .Text = sText, .Width = Math.Max(ItemPanel.ClientSize.Width - 4, 160)}
        ItemPanel.Controls.Add(oItem)
        RedrawSize()
        If bSelect Then oItem.PerformClick()
        Return oItem
    End Function

    ''' <summary>Fits the section's height to its items.</summary>
    Public Sub RedrawSize()
        Height = lblTitle.Height + ItemPanel.Controls.Cast(Of Control)().Sum(Function(c) c.Height + c.Margin.Vertical) + 4
    End Sub
End Class

''' <summary>An item of the settings navigation: a picture and a text; a click opens its page.</summary>
Public Class ctlItem
    Inherits UserControl

    ''' <summary>The first item made, the page the dialog opens on.</summary>
    Public Shared FirstItem As ctlItem = Nothing
    ' the item marked, in any section
    Private Shared m_Selected As ctlItem = Nothing
    Public ReadOnly Pic As New PictureBox With {.Location = New Point(2, 2), .Size = New Size(16, 16), .SizeMode = PictureBoxSizeMode.Zoom}
    Private ReadOnly lblText As New Label With {.Location = New Point(22, 3), .AutoSize = True}

    Public Sub New()
        Height = 20
        Controls.Add(Pic)
        Controls.Add(lblText)
        If FirstItem Is Nothing OrElse FirstItem.IsDisposed Then FirstItem = Me
        AddHandler lblText.Click, Sub() PerformClick()
        AddHandler Pic.Click, Sub() PerformClick()
    End Sub

    Public Overrides Property Text As String
        Get
            Return lblText.Text
        End Get
        Set(ByVal value As String)
            lblText.Text = value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        PerformClick()
    End Sub

    ''' <summary>Marks this item and opens its page in the dialog.</summary>
    Public Sub PerformClick()
        If m_Selected IsNot Nothing AndAlso Not m_Selected.IsDisposed Then
            m_Selected.BackColor = Color.Transparent
            m_Selected.ForeColor = SystemColors.ControlText
        End If
        m_Selected = Me
        BackColor = SystemColors.Highlight
        ForeColor = SystemColors.HighlightText
        Dim oForm As frmConfig = TryCast(FindForm(), frmConfig)
        If oForm IsNot Nothing Then oForm.ItemClick(CStr(Tag), Me)
    End Sub
End Class
