' Loads up to two branding objects from libraries in the application folder, then answers image,
' integer, color and text lookups through them. LoadBranding must run first; until it does, both
' fields are Nothing, so images come from the embedded resources and other lookups return the
' caller's default. Branding2 takes precedence over Branding in every lookup. Errors are passed to
' DealError and execution resumes at the next statement.
Option Strict Off
Option Explicit On

Imports UCClient
Module libBranding

    ''' <summary>
    ''' Loaded from Resource2.lib; its answers take precedence over Branding's.
    ''' </summary>
    Public Branding2 As Interfaces.IBranding = Nothing
    Public Branding As Interfaces.IBranding = Nothing
    '--------------------------------------------------------------------------------
    ' LoadBranding
    '--------------------------------------------------------------------------------
    Public Sub LoadBranding()
        On Error GoTo EH
        Dim s As String

        ' The "-nobranding" switch, matched case-insensitively anywhere in the command line, skips
        ' all loading and leaves both fields Nothing.
        If InStr(Command(), "-nobranding", vbTextCompare) = 0 Then
            s = My.Application.Info.DirectoryPath & "\Resource.lib"
            If Exist(s) Then
                Branding = CreateNetObjectFrom(s, "BrandingLib.Branding")
            Else
                ' Only tried when Resource.lib is absent; Dir returns just the first matching file
                ' name, or an empty string when none match.
                s = Dir(My.Application.Info.DirectoryPath + "\" & "Branding*.dll")
                If Len(s) > 0 Then
                    Branding = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & s, "BrandingLib.Branding")
                End If
            End If


            ' Loaded whatever happened with the primary library, so either library can be present
            ' without the other.
            s = My.Application.Info.DirectoryPath & "\Resource2.lib"
            If Exist(s) Then
                Branding2 = CreateNetObjectFrom(s, "BrandingLib.Branding")
            End If

        End If

        Exit Sub
EH:
        DealError(Err.Description + "  @  libBranding.LoadBranding")
        ' Resuming at the next statement means a failed library load does not stop the later
        ' loading steps.
        Resume Next
    End Sub
    '--------------------------------------------------------------------------------
    ' GetBrandingImage
    '--------------------------------------------------------------------------------
    Public Function GetBrandingImage(ByVal sName As String) As Image
        On Error GoTo EH

        Dim oImage As Object

        oImage = Nothing
        ' An empty name returns the blank image without asking either branding object.
        If Len(sName) = 0 Then
            Return My.Resources.Blank1
        End If

        ' Branding2 is asked first and the first non-Nothing image is returned, the reverse of the
        ' order used by the value lookups below.
        If Not Branding2 Is Nothing Then
            oImage = Branding2.GetImage(sName, Nothing)
        End If

        If Not oImage Is Nothing Then
            Return CType(oImage, System.Drawing.Bitmap)
        End If

        If Not Branding Is Nothing Then
            oImage = Branding.GetImage(sName, Nothing)
        End If

        If Not oImage Is Nothing Then
            Return CType(oImage, System.Drawing.Bitmap)
        End If


        ' The resource name drops spaces, so "Main Logo" looks up "MainLogo"; an unknown name
        ' yields Nothing.
        oImage = My.Resources.ResourceManager.GetObject(Replace(sName, " ", ""))


        Return CType(oImage, System.Drawing.Bitmap)

        Exit Function
EH:
        DealError(Err.Description + "  @  libBranding.GetBrandingImage")
        Resume Next
    End Function
    '--------------------------------------------------------------------------------
    ' GetBrandingInteger
    '--------------------------------------------------------------------------------
    Public Function GetBrandingInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer
        On Error GoTo EH

        ' Branding's answer becomes the default handed to Branding2, so Branding2 has the last
        ' word: with iDefault 10, Branding giving 12 and Branding2 giving 15, the result is 15.
        If Not Branding Is Nothing Then
            iDefault = Branding.GetInteger(sName, iDefault)
        End If

        If Not Branding2 Is Nothing Then
            iDefault = Branding2.GetInteger(sName, iDefault)
        End If

        GetBrandingInteger = iDefault

        Exit Function
EH:
        DealError(Err.Description + "  @  libBranding.GetBrandingInteger")
        Resume Next
    End Function
    '--------------------------------------------------------------------------------
    ' GetBrandingColor
    '--------------------------------------------------------------------------------
    Public Function GetBrandingColor(ByVal sName As String, ByVal cDefault As System.Drawing.Color) As System.Drawing.Color
        On Error GoTo EH

        ' Chained the same way as GetBrandingInteger, so Branding2's color wins.
        If Not Branding Is Nothing Then
            cDefault = Branding.GetColor(sName, cDefault)
        End If
        If Not Branding2 Is Nothing Then
            cDefault = Branding2.GetColor(sName, cDefault)
        End If

        GetBrandingColor = cDefault

        Exit Function
EH:
        DealError(Err.Description + "  @  libBranding.GetBrandingColor")
        Resume Next
    End Function
    '--------------------------------------------------------------------------------
    ' GetBrandingText
    '--------------------------------------------------------------------------------
    Public Function GetBrandingText(ByVal sName As String, ByVal sDefault As String) As String
        On Error GoTo EH

        ' Chained the same way, so Branding2's text wins over Branding's.
        If Not Branding Is Nothing Then
            sDefault = Branding.GetText(sName, sDefault)
        End If

        If Not Branding2 Is Nothing Then
            sDefault = Branding2.GetText(sName, sDefault)
        End If

        GetBrandingText = sDefault

        Exit Function
EH:
        DealError(Err.Description + "  @  libBranding.GetBrandingText")
        Resume Next
    End Function
End Module
