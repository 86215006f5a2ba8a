Imports System.IO

''' <summary>Pictures and icons by name (branding first, then this module's resources) and the
''' version details of a program file.</summary>
Public Module Resources

    Private ReadOnly m_IconPictures As New Dictionary(Of String, Bitmap)

    Public Function GetPicture(ByVal sName As String) As Image
        Return libBranding.GetBrandingImage(sName)
    End Function

    ''' <summary>The icon of that name; a picture is turned into an icon.</summary>
    Public Function GetIcon(ByVal sName As String) As Icon
        Try
            Dim oObject As Object = My.Resources.ResourceManager.GetObject(sName)
            If TypeOf oObject Is Icon Then Return CType(oObject, Icon)
            Dim oImage As Bitmap = Nothing
            ' under Mono an icon shares its picture: the picture is kept while the program runs
            SyncLock m_IconPictures
                If Not m_IconPictures.TryGetValue(sName, oImage) Then
                    oImage = CType(If(TypeOf oObject Is Bitmap, oObject, GetPicture(sName)), Bitmap)
                    If oImage IsNot Nothing Then m_IconPictures(sName) = oImage
                End If
            End SyncLock
            If oImage Is Nothing Then Return Nothing
            Return Icon.FromHandle(oImage.GetHicon())
        Catch ex As Exception
            DealError(ex.Message & "  @  Resources.GetIcon " & sName)
            Return Nothing
        End Try
    End Function

    ''' <summary>Name, Version and DateModified of a file; "" is this module's own file. Nothing
    ''' when the file can't be read.</summary>
    Public Function FileVersionInfo(ByVal sFile As String) As dbPacket
        Try
            If sFile = "" Then sFile = GetType(Resources).Assembly.Location
            Dim oInfo As Diagnostics.FileVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(sFile)
            Dim xInfo As New dbPacket("File")
            xInfo.Value("Name") = Path.GetFileName(sFile)
            xInfo.Value("Version") = If(oInfo.FileVersion, "")
            xInfo.Value("DateModified") = File.GetLastWriteTime(sFile).ToString("g")
            Return xInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
