''' <summary>
''' SYRILIAInfo on the first simulated converter of the Windows stand-in.
''' </summary>
Public Class SYRILIAInfoTests
    Implements IDisposable

    Private ReadOnly DevicePath As String
    Private ReadOnly Info As SYRILIAInfo

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh copy of the device file
    ''' and connects to the first listed converter.
    ''' </summary>
    Public Sub New()
        UseDevices()
        DevicePath = SYRILIADVI_2_USB3.ListSYRILIADevice()(0)
        Info = New SYRILIAInfo(DevicePath, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Terminate runs before Dispose, so the instance stops before it is disposed.
        Info.Terminate()
        Info.Dispose()
    End Sub

    <Fact>
    Public Sub CreatingItConnectsToAListedPathOnly()
        Assert.True(Info.isConnected)
        ' A path that the listing never returned does not connect.
        Using absent As New SYRILIAInfo("\\?\hid#vid_2997&pid_0009#absent", True)
            Assert.False(absent.isConnected)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshConfigInfoWritesTheControlByte()
        Dim value As Byte
        Info.PatternEnabled = True
        Info.PatternIs720P = True
        Info.RefreshConfigInfo()
        Info.GetFPGARegister(0, 0, value)
        ' 35 is 32 plus 3, so the two pattern flags set the two low bits of the control byte.
        ' Clearing both leaves 32.
        Assert.Equal(CByte(35), value)
        Info.PatternEnabled = False
        Info.PatternIs720P = False
        Info.RefreshConfigInfo()
        Info.GetFPGARegister(0, 0, value)
        Assert.Equal(CByte(32), value)
    End Sub

    <Fact>
    Public Sub RefreshVersionInfoRaisesItsEventOnlyOnChange()
        Dim changes As Integer = 0
        AddHandler Info.OnVersionInfoChanged, Sub(s) changes += 1
        Info.RefreshVersionInfo()
        Assert.Equal({"1.4", "2.3 (Ok)", "3"}, {Info.USB3ControllerVersionString, Info.VideoProcessorVersionString, Info.EDIDVersionString})
        ' A refresh that reads the same values raises no second event.
        Info.RefreshVersionInfo()
        Assert.Equal(1, changes)
        ' Writing 0 to FPGA register 4 of bank 3 turns the video processor status to In Error, and
        ' this change raises the event again.
        Info.SetFPGARegister(3, 4, 0)
        Info.RefreshVersionInfo()
        Assert.Equal("2.3 (In Error)", Info.VideoProcessorVersionString)
        Assert.Equal(2, changes)
    End Sub

    <Fact>
    Public Sub BelowVersion3TheFrameRateComesFromTheFX3()
        Dim changes As Integer = 0
        AddHandler Info.OnVideoInfoChanged, Sub(s) changes += 1
        Info.SetFX3Register(10, &H6E) ' 5998
        ' RefreshVersionInfo runs first because RefreshVideoInfo picks where the frame rate comes
        ' from by the stored version.
        Info.RefreshVersionInfo()
        Info.RefreshVideoInfo()
        Assert.True(Info.VideoInputDetected)
        Assert.Equal(New SYRILIAInfo.VideoFormat(1080, 1920, 59.98F, True), Info.VideoFormatDetected)
        Assert.Equal(1, changes)
    End Sub

    <Fact>
    Public Sub FromVersion3ALowClock1920InputIs1080LinesAt23_98()
        ' Sets the version that the next RefreshVersionInfo reads, before any video refresh.
        Info.SetFX3Register(3, &H31)
        Info.RefreshVersionInfo()
        ' Line rate count 3707 (10 ns ticks): about 26976 lines a second.
        Info.SetFPGARegister(3, 1, &H7B)
        ' Registers 1 and 2 hold the low and high byte of the count: &H0E * 256 + &H7B = 3707.
        Info.SetFPGARegister(3, 2, &HE)
        Info.SetFX3Register(7, 4)
        ' FX3 registers 7 and 8 hold the high and low byte of the line count: 4 * 256 + &H3C =
        ' 1084.
        Info.SetFX3Register(8, &H3C) ' 1084 lines measured
        Info.RefreshVideoInfo()
        ' The measured 1084 lines are reported as 1080.
        Assert.Equal(New SYRILIAInfo.VideoFormat(1080, 1920, 23.98F, True), Info.VideoFormatDetected)
        ' Otherwise the FX3's frame rate stands.
        Info.SetFPGARegister(3, 2, &H5)
        Info.RefreshVideoInfo()
        Assert.Equal(New SYRILIAInfo.VideoFormat(1084, 1920, 60.0F, True), Info.VideoFormatDetected)
    End Sub

    <Fact>
    Public Sub RemovalClearsTheStoredValuesAndArrivalReconnects()
        Info.RefreshVersionInfo()
        Info.RefreshVideoInfo()
        ' Sends a removal message through the form's WndProc for the connected path.
        SendDeviceChange(Info, DBT_DEVICEREMOVECOMPLETE, DevicePath)
        Assert.False(Info.isConnected)
        Dim changes As Integer = 0
        AddHandler Info.OnVideoInfoChanged, Sub(s) changes += 1
        Info.RefreshVersionInfo()
        Info.RefreshVideoInfo()
        ' While disconnected, each version string reads DEVICE_NOT_DETECTED.
        Assert.Equal({SYRILIAInfo.DEVICE_NOT_DETECTED, SYRILIAInfo.DEVICE_NOT_DETECTED, SYRILIAInfo.DEVICE_NOT_DETECTED}, {Info.USB3ControllerVersionString, Info.VideoProcessorVersionString, Info.EDIDVersionString})
        Assert.Equal(New SYRILIAInfo.VideoFormat(0, 0, 0, True), Info.VideoFormatDetected)
        ' The format changed from the one detected before the removal, so the video event fires
        ' once.
        Assert.Equal(1, changes)
        ' The arrival message for the same path connects the instance again.
        SendDeviceChange(Info, DBT_DEVICEARRIVAL, DevicePath)
        Assert.True(Info.isConnected)
    End Sub

End Class
