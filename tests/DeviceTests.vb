''' <summary>
''' The device operations of SYRILIADVI_2_USB3, run on the simulated converters of the Windows stand-in
''' (stubs/win32): the first (PID 0001) and the second (PID 0002) of its device file.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' The converter is new for each test and disposed in Dispose.
    ''' </summary>
    Private ReadOnly Converter As New SYRILIADVI_2_USB3()
    Private ReadOnly Reports As New List(Of String)

    Public Sub New()
        ' This loads the default simulated set, in which two converters are listed.
        UseDevices()
        AddHandler Converter.OnDeviceConnected, Sub(s, d) Reports.Add("connected " & d)
        AddHandler Converter.OnDeviceDisconnected, Sub(s, d) Reports.Add("disconnected " & d)
        AddHandler Converter.OnDeviceAttached, Sub(s, d) Reports.Add("attached " & d)
        ' All handlers write into one list, so a test can check the order of connections,
        ' attachments and action reports together.
        AddHandler Converter.OnSYRILIAActionReport, Sub(s, d) Reports.Add(d)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Converter.Dispose()
    End Sub

    Private Function Connected() As SYRILIADVI_2_USB3
        ' Startup must connect. The list is then cleared so each test sees only the reports it
        ' causes.
        Assert.True(Converter.Startup())
        Reports.Clear()
        Return Converter
    End Function

#Region "Listing and presence"
    <Fact>
    Public Sub ListsTheTwoConvertersAndLeavesTheMouseOut()
        Dim devices() As String = SYRILIADVI_2_USB3.ListSYRILIADevice()
        Assert.Equal(2, devices.Length)
        ' Paths come back in PID order, 0001 before 0002.
        Assert.StartsWith("\\?\hid#vid_2997&pid_0001#", devices(0))
        Assert.StartsWith("\\?\hid#vid_2997&pid_0002#", devices(1))
        Assert.Equal(2, SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice())
        Assert.True(SYRILIADVI_2_USB3.IsDevicePresent(devices(1)))
        ' The presence check compares exactly, so the upper-cased path is not found.
        Assert.False(SYRILIADVI_2_USB3.IsDevicePresent(devices(1).ToUpper()))
    End Sub

    <Fact>
    Public Sub WithOnlyTheMouseTheListIsNothing()
        UseDevices("device 046D C077 5f6e7d01 mouse", True)
        ' With no converter the list is Nothing, not an empty array, which is why Program tests it
        ' with Is Nothing.
        Assert.Null(SYRILIADVI_2_USB3.ListSYRILIADevice())
        Assert.Equal(0, SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice())
        Assert.False(SYRILIADVI_2_USB3.IsSyriliaPresent())
    End Sub

    <Fact>
    Public Sub PnPPresenceSeesWorkingAndNonWorkingConverters()
        Assert.True(SYRILIADVI_2_USB3.IsSyriliaPresent())
        Assert.False(SYRILIADVI_2_USB3.IsSyriliaPresentInNonWorkingDevice())
        ' The second converter is now marked as not working.
        UseDevices("device 2997 0002 1a2b3c09 notworking", True)
        Assert.True(SYRILIADVI_2_USB3.IsSyriliaPresent())
        ' Plug and Play still sees it, and its node reports a problem.
        Assert.True(SYRILIADVI_2_USB3.IsSyriliaPresentInNonWorkingDevice())
        ' A device with a problem has no HID interface to open.
        Assert.Null(SYRILIADVI_2_USB3.ListSYRILIADevice())
    End Sub
#End Region

#Region "Connection"
    <Fact>
    Public Sub ConnectsToTheGivenPathAndCallsFailAfterShutdown()
        Dim devices() As String = SYRILIADVI_2_USB3.ListSYRILIADevice()
        Dim exchanged As Integer = 0
        AddHandler Converter.OnTxReport, Sub(s, d) exchanged += 1
        AddHandler Converter.OnRxReport, Sub(s, d) exchanged += 1
        Dim debugReports As New List(Of String)
        AddHandler Converter.OnDebugReport, Sub(s, d) debugReports.Add(d)
        ' Startup connects to the first listed converter, as the single connected report shows.
        Assert.True(Converter.Startup())
        Assert.Equal({"connected " & devices(0)}, Reports)
        ' The debug report prints the product ID of the device it opened.
        Assert.Contains("  Product ID = 1", debugReports)
        Converter.CloseConnection()
        ' A path that is not listed cannot be opened, so Connect returns False.
        Assert.False(Converter.Connect("\\?\hid#vid_2997&pid_0009#absent"))
        Assert.True(Converter.Connect(devices(1)))
        Dim spiType As Byte
        ' One register read is one report out and one report in, which is what brings exchanged to
        ' 2.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, Converter.GetFX3Register(2, spiType))
        ' Register 2, the SPI type, reads 1 on the second converter and 0 on the first, as read
        ' after the restart below.
        Assert.Equal(CByte(1), spiType)
        Assert.Equal(2, exchanged)
        ' A second close, and the Shutdown after it, unregister a notification that is gone.
        Converter.CloseConnection()
        ' This second close adds no disconnected report, as the list below shows.
        Converter.CloseConnection()
        Converter.Shutdown()
        ' Each converter is reported disconnected exactly once, so neither the repeated close nor
        ' Shutdown adds a report.
        Assert.Equal({"connected " & devices(0), "disconnected " & devices(0), "connected " & devices(1), "disconnected " & devices(1)}, Reports)
        ' After Shutdown, the register call returns HID_PC_EXCEPTION and the flash layout comes
        ' back as Nothing, rather than either throwing.
        Assert.Equal(HIDCommand.ErrorCode.HID_PC_EXCEPTION, Converter.GetFX3Register(2, spiType))
        Assert.Null(Converter.GetDeviceSPILocation(HIDCommand.SPILocationDesc.EDID))
        ' Startup after Shutdown reconnects to the first converter.
        Assert.True(Converter.Startup())
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, Converter.GetFX3Register(2, spiType))
        Assert.Equal(CByte(0), spiType)
        ' The boot-mode list still exists after the restart.
        Assert.NotNull(Converter.GetDeviceInBootmodeList)
    End Sub

    <Fact>
    Public Sub DeviceChangeMessagesForTheConnectedPathRaiseArrivalAndRemoval()
        Dim devices() As String = SYRILIADVI_2_USB3.ListSYRILIADevice()
        Connected()
        ' Messages naming the other converter raise nothing.
        SendDeviceChange(Converter, DBT_DEVICEARRIVAL, devices(1))
        SendDeviceChange(Converter, DBT_DEVICEREMOVECOMPLETE, devices(1))
        Assert.Empty(Reports)
        ' The removal path is upper-cased, yet it matches because the name comparison ignores
        ' case.
        SendDeviceChange(Converter, DBT_DEVICEREMOVECOMPLETE, devices(0).ToUpper())
        ' Arrival of the connected path raises attached, not connected.
        SendDeviceChange(Converter, DBT_DEVICEARRIVAL, devices(0))
        Assert.Equal({"disconnected " & devices(0), "attached " & devices(0)}, Reports)
    End Sub
#End Region

#Region "Registers"
    <Fact>
    Public Sub RegistersKeepWhatIsWrittenUntilReset()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim value As Byte
        ' Register 20 keeps whatever is written to it until the reset below.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.SetFX3Register(20, &H5A))
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetFX3Register(20, value))
        Assert.Equal(CByte(&H5A), value)
        ' The CP map resolves to I2C address &H44, which the read below uses directly.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.SetFX3I2CRegister(device.GetHMDIRxMapAddress(HIDCommand.HDMIRxMap.CP), 50, 7))
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetFX3I2CRegister(&H44, 50, value))
        Assert.Equal(CByte(7), value)
        ' FPGA registers take two address bytes, here 2 and 9.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.SetFPGARegister(2, 9, &H33))
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetFPGARegister(2, 9, value))
        Assert.Equal(CByte(&H33), value)
        ' The reset brings register 20 back to 0.
        Assert.True(device.ResetDevice())
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetFX3Register(20, value))
        Assert.Equal(CByte(0), value)
    End Sub

    <Fact>
    Public Sub StopFPGADownloadSetsBit0OfRegister4AndKeepsTheOthers()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim value As Byte
        ' Writing &H10 sets bit 4 first. The result &H11 then shows that bit 0 was added and bit 4
        ' was kept.
        device.SetFX3Register(4, &H10)
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.StopFPGADownload())
        device.GetFX3Register(4, value)
        Assert.Equal(CByte(&H11), value)
    End Sub

    <Fact>
    Public Sub VideoProcessorIsLoadedOnlyWhenRegister3ReadsAB()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Assert.True(device.IsVideoProcessorLoaded())
        ' Register 3 of block 3 reads &HAB by default; &HAA makes the processor count as not
        ' loaded.
        device.SetFPGARegister(3, 3, &HAA)
        Assert.False(device.IsVideoProcessorLoaded())
    End Sub

    <Fact>
    Public Sub RefusalsOfTheDeviceComeBackAsItsErrorCode()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim data() As Byte = Nothing
        ' The device refuses these addresses, and the call passes the refusal through as
        ' HID_BAD_ADDR rather than throwing.
        Assert.Equal(HIDCommand.ErrorCode.HID_BAD_ADDR, device.ReadSPIEEPROM(&HFFFF0, 59, data))
        Assert.Equal(HIDCommand.ErrorCode.HID_BAD_ADDR, device.EraseSPISector(16))
        ' Map value 8 has no address, and the method throws instead of returning an error code.
        Assert.Throws(Of Exception)(Function() device.GetHMDIRxMapAddress(CType(8, HIDCommand.HDMIRxMap)))
    End Sub
#End Region

#Region "Video measurement"
    <Fact>
    Public Sub VideoInputFromTheFX3AndFromTheHDMIReceiver()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim fx3 As HIDCommand.VideoFormat
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetVideoInputFX3(fx3))
        ' Locked is converted to 1 so that all three values can be compared in one array.
        Assert.Equal({1920US, 1080US, 1US}, {fx3.ActivesPixel, fx3.ActiveLinesF0, CUShort(fx3.Locked)})
        Dim hdmi As HIDCommand.VideoFormat
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetVideoInputI2C(hdmi))
        ' The HDMI receiver also reports the total of 1125 lines.
        Assert.Equal({1920US, 1080US, 1125US, 1US}, {hdmi.ActivesPixel, hdmi.ActiveLinesF0, hdmi.TotalLine, CUShort(hdmi.Locked)})
        ' Unlocked: ACK with no size.
        device.SetFX3I2CRegister(&H68, 7, &H7)
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetVideoInputI2C(hdmi))
        Assert.Equal({0US, 0US}, {hdmi.ActivesPixel, CUShort(hdmi.Locked)})
    End Sub

    <Fact>
    Public Sub LineRateAndFrameRates()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim lineRate As UInt16
        Assert.True(device.GetLineRate(lineRate))
        ' &H5C9 is the precise reading &H5C97B without its low byte.
        Assert.Equal(&H5C9US, lineRate)
        Dim precise As Double
        Assert.True(device.GetLineRatePrecise(precise))
        Assert.Equal(CDbl(&H5C97B), precise)
        Dim format As New HIDCommand.VideoFormat With {.ActiveLinesF0 = 1080, .TotalLine = 1125}
        Dim frameRate As UInt16
        Assert.True(device.GetFrameRateSPI(format, frameRate))
        ' 6000 is 60.00 frames per second in hundredths, matching the precise 60.0 below.
        Assert.Equal(6000US, frameRate)
        Dim preciseRate As Double
        Assert.True(device.GetFrameRateSPIPrecise(format, preciseRate))
        Assert.Equal(60.0, preciseRate, 2)
        ' The FX3 measurement gives the same 6000 hundredths.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetFrameRateFX3ErrorCode(frameRate))
        Assert.Equal(6000US, frameRate)
        ' No line rate measured: no precise frame rate.
        device.SetFPGARegister(3, 1, 0)
        device.SetFPGARegister(3, 2, 0)
        device.SetFPGARegister(3, &H10, 0)
        Assert.False(device.GetFrameRateSPIPrecise(format, preciseRate))
        Assert.Equal(-1.0, preciseRate)
    End Sub
#End Region

#Region "Versions"
    <Fact>
    Public Sub VersionReadings()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim version As SYRILIADVI_2_USB3.version
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetUSB3ControllerVersion(version))
        ' The USB3 controller reports 1.4, the video processor 2.3 and the EDID 3.
        Assert.Equal({1, 4}, {version.Major, version.Minor})
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetVideoProcessorVersion(version))
        Assert.Equal({2, 3}, {version.Major, version.Minor})
        Dim isOK As Boolean
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.IsVideoProcessorOK(isOK))
        Assert.True(isOK)
        Dim edid As Byte
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetEDIDVersion(edid))
        Assert.Equal(CByte(3), edid)
        ' &HFF: no video processor version.
        device.SetFX3Register(3, &HFF)
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.GetVideoProcessorVersion(version))
        Assert.Equal({0, 0}, {version.Major, version.Minor})
    End Sub
#End Region

#Region "SPI flash"
    <Fact>
    Public Sub FlashLayoutFollowsTheSPITypeRegister()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        ' With SPI type 0, the first converter's default, the FPGA area is &H40000 bytes.
        Assert.Equal(&H40000UL, device.GetDeviceSPILocation(HIDCommand.SPILocationDesc.FPGA).Size)
        device.SetFX3Register(2, 1)
        ' Type 1 makes the FPGA area &HB0000 bytes and moves the EDID to &HFEF00, from the &H7FF00
        ' that type 0 uses.
        Assert.Equal(&HB0000UL, device.GetDeviceSPILocation(HIDCommand.SPILocationDesc.FPGA).Size)
        Assert.Equal(&HFEF00UL, device.GetDeviceSPILocation(HIDCommand.SPILocationDesc.EDID).FirstAddressActive)
        device.SetFX3Register(2, 2)
        ' Type 2 gives no FX3 location.
        Assert.Null(device.GetDeviceSPILocation(HIDCommand.SPILocationDesc.FX3))
    End Sub

    <Fact>
    Public Sub EraseSetsTheLocationTo_FFAndReportsProgress()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim progress As New List(Of Byte)
        AddHandler device.OnTaskProgression, Sub(s, p) progress.Add(p)
        ' This writes three bytes at &H7FF00, the start of the EDID area under type 0.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, device.WriteSPIEEPROM(&H7FF00, New Byte() {1, 2, 3}))
        Assert.True(device.SPILocationErase(HIDCommand.SPILocationDesc.EDID))
        Dim data() As Byte = Nothing
        device.ReadSPIEEPROM(&H7FF00, 3, data)
        Assert.Equal(New Byte() {&HFF, &HFF, &HFF}, data)
        ' Progress is reported as 0, then as 100 twice.
        Assert.Equal(New Byte() {0, 100, 100}, progress)
    End Sub

    <Fact>
    Public Sub ProgramVerifyAndSaveALocation()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        ' The file holds 256 bytes of (i * 7) Mod 256: 0, 7, 14, and so on.
        Dim edid As String = MakeFile(256, Function(i) CByte((i * 7) Mod 256))
        Assert.True(device.SPILocationProgramFromFile(HIDCommand.SPILocationDesc.EDID, edid))
        Dim location As HIDCommand.SPIEPROMLocation = device.GetDeviceSPILocation(HIDCommand.SPILocationDesc.EDID)
        Dim bar As New ProgressBar()
        ' Verification reads the location back, compares it with the file and leaves the bar at
        ' 100.
        Assert.True(device.SPILocationVerifyFromFile(location, bar, edid))
        Assert.Equal(100, bar.Value)
        ' This file differs only at byte 200, which is 0 instead of 1400 Mod 256 = 120, so
        ' verification fails.
        Dim other As String = MakeFile(256, Function(i) CByte(If(i = 200, 0, (i * 7) Mod 256)))
        Assert.False(device.SPILocationVerifyFromFile(location, bar, other))
        Dim saved As String = Path.GetTempFileName()
        ' SaveAs reads the location back into a file equal byte for byte to the one programmed.
        Assert.True(device.SPILocationSaveAs(location, saved))
        Assert.Equal(File.ReadAllBytes(edid), File.ReadAllBytes(saved))
    End Sub

    <Fact>
    Public Sub UploadsEraseAndProgramTheirLocation()
        Dim device As SYRILIADVI_2_USB3 = Connected()
        Dim data() As Byte = Nothing
        Dim edid As String = MakeFile(128, Function(i) CByte(i))
        Assert.True(device.UploadEdidToEEPROM(edid, "Unit"))
        ' The label passed in appears in each report.
        Assert.Equal({"Erasing Unit EDID...", "Programming Unit EDID...", "Unit EDID Programmed!"}, Reports)
        device.ReadSPIEEPROM(&H7FF00 + 127, 2, data)
        ' Byte 127 is the last of the 128-byte file, and byte 128 stays erased at &HFF.
        Assert.Equal(New Byte() {127, &HFF}, data)

        Dim firmware As String = MakeFile(100, Function(i) CByte(255 - i))
        Assert.True(device.UploadUSBControllerFirmwareToEEPROM(firmware))
        device.ReadSPIEEPROM(0, 2, data)
        ' The firmware goes to address 0, and its first bytes are 255 and 254.
        Assert.Equal(New Byte() {255, 254}, data)

        ' The bitstream: its length little-endian and a checksum that makes the five bytes sum to 0,
        ' the data 256 bytes later.
        Dim bitstream As String = MakeFile(&H150, Function(i) CByte(i And &H7F))
        ' The length &H150 (336) is stored as &H50 &H01 0 0. The checksum is &HAF, since &H50 +
        ' &H01 + &HAF = &H100, which is 0 in a byte.
        Assert.True(device.UploadVideoProcessorToEEPROM(bitstream))
        device.ReadSPIEEPROM(&H30000, 6, data)
        Assert.Equal(New Byte() {&H50, &H1, 0, 0, &HAF, 0}, data)
        ' The last data byte sits at &H30100 + &H14F and is &H14F And &H7F = &H4F; the byte after
        ' it is erased.
        device.ReadSPIEEPROM(&H30100 + &H14F, 2, data)
        Assert.Equal(New Byte() {&H4F, &HFF}, data)
        Dim value As Byte
        device.GetFX3Register(4, value)
        ' After the upload, register 4 reads 1, which is bit 0, the same bit StopFPGADownload
        ' sets.
        Assert.Equal(CByte(1), value)

        ' A 257-byte file, one byte more than the 256-byte EDID programmed above, makes the upload
        ' fail.
        Assert.False(device.UploadEdidToEEPROM(MakeFile(257, Function(i) 0)))
    End Sub
#End Region

End Class
