Module basCreateObject
    ' Mono has no COM: when the COM class is missing, CreateObject takes the managed class that carries the ProgId
    ' from an Interop.*.dll beside this assembly (stubs/OutlookModel stands in for Outlook and its MAPI model).
    Public Function CreateObject(ByVal sProgId As String, Optional ByVal sServer As String = "") As Object
        On Error Resume Next
        CreateObject = Interaction.CreateObject(sProgId, sServer)
        If CreateObject IsNot Nothing Then Exit Function

        On Error GoTo L0
        Dim sDir As String = IO.Path.GetDirectoryName(GetType(basCreateObject).Assembly.Location)
        For Each sFile As String In IO.Directory.GetFiles(sDir, "Interop.*.dll")
            For Each oType As Type In Reflection.Assembly.LoadFrom(sFile).GetExportedTypes()
                For Each oProgId As Runtime.InteropServices.ProgIdAttribute In oType.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False)
                    If String.Compare(oProgId.Value, sProgId, True) = 0 Then Return Activator.CreateInstance(oType)
                Next
            Next
        Next
        Exit Function
L0:
        DealError(Err.Description & " @ CreateObject: " & sProgId)
        Resume Next
    End Function
End Module
