''' <summary>
''' Checks HIDCommand's packet builders, its answer parser and its frame-rate lookup. Every packet
''' starts with a message id, the command and the count of bytes after it. One id counter serves all
''' builders of an instance, and ParseDeviceAnswer accepts only an answer that echoes the id and
''' command of the last packet built.
''' </summary>
Public Class HIDCommandTests

#Region "Packet builders"
    <Fact>
    Public Sub MessageIdRunsFrom1To255ThenWrapsTo1AndEachPacketEchoesIt()
        Dim builder As New HIDCommand()
        For expected As Integer = 1 To 255
            ' Each build takes the next id, from 1 up to 255.
            Assert.Equal(CByte(expected), builder.BuildGetFX3Register(0)(0))
        Next
        ' The 256th packet, from a different builder, gets 1 again, so id 0 is skipped and the
        ' counter is shared by all builders.
        Assert.Equal(CByte(1), builder.BuildSetFX3Register(0, 0)(0))
    End Sub

    <Fact>
    Public Sub RegisterAndI2CPacketsCarryCommandLengthAndPayload()
        Dim builder As New HIDCommand()
        ' The length byte counts the payload only, so 1 here is the register number 12 alone.
        Assert.Equal(New Byte() {1, HIDCommand.Command.HID_DEBUG_RD, 1, 12}, builder.BuildGetFX3Register(12))
        Assert.Equal(New Byte() {2, HIDCommand.Command.HID_DEBUG_WR, 2, 4, &H11}, builder.BuildSetFX3Register(4, &H11))
        ' The I2C read sends device address, register and a trailing 1, where the write sends the
        ' value.
        Assert.Equal(New Byte() {3, HIDCommand.Command.HID_I2C_RD_CMD, 3, &H68, 7, 1}, builder.BuildGetI2CRegister(&H68, 7))
        Assert.Equal(New Byte() {4, HIDCommand.Command.HID_I2C_WR_CMD, 3, &H68, 7, &HA7}, builder.BuildSetI2CRegister(&H68, 7, &HA7))
    End Sub

    <Fact>
    Public Sub SPIPacketsSendTheAddressAs3BigEndianBytes()
        Dim builder As New HIDCommand()
        ' &H7FF00 goes out as 0 then &H07, &HFF, &H00, high byte first, and 59 is the byte count,
        ' giving a length of 5.
        Assert.Equal(New Byte() {1, HIDCommand.Command.HID_SPI_RD_CMD, 5, 0, &H7, &HFF, &H0, 59}, builder.BuildReadSPIEEPROMFX3(&H7FF00, 59))
        ' Bits above 23 are dropped.
        Assert.Equal(New Byte() {2, HIDCommand.Command.HID_SPI_WR_CMD, 6, 0, &H23, &H45, &H67, &HA, &HB}, builder.BuildWriteSPIEEPROMFX3(&H1234567, New Byte() {&HA, &HB}))
        ' The erase sends 0 and the sector number, so its length is 2.
        Assert.Equal(New Byte() {3, HIDCommand.Command.HID_SPI_ERASE_CMD, 2, 0, 3}, builder.BuildEraseEEPROMSectorSPIFX3(3))
    End Sub

    <Fact>
    Public Sub FPGAPacketsSetTheDirectionBitAndCapTheirSize()
        Dim builder As New HIDCommand()
        ' A read sets bit 0 of the control byte and is cut to 58 bytes.
        Assert.Equal(New Byte() {1, HIDCommand.Command.HID_FPGA_RD_CMD, 3, 3, 4, 58}, builder.BuildReadFPGA(2, 4, 100))
        ' A write clears it and sends 59 bytes at most.
        Dim data(69) As Byte
        ' Marks the 59th and 60th bytes so the packet's tail shows where the cut fell.
        data(58) = &H58
        data(59) = &H59
        Dim packet() As Byte = builder.BuildWriteFPGA(3, 1, data)
        Assert.Equal(59 + 5, packet.Length)
        ' A length of 61 counts 59 data bytes plus control and address bytes, and the control byte
        ' 3 becomes 2 with bit 0 cleared.
        Assert.Equal(New Byte() {2, HIDCommand.Command.HID_FPGA_WR_CMD, 61, 2, 1}, packet.Take(5).ToArray())
        ' The last byte is the one at index 58, so the byte at index 59 was not sent.
        Assert.Equal(CByte(&H58), packet(packet.Length - 1))
    End Sub
#End Region

#Region "ParseDeviceAnswer"
    <Fact>
    Public Sub AnswerToAnotherPacketOrNoPacketIsInvalid()
        Dim builder As New HIDCommand()
        ' A new instance has built nothing, so no answer can match.
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 0}))
        builder.BuildGetFX3Register(0)
        ' The id 2 differs from the 1 just sent.
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {2, 9, 2, 0, 5}))
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {1, 8, 2, 0, 5}))
        ' A length of 0 leaves no status byte.
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {1, 9, 0, 0}))
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {1, 9}))
    End Sub

    <Fact>
    Public Sub DeviceErrorCodesPassAndCodesAbove12AreInvalid()
        Dim builder As New HIDCommand()
        builder.BuildGetFX3Register(0)
        ' Known status bytes come back as their error code unchanged.
        Assert.Equal(HIDCommand.ErrorCode.HID_SPI_FAIL, builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 7}))
        Assert.Equal(HIDCommand.ErrorCode.HID_FPGA_NOT_CONFIGURED, builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 12}))
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 13}))
    End Sub

    <Fact>
    Public Sub ReturnedDataIsCopiedAndAnAnswerWithoutDataLeavesTheCallersArray()
        Dim builder As New HIDCommand()
        builder.BuildReadSPIEEPROMFX3(0, 3)
        Dim data() As Byte = Nothing
        ' The length 4 is the status byte plus three data bytes, so the &HEE after them is not
        ' copied.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, builder.ParseDeviceAnswer(New Byte() {1, 3, 4, 0, &HA, &HB, &HC, &HEE}, data))
        Assert.Equal(New Byte() {&HA, &HB, &HC}, data)
        Dim kept() As Byte = {9}
        ' Parsing does not use up the sent packet, so id 1 still matches, and a length of 1
        ' carries no data.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, builder.ParseDeviceAnswer(New Byte() {1, 3, 1, 0}, kept))
        Assert.Equal(New Byte() {9}, kept)
    End Sub
#End Region

#Region "GetFrameRate"
    <Theory>
    <InlineData(720, 45100, 6000)>
    <InlineData(720, 37500, 5000)>
    <InlineData(720, 22500, 3000)>
    <InlineData(720, 18750, 2500)>
    <InlineData(720, 18000, 2400)>
    <InlineData(720, 45101, 0)>
    <InlineData(1080, 67430, 6000)>
    <InlineData(1080, 56250, 5000)>
    <InlineData(1080, 33750, 3000)>
    <InlineData(1080, 28130, 2500)>
    <InlineData(1080, 27000, 2400)>
    <InlineData(1080, 45000, 0)>
    <InlineData(540, 33750, 6000)>
    <InlineData(540, 28130, 5000)>
    <InlineData(540, 67500, 0)>
    <InlineData(600, 45000, 0)>
    Public Sub FrameRateComesFromTheTableOfTheActiveLines(ByVal ActiveLines As Integer, ByVal LineRate As Integer, ByVal Expected As Integer)
        ' The active-line count picks the table. 600 has none, so it gives 0 at any rate.
        Dim format As New HIDCommand.VideoFormat With {.ActiveLinesF0 = CUShort(ActiveLines)}
        ' A rate that falls in no range of the table gives 0. For example, 720 lines give 6000 at
        ' 45100 but 0 at 45101, and 45000 matches nothing for 1080 lines.
        Assert.Equal(CULng(Expected), HIDCommand.GetFrameRate(format, CULng(LineRate)))
    End Sub
#End Region

End Class
