' Drives a USB3 capture device family from a Windows Form. It finds the device among the system's
' HID interfaces, opens it, and exchanges fixed-length HID reports to read and write controller,
' FPGA, I2C and SPI flash registers; a second path through the CyUSB library reflashes boards that
' come up in bootloader mode. Every register method funnels through ExchangeReport, which writes
' one output report with SendReports and then reads one input report with ReadFromDevice, using
' the hidHandle, fileStreamdevicedata and MyHid.Capabilities that FindTheHid or Connect set up.
' HIDCommand builds each request and parses each answer into an ErrorCode, and the flash routines
' add chunking, retries on HID_BUSY and progress events on top. Startup or Connect must succeed
' before register access, CloseConnection or Shutdown releases the handles, and WndProc passes
' WM_DEVICECHANGE messages to OnDeviceChange so that removal of the open device closes it.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.File
Imports System.Text
Imports System.ComponentModel
Imports Microsoft.Win32.SafeHandles
Imports System.Threading
Imports VBLibraries.Utils
Imports CyUSB

''' <summary>
''' Inherits Form so that it owns a window handle: FindTheHid and Connect register that Handle for
''' device notifications, and WndProc receives the resulting WM_DEVICECHANGE messages; reading
''' Handle creates the window handle, so the form does not have to be shown for this to work.
''' </summary>
Public Class SYRILIADVI_2_USB3
    Inherits Form
    ''' <summary>
    ''' PnP ID prefixes matched as substrings by IsSyriliaPresent and
    ''' IsSyriliaPresentInNonWorkingDevice; String.Contains compares them case-sensitively against
    ''' each device's PNPDeviceID text.
    ''' </summary>
    Public Const SYRILIA_OLD_PNPID As String = "USB\VID_04B4&PID_00FA"
    Public Const SYRILIA_GALVIRIX_PNPID As String = "USB\VID_2997&PID_0001"
    Public Const SYRILIA_DALMEVEL_PNPID As String = "USB\VID_2997&PID_0002"
    Public Const SYRILIA_DO_NOT_USE_MSGBOX As Boolean = True

    Public Delegate Sub OnDebugReportEventHandler(ByVal Sender As Object, ByVal ReportMessage As String)
    ''' <summary>
    ''' Raised with human-readable status text during bootloader downloads and flash programming,
    ''' such as "Erasing EDID...", and kept separate from the diagnostic stream carried by
    ''' OnDebugReport.
    ''' </summary>
    Public Event OnSYRILIAActionReport As OnSYRILIAActionReportEventHandler
    Public Delegate Sub OnSYRILIAActionReportEventHandler(ByVal Sender As Object, ByVal ActionDescription As String)
    Public Delegate Sub OnDeviceConnectedEventHandler(ByVal Sender As Object, ByVal Device As String)
    ''' <summary>
    ''' OnDeviceConnected is raised by FindTheHid and Connect only after the read/write handle has
    ''' been reopened successfully; OnDeviceDisconnected is raised by CloseCommunications only while
    ''' myDeviceDetected is still True, so closing twice raises it once.
    ''' </summary>
    Public Event OnDeviceConnected As OnDeviceConnectedEventHandler
    Public Delegate Sub OnDeviceDisconnectedEventHandler(ByVal Sender As Object, ByVal Device As String)
    Public Event OnDeviceDisconnected As OnDeviceDisconnectedEventHandler
    ''' <summary>
    ''' Carries diagnostic lines; DebugWriteLine raises it only while EnableDebugConsoleWrite is
    ''' True, but many methods raise it directly, so those messages arrive regardless of that flag.
    ''' </summary>
    Public Event OnDebugReport As OnDebugReportEventHandler
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)
    Public Delegate Sub OnTaskProgressionEventHandler(ByVal Sender As Object, ByVal Percent As Byte)
    ''' <summary>
    ''' Percent runs from 0 to 100 and is raised by SPILocationErase, SPILocationSaveAs and
    ''' SPILocationProgramFromFile; each starts at 0 and sends 100 on success, and the values in
    ''' between are computed as Double and narrowed to Byte.
    ''' </summary>
    Public Event OnTaskProgression As OnTaskProgressionEventHandler
    Public Delegate Sub OnDeviceAttachedEventHandler(ByVal Sender As Object, ByVal Device As String)
    Public Event OnDeviceAttached As OnDeviceAttachedEventHandler
    Public Delegate Sub OnRxReportEventHandler(ByVal Sender As Object, ByVal DataRx() As Byte)
    ''' <summary>
    ''' OnRxReport and OnTxReport hand over the whole report buffers, so index 0 is the report ID
    ''' byte and the payload starts at index 1.
    ''' </summary>
    Public Event OnRxReport As OnRxReportEventHandler
    Public Delegate Sub OnTxReportEventHandler(ByVal Sender As Object, ByVal DataTx() As Byte)
    Public Event OnTxReport As OnTxReportEventHandler

    ''' <summary>
    ''' CyBootDevice holds the last bootloader-mode FX3 accepted by usbDevices_DeviceAdded;
    ''' CyDeviceProgrammingInProgress is held True around DownloadFirmwareInSPIEEPROM so that attach
    ''' events arriving during a download are ignored.
    ''' </summary>
    Dim CyBootDevice As CyUSBDevice
    Dim CyDeviceProgrammingInProgress As Boolean = False

    ''' <summary>
    ''' Filled by RegisterForDeviceNotifications in FindTheHid and Connect, and handed back to
    ''' StopReceivingDeviceNotifications by CloseConnection and Shutdown.
    ''' </summary>
    Private deviceNotificationHandle As IntPtr
    ''' <summary>
    ''' Becomes True when a device matched but could not be reopened for reading and writing; this
    ''' class only ever assigns True to it.
    ''' </summary>
    Private exclusiveAccess As Boolean
    ''' <summary>
    ''' Wraps hidHandle for output reports: SendReports writes through it, while input reports are
    ''' read by control transfer in ReceivedReports and do not pass through the stream. It is
    ''' created only when the device reports a non-zero input report length.
    ''' </summary>
    Private fileStreamdevicedata As FileStream
    ''' <summary>
    ''' During discovery this holds a zero-access handle used only to query attributes; after a
    ''' successful setup it holds the GENERIC_READ/GENERIC_WRITE handle that all report traffic
    ''' uses.
    ''' </summary>
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    ''' <summary>
    ''' Connection flag: ReadFromDevice tests it to decide whether to rediscover the device, and
    ''' CloseCommunications clears it; myDevicePathName is the path that was matched, which
    ''' OnDeviceChange compares with devices that arrive or leave.
    ''' </summary>
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private MyDebugging As New Debugging()
    Private MyDeviceManagement As New DeviceManagement()
    Private MyHid As New Hid()
    ''' <summary>
    ''' Builds request reports and parses answers. It is Nothing after Terminate, which makes every
    ''' register method return HID_PC_EXCEPTION (and GetDeviceSPILocation return Nothing) until
    ''' Startup creates a new one.
    ''' </summary>
    Private CommandBuilder As HIDCommand
    Private EnableLog As Boolean = True
    ''' <summary>
    ''' The CyUSB device list behind bootloader detection: its DeviceAttached event starts the
    ''' reflash path, and DownloadFirmwareInSPIEEPROM scans it for the re-enumerated programmer.
    ''' </summary>
    Private usbDevices As USBDeviceList

    ''' <summary>
    ''' Vendor and product IDs kept as four-digit hexadecimal strings; the Integer fields that
    ''' follow are parsed from them and are what the ID tests compare against.
    ''' </summary>
    Dim US3VendorIdCypress As String = "04B4"
    Dim US3ProductIdCypress As String = "00FA"
    Dim US3VendorIdSyrilia As String = "2997"
    Dim US3ProductIdGalvirix As String = "0001"
    Dim US3ProductIdDalmevel As String = "0002"
    Dim US3ProductIdGalvirix4K As String = "0004"

    ''' <summary>
    ''' Parsed once per instance by the field initializers; AllowHexSpecifier reads the digits as
    ''' hexadecimal and does not accept a "0x" prefix, so "0004" becomes 4 and "0001" becomes 1.
    ''' </summary>
    Dim VendorIDCypress As Integer = Int32.Parse(US3VendorIdCypress, Globalization.NumberStyles.AllowHexSpecifier)
    Dim ProductIDCypress As Integer = Int32.Parse(US3ProductIdCypress, Globalization.NumberStyles.AllowHexSpecifier)
    Dim VendorIDNIGENI As Integer = Int32.Parse(US3VendorIdSyrilia, Globalization.NumberStyles.AllowHexSpecifier)
    Dim ProductIDGalvirix As Integer = Int32.Parse(US3ProductIdGalvirix, Globalization.NumberStyles.AllowHexSpecifier)
    Dim ProductIDDalmevel As Integer = Int32.Parse(US3ProductIdGalvirix, Globalization.NumberStyles.AllowHexSpecifier)
    Dim ProductIDGalvirix4K As Integer = Int32.Parse(US3ProductIdGalvirix4K, Globalization.NumberStyles.AllowHexSpecifier)
    Dim EnableDebugConsoleWrite As Boolean = True

    ''' <summary>
    ''' Returns the live CyUSB list itself, which is Nothing once Terminate has run, until Startup.
    ''' </summary>
    Public ReadOnly Property GetDeviceInBootmodeList() As USBDeviceList
        Get
            GetDeviceInBootmodeList = usbDevices
        End Get
    End Property

    ''' <summary>
    ''' Called from WndProc for WM_DEVICECHANGE. DeviceNameMatch compares the notification's device
    ''' path with myDevicePathName, so only the device this instance last matched produces events.
    ''' An arrival only raises OnDeviceAttached and reopens nothing, so the caller has to reconnect
    ''' with Connect or Startup. Exceptions are reported through Hid.DisplayException and rethrown
    ''' into WndProc.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As Message)
        Try
            'The WParam value identifies what is occurring.
            If m.WParam.ToInt32 = &H8000 Then ' DBT_DEVICEARRIVAL
                DebugWriteLine("A device has been attached.")
                'Find out if it is the device we want to access.
                If MyDeviceManagement.DeviceNameMatch(m, myDevicePathName) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device attached.")
                    RaiseEvent OnDeviceAttached(Me, myDevicePathName)
                End If

            ElseIf m.WParam.ToInt32 = &H8004 Then ' DBT_DEVICEREMOVECOMPLETE
                DebugWriteLine("A device has been removed.")
                'Find out if it is the device we want to access.
                If MyDeviceManagement.DeviceNameMatch(m, myDevicePathName) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device removed.")
                    ' CloseCommunications releases the stream and handle, and raises
                    ' OnDeviceDisconnected only if this instance was connected, so a removal
                    ' seen before Connect or FindTheHid raises only the debug report.
                    CloseCommunications()
                End If

            ElseIf m.WParam.ToInt32 = &H7 Then ' DBT_DEVNODES_CHANGED
                ' A USB device has been attached or removed.
                Console.WriteLine("A device has node changed.")
            End If

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' MyBase.New and the field initializers run first. SetClassGuid is called before the
    ''' USBDeviceList is constructed, so the list is created with that GUID already in place for
    ''' CyUSB device lookups, and both CyUSB events are wired before any attach can be reported.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        CyUSB.CyConst.SetClassGuid("{CDBF8987-75F1-468e-8217-97197F88F773}")
        usbDevices = New USBDeviceList(CyConst.DEVICES_CYUSB)
        AddHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
        AddHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved

        ' CommandBuilder has no field initializer, so the constructor is where it first exists;
        ' Startup recreates all four helpers after Terminate has cleared them.
        MyDebugging = New Debugging()
        MyDeviceManagement = New DeviceManagement()
        MyHid = New Hid()
        CommandBuilder = New HIDCommand
        EnableDebugConsoleWrite = True
    End Sub

    ''' <summary>
    ''' Drops the helper objects and detaches both CyUSB handlers before releasing the list, so no
    ''' later bootloader attach reaches usbDevices_DeviceAdded. It does not close the HID handle or
    ''' stream, which is why Shutdown calls CloseCommunications first. Afterwards FindTheHid and
    ''' Connect throw and register methods return HID_PC_EXCEPTION until Startup rebuilds the
    ''' helpers.
    ''' </summary>
    Public Sub Terminate()
        MyDebugging = Nothing
        MyDeviceManagement = Nothing
        MyHid = Nothing
        If Not usbDevices Is Nothing Then
            RemoveHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
            RemoveHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved
        End If

        usbDevices = Nothing
        CommandBuilder = Nothing
    End Sub

#Region "Find our Device"

    ''' <summary>
    ''' Enumerates every HID interface, opens each path with zero access just to read its vendor and
    ''' product IDs, and stops at the first one that passes the ID test. For that device it
    ''' registers for notifications on this form's Handle, reads capabilities, then swaps the query
    ''' handle for a read/write one and builds the FileStream that SendReports uses. The result is
    ''' myDeviceDetected, which is True as soon as the IDs match, even if registration or the
    ''' read/write open fails later; only OnDeviceConnected confirms the full setup.
    ''' logOndiscoveryOnly suppresses only the "Device not found." debug event.
    ''' </summary>
    Private Function FindTheHid(Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean
        Try
            Dim devicePathName As String()
            Dim deviceFound As Boolean
            Dim hidGuid As Guid
            Dim memberIndex As Integer
            Dim result As Boolean
            Dim readBuffer() As Byte = Nothing
            Dim writeBuffer() As Byte = Nothing

            ' Cleared first so a search that finds nothing leaves the instance marked
            ' disconnected; the 128-entry array is the buffer handed to FindDeviceFromGuid, and
            ' the loop walks it up to its Length.
            myDeviceDetected = False
            ReDim devicePathName(127)
            ' Set the Hid GUID
            Hid.HidD_GetHidGuid(hidGuid)
            'Fill an array with the device path names of all attached HIDs.
            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & hidGuid.ToString)
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

            'If at least one HID is found,...
            If deviceFound Then

                memberIndex = 0

                ' Each pass overwrites hidHandle; handles for rejected devices are closed before
                ' moving on, so when the loop exits on a match only that device's handle is left
                ' open.
                Do
                    'Open a handle to the device.
                    hidHandle = FileIO.CreateFile(devicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " & hidHandle.ToString)

                    If Not hidHandle.IsInvalid Then

                        ' HidD_GetAttributes requires the structure's Size member to hold its byte
                        ' size before the call; without it the call fails and the device is
                        ' skipped as unreadable.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        ' Retrieve the Device Attributes

                        result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If result Then
                            ' A device is accepted when its IDs equal VendorIDCypress and
                            ' ProductIDCypress, or when its vendor is VendorIDNIGENI and its
                            ' product ID is below 65535. Example: vendor VendorIDNIGENI with
                            ' product 4 passes, while product 4 under any other vendor fails.
                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " & MyHid.DeviceAttributes.Size)
                            DebugWriteLine("  Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))
                            'Find out if the device is and SYRILIA one.

                            If (
                                ((MyHid.DeviceAttributes.VendorID = VendorIDCypress) And (MyHid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID = ProductIDGalvirix)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID = ProductIDGalvirix4K)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID < 65535))
                               ) Then

                                DebugWriteLine("  My device detected")
                                RaiseEvent OnDebugReport(Me, "Device detected: ")
                                RaiseEvent OnDebugReport(Me, "  Vendor ID = " & Hex(MyHid.DeviceAttributes.VendorID))
                                RaiseEvent OnDebugReport(Me, "  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID))
                                myDeviceDetected = True
                                ' Keeping the path is what lets OnDeviceChange recognise this
                                ' device later, and it is the path the read/write CreateFile
                                ' reopens.
                                myDevicePathName = devicePathName(memberIndex)
                                Exit Do
                            Else

                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If myDeviceDetected Then RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    'Keep looking until we find the device or there are no devices left to examine.
                    memberIndex = memberIndex + 1
                Loop Until myDeviceDetected Or (memberIndex = devicePathName.Length)
            End If
            ' After a match the order is: register notifications, read capabilities and input
            ' buffer settings while the query handle is still open, then close it and reopen with
            ' read/write access. If registration fails the method still returns True, but only the
            ' query handle stays open and OnDeviceConnected is not raised.
            If myDeviceDetected Then
                'The Hid exists. Register to receive notifications if it's attached 
                'or removed.

                result = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, Handle, hidGuid, deviceNotificationHandle)
                DebugWriteLine("RegisterForDeviceNotifications = " & CStr(result))

                ' Capabilities supply InputReportByteLength and OutputReportByteLength, which set
                ' the size of every report that SendReports and ReceivedReports build.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                If result Then
                    'Find out if the device is a system mouse or keyboard.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)
                    ' Uses the still-open query handle, so it has to run before that handle is
                    ' closed and replaced.
                    GetInputReportBufferSize()

                    'Get a handle that allows writing to the device by calling CreateFile()
                    'for the handle created for device events/enumeration earlier.
                    hidHandle.Close()
                    ' Both share modes are kept on the read/write open, so other handles to the
                    ' same device can stay open alongside this one.
                    hidHandle = FileIO.CreateFile( _
                    myDevicePathName, _
                    FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, _
                    FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                    IntPtr.Zero, _
                    FileIO.OPEN_EXISTING, _
                    0, _
                    0)

                    ' An invalid handle here means the read/write open was refused:
                    ' exclusiveAccess is set, no FileStream is created and OnDeviceConnected is
                    ' not raised, although the method still reports the device as detected.
                    If hidHandle.IsInvalid Then
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " & hidUsage & ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        ' The FileStream shares hidHandle, uses a buffer the size of one input
                        ' report (readBuffer only supplies that length) and is opened with isAsync
                        ' False. Example: an InputReportByteLength of 65 gives a 65-byte buffer.
                        If MyHid.Capabilities.InputReportByteLength > 0 Then
                            ReDim readBuffer(CInt(MyHid.Capabilities.InputReportByteLength - 1))
                            ' Create a filestream. Read and Write calls use the FileStream.
                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, readBuffer.Length, False)
                        End If

                        If MyHid.Capabilities.OutputReportByteLength > 0 Then
                            ReDim writeBuffer(CInt(MyHid.Capabilities.OutputReportByteLength - 1))
                        End If

                        'Notify the parent form of the attached device.
                        RaiseEvent OnDeviceConnected(Me, myDevicePathName)
                        ' Runs after the OnDeviceConnected handlers have returned, so any report
                        ' exchange a handler starts happens before this queue flush.
                        MyHid.FlushQueue(hidHandle)
                    End If
                End If
            Else
                If Not (logOndiscoveryOnly) Then
                    RaiseEvent OnDebugReport(Me, "Device not found.")
                End If
                DebugWriteLine(" Device not found.")
            End If
            ' Startup returns this value as its own result, and ReadFromDevice stores it back into
            ' the connection flag.
            FindTheHid = myDeviceDetected
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same discovery as FindTheHid, but only the device whose path equals DevicePath is accepted.
    ''' The path must match the enumeration string exactly, as returned by ListSYRILIADevice.
    ''' </summary>
    Public Function Connect(ByVal DevicePath As String, Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean
        Try
            Dim devicePathName As String()
            Dim deviceFound As Boolean
            Dim hidGuid As Guid
            Dim memberIndex As Integer
            Dim result As Boolean
            Dim readBuffer() As Byte = Nothing
            Dim writeBuffer() As Byte = Nothing
            ' Apart from the path comparison, discovery, ID matching and handle setup repeat
            ' FindTheHid step for step, so a change to one of them has to be made in both.
            myDeviceDetected = False
            ReDim devicePathName(127)
            ' Set the Hid GUID
            Hid.HidD_GetHidGuid(hidGuid)
            'Fill an array with the device path names of all attached HIDs.
            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & hidGuid.ToString)
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)
            'If at least one HID is found,...
            If deviceFound Then

                memberIndex = 0

                Do
                    'Open a handle to the device.
                    hidHandle = FileIO.CreateFile(devicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " & hidHandle.ToString)

                    If Not hidHandle.IsInvalid Then

                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        ' Retrieve the Device Attributes

                        result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If result Then
                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " & MyHid.DeviceAttributes.Size)
                            DebugWriteLine("  Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))
                            'Find out if the device is and SYRILIA one.

                            If (
                                ((MyHid.DeviceAttributes.VendorID = VendorIDCypress) And (MyHid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID = ProductIDGalvirix)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID = ProductIDGalvirix4K)) OrElse
                                 ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (MyHid.DeviceAttributes.ProductID < 65535))
                               ) Then 'SYRILIA GALVIRIX 

                                ' The comparison is ordinal and case-sensitive, so the path must
                                ' come unaltered from ListSYRILIADevice.
                                If (devicePathName(memberIndex) = DevicePath) Then
                                    DebugWriteLine("  My device detected")
                                    RaiseEvent OnDebugReport(Me, "Device detected: ")
                                    RaiseEvent OnDebugReport(Me, "  Vendor ID = " & Hex(MyHid.DeviceAttributes.VendorID))
                                    RaiseEvent OnDebugReport(Me, "  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID))
                                    myDeviceDetected = True
                                    myDevicePathName = devicePathName(memberIndex)
                                    Exit Do
                                End If
                                ' Reached when the IDs match but the path differs: the handle is
                                ' closed and the search continues, so another matching board is
                                ' passed over unless its path is the one requested.
                                myDeviceDetected = False
                                hidHandle.Close()
                            Else
                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If myDeviceDetected Then RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    'Keep looking until we find the device or there are no devices left to examine.
                    memberIndex = memberIndex + 1
                Loop Until myDeviceDetected Or (memberIndex = devicePathName.Length)
            End If
            ' Setup after the match is the same as in FindTheHid, including returning True when
            ' notification registration or the read/write reopen fails.
            If myDeviceDetected Then
                'The Hid exists. Register to receive notifications if it's attached 
                'or removed.

                result = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, Handle, hidGuid, deviceNotificationHandle)
                DebugWriteLine("RegisterForDeviceNotifications = " & CStr(result))

                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                If result Then
                    'Find out if the device is a system mouse or keyboard.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)
                    GetInputReportBufferSize()

                    'Get a handle that allows writing to the device by calling CreateFile()
                    'for the handle created for device events/enumeration earlier.
                    hidHandle.Close()
                    hidHandle = FileIO.CreateFile( _
                    myDevicePathName, _
                    FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, _
                    FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                    IntPtr.Zero, _
                    FileIO.OPEN_EXISTING, _
                    0, _
                    0)

                    If hidHandle.IsInvalid Then
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " & hidUsage & ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        If MyHid.Capabilities.InputReportByteLength > 0 Then
                            ReDim readBuffer(CInt(MyHid.Capabilities.InputReportByteLength - 1))
                            ' Create a filestream. Read and Write calls use the FileStream.
                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, readBuffer.Length, False)
                        End If

                        If MyHid.Capabilities.OutputReportByteLength > 0 Then
                            ReDim writeBuffer(CInt(MyHid.Capabilities.OutputReportByteLength - 1))
                        End If

                        'Notify the parent form of the attached device.
                        RaiseEvent OnDeviceConnected(Me, myDevicePathName)
                        MyHid.FlushQueue(hidHandle)
                    End If
                End If
            Else
                If Not (logOndiscoveryOnly) Then RaiseEvent OnDebugReport(Me, "Device not found.")
                DebugWriteLine(" Device not found.")
            End If
            Connect = myDeviceDetected
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
    ' This Class Function enumerate the device attached to this host PC
    ' with the compatible VID/PID combo - They do not need to be opened
    ' in order to be listed.
    ' Input
    '  logOnDiscoveryOnly - boolean value if the function should be logging
    '                       the device path to the calling form
    ' Output
    '  array of device path to SYRILIA based product
    Public Shared Function ListSYRILIADevice(Optional ByVal logOndiscoveryOnly As Boolean = False) As String()
        ' Works only on locals, so it can be Shared and runs without an instance or an open
        ' connection. It opens each HID with zero access, keeps the paths whose IDs pass the same
        ' test as FindTheHid, and closes every valid handle it opened before moving to the next
        ' entry.
        Dim devicePathName As String()
        Dim deviceFound As Boolean
        Dim hidGuid As Guid
        Dim memberIndex As Integer
        Dim result As Boolean
        Dim myDeviceDetected As Integer = 0
        ' DevicesList starts with one empty slot and is grown with ReDim Preserve to the match
        ' count plus one before each store, so the first match overwrites slot 0. Example: two
        ' matches give ReDim(0) then ReDim(1), a two-element array in enumeration order.
        Dim DevicesList() As String = {""}
        ReDim devicePathName(127)
        Dim hidHandle As SafeFileHandle
        Dim deviceHid As New Hid()

        Dim DeviceManagement As New DeviceManagement()
        ' Local copies of the instance ID fields, needed because a Shared method cannot read
        ' instance fields; keep them identical to the fields at the top of the class.
        Dim US3VendorIdCypress As String = "04B4"
        Dim US3ProductIdCypress As String = "00FA"
        Dim US3VendorIdSyrilia As String = "2997"
        Dim US3ProductIdGalvirix As String = "0001"
        Dim US3ProductIdDalmevel As String = "0002"
        Dim US3ProductIdGalvirix4K As String = "0004"
        Dim VendorIDCypress As Integer = Int32.Parse(US3VendorIdCypress, Globalization.NumberStyles.AllowHexSpecifier)
        Dim ProductIDCypress As Integer = Int32.Parse(US3ProductIdCypress, Globalization.NumberStyles.AllowHexSpecifier)
        Dim VendorIDNIGENI As Integer = Int32.Parse(US3VendorIdSyrilia, Globalization.NumberStyles.AllowHexSpecifier)
        Dim ProductIDGalvirix As Integer = Int32.Parse(US3ProductIdGalvirix, Globalization.NumberStyles.AllowHexSpecifier)
        Dim ProductIDDalmevel As Integer = Int32.Parse(US3ProductIdGalvirix, Globalization.NumberStyles.AllowHexSpecifier)
        Dim ProductIDGalvirix4K As Integer = Int32.Parse(US3ProductIdGalvirix4K, Globalization.NumberStyles.AllowHexSpecifier)
        Try
            ' Set the Hid GUID
            Hid.HidD_GetHidGuid(hidGuid)
            'Fill an array with the device path names of all attached HIDs.
            deviceFound = DeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

            'If at least one HID is found,...
            If deviceFound Then
                memberIndex = 0

                Do
                    'Open a handle to the device.
                    hidHandle = FileIO.CreateFile(devicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    If Not hidHandle.IsInvalid Then

                        deviceHid.DeviceAttributes.Size = Marshal.SizeOf(deviceHid.DeviceAttributes)

                        ' Retrieve the Device Attributes

                        result = Hid.HidD_GetAttributes(hidHandle, deviceHid.DeviceAttributes)
                        'Find out if the device is and SYRILIA one.
                        If result Then
                            If (
                                ((deviceHid.DeviceAttributes.VendorID = VendorIDCypress) And (deviceHid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse
                                 ((deviceHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (deviceHid.DeviceAttributes.ProductID = ProductIDGalvirix)) OrElse
                                 ((deviceHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (deviceHid.DeviceAttributes.ProductID = ProductIDGalvirix4K)) OrElse
                                 ((deviceHid.DeviceAttributes.VendorID = VendorIDNIGENI) And (deviceHid.DeviceAttributes.ProductID < 65535))
                               ) Then 'SYRILIA GALVIRIX 
                                ReDim Preserve DevicesList(myDeviceDetected)

                                DevicesList(myDeviceDetected) = devicePathName(memberIndex)
                                ' Here myDeviceDetected is a local match count, not the instance
                                ' flag, and it also serves as the next free index in DevicesList.
                                myDeviceDetected += 1
                                hidHandle.Close()
                            Else
                                hidHandle.Close()
                            End If
                        Else
                            hidHandle.Close()
                        End If
                    End If
                    'Keep looking until there are no devices left to examine.
                    memberIndex = memberIndex + 1
                Loop Until memberIndex = devicePathName.Length
            End If
            ' An empty search returns Nothing rather than an empty array, so callers must test for
            ' Nothing, as GetNumberOfSYRILIADevice and IsDevicePresent do.
            If myDeviceDetected > 0 Then
                ListSYRILIADevice = DevicesList
            Else
                ListSYRILIADevice = Nothing
            End If
        Catch ex As Exception
            ' Exceptions are reported and swallowed, so callers receive Nothing just as if no
            ' device had been found.
            Hid.DisplayException("ListSYRILIADevice", ex)
            ListSYRILIADevice = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts through a full ListSYRILIADevice enumeration, so each call briefly opens every HID
    ''' once; Nothing or any exception yields 0.
    ''' </summary>
    Public Shared Function GetNumberOfSYRILIADevice() As Integer
        Try
            Dim listDevice() As String = ListSYRILIADevice()
            If Not listDevice Is Nothing Then
                Return listDevice.GetLength(0)
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region

#Region "USB communication for the Highlevel functions"

    ''' <summary>
    ''' Closes the FileStream before the handle it wraps, raises OnDeviceDisconnected only if a
    ''' connection was marked, then clears myDeviceDetected so the next ReadFromDevice runs
    ''' discovery again. The field references are kept, so fileStreamdevicedata still exists
    ''' afterwards but reports CanWrite as False.
    ''' </summary>
    Private Sub CloseCommunications()
        If Not (fileStreamdevicedata Is Nothing) Then
            fileStreamdevicedata.Close()
        End If
        If Not hidHandle Is Nothing Then
            If Not (hidHandle.IsInvalid) Then
                hidHandle.Close()
            End If
        End If
        If myDeviceDetected Then RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
        myDeviceDetected = False
    End Sub

    ''' <summary>
    ''' Subscribed in New and Startup and detached in Terminate, but takes no action when a CyUSB
    ''' device is removed.
    ''' </summary>
    Private Sub usbDevices_DeviceRemoved(ByVal Sender As Object, ByVal e As EventArgs)
    End Sub
    ''' <summary>
    ''' Only a CyFX3Device whose bootloader is running starts a reflash; any other device, or an
    ''' attach while CyDeviceProgrammingInProgress is True, returns at once. The whole download,
    ''' including the wait for the programmer to enumerate and the file dialog, runs synchronously
    ''' inside this CyUSB event.
    ''' </summary>
    Private Sub usbDevices_DeviceAdded(ByVal Sender As Object, ByVal e As EventArgs)
        Dim fx3 As CyFX3Device = TryCast(CType(e, USBEventArgs).Device, CyFX3Device)
        If fx3 Is Nothing OrElse Not fx3.IsBootLoaderRunning OrElse CyDeviceProgrammingInProgress Then Exit Sub
        CyBootDevice = fx3
        ' Set before the download, which pumps messages with Application.DoEvents, so an attach
        ' event handled in the meantime returns early instead of starting a second download.
        CyDeviceProgrammingInProgress = True
        DownloadFirmwareInSPIEEPROM(CyBootDevice)
        CyDeviceProgrammingInProgress = False
    End Sub
    ''' <summary>
    ''' First stage of reflashing: loads CyBootProgrammer.img into the bootloader device's RAM so
    ''' the board re-enumerates as the programmer that DownloadFirmwareInSPIEEPROM then waits for.
    ''' The image is looked for next to the executable first, then two directories above it; if
    ''' neither exists the user is told in a message box and False is returned.
    ''' </summary>
    Private Function PrepareForFirmwareDownload(ByVal CyBootDevice As CyUSBDevice) As Boolean
        If Not (CyBootDevice) Is Nothing Then

            Dim fx3 As CyFX3Device
            fx3 = CyBootDevice
            ' A device whose bootloader is not running cannot take a RAM download, so the user is
            ' asked to reset it and nothing is sent.
            If Not fx3.IsBootLoaderRunning Then
                MessageBox.Show("Please reset your device to download firmware", "Bootloader is not running")
                Return False
            End If
            RaiseEvent OnSYRILIAActionReport(Me, "Downloading Cypress Boot Programmer...")
            Application.DoEvents()
            Dim fx3ErrorCode As FX3_FWDWNLOAD_ERROR_CODE = 0
            Dim fwImageFileName As String
            Dim fx3BootImageImageDirectory = System.IO.Path.Combine(Directory.GetParent(Application.ExecutablePath).FullName, "CyBootProgrammer.img")
            '
            ' THIS CODE FIND THE CyBooter.img For Source code during development
            Dim fx3BootImageSourceDirectory = System.IO.Path.Combine(Directory.GetParent(Application.ExecutablePath).FullName, "..\\..\\CyBootProgrammer.img")
            fwImageFileName = Nothing
            If File.Exists(fx3BootImageImageDirectory) Then
                fwImageFileName = fx3BootImageImageDirectory
            ElseIf File.Exists(fx3BootImageSourceDirectory) Then
                fwImageFileName = fx3BootImageSourceDirectory
            Else
                MessageBox.Show("Can't find the file", "CyBootProgrammer.img")
                Return False
            End If
            fx3ErrorCode = fx3.DownloadFw(fwImageFileName, FX3_FWDWNLOAD_MEDIA_TYPE.RAM) ' There are two binary images that can be loaded. Storage media can be choosen here. 
            RaiseEvent OnSYRILIAActionReport(Me, "Programming of Boot Programmer " & fx3.GetFwErrorString(fx3ErrorCode))
            Application.DoEvents()
            ' Only the FAILED code stops the sequence; any other code from DownloadFw is shown
            ' through GetFwErrorString and the method still returns True.
            If fx3ErrorCode = FX3_FWDWNLOAD_ERROR_CODE.FAILED Then
                Return False
            End If
            RaiseEvent OnSYRILIAActionReport(Me, "Waiting for Cypress Boot Programmer device to enumerate....")
            Application.DoEvents()
            Return True
        End If
        Return False


    End Function

    ''' <summary>
    ''' Once the boot programmer is in RAM, polls usbDevices after each one-second wait for a device
    ''' with ProductID &amp;H4720 and hands the first one found to DownloadUserImgInSPIEEPROM. The
    ''' counter is decremented before it is tested, so the list is scanned nine times: wait, 9,
    ''' scan; ... wait, 1, scan; wait, 0, exit. A timeout ends the sub silently, with no event
    ''' raised.
    ''' </summary>
    Private Sub DownloadFirmwareInSPIEEPROM(ByVal CyBootDevice As CyUSBDevice)
        Dim MyFx3 As CyFX3Device = Nothing
        Dim I As Integer
        Dim WaitProgrammerCounter As Integer = 10
        If Not PrepareForFirmwareDownload(CyBootDevice) Then
            Exit Sub
        End If
        Do
            Call BaseUtility.Time.Wait(1000)
            WaitProgrammerCounter -= 1
            If WaitProgrammerCounter = 0 Then ' 10 seconds timeout
                Exit Sub
            End If

            ' MyFx3 is reset to Nothing after each non-matching entry, so leaving the For loop
            ' with a value means a match, while Nothing keeps the outer Do loop waiting.
            For I = 0 To usbDevices.Count - 1
                MyFx3 = usbDevices(I)
                If Not MyFx3 Is Nothing AndAlso MyFx3.ProductID = &H4720 Then
                    Exit For
                End If
                MyFx3 = Nothing
            Next
        Loop While MyFx3 Is Nothing

        DownloadUserImgInSPIEEPROM(MyFx3)
    End Sub

    ''' <summary>
    ''' Public one-step download of any firmware file into the RAM of a bootloader-mode FX3. Unlike
    ''' PrepareForFirmwareDownload it reports through OnSYRILIAActionReport instead of message
    ''' boxes, and it returns True only for SUCCESS.
    ''' </summary>
    Public Function DowloadFx3FirmwareToRAM(ByVal CyBootDevice As CyUSBDevice, ByVal Firmware As String) As Boolean

        If Not (CyBootDevice) Is Nothing Then

            Dim fx3 As CyFX3Device
            fx3 = CyBootDevice

            If Not fx3 Is Nothing Then
                ' Download SYRILIA USB3 firmware to RAM

                If Not fx3.IsBootLoaderRunning Then
                    RaiseEvent OnSYRILIAActionReport(Me, "Please reset your device to download firmware")
                    Return False
                End If
                Dim fx3ErrorCode As FX3_FWDWNLOAD_ERROR_CODE = 0
                RaiseEvent OnSYRILIAActionReport(Me, "Programming RAM of " & fx3.FriendlyName)
                Application.DoEvents()
                fx3ErrorCode = fx3.DownloadFw(Firmware, FX3_FWDWNLOAD_MEDIA_TYPE.RAM) ' There are two binary images that can be loaded. Storage media can be choosen here. 
                Application.DoEvents()
                If fx3ErrorCode = FX3_FWDWNLOAD_ERROR_CODE.SUCCESS Then
                    Return True
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "Firmware Download Error = " + fx3ErrorCode.ToString)
                End If
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Final reflash stage: asks the user for an .img file and writes it to SPI flash through the
    ''' programmer device passed in. A Nothing device short-circuits before the dialog opens, and
    ''' that case, like a cancelled dialog, reports "User Cancelled operation". The DownloadFw
    ''' result is reported only as text and is not returned.
    ''' </summary>
    Public Sub DownloadUserImgInSPIEEPROM(ByRef Fx3 As CyFX3Device)
        Dim fx3ErrorCode As FX3_FWDWNLOAD_ERROR_CODE = 1
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Firmware Image files (*.img) | *.img"

        If (Not Fx3 Is Nothing) AndAlso (dlg.ShowDialog = Windows.Forms.DialogResult.OK) Then
            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH in Progress...")
            Application.DoEvents()
            fx3ErrorCode = Fx3.DownloadFw(dlg.FileName, FX3_FWDWNLOAD_MEDIA_TYPE.SPIFLASH) ' We specify to program the SPI FLASH since we user has specified a SPI FLASH Image to load.
            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH " & Fx3.GetFwErrorString(fx3ErrorCode))
            Application.DoEvents()
        Else
            RaiseEvent OnSYRILIAActionReport(Me, "User Cancelled operation")
            Application.DoEvents()

        End If
        dlg.FileName = ""
    End Sub

#End Region
    ''' <summary>
    ''' Writes nothing to the console: the message goes to OnDebugReport handlers, and only while
    ''' EnableDebugConsoleWrite is True.
    ''' </summary>
    Public Sub DebugWriteLine(ByVal message As String)
        If EnableDebugConsoleWrite Then
            RaiseEvent OnDebugReport(Me, message)
        End If
    End Sub

    ''' <summary>
    ''' Used only to choose the wording for HID_REG_ACCES_NOT_SUPPORTED in MessageBoxHIDErrorCode;
    ''' GetDeviceSPILocation passes Read.
    ''' </summary>
    Public Enum RequestType
        Read
        Write
        Unspecified
    End Enum


#Region "Public structures"
    ''' <summary>
    ''' Major/minor pair filled by GetUSB3ControllerVersion, which reads one register per field, and
    ''' by GetVideoProcessorVersion, which splits one byte into nibbles.
    ''' </summary>
    Public Structure version
        Public Major As Byte
        Public Minor As Byte
        Public Sub New(ByVal Major As Byte, ByVal Minor As Byte)
            Me.Major = Major
            Me.Minor = Minor
        End Sub

    End Structure
#End Region

#Region "Public interface with the SYRILIA to do device specific activity (without USB knowledge)"
    ''' <summary>
    ''' Scans the list from Device.GetNonWorkingDevices for a PnP ID containing one of the three
    ''' SYRILIA_*_PNPID prefixes and returns True at the first hit. An exception lands in the empty
    ''' Catch, after which the function ends and returns False, the Boolean default.
    ''' </summary>
    Public Shared Function IsSyriliaPresentInNonWorkingDevice() As Boolean
        Try
            Dim nonWorkingDevices As List(Of Device) = Device.GetNonWorkingDevices()
            If Not nonWorkingDevices Is Nothing Then
                For Each nonworkingDevice As Device In nonWorkingDevices
                    If nonworkingDevice.PNPDeviceID.Contains(SYRILIA_OLD_PNPID) Then
                        Return True
                    ElseIf nonworkingDevice.PNPDeviceID.Contains(SYRILIA_GALVIRIX_PNPID) Then
                        Return True
                    ElseIf nonworkingDevice.PNPDeviceID.Contains(SYRILIA_DALMEVEL_PNPID) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
        End Try
    End Function

    'Indicates if an SYRILIA compatible device is connected
    'True=Syrilia detected False=NoDeviceDetected
    Public Shared Function IsSyriliaPresent() As Boolean
        ' Applies the same PnP ID prefix test to Device.GetAllDevices; unlike ListSYRILIADevice it
        ' opens nothing and does not read vendor or product IDs through the HID interface.
        Try
            Dim allDevices As List(Of Device) = Device.GetAllDevices()
            If Not allDevices Is Nothing Then
                For Each Device As Device In allDevices
                    If Device.PNPDeviceID.Contains(SYRILIA_OLD_PNPID) Then
                        Return True
                    ElseIf Device.PNPDeviceID.Contains(SYRILIA_GALVIRIX_PNPID) Then
                        Return True
                    ElseIf Device.PNPDeviceID.Contains(SYRILIA_DALMEVEL_PNPID) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Resolves a logical area (EDID, FX3 firmware or FPGA bitstream) to the layout CommandBuilder
    ''' defines for the flash chip the device reports in its SPIType register. The register is read
    ''' up to three times until HID_ACK; example: HID_NO_RESPONSE_OR_INVALID followed by HID_ACK
    ''' uses two attempts. An unknown chip or area returns Nothing, which the erase, program and
    ''' save routines treat as failure.
    ''' </summary>
    Public Function GetDeviceSPILocation(ByVal Location As HIDCommand.SPILocationDesc) As HIDCommand.SPIEPROMLocation
        Try
            Const RETRY_GET_SPI_PERIOD As Integer = 3
            Dim result As HIDCommand.ErrorCode
            Dim RegisterValue As Byte = &HFF
            Dim retryLeft As Integer

            If CommandBuilder Is Nothing Then
                Return Nothing
            Else
                retryLeft = RETRY_GET_SPI_PERIOD
                ' Seeded with a non-ACK code so the While loop runs at least once.
                result = HIDCommand.ErrorCode.HID_PC_EXCEPTION

                While (retryLeft > 0) And (result <> HIDCommand.ErrorCode.HID_ACK)
                    result = GetFX3Register(HIDCommand.FX3Register.SPIType, RegisterValue)
                    retryLeft -= 1
                End While

                If result = HIDCommand.ErrorCode.HID_ACK Then
                    If RegisterValue = HIDCommand.EEPROM.M25P40 Then
                        If Location = HIDCommand.SPILocationDesc.EDID Then
                            Return CommandBuilder.EDIDInM25P40
                        ElseIf Location = HIDCommand.SPILocationDesc.FX3 Then
                            Return CommandBuilder.FX3FirmwareInM25P40
                        ElseIf Location = HIDCommand.SPILocationDesc.FPGA Then
                            Return CommandBuilder.FPGABitStreamInM25P40
                        Else
                            Return Nothing
                        End If
                    ElseIf RegisterValue = HIDCommand.EEPROM.M25P80 Then
                        If Location = HIDCommand.SPILocationDesc.EDID Then
                            Return CommandBuilder.EDIDInM25P80
                        ElseIf Location = HIDCommand.SPILocationDesc.FX3 Then
                            Return CommandBuilder.FX3FirmwareInM25P80
                        ElseIf Location = HIDCommand.SPILocationDesc.FPGA Then
                            Return CommandBuilder.FPGABitStreamInM25P80
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    MessageBoxHIDErrorCode(result, RequestType.Read)
                    Return Nothing
                End If
            End If

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Erases the area one sector at a time, retrying a sector every 10 ms while the device answers
    ''' HID_BUSY, then waiting WAIT_BETWEEN_SECTOR (3000) after each sector before reporting
    ''' progress. NumberOfSectorToErase above 0 limits the erase to that many sectors from
    ''' FirstSector; 0, or a count not smaller than the area, erases the whole area. Any other error
    ''' code aborts with False, leaving earlier sectors already erased.
    ''' </summary>
    Public Function SPILocationErase(ByVal Device As HIDCommand.SPILocationDesc, Optional ByVal NumberOfSectorToErase As Integer = 0) As Boolean
        Try
            Const WAIT_BETWEEN_SECTOR As Integer = 3000
            Dim lastSectorNumber As ULong = 0
            Dim SectorCounter As Integer
            Dim LocationDetail As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            Dim I As Byte
            Dim result As HIDCommand.ErrorCode
            Dim TotalNumberOfSector As Integer

            RaiseEvent OnTaskProgression(Me, 0)
            If LocationDetail Is Nothing Then Return False
            lastSectorNumber = LocationDetail.LastSector
            ' Example: FirstSector 4 and LastSector 11 give 8 sectors; a request for 3 sets
            ' TotalNumberOfSector to 3 and lastSectorNumber to 3 + 4 - 1 = 6, so sectors 4, 5 and
            ' 6 are erased.
            TotalNumberOfSector = LocationDetail.LastSector - LocationDetail.FirstSector + 1
            If NumberOfSectorToErase > 0 Then
                If TotalNumberOfSector > NumberOfSectorToErase Then
                    TotalNumberOfSector = NumberOfSectorToErase
                    lastSectorNumber = NumberOfSectorToErase + LocationDetail.FirstSector - 1
                End If
            End If


            SectorCounter = 0
            'Erase the complete flash watch and notify progession bar
            For I = LocationDetail.FirstSector To lastSectorNumber Step 1
                result = HIDCommand.ErrorCode.HID_BUSY
                While result <> HIDCommand.ErrorCode.HID_ACK
                    result = EraseSPISector(I)
                    If (result <> HIDCommand.ErrorCode.HID_ACK) AndAlso (result <> HIDCommand.ErrorCode.HID_BUSY) Then
                        MessageBoxHIDErrorCode(result)
                        Return False
                    End If
                    If (result = HIDCommand.ErrorCode.HID_BUSY) Then BaseUtility.Time.Wait(10)
                End While
                BaseUtility.Time.Wait(WAIT_BETWEEN_SECTOR)
                SectorCounter += 1
                ' Example: after the 1st of 3 sectors the percentage is 100 / 3 = 33.3, narrowed
                ' to 33; after the 2nd, 66.7 becomes 67.
                RaiseEvent OnTaskProgression(Me, ((SectorCounter * 100) / TotalNumberOfSector))
                Application.DoEvents()
            Next I
            RaiseEvent OnTaskProgression(Me, 100)
            Application.DoEvents()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Dumps an area to a file by reading chunks of MAX_STEP - 4 = 59 bytes from
    ''' FirstAddressActive, plus 256 for the FPGA area so the header SPILocationProgramFromFile
    ''' writes there is skipped, and appending each chunk until Size bytes have been read. Example:
    ''' a Size of 130 gives chunks of 59, 59 and 12. The file is created or truncated first, so a
    ''' failed read leaves a partial file behind.
    ''' </summary>
    Public Function SPILocationSaveAs(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByVal Filename As String) As Boolean
        Try
            Const MAX_STEP As Integer = 63
            RaiseEvent OnTaskProgression(Me, 0)
            Application.DoEvents()
            If SPILocation Is Nothing Then
                Return False
            End If

            Dim writeBinary As New BinaryWriter(File.Open(Filename, FileMode.Create), System.Text.Encoding.Default)

            Dim myByteArray(MAX_STEP - 4 - 1) As Byte
            Dim TotalRead As ULong
            Dim Len As Integer
            Dim lengthInByte As Long
            lengthInByte = SPILocation.Size
            Dim Address As ULong
            Try
                Address = SPILocation.FirstAddressActive
                TotalRead = 0
                If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    Address += &H100
                End If
                Do

                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                    Len = MAX_STEP - 4
                    ' Len is clamped on the last pass so nothing past Size is read; once nothing
                    ' remains Len is 0 and the Else branch finishes with 100%.
                    If (TotalRead + Len) > SPILocation.Size Then
                        Len = SPILocation.Size - TotalRead
                    End If
                    If Len > 0 Then

                        Dim result As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                        ' HID_BUSY is retried at once with no delay in this loop, whereas the
                        ' erase and program loops wait 10 ms; any other non-ACK code aborts.
                        While result <> HIDCommand.ErrorCode.HID_ACK
                            result = ReadSPIEEPROM(Address, Len, myByteArray)
                            If (result <> HIDCommand.ErrorCode.HID_ACK) AndAlso (result <> HIDCommand.ErrorCode.HID_BUSY) Then
                                MessageBoxHIDErrorCode(result)
                                Return False
                            End If
                        End While
                        writeBinary.Write(myByteArray, 0, Len)

                        Address += Len
                        TotalRead += Len

                    Else
                        RaiseEvent OnTaskProgression(Me, 100)
                        Return True
                    End If
                    RaiseEvent OnTaskProgression(Me, ((TotalRead * 100) / lengthInByte))
                    Application.DoEvents()

                Loop While (TotalRead < SPILocation.Size)
                RaiseEvent OnTaskProgression(Me, 100)
                Application.DoEvents()
            Catch ex As Exception
                Return False
            Finally
                ' Closing the BinaryWriter also closes the file, and the Finally runs on every
                ' exit from the inner Try, including the early Return True and Return False.
                writeBinary.Close()
            End Try

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Erase-then-program sequence for the EDID area; DeviceName changes only the status text. A
    ''' programming failure after a successful erase leaves the area erased, and any exception
    ''' returns False.
    ''' </summary>
    Public Function UploadEdidToEEPROM(ByVal EDIDFile As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing EDID...")
            End If
            If Not SPILocationErase(HIDCommand.SPILocationDesc.EDID) Then
                Return False
            End If

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming EDID...")
            End If
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.EDID, EDIDFile) Then
                If DeviceName <> "" Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " EDID Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "EDID Programmed!")
                End If
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same erase-then-program sequence as UploadEdidToEEPROM, applied to the FX3 firmware area;
    ''' the whole area is erased whatever the file's size.
    ''' </summary>
    Public Function UploadUSBControllerFirmwareToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing USB Controller...")
            End If
            'Erase Firmware EEPROM
            If Not SPILocationErase(HIDCommand.SPILocationDesc.FX3) Then
                Return False
            End If
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming USB Controller...")
            End If
            'Program Firmware EEPROM
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FX3, Firmware) Then
                If DeviceName <> "" Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " USB Controller Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "USB Controller Programmed!")
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other two uploads, it sets the stop-download bit through StopFPGADownload and
    ''' then erases only as many 64 KB sectors as the file needs, before programming the file into
    ''' the FPGA area.
    ''' </summary>
    Public Function UploadVideoProcessorToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            'Determine Bitstream length
            Dim fileInfo As New System.IO.FileInfo(Firmware)
            Dim length As Long = fileInfo.Length
            ' Example: a 70000-byte file gives 70000 / 65536 = 1.07, stored as 1, and the
            ' 4464-byte remainder adds one more, so 2 sectors are erased.
            Dim numberOfSector As Integer = length / (64 * 1024)
            If ((length Mod (64 * 1024)) > 0) Then numberOfSector += 1
            StopFPGADownload()
            'Erase FPGA EEPROM
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing video processor...")
            End If
            If Not SPILocationErase(HIDCommand.SPILocationDesc.FPGA, numberOfSector) Then
                Return False
            End If

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming video processor...")
            End If
            'Program Firmware EEPROM
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FPGA, Firmware) Then
                If DeviceName <> "" Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " video processor Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "video processor Programmed!")
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Compares a file with the flash contents in 59-byte chunks and returns False at the first
    ''' differing byte, on any read result other than ACK or BUSY, or when the file is larger than
    ''' the area. Like SPILocationSaveAs it takes a resolved SPIEPROMLocation and skips 256 bytes
    ''' for the FPGA area, so the file is compared with the data SPILocationProgramFromFile wrote
    ''' after its header. Progress goes straight to the ProgressBar passed in, not through
    ''' OnTaskProgression.
    ''' </summary>
    Public Function SPILocationVerifyFromFile(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByRef ProgressBar As ProgressBar, ByVal Filename As String) As Boolean
        Try
            Const MAX_STEP As Integer = 63
            ProgressBar.Value = 0
            Application.DoEvents()
            If SPILocation Is Nothing Then
                Return False
            End If

            If My.Computer.FileSystem.FileExists(Filename) Then
                Dim readBinary As New BinaryReader(File.Open(Filename, FileMode.Open), System.Text.Encoding.Default)

                Dim myByteArray(MAX_STEP - 4 - 1) As Byte
                Dim myByteArrayStr(MAX_STEP - 4 - 1) As Byte

                Dim lengthInByte As Long

                Try
                    Dim fileInfo As New System.IO.FileInfo(Filename)
                    lengthInByte = fileInfo.Length

                    Dim Address As ULong = SPILocation.FirstAddressActive
                    Const FPGA_HEADER_OFFSET As ULong = 256
                    Dim TotalRead As ULong = 0
                    Dim Len As Integer
                    Dim check As Boolean = False
                    If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                        Address += FPGA_HEADER_OFFSET
                    End If

                    ' A file longer than the area cannot match, so the check fails before any
                    ' flash is read.
                    If lengthInByte > SPILocation.Size Then
                        Return False
                    End If
                    Do
                        Application.DoEvents()

                        System.Threading.Thread.Sleep(1)

                        Len = 0
                        ' Each flash read asks for exactly the number of bytes just taken from the
                        ' file, so the last short chunk is compared only over Len bytes. Example:
                        ' a 130-byte file is checked as 59, 59 and 12 bytes.
                        Len = readBinary.Read(myByteArray, 0, MAX_STEP - 4)
                        If Len > 0 Then

                            Dim result As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                            While result <> HIDCommand.ErrorCode.HID_ACK
                                result = ReadSPIEEPROM(Address, Len, myByteArrayStr)
                                If (result <> HIDCommand.ErrorCode.HID_ACK) AndAlso (result <> HIDCommand.ErrorCode.HID_BUSY) Then
                                    MessageBoxHIDErrorCode(result)
                                    Return False
                                End If
                            End While

                            If myByteArrayStr.Length <> myByteArray.Length Then
                                check = True
                            End If
                            Dim i As Integer
                            For i = 0 To Len - 1 Step 1
                                If myByteArrayStr(i) <> myByteArray(i) Then

                                    check = True
                                    Return False
                                End If
                            Next

                            Address += Len
                            TotalRead += Len


                        End If
                        ' Example: with 118 of 130 bytes checked the bar is set to 11800 / 130 =
                        ' 90.8, rounded to 91.
                        ProgressBar.Value = (TotalRead * 100) / lengthInByte
                        Application.DoEvents()

                    Loop While (readBinary.PeekChar() <> -1) AndAlso (TotalRead < SPILocation.Size)
                    ProgressBar.Value = 100
                    Application.DoEvents()

                Catch ex As Exception
                    Return False
                Finally
                    readBinary.Close()
                End Try

                Return True
            Else

                Return False
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Writes a file into an area in writes of up to 56 bytes starting at FirstAddressActive,
    ''' retrying each write every 10 ms while the device answers HID_BUSY. For the FPGA area it
    ''' first writes a header with the file length and a checksum at the area start, then writes the
    ''' file 256 bytes further on, where SPILocationSaveAs and SPILocationVerifyFromFile look for
    ''' it. The Upload* methods erase the area before calling it, and a file longer than the area is
    ''' refused before anything is written.
    ''' </summary>
    Public Function SPILocationProgramFromFile(ByVal Device As HIDCommand.SPILocationDesc, ByVal Filename As String) As Boolean
        Try
            Const SPI_MAX_WRITE As Integer = 56
            RaiseEvent OnTaskProgression(Me, 0)
            Dim LocationInfo As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            If LocationInfo Is Nothing Then
                Return False
            End If
            If My.Computer.FileSystem.FileExists(Filename) Then
                Dim fileInfo As New System.IO.FileInfo(Filename)
                Dim lengthInByte As Long = fileInfo.Length
                Dim readBinary As New BinaryReader(File.Open(Filename, FileMode.Open), System.Text.Encoding.Default)
                Dim ByteArray(-1 + SPI_MAX_WRITE) As Byte
                Dim Address As ULong = LocationInfo.FirstAddressActive

                Dim Sum As ULong = 0
                If lengthInByte > LocationInfo.Size Then
                    ' Exits taken before the inner Try must close readBinary themselves, because
                    ' only that inner Try's Finally closes it.
                    readBinary.Close()
                    Return False
                End If
                If LocationInfo.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    Dim i As Integer
                    ' The length is stored little-endian in bytes 0 to 3. Example: 70000 = &H11170
                    ' gives &H70, &H11, &H01 and &H00.
                    ByteArray(0) = CType(lengthInByte And &HFFL, Byte)
                    ByteArray(1) = CType((lengthInByte And &HFF00L) >> 8, Byte)
                    ByteArray(2) = CType((lengthInByte And &HFF0000L) >> 16, Byte)
                    ByteArray(3) = CType((lengthInByte And &HFF000000) >> 24, Byte)

                    For i = 0 To 3
                        Sum += ByteArray(i)
                    Next
                    ' Byte 4 is a two's-complement checksum chosen so that bytes 0 to 4 add up to
                    ' 0 modulo 256. Example: &H70 + &H11 + &H01 + &H00 = &H82, so the checksum is
                    ' &H100 - &H82 = &H7E, and &H82 + &H7E = &H100.
                    Sum = Sum Mod &H100
                    Sum = (&H100 - Sum) Mod &H100

                    ByteArray(4) = CType((Sum), Byte)
                    Dim result As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                    While result <> HIDCommand.ErrorCode.HID_ACK

                        ' The whole 56-byte buffer is sent, so bytes 5 to 55 go out as the zeros
                        ' of the freshly dimensioned array.
                        result = WriteSPIEEPROM(Address, ByteArray)

                        If (result <> HIDCommand.ErrorCode.HID_ACK) AndAlso (result <> HIDCommand.ErrorCode.HID_BUSY) Then
                            MessageBoxHIDErrorCode(result)
                            readBinary.Close()
                            Return False
                        End If
                        If result = HIDCommand.ErrorCode.HID_BUSY Then BaseUtility.Time.Wait(10)
                    End While
                    Address += 256 'checksum and length are aways in the first 256 bytes.

                End If
                Dim TotalRead As ULong = 0
                Try

                    Dim Len As Integer
                    Do
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(1)
                        Len = 0
                        Len = readBinary.Read(ByteArray, 0, SPI_MAX_WRITE)
                        If (Len > 0) AndAlso (Not ByteArray Is Nothing) AndAlso (ByteArray.Length > 0) Then
                            ' WriteSPIEEPROM writes the whole array it is given, so a short final
                            ' read shrinks the buffer to Len bytes. Example: a 120-byte file is
                            ' written as 56, 56 and 8 bytes.
                            If Len <> ByteArray.Length Then
                                ReDim Preserve ByteArray(Len - 1)
                            End If
                            Dim result As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                            While result <> HIDCommand.ErrorCode.HID_ACK
                                result = WriteSPIEEPROM(Address, ByteArray)
                                If (result <> HIDCommand.ErrorCode.HID_ACK) AndAlso (result <> HIDCommand.ErrorCode.HID_BUSY) Then
                                    MessageBoxHIDErrorCode(result)
                                    Return False
                                End If
                                If result = HIDCommand.ErrorCode.HID_BUSY Then BaseUtility.Time.Wait(10)
                            End While

                            Address += Len
                            TotalRead += Len

                        End If
                        ' Example: after 112 of 120 bytes the percentage is 11200 / 120 = 93.3,
                        ' sent as 93.
                        RaiseEvent OnTaskProgression(Me, (TotalRead * 100) / lengthInByte)
                        Application.DoEvents()

                    Loop While (readBinary.PeekChar() <> -1) AndAlso (TotalRead < LocationInfo.Size)
                    RaiseEvent OnTaskProgression(Me, 100)
                    Application.DoEvents()

                Catch ex As Exception
                    Return False
                Finally
                    readBinary.Close()
                End Try

                Return True
            Else

                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Turns an ErrorCode into message text: most codes are appended to the "USB3 device return: "
    ''' prefix, while HID_NO_RESPONSE_OR_INVALID, HID_PC_EXCEPTION and unknown codes replace it.
    ''' AccessType matters only for HID_REG_ACCES_NOT_SUPPORTED.
    ''' </summary>
    Private Sub MessageBoxHIDErrorCode(ByVal code As HIDCommand.ErrorCode, Optional ByVal AccessType As RequestType = RequestType.Unspecified)
        Dim Tmp As String = "USB3 device return: "
        Select Case code
            Case HIDCommand.ErrorCode.HID_ACK
                Tmp += "Acknoledge."
            Case HIDCommand.ErrorCode.HID_BAD_ADDR
                Tmp += "Bad Address"
            Case HIDCommand.ErrorCode.HID_BAD_CMD_NUM
                Tmp += "Invalid commnad number"
            Case HIDCommand.ErrorCode.HID_BAD_LENGTH
                Tmp += "Invalid Primitive Length"
            Case HIDCommand.ErrorCode.HID_BUSY
                Tmp += "Busy"
            Case HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                Tmp = "No response receive from HID device or answer is invalid!"
            Case HIDCommand.ErrorCode.HID_PC_EXCEPTION
                Tmp = "Application has encounter an unknown error"
            Case HIDCommand.ErrorCode.HID_TOO_BAD
                Tmp += "Too Bad"
            Case HIDCommand.ErrorCode.HID_BAD_DATA_LENGTH
                Tmp += "Bad Data request Length!"
            Case HIDCommand.ErrorCode.HID_SPI_FAIL
                Tmp += "SPI communication has failed!"
            Case HIDCommand.ErrorCode.HID_I2C_NO_ANSWER
                Tmp += "No answer received from target I2C device!"
            Case HIDCommand.ErrorCode.HID_I2C_COMM_FAILED
                Tmp += "I2C communication has failed!"
            Case HIDCommand.ErrorCode.HID_NOT_SUPPORTED
                Tmp += "This feature is currently not supported!"
            Case HIDCommand.ErrorCode.HID_REG_ACCES_NOT_SUPPORTED
                If AccessType = RequestType.Read Then
                    Tmp += "This register cannot be read!"
                ElseIf AccessType = RequestType.Write Then
                    Tmp += "This register cannot be written."
                Else
                    Tmp += "This request access type is not supported."
                End If
            Case HIDCommand.ErrorCode.HID_FPGA_NOT_CONFIGURED
                Tmp += "The FPGA does not appear to be configured!"
            Case Else
                Tmp = "Application has encounter an unknown error"

        End Select
    End Sub

    ' Read a register Value from the USB3 Control registers
    ' from port 0 the bit_shield and i2c Multiplexor register
    Public Function GetFX3Register(ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        ' Builds the read request, runs one send/receive exchange and parses the answer;
        ' RegisterValue changes only on HID_ACK, so callers must check the code before using the
        ' value. HID_NO_RESPONSE_OR_INVALID from this method means the exchange itself failed,
        ' HID_PC_EXCEPTION means CommandBuilder was Nothing or an exception occurred, and other
        ' codes come from ParseDeviceAnswer.
        Try

            ' Build HID primitive
            If CommandBuilder Is Nothing Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            End If
            Dim InputBuffer() As Byte = CommandBuilder.BuildGetFX3Register(Register)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Dim Data() As Byte = Nothing
                Dim result As HIDCommand.ErrorCode
                If CommandBuilder Is Nothing Then
                    Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
                Else
                    result = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                    If result = HIDCommand.ErrorCode.HID_ACK Then
                        RegisterValue = Data(0)
                    End If
                    Return result
                End If

            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ' Set a register Value on the USB3 Control registers
    ' from port 0 the bit_shield and i2c Multiplexor register
    Public Function SetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        ' Write counterpart of GetFX3Register with the same meaning for each returned code; there
        ' is no data to hand back, so only the parsed status is returned.
        Try

            ' Build HID primitive
            If CommandBuilder Is Nothing Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            End If
            Dim InputBuffer() As Byte = CommandBuilder.BuildSetFX3Register(Register, Value)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                If CommandBuilder Is Nothing Then
                    Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
                Else
                    Return CommandBuilder.ParseDeviceAnswer(Answer)
                End If
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ' Read a register value from an I2C device.
    ' forward the i2c trans_id (8Bits) and the target i2c_id (8bits) through the FPGA
    ' in order to access any devices on the buses.
    Public Function GetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        ' Unlike the FX3 register methods it does not test CommandBuilder first; when it is
        ' Nothing the resulting exception is caught and HID_PC_EXCEPTION is returned, so callers
        ' see the same code.
        Try

            ' Build HID primitive

            Dim InputBuffer() As Byte = CommandBuilder.BuildGetI2CRegister(I2CAddress, Register)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Dim Data() As Byte = Nothing
                Dim result As HIDCommand.ErrorCode
                result = CommandBuilder.ParseDeviceAnswer(Answer, Data)

                If result = HIDCommand.ErrorCode.HID_ACK Then
                    RegisterValue = Data(0)
                End If
                Return result

            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ' Set a value to a register an I2C device.
    ' forward the i2c trans_id (8Bits) and the target i2c_id (8bits) through the FPGA
    ' in order to access any devices on the buses.
    Public Function SetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            ' Build HID primitive
            Dim InputBuffer() As Byte = CommandBuilder.BuildSetI2CRegister(I2CAddress, Register, Value)
            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Return CommandBuilder.ParseDeviceAnswer(Answer)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

#Region "Calibration EEPROM Function"
    ' Read some bytes from the SPI EEPROM 
    Public Function ReadSPIEEPROM(ByVal Address As ULong, ByVal Len As Byte, ByRef Data() As Byte) As HIDCommand.ErrorCode
        ' Len is a Byte, so one read covers at most 255 bytes; the save and verify loops ask for
        ' at most 59. The bytes arrive in Data through ParseDeviceAnswer, and callers use them
        ' only after HID_ACK.
        Try

            ' Build HID primitive
            Dim InputBuffer() As Byte = CommandBuilder.BuildReadSPIEEPROMFX3(Address, Len)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Return CommandBuilder.ParseDeviceAnswer(Answer, Data)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ' Write some data at a specific address in the SPI EEPROM 
    Public Function WriteSPIEEPROM(ByVal Address As ULong, ByVal Data() As Byte) As HIDCommand.ErrorCode
        ' Takes no length: only the array is passed to BuildWriteSPIEEPROMFX3, so the array's own
        ' length is the only size information the request gets, which is why
        ' SPILocationProgramFromFile resizes its buffer for the last chunk.
        Try

            ' Build HID primitive
            Dim InputBuffer() As Byte = CommandBuilder.BuildWriteSPIEEPROMFX3(Address, Data)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing

            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Dim Ack() As Byte = Nothing
                Return CommandBuilder.ParseDeviceAnswer(Answer, Ack)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    'Erase a sector in the EEPROM FX3
    Public Function EraseSPISector(ByVal Sector As Byte) As HIDCommand.ErrorCode
        ' Erases one sector given by index; SPILocationErase calls it in a loop and treats
        ' HID_BUSY as a reason to retry after 10 ms.
        Try

            ' Build HID primitive
            Dim InputBuffer() As Byte = CommandBuilder.BuildEraseEEPROMSectorSPIFX3(Sector)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing

            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Dim Ack() As Byte = Nothing
                Return CommandBuilder.ParseDeviceAnswer(Answer, Ack)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function
#End Region
    ' Write a value to a Video Processor register
    Public Function SetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        ' Wraps the single value in a one-element array for BuildWriteFPGA; if the builder returns
        ' Nothing, HID_PC_EXCEPTION is returned without any exchange with the device.
        Try

            Dim DataBin() As Byte = {Value}
            Dim InputBuffer() As Byte = CommandBuilder.BuildWriteFPGA(Control, Register, DataBin)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If InputBuffer Is Nothing Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            Else
                If ExchangeReport(InputBuffer, Answer) Then
                    ' Parse return primitive 
                    Return CommandBuilder.ParseDeviceAnswer(Answer)
                Else
                    Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
            End If

        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ' Read a Video Processor register value
    Public Function GetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        ' Requests one byte from the given control and register pair and, on HID_ACK only, stores
        ' the first returned byte; the status reads that follow all use control 3.
        Try

            ' Build HID primitive

            Dim InputBuffer() As Byte = CommandBuilder.BuildReadFPGA(Control, Register, 1)

            ' Send Primitive And Wait for answer
            Dim Answer() As Byte = Nothing
            If ExchangeReport(InputBuffer, Answer) Then
                ' Parse return primitive 
                Dim Data() As Byte = Nothing
                Dim result As HIDCommand.ErrorCode
                result = CommandBuilder.ParseDeviceAnswer(Answer, Data)

                If result = HIDCommand.ErrorCode.HID_ACK Then
                    RegisterValue = Data(0)
                End If
                Return result
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function
    ' Class Function to query the line rate of the incoming video from the 
    ' Video Processor internal register
    '
    ' Input/output
    '   LineRate - the measured line rate
    ' Output
    '   result of calling class
    Public Function GetLineRate(ByRef LineRate As UInt16) As Boolean
        ' Address 1 supplies the low byte and address 2 the high byte. Example: 1 = &H34 and 2 =
        ' &H12 gives &H1234 = 4660.
        Try
            Dim value As Byte
            ' A failed LSB read returns False and leaves LineRate as it was, while a failed MSB
            ' read after a good LSB read also resets LineRate to 0.
            Dim controlReg As Byte = &H3 ' SDRAM_READ_BLOCK_CONTROL
            Dim LSBAddr As Byte = HIDCommand.FPGAStatRegister.LineRatesLSB
            Dim MSBAddr As Byte = HIDCommand.FPGAStatRegister.LineRatesMSB
            Dim result As HIDCommand.ErrorCode
            result = GetFPGARegister(controlReg, LSBAddr, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = value
            Else
                Return False
            End If
            result = GetFPGARegister(controlReg, MSBAddr, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = LineRate + (CUShort(value) << 8)
            Else
                LineRate = 0
                Return False
            End If

            Return True
        Catch ex As Exception
            LineRate = 0
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same two reads as GetLineRate plus a fraction byte, giving a count scaled by 256: (((MSB
    ''' &lt;&lt; 8) + LSB) &lt;&lt; 8) + fraction. Example: LSB &amp;H34, MSB &amp;H12 and fraction
    ''' &amp;H80 give 4660 × 256 + 128 = 1193088, which is 4660.5 whole units. Any failed read after
    ''' the first sets LineRate to 0.
    ''' </summary>
    Public Function GetLineRatePrecise(ByRef LineRate As Double) As Boolean
        Try
            Dim value As Byte
            Dim controlReg As Byte = &H3 ' SDRAM_READ_BLOCK_CONTROL
            Dim LSBAddr As Byte = HIDCommand.FPGAStatRegister.LineRatesLSB
            Dim MSBAddr As Byte = HIDCommand.FPGAStatRegister.LineRatesMSB
            Dim FractAddr As Byte = HIDCommand.FPGAStatRegister.LineRatesFract
            Dim result As HIDCommand.ErrorCode
            result = GetFPGARegister(controlReg, LSBAddr, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = value
            Else
                Return False
            End If
            result = GetFPGARegister(controlReg, MSBAddr, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = LineRate + (CUShort(value) << 8)
            Else
                LineRate = 0
                Return False
            End If

            result = GetFPGARegister(controlReg, FractAddr, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = ((CULng(LineRate) << 8) + value)
            Else
                LineRate = 0
                Return False
            End If

            Return True
        Catch ex As Exception
            LineRate = 0
            Return False
        End Try

    End Function
    ' Class Function to query the status of the
    ' Video Processor internal register
    '
    '
    ' Output
    '   Boolean state of the FPGA coded on one bit register 
    Public Function IsVideoProcessorLoaded() As Boolean

        ' Reads FixedAB through control 3 and accepts only the exact value &HAB as showing that
        ' the video processor is loaded; any other value, a failed read or an exception gives
        ' False.
        Try
            Dim value As Byte = 0
            Dim res As HIDCommand.ErrorCode
            res = GetFPGARegister(3, HIDCommand.FPGAStatRegister.FixedAB, value)
            If (res = HIDCommand.ErrorCode.HID_ACK) AndAlso (value = &HAB) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes 1 to FX3 register &amp;HFF and then waits 2000 ms; True is returned whatever
    ''' SetFX3Register reports.
    ''' </summary>
    Public Function ResetDevice() As Boolean
        Try
            SetFX3Register(&HFF, &H1)
            BaseUtility.Time.Wait(2000)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
#End Region

#Region "Push Button and LED Group for user Interface"
    ''' <summary>
    ''' Runs a full ListSYRILIADevice enumeration and tests DevicePath against each listed path, so
    ''' a path is found only if it equals one produced by that listing.
    ''' </summary>
    Public Shared Function IsDevicePresent(ByVal DevicePath As String) As Boolean
        Try
            Dim Devices() As String = ListSYRILIADevice()
            If Not Devices Is Nothing AndAlso Devices.Length > 0 Then
                For Each dev As String In Devices
                    If DevicePath = dev Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function


#End Region

#Region "Low level frameRate"
    ''' <summary>
    ''' Treats the 16-bit line count as a line period in units of 1e-8 s, inverts it into a
    ''' frequency, and lets HIDCommand.GetFrameRate turn that into frames per second for the given
    ''' format. Example: a count of 3000 is 3000 × 1e-8 = 3e-5 s, which is 33333.3 Hz. A frame rate
    ''' of 0 yields False.
    ''' </summary>
    Public Function GetFrameRateSPI(ByVal format As HIDCommand.VideoFormat, ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim lineRate As UInt16 = 0
            If Not GetLineRate(lineRate) Then
                Return False
            End If

            Dim LineRateinHz As Double = (lineRate * 0.00000001)
            LineRateinHz = 1 / LineRateinHz  'Changing T to F
            frameRate = HIDCommand.GetFrameRate(format, LineRateinHz)
            If frameRate > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the 256-scaled count from GetLineRatePrecise, so the numerator is 256 instead of 1, and
    ''' divides the line frequency by format.TotalLine itself. Example: a count of 3000 with
    ''' fraction 0 reads as 768000; 256 / (768000 × 1e-8) = 33333.3 Hz, and a TotalLine of 1125
    ''' gives 29.63 frames per second. A count below 1 or a TotalLine of 0 sets frameRate to -1 and
    ''' returns False.
    ''' </summary>
    Public Function GetFrameRateSPIPrecise(ByVal format As HIDCommand.VideoFormat, ByRef frameRate As Double) As Boolean
        Try
            frameRate = 0
            Dim lineRate As Double = 0
            If Not GetLineRatePrecise(lineRate) Then
                Return False
            End If
            If (lineRate < 1) OrElse (format.TotalLine = 0) Then
                frameRate = -1
                Return False
            End If

            Dim LineRateinHz As Double = 256.0 / (lineRate * 0.00000001)
            If format.TotalLine <= 0 Then
                frameRate = -1
                Return False
            End If
            frameRate = LineRateinHz / format.TotalLine
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the rate measured by the USB controller, MSB first and then LSB, whereas the FPGA
    ''' line-rate reads start with the LSB. Example: MSB 0 and LSB 60 give 60. frameRate is zeroed
    ''' on entry and keeps only the MSB part if the LSB read fails.
    ''' </summary>
    Public Function GetFrameRateFX3(ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim value As Byte
            Dim result As HIDCommand.ErrorCode
            result = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_MSB, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = (CUShort(value) << 8)
            Else
                Return False
            End If

            result = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_LSB, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = frameRate + (value)
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Class Function to query the frame rate measured by the USB3 controller
    '
    ' Output
    '   frameRate - the measured frame rate

    Public Function GetFrameRateFX3ErrorCode(ByRef frameRate As UInt16) As HIDCommand.ErrorCode
        ' Same two reads as GetFrameRateFX3, but the failing ErrorCode is returned instead of
        ' False, so a caller can tell a failed read from a measured rate of 0.
        Try
            frameRate = 0
            Dim value As Byte
            Dim res As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            res = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_MSB, value)
            If res = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = (CUShort(value) << 8)
            Else
                Return res
            End If

            res = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_LSB, value)
            If res = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = frameRate + (value)
                Return HIDCommand.ErrorCode.HID_ACK
            Else
                Return res
            End If


        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

#End Region

#Region "High Level FrameRate Information"
    ''' <summary>
    ''' Fills width, height and lock state from five FX3 registers in turn and stops at the first
    ''' non-ACK, returning its code; fields read before that keep their values and the rest stay at
    ''' the zeros set on entry. Example: width bytes 7 and &amp;H80 give &amp;H780 = 1920, height
    ''' bytes 4 and &amp;H38 give &amp;H438 = 1080. Locked is bit 0 of REG_VIDEO_GENERAL, and
    ''' TotalLine is not touched.
    ''' </summary>
    Public Function GetVideoInputFX3(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode

        Try

            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0
            Dim value As Byte
            Dim answer As HIDCommand.ErrorCode

            answer = GetFX3Register(HIDCommand.FX3Register.REG_WIDTH_MSB, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActivesPixel = (CUShort(value) << 8)
            Else
                Return answer
            End If

            answer = GetFX3Register(HIDCommand.FX3Register.REG_WIDTH_LSB, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActivesPixel = VideoInput.ActivesPixel + (value)
            Else
                Return answer
            End If

            answer = GetFX3Register(HIDCommand.FX3Register.REG_HEIGHT_MSB, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = (CUShort(value) << 8)
            Else
                Return answer
            End If

            answer = GetFX3Register(HIDCommand.FX3Register.REG_HEIGHT_LSB, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = VideoInput.ActiveLinesF0 + (value)
            Else
                Return answer
            End If

            answer = GetFX3Register(HIDCommand.FX3Register.REG_VIDEO_GENERAL, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                If (&H1 And value) <> 0 Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                End If
            Else
                Return answer
            End If
            Return answer
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads the same information over I2C from the device at the HDMIRxMap.HDMI address that
    ''' GetHMDIRxMapAddress returns. Register 7 carries both the lock flags (mask &amp;HA0) and the
    ''' top 5 bits of the width; if neither lock bit is set the method returns HID_ACK with width,
    ''' height and lock left at 0. Registers 11 and 12 are read only for their status codes, and
    ''' their values are discarded.
    ''' </summary>
    Public Function GetVideoInputI2C(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0
            Dim answer As HIDCommand.ErrorCode
            Dim value As Byte
            Dim I2CID As Byte = GetHMDIRxMapAddress(HIDCommand.HDMIRxMap.HDMI)
            answer = GetFX3I2CRegister(I2CID, 7, value)
            If answer = HIDCommand.ErrorCode.HID_ACK Then
                If (value And (&HA0)) <> 0 Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                    Return HIDCommand.ErrorCode.HID_ACK
                End If

                ' Example: register 7 = &HA7 counts as locked (bit 7 set) and contributes &H07 <<
                ' 8 = 1792 to the width; register 8 = &H80 then brings it to 1920.
                VideoInput.ActivesPixel = (CUShort(value And &H1F) << 8)
                answer = GetFX3I2CRegister(I2CID, 8, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                VideoInput.ActivesPixel = VideoInput.ActivesPixel + value

                answer = GetFX3I2CRegister(I2CID, 9, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                VideoInput.ActiveLinesF0 = (CUShort(value And &H1F) << 8)

                answer = GetFX3I2CRegister(I2CID, 10, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                VideoInput.ActiveLinesF0 = VideoInput.ActiveLinesF0 + value
                answer = GetFX3I2CRegister(I2CID, 11, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If

                ' Back Porch ' not used
                answer = GetFX3I2CRegister(I2CID, 12, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                VideoInput.TotalLine = 0
                answer = GetFX3I2CRegister(I2CID, 38, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                ' Total lines come from the low 6 bits of register 38 and all of register 39, and
                ' the sum is then halved. Example: &H08 and &HCA give &H8CA = 2250, stored as
                ' 1125.
                VideoInput.TotalLine = (CUShort(value And &H3F) << 8)

                answer = GetFX3I2CRegister(I2CID, 39, value)
                If answer <> HIDCommand.ErrorCode.HID_ACK Then
                    Return answer
                End If
                VideoInput.TotalLine = VideoInput.TotalLine + value
                VideoInput.TotalLine = VideoInput.TotalLine / 2
            Else
                Return answer
            End If

        Catch ex As Exception

        End Try
    End Function
#End Region

#Region "Read Version Information of the SYRILIA"
    ''' <summary>
    ''' Reads major then minor and skips the minor read if the major one fails; the code returned is
    ''' that of the last read attempted, and a field whose read fails stays at 0.
    ''' </summary>
    Public Function GetUSB3ControllerVersion(ByRef version As SYRILIADVI_2_USB3.version) As HIDCommand.ErrorCode
        Try
            Dim result As HIDCommand.ErrorCode
            version.Major = 0
            version.Minor = 0

            result = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            result = GetFX3Register(HIDCommand.FX3Register.VersionMajor, version.Major)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                result = GetFX3Register(HIDCommand.FX3Register.VersionMinor, version.Minor)
            End If
            Return result

        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " + ex.Message)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Splits one FX3 register into nibbles, the high one for major and the low one for minor, and
    ''' treats &amp;HFF as no version, leaving 0.0. Example: &amp;H23 gives 2.3. The read code is
    ''' returned even when &amp;HFF produced 0.0, so HID_ACK alone does not show that a version was
    ''' present.
    ''' </summary>
    Public Function GetVideoProcessorVersion(ByRef version As SYRILIADVI_2_USB3.version) As HIDCommand.ErrorCode
        Try
            Dim result As HIDCommand.ErrorCode
            Dim value As Byte = 0
            version.Major = 0
            version.Minor = 0
            result = GetFX3Register(HIDCommand.FX3Register.FPGAVersion, value)
            If (result = HIDCommand.ErrorCode.HID_ACK) AndAlso (value <> &HFF) Then
                version.Major = (value And &HF0) >> 4
                version.Minor = value And &HF
            End If
            Return result

        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " + ex.Message)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' isOK is True only when the read succeeds and bit 0 of status register 4 under control 3 is
    ''' set; the ErrorCode is returned separately, so a failed read is not mistaken for a video
    ''' processor that is not OK.
    ''' </summary>
    Public Function IsVideoProcessorOK(ByRef isOK As Boolean) As HIDCommand.ErrorCode
        Try
            Dim controlReg As Byte = &H3 ' STATUS REG
            Dim AddrReg As Byte = 4
            Dim value As Byte = 0
            isOK = False
            Dim result As HIDCommand.ErrorCode
            result = GetFPGARegister(controlReg, AddrReg, value)
            If (result = HIDCommand.ErrorCode.HID_ACK) AndAlso ((value And 1) <> 0) Then
                isOK = True
            End If
            Return result

        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " + ex.Message)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two version methods above, version is not zeroed first, so it keeps its previous
    ''' value when the read fails.
    ''' </summary>
    Public Function GetEDIDVersion(ByRef version As Byte) As HIDCommand.ErrorCode
        Try
            Dim result As HIDCommand.ErrorCode
            Dim value As Byte = 0
            result = GetFX3Register(HIDCommand.FX3Register.EDID_VERSION, value)
            If result = HIDCommand.ErrorCode.HID_ACK Then
                version = value
            End If
            Return result

        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " + ex.Message)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function
#End Region

#Region "USB Communication with the Device using our high Level internal function (Report writing)"
    'This former Class Function writes an output report to USB device
    'Input
    'ReportByte - A byte array containing the data with which to write.
    'Output 
    'Boolean;, true on success
    Private Function SendReports(ByVal ReportByte() As Byte) As Boolean
        ' Pads or truncates the request to exactly OutputReportByteLength bytes with report ID 0
        ' in front, writes it through fileStreamdevicedata and raises OnTxReport with the full
        ' buffer. Example: with OutputReportByteLength 65, a 10-byte request fills bytes 1 to 10
        ' and leaves 11 to 64 at zero, while a 70-byte request loses everything after its 64th
        ' byte. Exceptions outside the write are reported and rethrown, and ExchangeReport turns
        ' them into False.
        Try
            Dim hexvalue As String
            Dim counter As Integer
            Dim output() As Byte = Nothing
            Dim result As Boolean = False
            Dim numBytes As Integer

            'Don't attempt to exchange reports if valid handles aren't available
            'This will keep the form from locking up.
            If (ReportByte Is Nothing) OrElse (ReportByte.Length < 1) Then Return False

            ' hidHandle is Nothing before the first discovery, so this test throws at that point
            ' and the exception goes through the outer Catch.
            If (Not (hidHandle.IsInvalid)) Then
                'Do we know what kind of device the HID is? Is it a mouse, keyboard, or other system device?
                If MyHid.Capabilities.OutputReportByteLength > 0 Then
                    ReDim output(CInt(MyHid.Capabilities.OutputReportByteLength - 1))

                    ' Set the size of the Output report buffer.
                    output(0) = 0
                    numBytes = output.Length - 1


                    If (ReportByte.Length < numBytes) Then
                        numBytes = ReportByte.Length
                    End If

                    Array.Copy(ReportByte, 0, output, 1, numBytes)


                    'The number of bytes sent must match OutputReportByteLength, including the report ID byte.
                    If fileStreamdevicedata.CanWrite Then
                        ' A write that throws only sets result to False, so a device that
                        ' disappears mid-write is reported as a failed write instead of an
                        ' exception.
                        Try
                            fileStreamdevicedata.Write(output, 0, output.Length)
                            result = True
                        Catch ex As Exception
                            result = False
                        End Try

                    Else
                        ' A stream that cannot write, for example one already closed by
                        ' CloseCommunications, ends the connection here; OnDeviceDisconnected is
                        ' raised only if myDeviceDetected was still True.
                        CloseCommunications()
                        RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                    End If

                    If (result) Then
                        RaiseEvent OnDebugReport(Me, "An Output report has been written.")
                        RaiseEvent OnTxReport(Me, output)


                        'Display the report data.
                        hexvalue = "[TX]:"

                        For counter = 1 To UBound(output)
                            hexvalue = hexvalue & " " & String.Format("{0:X2}", output(counter))
                        Next counter
                        ' Only this path returns True; every failure falls through to False.
                        Return True
                    Else
                        RaiseEvent OnDebugReport(Me, "The attempt to write an Output report failed.")
                    End If
                Else
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Output report.")
                End If
                result = False
            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
            End If
            SendReports = False
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
    ' This former function request and receive the Input report.
    ' Input
    '   Answer() - Byte array with the answer read from the Device
    ' Output
    '   Boolean - TRUE if any data is proper read

    Private Function ReadFromDevice(ByRef Answer() As Byte) As Boolean
        ' TX reports 
        DebugWriteLine("")

        ' These lines are emitted on every read, so while EnableDebugConsoleWrite is True each
        ' register access adds three debug events before the input report is read.
        DebugWriteLine("***** HID Test Report *****")

        'Display the date and time.
        DebugWriteLine(Today & ": " & TimeOfDay)
        ' Answer is set to Nothing first so that every False return leaves it empty. When the
        ' connection flag has been cleared, for example by a removal notice or a failed write,
        ' FindTheHid is run again before reading, which re-registers notifications and raises
        ' OnDeviceConnected on success.
        Answer = Nothing
        Try
            ' FindTheHid connects to the first matching device, which need not be the path chosen
            ' earlier with Connect.
            If Not myDeviceDetected Then
                myDeviceDetected = FindTheHid()
            End If
            If myDeviceDetected Then
                Return ReceivedReports(Answer)
            End If
            Return False
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function

    ' Class Sub function to receive an input report .
    ' Input
    '   Byte array with the answer read from USB 
    Private Function ReceivedReports(ByRef Answer() As Byte) As Boolean
        ' Reads one input report, raises OnRxReport with the whole report, and returns the payload
        ' without the report ID byte. Example: an InputReportByteLength of 65 gives a 65-byte
        ' report and a 64-byte Answer.
        Try
            Dim hexvalue As String
            Dim counter As Integer
            Dim result As Boolean = False
            Dim input() As Byte = Nothing
            Dim numberOfBytesRead As Integer

            Answer = Nothing

            'Don't attempt to exchange reports if valid handles aren't available
            'This will keep the form from locking up.
            If Not (hidHandle.IsInvalid) Then
                'Do we know what kind of device the HID is? Is it a mouse, keyboard, or other system device?
                result = False
                If MyHid.Capabilities.InputReportByteLength > 0 Then
                    ReDim input(CInt(MyHid.Capabilities.InputReportByteLength - 1))

                    ' Read an Input report with HidD_GetInputReport, a Control transfer.
                    result = MyHid.GetInputReportViaControlTransfer(hidHandle, input)

                    If (result) Then
                        RaiseEvent OnRxReport(Me, input)

                        'Display the report data. 

                        hexvalue = "[RX]:"

                        For counter = 1 To UBound(input)
                            hexvalue = hexvalue & " " & String.Format("{0:X2} ", input(counter))
                        Next counter

                        numberOfBytesRead = input.Length - 1

                        ReDim Answer(numberOfBytesRead - 1)
                        Array.Copy(input, 1, Answer, 0, numberOfBytesRead)
                        Return True
                    Else
                        RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                    End If
                Else
                    RaiseEvent OnDebugReport(Me, "No attempt to read an Input report was made.")
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Input report.")
                    GoTo leavefunction
                End If
            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
                GoTo leavefunction
            End If
leavefunction:
            Return False
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function

    ' Class function to exchange report between the Host and the device.
    ' First, a request report is send to the device. Then the Host waits for an answer from the 
    ' devices. 
    ' Input
    '   Command - Primitive to send
    ' Output 
    '   Answer - Primitive answer from the device
    '   Boolean - return false if the exchange failed
    Private Function ExchangeReport(ByVal Command() As Byte, ByRef Answer() As Byte) As Boolean
        ' Send-then-read pair behind every register method: one request takes exactly one input
        ' report as its answer, and nothing here checks that the answer belongs to the request.
        ' Any exception from either half, including those SendReports and ReadFromDevice rethrow,
        ' becomes False, which the register methods report as HID_NO_RESPONSE_OR_INVALID.
        Try

            If SendReports(Command) Then
                Return ReadFromDevice(Answer)
            Else
                Return False
            End If
        Catch ex As Exception

            Return False
        End Try

    End Function

#End Region

#Region "Connection Management"
    'Closes the connection to the HID.
    Public Sub CloseConnection()
        ' Releases the stream and handle and stops device notifications but keeps the helper
        ' objects, so Connect or Startup can reconnect the same instance directly.
        Try
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    Public Sub Shutdown()
        Try
            ' Same release as CloseConnection followed by Terminate; the order matters because
            ' Terminate sets MyDeviceManagement to Nothing, and StopReceivingDeviceNotifications
            ' is called through it.
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            Terminate()

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    Private Sub InitializeDisplay()
        Try
            ' Only emits a debug line on systems that Hid.IsWindowsXpOrLater rejects; it changes
            ' no state.
            If (Not (MyHid.IsWindowsXpOrLater())) Then
                RaiseEvent OnDebugReport(Me, "OOops We cannot force input and output reports")
            End If
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ' Its recommonded to call this function right after the main form has been loaded to register a call-back function on Disconnect/Connect event
    Public Function Startup() As Boolean
        ' Recreates the helpers that Terminate clears before searching, so it also restores an
        ' instance after Shutdown.
        Try
            MyDebugging = New Debugging()
            MyDeviceManagement = New DeviceManagement()
            ' The list is recreated only when Terminate has cleared it, so calling Startup twice
            ' does not attach the CyUSB handlers twice.
            If usbDevices Is Nothing Then
                usbDevices = New USBDeviceList(CyConst.DEVICES_CYUSB)
                AddHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
                AddHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved
            End If
            MyHid = New Hid()
            InitializeDisplay()
            CommandBuilder = New HIDCommand()
            ' Connects to the first matching device found; Connect is the way to choose a
            ' particular path from ListSYRILIADevice.
            Return FindTheHid()
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function

#End Region

#Region "Window Call-backs"
    'Processes Windows messages.
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Every message, WM_DEVICECHANGE included, is still passed to MyBase.WndProc so the form's
        ' normal handling continues; an exception from OnDeviceChange skips that call and is
        ' rethrown.
        Try
            'The OnDeviceChange routine processes WM_DEVICECHANGE messages.
            If m.Msg = &H219 Then ' WM_DEVICECHANGE
                OnDeviceChange(m)
            End If
            MyBase.WndProc(m)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub
#End Region

    Private Sub GetInputReportBufferSize()
        ' Queries the input buffer count on the current hidHandle; FindTheHid and Connect call it
        ' while the zero-access query handle is still open, and the count is kept only in a local.
        Try
            Dim numberOfInputBuffers As Integer
            MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Read-modify-write of GeneralRegister: the stop bit is ORed into the current value so that
    ''' the other bits are preserved, and a failed read returns its code without writing anything.
    ''' UploadVideoProcessorToEEPROM calls it before erasing the FPGA area.
    ''' </summary>
    Public Function StopFPGADownload() As HIDCommand.ErrorCode

        Dim result As HIDCommand.ErrorCode
        Dim currValue As Byte
        result = GetFX3Register(HIDCommand.FX3Register.GeneralRegister, currValue)
        If (result = HIDCommand.ErrorCode.HID_ACK) Then
            currValue = currValue Or HIDCommand.REG_GENERAL_STOP_FPGA_DOWNLOAD
        Else
            Return result
        End If

        result = SetFX3Register(HIDCommand.FX3Register.GeneralRegister, currValue)
        Return result

    End Function


    ''' <summary>
    ''' Maps each HDMIRxMap entry to its I2C address constant in HIDCommand; any value outside the
    ''' listed cases throws, and GetVideoInputI2C makes its call inside a Try.
    ''' </summary>
    Public Function GetHMDIRxMapAddress(ByVal map As HIDCommand.HDMIRxMap) As Byte
        Select Case map
            Case HIDCommand.HDMIRxMap.IO
                Return HIDCommand.AVD7612_I2C_ADDRESS_IO ' found in  BAR_IO.m$ or HDMITXRX.h
            Case HIDCommand.HDMIRxMap.CEC
                Return HIDCommand.AVD7612_I2C_ADDRESS_CEC ' found in  BAR_CEC.m$
            Case HIDCommand.HDMIRxMap.INFO
                Return HIDCommand.AVD7612_I2C_ADDRESS_INFO ' found in  BAR_INFO.m$
            Case HIDCommand.HDMIRxMap.DPLL
                Return HIDCommand.AVD7612_I2C_ADDRESS_DPLL ' found in  BAR_DPLL.m$
            Case HIDCommand.HDMIRxMap.KSV
                Return HIDCommand.AVD7612_I2C_ADDRESS_KSV ' found in  BAR_KSV.m$
            Case HIDCommand.HDMIRxMap.EDID
                Return HIDCommand.AVD7612_I2C_ADDRESS_EDID ' found in  BAR_EDID.m$
            Case HIDCommand.HDMIRxMap.HDMI
                Return HIDCommand.AVD7612_I2C_ADDRESS_HDMI ' found in  BAR_HDMI.m$
            Case HIDCommand.HDMIRxMap.CP
                Return HIDCommand.AVD7612_I2C_ADDRESS_CP ' found in  BAR_CP.m$
            Case Else
                Throw New System.Exception("GetGUISelectedHMDIRxMapAddress: cbxHDMIRxMap as an invalid index!:")
        End Select
    End Function
End Class
