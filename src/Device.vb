Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' A device that Plug and Play lists, by its instance ID (for example USB\VID_2997&amp;PID_0001\...).
''' </summary>
Public Class Device

#Region "Constants and structures"
    ''' <summary>
    ''' With DIGCF_PRESENT from DeviceManagement, this flag makes the set hold the present devices
    ''' of every class. That is why ListDevices passes no class GUID at all.
    ''' </summary>
    Private Const DIGCF_ALLCLASSES As Int32 = &H4
    Private Const CR_SUCCESS As Int32 = 0
    ''' <summary>
    ''' This is a bit of the status word from CM_Get_DevNode_Status. ListDevices also counts a
    ''' device as non-working when only its problem number is nonzero.
    ''' </summary>
    Private Const DN_HAS_PROBLEM As Int32 = &H400
    ''' <summary>
    ''' This is the capacity handed to SetupDiGetDeviceInstanceId. A device whose ID does not fit
    ''' makes that call fail, and the device is left out of the list.
    ''' </summary>
    Private Const MAX_DEVICE_ID_LEN As Int32 = 200

    ''' <summary>
    ''' The layout mirrors the Win32 structure, and cbSize must hold its marshaled size before the
    ''' first enumeration call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVINFO_DATA
        Public cbSize As Int32
        Public ClassGuid As Guid
        Public DevInst As Int32
        Public Reserved As IntPtr
    End Structure
#End Region

#Region "API"
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevsW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function SetupDiGetClassDevs(ByVal ClassGuid As IntPtr, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInfo(ByVal DeviceInfoSet As IntPtr, ByVal MemberIndex As Int32, ByRef DeviceInfoData As SP_DEVINFO_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInstanceIdW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function SetupDiGetDeviceInstanceId(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal DeviceInstanceId As StringBuilder, ByVal DeviceInstanceIdSize As Int32, ByRef RequiredSize As Int32) As Boolean
    End Function

    ''' <summary>
    ''' This returns a CONFIGRET code rather than setting the last error, so its result is checked
    ''' against CR_SUCCESS.
    ''' </summary>
    <DllImport("cfgmgr32.dll")>
    Private Shared Function CM_Get_DevNode_Status(ByRef Status As Int32, ByRef ProblemNumber As Int32, ByVal DevInst As Int32, ByVal Flags As Int32) As Int32
    End Function
#End Region

    Private ReadOnly _PNPDeviceID As String

    ''' <summary>
    ''' The constructor is private, so every Device comes from ListDevices.
    ''' </summary>
    Private Sub New(ByVal PNPDeviceID As String)
        _PNPDeviceID = PNPDeviceID
    End Sub

    Public ReadOnly Property PNPDeviceID() As String
        Get
            Return _PNPDeviceID
        End Get
    End Property

    ''' <summary>
    ''' Every present device of every class.
    ''' </summary>
    Public Shared Function GetAllDevices() As List(Of Device)
        Return ListDevices(False)
    End Function

    ''' <summary>
    ''' The present devices whose node reports a problem.
    ''' </summary>
    Public Shared Function GetNonWorkingDevices() As List(Of Device)
        Return ListDevices(True)
    End Function

    Private Shared Function ListDevices(ByVal nonWorkingOnly As Boolean) As List(Of Device)
        Dim devices As New List(Of Device)
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, DIGCF_ALLCLASSES Or DeviceManagement.DIGCF_PRESENT)
        ' An invalid set handle gives an empty list, never Nothing.
        If deviceInfoSet = New IntPtr(-1) Then Return devices
        Try
            Dim deviceInfo As New SP_DEVINFO_DATA
            ' cbSize is set once, and the same structure is refilled for every member index.
            deviceInfo.cbSize = Marshal.SizeOf(deviceInfo)
            Dim memberIndex As Int32 = 0
            While SetupDiEnumDeviceInfo(deviceInfoSet, memberIndex, deviceInfo)
                Dim instanceId As New StringBuilder(MAX_DEVICE_ID_LEN)
                Dim status As Int32
                Dim problem As Int32
                If SetupDiGetDeviceInstanceId(deviceInfoSet, deviceInfo, instanceId, instanceId.Capacity, 0) Then
                    ' When nonWorkingOnly is False, the OrElse skips the status query entirely.
                    ' Otherwise a device is kept only if the query succeeds and reports a problem.
                    ' A status of &H400, or a problem number of 1, keeps it; a status of 0 with
                    ' problem 0 drops it.
                    If Not nonWorkingOnly OrElse (CM_Get_DevNode_Status(status, problem, deviceInfo.DevInst, 0) = CR_SUCCESS AndAlso ((status And DN_HAS_PROBLEM) <> 0 OrElse problem <> 0)) Then
                        devices.Add(New Device(instanceId.ToString()))
                    End If
                End If
                ' The index advances even when the ID could not be read, so one failing member
                ' does not stop the walk. The loop ends when SetupDiEnumDeviceInfo returns False.
                memberIndex += 1
            End While
        Finally
            ' The info set is freed even if the loop throws.
            DeviceManagement.SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try
        Return devices
    End Function

End Class
