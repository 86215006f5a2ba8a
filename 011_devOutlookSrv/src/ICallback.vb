Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Permissions

' This interface is expected to be implemented by the class
' that wants to establish two-way object reference. A single
' method of the interface is used to transfer data being
' returned from the method that processes some request.
<Obsolete()> _
Interface ICallback
    Sub Callback(ByVal Packet As dbPacket)
End Interface
