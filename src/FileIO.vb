Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Win32 file API (kernel32) that opens handles to HID device interfaces.
''' </summary>
Public NotInheritable Class FileIO

#Region "Constants"
    Public Const FILE_SHARE_READ As Int32 = &H1
    Public Const FILE_SHARE_WRITE As Int32 = &H2
    Public Const GENERIC_READ As UInt32 = &H80000000UI
    Public Const GENERIC_WRITE As UInt32 = &H40000000UI
    Public Const OPEN_EXISTING As Int32 = 3
#End Region

#Region "API"
    ''' <summary>
    ''' Opens the device interface path. An invalid handle means the device cannot be opened with
    ''' that access; Marshal.GetLastWin32Error tells why.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function
#End Region

End Class
