' Loads an optional branding library and serves images, integers, colours and text from it,
' falling back to caller defaults or built-in resources. LoadBranding must run first to set the
' shared Branding field; until then every getter returns its fallback. Errors go to DealError and
' execution resumes at the next statement.
Imports System.Drawing
Imports System.Windows.Forms

Module libBranding
    ''' <summary>
    ''' Stays Nothing when branding is disabled, no DLL is found or loading fails; each getter tests
    ''' it before calling.
    ''' </summary>
    Public Branding As UCClient.Interfaces.IBranding = Nothing

    Public Sub LoadBranding()
        ' Because the handler resumes, a failed load leaves Branding as Nothing and the
        ' application runs unbranded.
        On Error GoTo Catch_Renamed
        GoTo Try_Renamed

Catch_Renamed:
        Call DealError(Err.Description & "  @  libBranding.LoadBranding")
        Resume Next

Try_Renamed:
        ' The -nobranding switch matches anywhere in the command line, ignoring case.
        If InStr(Command(), "-nobranding", CompareMethod.Text) = 0 Then
            ' Dir returns only the first file matching Branding*.dll, so only one library is
            ' loaded.
            Dim sFile As String = Dir(My.Application.Info.DirectoryPath & "\Branding*.dll", FileAttribute.Normal)
            If Len(sFile) > 0 Then
                Branding = CType(CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & sFile, "BrandingLib.Branding"), UCClient.Interfaces.IBranding)
            End If
        End If
    End Sub

    Public Function GetBrandingImage(ByVal sName As String) As Image
        On Error GoTo Catch_Renamed
        GoTo Try_Renamed

Catch_Renamed:
        Call DealError(Err.Description & "  @  libBranding.GetBrandingImage")
        Resume Next

Try_Renamed:
        Dim o As Object = Nothing

        If Len(sName) = 0 Then
            Return My.Resources.Resources.Blank1
        End If

        If Not Branding Is Nothing Then
            o = Branding.GetImage(sName, Nothing)
        End If

        If Not o Is Nothing Then
            ' If the object is not a Bitmap, the error resumes at the next line, falling back to
            ' the built-in resource.
            Return CType(o, Bitmap)
        End If

        ' Spaces are stripped, so "Tool Bar" looks up "ToolBar"; an unknown name yields Nothing.
        o = My.Resources.Resources.ResourceManager.GetObject(Replace(sName, " ", ""))
        Return CType(o, Bitmap)
    End Function

    Public Function GetBrandingInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer
        On Error GoTo Catch_Renamed
        GoTo Try_Renamed

Catch_Renamed:
        Call DealError(Err.Description & "  @  libBranding.GetBrandingInteger")
        Resume Next

Try_Renamed:
        If Branding Is Nothing Then
            Return iDefault
        End If

        ' If GetInteger throws, Resume Next skips this Return and the function falls through to
        ' return iDefault.
        Return Branding.GetInteger(sName, iDefault)
        Return iDefault
    End Function

    Public Function GetBrandingColor(ByVal sName As String, ByVal cDefault As Color) As Color
        On Error GoTo Catch_Renamed
        GoTo Try_Renamed

Catch_Renamed:
        Call DealError(Err.Description & "  @  libBranding.GetBrandingColor")
        Resume Next

Try_Renamed:
        If Branding Is Nothing Then
            Return cDefault
        End If

        ' If GetColor throws, execution falls through to return cDefault, as in
        ' GetBrandingInteger.
        Return Branding.GetColor(sName, cDefault)
        Return cDefault
    End Function

    Public Function GetBrandingText(ByVal sName As String, ByVal sDefault As String) As String
        On Error GoTo Catch_Renamed
        GoTo Try_Renamed

Catch_Renamed:
        Call DealError(Err.Description & "  @  libBranding.GetBrandingText")
        Resume Next

Try_Renamed:
        If Branding Is Nothing Then
            Return sDefault
        End If

        Return Branding.GetText(sName, sDefault)
        Return sDefault
    End Function

End Module
