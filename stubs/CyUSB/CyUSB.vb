' Stand-in for Cypress's CyUSB library (namespace CyUSB), which no registry serves. It holds only
' the members that MelmeTra calls, with simulated FX3 devices behind them: USBDeviceList lists the
' devices bound to the CyUSB driver, and PlugIn, the one member beyond those, plugs one in.

Public Class CyConst
    Public Const DEVICES_CYUSB As Byte = 1

    Private Shared _ClassGuid As Guid

    ''' <summary>
    ''' Sets the driver class whose devices the lists enumerate.
    ''' </summary>
    Public Shared Sub SetClassGuid(ByVal ClassGuid As String)
        _ClassGuid = New Guid(ClassGuid)
    End Sub
End Class

Public Enum FX3_FWDWNLOAD_MEDIA_TYPE
    RAM
    I2CE2PROM
    SPIFLASH
End Enum

Public Enum FX3_FWDWNLOAD_ERROR_CODE
    SUCCESS = 0
    FAILED
    INVALID_MEDIA_TYPE
    INVALID_FWSIGNATURE
    INVALID_FILE
End Enum

''' <summary>
''' Raised with DeviceAttached and DeviceRemoved: the device that came or went.
''' </summary>
Public Class USBEventArgs
    Inherits EventArgs
    Public ReadOnly Device As CyUSBDevice

    Public Sub New(ByVal Device As CyUSBDevice)
        Me.Device = Device
    End Sub
End Class

Public Class CyUSBDevice
    Protected _ProductID As UShort

    Public ReadOnly Property ProductID() As UShort
        Get
            Return _ProductID
        End Get
    End Property
End Class

''' <summary>
''' A simulated FX3. While its bootloader runs it takes an image into RAM and then runs it; the
''' boot programmer image makes it re-enumerate as the Cypress boot programmer (PID &amp;H4720),
''' which writes images into its simulated SPI flash.
''' </summary>
Public Class CyFX3Device
    Inherits CyUSBDevice

    Public Const BOOT_PROGRAMMER_PRODUCT_ID As UShort = &H4720
    Private Const BOOT_PROGRAMMER_IMAGE As String = "CyBootProgrammer.img"

    Private ReadOnly _List As USBDeviceList
    Private _BootLoaderRunning As Boolean
    Private _SPIFlash() As Byte

    Friend Sub New(ByVal List As USBDeviceList, ByVal ProductID As UShort, ByVal BootLoaderRunning As Boolean)
        _List = List
        _ProductID = ProductID
        _BootLoaderRunning = BootLoaderRunning
    End Sub

    Public ReadOnly Property IsBootLoaderRunning() As Boolean
        Get
            Return _BootLoaderRunning
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            If _ProductID = BOOT_PROGRAMMER_PRODUCT_ID Then Return "Cypress FX3 Boot Programmer (simulated)"
            If _BootLoaderRunning Then Return "Cypress FX3 BootLoader Device (simulated)"
            Return "Cypress FX3 Device (simulated)"
        End Get
    End Property

    ''' <summary>
    ''' Reads the image file and loads it into RAM or into the SPI flash.
    ''' </summary>
    Public Function DownloadFw(ByVal FileName As String, ByVal Media As FX3_FWDWNLOAD_MEDIA_TYPE) As FX3_FWDWNLOAD_ERROR_CODE
        If String.IsNullOrEmpty(FileName) OrElse Not File.Exists(FileName) Then Return FX3_FWDWNLOAD_ERROR_CODE.INVALID_FILE
        Dim image() As Byte = File.ReadAllBytes(FileName)
        If image.Length < 2 OrElse image(0) <> AscW("C"c) OrElse image(1) <> AscW("Y"c) Then
            Return FX3_FWDWNLOAD_ERROR_CODE.INVALID_FWSIGNATURE
        End If
        Select Case Media
            Case FX3_FWDWNLOAD_MEDIA_TYPE.RAM
                If Not _BootLoaderRunning Then Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
                _BootLoaderRunning = False
                If String.Equals(Path.GetFileName(FileName), BOOT_PROGRAMMER_IMAGE, StringComparison.OrdinalIgnoreCase) Then
                    _List.Reenumerate(Me, BOOT_PROGRAMMER_PRODUCT_ID)
                End If
            Case FX3_FWDWNLOAD_MEDIA_TYPE.SPIFLASH
                If _ProductID <> BOOT_PROGRAMMER_PRODUCT_ID Then Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
                _SPIFlash = image
            Case Else
                Return FX3_FWDWNLOAD_ERROR_CODE.INVALID_MEDIA_TYPE
        End Select
        Return FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
    End Function

    Public Function GetFwErrorString(ByVal ErrorCode As FX3_FWDWNLOAD_ERROR_CODE) As String
        Select Case ErrorCode
            Case FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
                Return "Success"
            Case FX3_FWDWNLOAD_ERROR_CODE.FAILED
                Return "Failed: the device is not in a state to take this image"
            Case FX3_FWDWNLOAD_ERROR_CODE.INVALID_MEDIA_TYPE
                Return "Failed: invalid media type"
            Case FX3_FWDWNLOAD_ERROR_CODE.INVALID_FWSIGNATURE
                Return "Failed: the file is not an FX3 image"
            Case FX3_FWDWNLOAD_ERROR_CODE.INVALID_FILE
                Return "Failed: the image file cannot be found"
            Case Else
                Return "Failed: unknown error"
        End Select
    End Function

    Friend Sub Enumerate(ByVal ProductID As UShort)
        _ProductID = ProductID
    End Sub
End Class

''' <summary>
''' The simulated devices bound to the CyUSB driver, with their arrival and removal events.
''' </summary>
Public Class USBDeviceList
    Private ReadOnly _Devices As New List(Of CyUSBDevice)

    Public Event DeviceAttached As EventHandler
    Public Event DeviceRemoved As EventHandler

    Public Sub New(ByVal DeviceMask As Byte)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _Devices.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As CyUSBDevice
        Get
            Return _Devices(Index)
        End Get
    End Property

    ''' <summary>
    ''' Plugs a simulated FX3 in and raises DeviceAttached, as the driver does on arrival.
    ''' </summary>
    Public Function PlugIn(ByVal ProductID As UShort, ByVal BootLoaderRunning As Boolean) As CyFX3Device
        Dim device As New CyFX3Device(Me, ProductID, BootLoaderRunning)
        _Devices.Add(device)
        RaiseEvent DeviceAttached(Me, New USBEventArgs(device))
        Return device
    End Function

    Friend Sub Reenumerate(ByVal Device As CyFX3Device, ByVal ProductID As UShort)
        _Devices.Remove(Device)
        RaiseEvent DeviceRemoved(Me, New USBEventArgs(Device))
        Device.Enumerate(ProductID)
        _Devices.Add(Device)
        RaiseEvent DeviceAttached(Me, New USBEventArgs(Device))
    End Sub
End Class
