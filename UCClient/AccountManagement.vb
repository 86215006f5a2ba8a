Imports UCClient.Interfaces

''' <summary>The account devices that the program has loaded, by id.</summary>
Public Module AccountManagementGlobal
    Private ReadOnly m_Devices As New List(Of IDevice)

    Public Sub Register(ByVal oDevice As IDevice)
        SyncLock m_Devices
            m_Devices.RemoveAll(Function(d) d Is oDevice OrElse d.Id = oDevice.Id)
            m_Devices.Add(oDevice)
        End SyncLock
    End Sub

    Public Sub Unregister(ByVal oDevice As IDevice)
        SyncLock m_Devices
            m_Devices.Remove(oDevice)
        End SyncLock
    End Sub

    ''' <summary>The device of that id; Nothing when none is loaded.</summary>
    Public Function GetDevice(ByVal sDeviceId As String) As IDevice
        SyncLock m_Devices
            Return m_Devices.FirstOrDefault(Function(d) String.Equals(d.Id, sDeviceId, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    Friend Function Devices() As List(Of IDevice)
        SyncLock m_Devices
            Return New List(Of IDevice)(m_Devices)
        End SyncLock
    End Function
End Module

''' <summary>The loaded account devices that implement an interface ("IDeviceContacts",
''' "IDeviceTelephony"...), in the order they were loaded; indexed by id.</summary>
Public Class AccountManagement
    Implements IEnumerable(Of IDevice)

    Private ReadOnly m_Interface As String

    Public Sub New(Optional ByVal sInterfaceName As String = "IDevice")
        m_Interface = sInterfaceName
    End Sub

    Default Public ReadOnly Property Item(ByVal sDeviceId As String) As IDevice
        Get
            Return Me.FirstOrDefault(Function(d) String.Equals(d.Id, sDeviceId, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of IDevice) Implements IEnumerable(Of IDevice).GetEnumerator
        Return AccountManagementGlobal.Devices().Where(Function(d) d.GetType().GetInterface(m_Interface, True) IsNot Nothing).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
