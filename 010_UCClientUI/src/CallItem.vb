''' <summary>One call as the phone shows it: the other party's name and number, the call's state and
''' how long it has run. A click raises ConnectionClick with the call.</summary>
Public Class CallItem
    Inherits UserControl

    Public Event ConnectionClick(ByVal sConnectionId As String, ByVal xConnection As dbPacket)

    Private ReadOnly lblName As New Label With {.Location = New Point(6, 6), .AutoSize = True, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 11, FontStyle.Bold), .BackColor = Color.Transparent}
    Private ReadOnly lblNumber As New Label With {.Location = New Point(6, 30), .AutoSize = True, .BackColor = Color.Transparent}
    Private ReadOnly lblState As New Label With {.Location = New Point(6, 50), .AutoSize = True, .BackColor = Color.Transparent}
    Private m_Packet As dbPacket = Nothing

    Public Sub New()
        Controls.AddRange(New Control() {lblName, lblNumber, lblState})
        For Each oLabel As Control In Controls
            AddHandler oLabel.Click, Sub() OnClick(EventArgs.Empty)
        Next
    End Sub

    ''' <summary>Shows the call; the other party is the called one for an outbound call, else the caller.</summary>
    Public Sub Redraw(ByVal xConnection As dbPacket)
        m_Packet = xConnection
        If xConnection Is Nothing Then Return
        Dim xContact As dbPacket = Contact
        Dim sNumber As String = CStr(xContact.Value("DisplayTel", xContact.Value("Tel")))
        lblName.Text = PartyName(xContact)
        lblNumber.Text = If(lblName.Text = sNumber, "", sNumber)
        Dim iSeconds As Integer = CInt(Math.Max(0, DateDiff(DateInterval.Second, CDate(xConnection.Value("_LocalStart", Now)), Now)))
        lblState.Text = UCClientUi.QT(Proper(CStr(xConnection.Value("State")), False)) & "  " & TimeSpan.FromSeconds(iSeconds).ToString()
    End Sub

    Private ReadOnly Property Outbound() As Boolean
        Get
            Return m_Packet IsNot Nothing AndAlso IsOutbound(m_Packet)
        End Get
    End Property

    ''' <summary>Dialled from here: outbound (O), or internal (N) and started here (Initiator).</summary>
    Friend Shared Function IsOutbound(ByVal xConnection As dbPacket) As Boolean
        Select Case Strings.Left(CStr(xConnection.Value("Direction")) & "x", 1)
            Case "O" : Return True
            Case "N" : Return IsTrue(xConnection.Value("Initiator"))
        End Select
        Return False
    End Function

    ''' <summary>A party's name, else its display name, else its number (an empty value counts as none).</summary>
    Friend Shared Function PartyName(ByVal xContact As dbPacket) As String
        For Each sField As String In New String() {"Name", "DisplayName", "DisplayTel", "Tel"}
            If CStr(xContact.Value(sField)) <> "" Then Return CStr(xContact.Value(sField))
        Next
        Return ""
    End Function

    Public ReadOnly Property Connection() As dbPacket
        Get
            Return m_Packet
        End Get
    End Property

    Public ReadOnly Property Packet() As dbPacket
        Get
            Return m_Packet
        End Get
    End Property

    ''' <summary>The other party of the call.</summary>
    Public ReadOnly Property Contact() As dbPacket
        Get
            If m_Packet Is Nothing Then Return Nothing
            Return m_Packet.SubPacket("Call\" & If(Outbound, "CalledContact", "CallerContact"))
        End Get
    End Property

    ''' <summary>This side of the call.</summary>
    Public ReadOnly Property Local() As dbPacket
        Get
            If m_Packet Is Nothing Then Return Nothing
            Return m_Packet.SubPacket("Call\" & If(Outbound, "CallerContact", "CalledContact"))
        End Get
    End Property

    Public ReadOnly Property CallId() As String
        Get
            Return If(m_Packet Is Nothing, "", CStr(m_Packet.Value("CallId", m_Packet.Id)))
        End Get
    End Property

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        If m_Packet IsNot Nothing Then RaiseEvent ConnectionClick(m_Packet.Id, m_Packet)
    End Sub
End Class
