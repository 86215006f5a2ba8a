''' <summary>
''' Shows a branded image on the control that changes as the mouse enters, presses, releases and
''' leaves, and when Enabled changes. Each state name is appended to RolloverImage to form the
''' branding image key. SetPicture falls back to simpler states when an image is missing.
''' </summary>
Public Class ctlRollover

    Dim m_RolloverImage As String = ""
    ''' <summary>
    ''' Setting the base name redraws the control at once with its Enabled or Disabled image.
    ''' </summary>
    Public Property RolloverImage As String
        Get
            Return m_RolloverImage
        End Get
        Set(value As String)
            m_RolloverImage = value
            SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))
        End Set
    End Property

    Private Sub ctlRollover_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))
    End Sub

    Private Sub ctlRollover_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler
        ' A disabled control ignores press and hover, while MouseLeave still runs so the Disabled
        ' image comes back.
        If Not Me.Enabled Then Exit Sub

        SetPicture("Click")

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseDown")
        Resume Next

    End Sub
    Private Sub ctlRollover_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        On Error GoTo ErrorHandler
        If Not Me.Enabled Then Exit Sub

        SetPicture("Hover")

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseEnter")
        Resume Next

    End Sub
    Private Sub ctlRollover_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        On Error GoTo ErrorHandler

        SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseLeave")
        Resume Next

    End Sub
    Private Sub ctlRollover_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        On Error GoTo ErrorHandler
        ' After a release an enabled control shows Hover rather than Enabled; MouseLeave returns
        ' it to Enabled.
        SetPicture(IIf(Me.Enabled, "Hover", "Disabled"))

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseUp")
        Resume Next

    End Sub
    Private Sub SetPicture(ByVal sText As String)
        On Error GoTo ErrorHandler
        Dim img As Image

        ' The key is the base name plus the state, for example "Call" and "Click" give
        ' "CallClick".
        img = GetBrandingImage(m_RolloverImage & sText)

        ' Click falls back to Hover and Hover to Enabled; any state still without an image,
        ' Disabled included, gets Enabled below, and if that is missing too the control shows no
        ' picture.
        If img Is Nothing Then
            Select Case UCase(sText)
                 Case "CLICK"
                    img = GetBrandingImage(m_RolloverImage & "Hover")
                Case "HOVER"
                    img = GetBrandingImage(m_RolloverImage & "Enabled")
            End Select

        End If
        If img Is Nothing Then img = GetBrandingImage(m_RolloverImage & "Enabled")

        Me.Image = img


        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ SetPicture")
        Resume Next

    End Sub

    Public Sub New()
        Cursor = Cursors.Hand
    End Sub

End Class
