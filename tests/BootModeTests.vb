Imports CyUSB

''' <summary>
''' FX3 devices in boot mode, on the simulated devices of the CyUSB stand-in (stubs/CyUSB).
''' </summary>
Public Class BootModeTests
    Implements IDisposable

    ''' <summary>
    ''' This PID is given to every simulated bootloader FX3 in these tests.
    ''' </summary>
    Private Const FX3_BOOTLOADER_PID As UShort = &HF3
    ''' <summary>
    ''' Each test gets its own converter, which is released in Dispose.
    ''' </summary>
    Private ReadOnly Converter As New SYRILIADVI_2_USB3()
    Private ReadOnly Reports As New List(Of String)

    Public Sub New()
        ' Every action report is kept in order, so the tests can assert the exact sequence.
        AddHandler Converter.OnSYRILIAActionReport, Sub(s, d) Reports.Add(d)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Converter.Dispose()
    End Sub

    ''' <summary>
    ''' An FX3 on a list that the converter does not watch, so that plugging it starts nothing.
    ''' </summary>
    Private Shared Function LooseDevice(ByVal BootLoaderRunning As Boolean) As CyFX3Device
        ' The list is new and no handler is attached, so PlugIn raises DeviceAttached to nobody
        ' and the converter never sees the device.
        Return New USBDeviceList(CyConst.DEVICES_CYUSB).PlugIn(FX3_BOOTLOADER_PID, BootLoaderRunning)
    End Function

    <Fact>
    Public Sub TheBootModeListHoldsAPluggedDevice()
        ' With the bootloader not running, the converter's list takes the device, but no action
        ' report is raised.
        Converter.GetDeviceInBootmodeList.PlugIn(&H4F3, False)
        Assert.Equal(1, Converter.GetDeviceInBootmodeList.Count)
        Assert.Equal(&H4F3US, Converter.GetDeviceInBootmodeList(0).ProductID)
        Assert.Empty(Reports)
    End Sub

    <Fact>
    Public Sub FirmwareGoesToRAMOnlyWhileTheBootloaderRuns()
        ' Bytes 0 and 1 spell the CY signature that the simulated FX3 checks; the rest is filler.
        Dim image As String = MakeFile(64, Function(i) CByte(If(i = 0, AscW("C"c), If(i = 1, AscW("Y"c), i))))
        Dim device As CyFX3Device = LooseDevice(True)
        Assert.True(Converter.DowloadFx3FirmwareToRAM(device, image))
        Assert.False(device.IsBootLoaderRunning)
        ' The first download cleared the bootloader flag, so a second one is refused and the
        ' converter asks for a reset.
        Assert.False(Converter.DowloadFx3FirmwareToRAM(device, image))
        Assert.Equal("Please reset your device to download firmware", Reports.Last())

        Dim notAnImage As String = MakeFile(64, Function(i) CByte(i))
        ' Here bytes 0 and 1 are 0 and 1, so the signature check fails and its code appears in the
        ' report.
        Assert.False(Converter.DowloadFx3FirmwareToRAM(LooseDevice(True), notAnImage))
        Assert.Equal("Firmware Download Error = " & FX3_FWDWNLOAD_ERROR_CODE.INVALID_FWSIGNATURE.ToString(), Reports.Last())
    End Sub

    <Fact>
    Public Sub WithoutADeviceTheUserImageIsNotAskedFor()
        Converter.DownloadUserImgInSPIEEPROM(Nothing)
        Assert.Equal({"User Cancelled operation"}, Reports)
    End Sub

    <Fact>
    Public Sub PluggingABootloaderFX3RunsTheBootProgrammerFlow()
        Dim dialogSeen As Boolean = False
        ' This Forms timer closes every open window other than the converter, so a dialog opened
        ' by the flow cannot block the test.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick,
            Sub(s, e)
                For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If openForm IsNot Converter Then
                        dialogSeen = True
                        openForm.Close()
                    End If
                Next
            End Sub
        closer.Start()
        ' DeviceAttached is raised inside PlugIn, so the whole flow has run by the time this call
        ' returns.
        Converter.GetDeviceInBootmodeList.PlugIn(FX3_BOOTLOADER_PID, True)
        closer.Stop()
        Assert.True(dialogSeen)
        ' Loading the boot programmer image made the same device re-enumerate under PID &H4720.
        Assert.Equal(CyFX3Device.BOOT_PROGRAMMER_PRODUCT_ID, Converter.GetDeviceInBootmodeList(0).ProductID)
        ' The final cancel report follows the timer closing the dialog.
        Assert.Equal({"Downloading Cypress Boot Programmer...", "Programming of Boot Programmer Success", "Waiting for Cypress Boot Programmer device to enumerate....", "User Cancelled operation"}, Reports)
    End Sub

End Class
