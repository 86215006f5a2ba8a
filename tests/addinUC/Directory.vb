''' <summary>The shared address book of the UC server (devUC.Device's contacts) as a contact add-in.</summary>
Public Class Directory
    Inherits devUC.Device
End Class
