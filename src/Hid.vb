Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Windows HID API (hid.dll): device attributes, capabilities and Input reports of an open HID
''' handle.
''' </summary>
Public Class Hid

#Region "Structures"
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As UInt16
        Public UsagePage As UInt16
        Public InputReportByteLength As UInt16
        Public OutputReportByteLength As UInt16
        Public FeatureReportByteLength As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
        Public Reserved() As UInt16
        Public NumberLinkCollectionNodes As UInt16
        Public NumberInputButtonCaps As UInt16
        Public NumberInputValueCaps As UInt16
        Public NumberInputDataIndices As UInt16
        Public NumberOutputButtonCaps As UInt16
        Public NumberOutputValueCaps As UInt16
        Public NumberOutputDataIndices As UInt16
        Public NumberFeatureButtonCaps As UInt16
        Public NumberFeatureValueCaps As UInt16
        Public NumberFeatureDataIndices As UInt16
    End Structure
#End Region

#Region "Class Variables"
    ''' <summary>
    ''' A field, so HidD_GetAttributes fills it in place after the caller has set Size.
    ''' </summary>
    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    Private Const HIDP_STATUS_SUCCESS As Int32 = &H110000
#End Region

#Region "API"
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Private Shared Function HidD_GetInputReport(ByVal HidDeviceObject As SafeFileHandle, ByVal ReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Reads the report lengths and usage of the device through its preparsed data. A failure
    ''' leaves every length at 0, so no report is exchanged.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr = IntPtr.Zero
        Dim caps As New HIDP_CAPS
        Try
            If HidD_GetPreparsedData(hidHandle, preparsedData) Then
                If HidP_GetCaps(preparsedData, caps) <> HIDP_STATUS_SUCCESS Then caps = New HIDP_CAPS
            End If
        Catch ex As Exception
            DisplayException("Hid", ex)
            Throw
        Finally
            If preparsedData <> IntPtr.Zero Then HidD_FreePreparsedData(preparsedData)
        End Try
        Return caps
    End Function

    ''' <summary>
    ''' Names the top-level usage: "mouse" or "keyboard" for the system devices that Windows keeps
    ''' for itself, else the usage page and usage in hexadecimal.
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        Dim usage As Int32 = MyCapabilities.UsagePage * 256 + MyCapabilities.Usage
        If usage = &H102 Then Return "mouse"
        If usage = &H106 Then Return "keyboard"
        Return Hex(usage)
    End Function

    ''' <summary>
    ''' Drops the Input reports the driver holds for this handle.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidHandle As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        Return HidD_GetNumInputBuffers(hidHandle, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' Reads one Input report with a control transfer. inputReportBuffer must be
    ''' InputReportByteLength long; byte 0 is the report ID.
    ''' </summary>
    Public Function GetInputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByRef inputReportBuffer() As Byte) As Boolean
        Return HidD_GetInputReport(hidHandle, inputReportBuffer, inputReportBuffer.Length)
    End Function

    ''' <summary>
    ''' HidD_GetInputReport and the report functions it goes with came with Windows XP (5.1).
    ''' </summary>
    Public Function IsWindowsXpOrLater() As Boolean
        Return Environment.OSVersion.Version >= New Version(5, 1)
    End Function

    ''' <summary>
    ''' Writes the module name and the exception to the debug and error output. The library sets
    ''' SYRILIA_DO_NOT_USE_MSGBOX, so no modal box is opened.
    ''' </summary>
    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        Dim message As String = "Exception in " & moduleName & ": " & e.ToString()
        Debug.WriteLine(message)
        Console.Error.WriteLine(message)
    End Sub
#End Region

End Class
