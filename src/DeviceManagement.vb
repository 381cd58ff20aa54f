Imports System.Runtime.InteropServices

''' <summary>
''' SetupAPI enumeration of device interfaces and user32 device-change notifications.
''' </summary>
Public Class DeviceManagement

#Region "Constants and structures"
    ''' <summary>
    ''' This is Friend so that Device.ListDevices can combine it with its all-classes flag.
    ''' </summary>
    Friend Const DIGCF_PRESENT As Int32 = &H2
    ''' <summary>
    ''' This flag makes the GUID passed to SetupDiGetClassDevs an interface class, so the set can be
    ''' walked with SetupDiEnumDeviceInterfaces.
    ''' </summary>
    Private Const DIGCF_DEVICEINTERFACE As Int32 = &H10
    ''' <summary>
    ''' The same value serves as the type in the registration filter and as the only broadcast type
    ''' DeviceNameMatch accepts.
    ''' </summary>
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    ''' <summary>
    ''' With this flag, the recipient passed to RegisterDeviceNotification is a window handle, and
    ''' the messages arrive as WM_DEVICECHANGE.
    ''' </summary>
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    ''' <summary>
    ''' Offset of dbcc_name in DEV_BROADCAST_DEVICEINTERFACE: size, device type and reserved
    ''' (4 bytes each), then the class GUID (16 bytes).
    ''' </summary>
    Private Const DEV_BROADCAST_NAME_OFFSET As Int32 = 28

    ''' <summary>
    ''' The layout mirrors the Win32 structure, and cbSize must hold its marshaled size before
    ''' SetupDiEnumDeviceInterfaces is called.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' The name is declared as a single UTF-16 unit at offset 28, matching
    ''' DEV_BROADCAST_NAME_OFFSET. The marshaled filter therefore carries the header and class GUID
    ''' with an empty name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        Public dbcc_classguid As Guid
        Public dbcc_name As Int16
    End Structure
#End Region

#Region "API"
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevsW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' The detail buffer is a raw pointer because its length depends on the path and is learned
    ''' from a first, sizing call.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetailW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' This is Friend so that Device can free the info sets it creates.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True)>
    Friend Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="RegisterDeviceNotificationW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Fills devicePathName with the paths of the present interfaces of the class myGuid. The
    ''' array is resized to exactly the devices found, since callers loop until its Length.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        ' The interfaces are walked in member-index order, and the returned paths keep that order.
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim paths As New List(Of String)
        ' On an invalid handle the ByRef array is still assigned, with length zero, so callers can
        ' read Length without a null check.
        If deviceInfoSet = New IntPtr(-1) Then
            devicePathName = paths.ToArray()
            Return False
        End If
        Try
            Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
            ' cbSize is set once, and the same structure is refilled for each interface.
            interfaceData.cbSize = Marshal.SizeOf(interfaceData)
            Dim memberIndex As Int32 = 0
            While SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, interfaceData)
                Dim bufferSize As Int32 = 0
                ' The first call only asks for the size of the detail structure.
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
                ' The buffer is sized by the first call and freed in the Finally for each
                ' interface, even when the second call fails.
                Dim detailData As IntPtr = Marshal.AllocHGlobal(bufferSize)
                Try
                    ' cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA_W: 8 on 64-bit, 6 on 32-bit.
                    Marshal.WriteInt32(detailData, If(IntPtr.Size = 8, 8, 6))
                    ' The same variable serves as both the buffer size and the required-size
                    ' output.
                    If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailData, bufferSize, bufferSize, IntPtr.Zero) Then
                        ' The path text starts right after the 4-byte cbSize field and runs to its
                        ' terminating null.
                        paths.Add(Marshal.PtrToStringUni(IntPtr.Add(detailData, 4)))
                    End If
                Finally
                    Marshal.FreeHGlobal(detailData)
                End Try
                ' The loop moves on whether or not the path was read. It ends when
                ' SetupDiEnumDeviceInterfaces returns False.
                memberIndex += 1
            End While
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try
        ' The array always holds exactly the paths read, and the result is True only when there is
        ' at least one.
        devicePathName = paths.ToArray()
        Return paths.Count > 0
    End Function

    ''' <summary>
    ''' Asks Windows to send WM_DEVICECHANGE for the interfaces of classGuid to formHandle.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        ' The filter asks for the interface events of one class and gives no path. The window
        ' therefore gets events for every device of that class, and DeviceNameMatch picks out its
        ' own device.
        Dim broadcastInterface As New DEV_BROADCAST_DEVICEINTERFACE
        ' Windows reads the filter's size from this field, so it must equal the marshaled size.
        broadcastInterface.dbcc_size = Marshal.SizeOf(broadcastInterface)
        broadcastInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        broadcastInterface.dbcc_classguid = classGuid
        Dim buffer As IntPtr = Marshal.AllocHGlobal(broadcastInterface.dbcc_size)
        Try
            ' The buffer is freshly allocated, so there is no old content to delete.
            Marshal.StructureToPtr(broadcastInterface, buffer, False)
            ' The handle comes back through the ByRef argument so it can later be given to
            ' StopReceivingDeviceNotifications. Zero means registration failed.
            deviceNotificationHandle = RegisterDeviceNotification(formHandle, buffer, DEVICE_NOTIFY_WINDOW_HANDLE)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        ' A zero handle is ignored, so the result of a failed registration can be passed in
        ' without making a call.
        If deviceNotificationHandle <> IntPtr.Zero Then UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub

    ''' <summary>
    ''' True when the WM_DEVICECHANGE message names a device interface whose name is
    ''' mydevicePathName, ignoring case.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        ' A message without a parameter block, or no path to compare with, never matches.
        If m.LParam = IntPtr.Zero OrElse mydevicePathName Is Nothing Then Return False
        ' DEV_BROADCAST_HDR: dbch_size, then dbch_devicetype.
        Dim size As Int32 = Marshal.ReadInt32(m.LParam, 0)
        ' Broadcasts of any other type are rejected before their bytes could be read as a name.
        If Marshal.ReadInt32(m.LParam, 4) <> DBT_DEVTYP_DEVICEINTERFACE Then Return False
        ' This gives the length in UTF-16 units after the 28-byte header. For example, a broadcast
        ' of size 128 gives (128 - 28) \ 2 = 50 characters, terminating null included.
        Dim nameLength As Int32 = (size - DEV_BROADCAST_NAME_OFFSET) \ 2
        If nameLength <= 0 Then Return False
        ' TrimEnd drops the null terminator and any trailing padding, so only the path text is
        ' compared.
        Dim deviceName As String = Marshal.PtrToStringUni(IntPtr.Add(m.LParam, DEV_BROADCAST_NAME_OFFSET), nameLength).TrimEnd(ChrW(0))
        ' The last argument ignores case, so a path that arrives upper-cased still matches.
        Return String.Compare(deviceName, mydevicePathName, True) = 0
    End Function
#End Region

End Class
