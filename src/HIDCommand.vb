' Builds request packets for a device reached over HID and checks its replies, together with
' enumerations and constants for commands, error codes, register indices, SPI flash layouts and
' video line rates. Each Build method reallocates the shared _Primitive buffer, writes the next id
' from MessageId, a Command value and a length byte that counts the bytes after it, then returns
' that same array. ParseDeviceAnswer compares the reply's first two bytes with this buffer, so a
' reply must be parsed before the next Build call replaces it. Six SPIEPROMLocation objects group
' the page, sector, size and address constants of each flash region, and the shared GetFrameRate
' maps a measured line rate to a frame-rate code.
Option Explicit On
Public Class HIDCommand

#Region "Class Variables"


#End Region

#Region "ErrorCode"



    ''' <summary>
    ''' Values 0 to 12 can come from the device in byte 3 of an answer. Values 13 and 14 lie above
    ''' MAXIMUM_FX3_ERROR_CODE, so ParseDeviceAnswer never passes them through from a device byte.
    ''' </summary>
    Public Enum ErrorCode

        HID_ACK = 0               '// Aucun erreur
        HID_BUSY = 1              '// Le FX3 est occupe a l'execution d'une commande
        HID_BAD_CMD_NUM = 2       '// Le FX3 ne supporte pas le numero de la commande
        HID_BAD_LENGTH = 3        '// La longueur du messasge n'est pas bon
        HID_BAD_ADDR = 4          '// L'addresse n'est pas valide
        HID_TOO_BAD = 5           '// Taille envoye est trop grande
        HID_BAD_DATA_LENGTH = 6   '// Taille des donnees en parametre ne correspond pas a la taille demande
        HID_SPI_FAIL = 7          '// Erreur de communication SPI
        HID_I2C_NO_ANSWER = 8    '// Absence de réponse I2C
        HID_I2C_COMM_FAILED = 9  '// Erreur de communication I2C
        HID_NOT_SUPPORTED = 10  '// Le fonctionality n'est pas implémenté
        HID_REG_ACCES_NOT_SUPPORTED = 11  '// Accès non supporté
        HID_FPGA_NOT_CONFIGURED = 12  ' // FPGA non configuré
        ''' <summary>
        ''' ParseDeviceAnswer returns this when the reply is missing, short or does not match the
        ''' request, and when its error byte is above 12.
        ''' </summary>
        HID_NO_RESPONSE_OR_INVALID = 13
        HID_PC_EXCEPTION = 14
    End Enum

#End Region

#Region "M25P40 EEPROM Information"
    ''' <summary>
    ''' Chooses between the two flash layouts below; the M25P80 constants give the FPGA region 11
    ''' sectors instead of 4 and place EDID higher.
    ''' </summary>
    Public Enum EEPROM
        M25P40 = 0
        M25P80 = 1
    End Enum

    ''' <summary>
    ''' Goes into byte 3 of the SPI read, write and erase requests; all three builders here send
    ''' SPI_EEPROM_PORT.
    ''' </summary>
    Public Enum SPIPortSelect
        SPI_EEPROM_PORT = 0
        SPI_FPGA_PORT = 1
    End Enum



    ''' <summary>
    ''' Describes one region of the SPI flash. Only Dextination can change after construction; every
    ''' other property is fixed by the constructor.
    ''' </summary>
    Public Class SPIEPROMLocation
        Private DestinationValue As SPILocationDesc

        Public Property Dextination() As SPILocationDesc
            Get
                Return DestinationValue
            End Get
            Set(ByVal value As SPILocationDesc)
                DestinationValue = value
            End Set
        End Property

        Private _FirstPage As UInt64 = &H0
        Public ReadOnly Property FirstPage() As UInt64
            Get
                Return _FirstPage
            End Get

        End Property
        Private _LastPage As UInt64 = &H0
        Public ReadOnly Property LastPage() As UInt64
            Get
                Return _LastPage
            End Get

        End Property

        Private _FirstSector As UInt64 = &H0
        Public ReadOnly Property FirstSector() As UInt64
            Get
                Return _FirstSector
            End Get

        End Property
        Private _LastSector As UInt64 = &H0
        Public ReadOnly Property LastSector() As UInt64
            Get
                Return _LastSector
            End Get

        End Property

        Private _Size As UInt64 = &H0
        Public ReadOnly Property Size() As UInt64
            Get
                Return _Size
            End Get
        End Property

        ''' <summary>
        ''' Holds the FirstActiveAddress argument as given, not a value computed from the page
        ''' numbers.
        ''' </summary>
        Private _FirstAddressActive As UInt64 = &H0
        Public ReadOnly Property FirstAddressActive() As UInt64
            Get
                Return _FirstAddressActive
            End Get
        End Property

        ''' <summary>
        ''' Derived once in the constructor as FirstPage times the page size, so it does not follow
        ''' later changes to any other value.
        ''' </summary>
        Private _LocationStartAddress As UInt64 = &H0
        Public ReadOnly Property LocationStartAddress() As UInt64
            Get
                Return _LocationStartAddress
            End Get
        End Property

        ''' <summary>
        ''' Arguments are stored as given, with no cross-check between pages, sectors and size;
        ''' LocationStartAddress is the only computed value.
        ''' </summary>
        Sub New(ByVal FirstPage As UInt64, ByVal LastPage As UInt64, ByVal FirstSector As UInt64, ByVal LastSector As UInt64, ByVal Size As UInt64, ByVal FirstActiveAddress As UInt64, ByVal Destination As SPILocationDesc)
            _FirstPage = FirstPage
            _LastPage = LastPage
            _FirstSector = FirstSector
            _LastSector = LastSector
            _Size = Size
            _FirstAddressActive = FirstActiveAddress
            ' A page is 256 bytes, so page &H300 gives &H30000. For the EDID entries this gives
            ' &H701 x &H100 = &H70100, which differs from FirstAddressActive (&H7FF00).
            _LocationStartAddress = _FirstPage * EEPROM_FX3_BYTE_PER_PAGE
            DestinationValue = Destination
        End Sub


    End Class

    ''' <summary>
    ''' Tags what each of the six region objects below holds.
    ''' </summary>
    Public Enum SPILocationDesc
        FX3
        FPGA
        EDID
    End Enum

    ''' <summary>
    ''' 524288 is &amp;H80000, the byte just past M25P40 page &amp;H7FF (&amp;H7FF x &amp;H100 +
    ''' &amp;H100).
    ''' </summary>
    Public Const SIZE_SPI_EEPROM As UInt64 = 524288


    ''' <summary>
    ''' Turns a page number into a byte address. In these layouts a sector spans &amp;H100 pages, or
    ''' &amp;H10000 bytes, matching the EDID_SECTOR_SIZE constants.
    ''' </summary>
    Public Const EEPROM_FX3_BYTE_PER_PAGE As UInt64 = &H100


    'M25P40 Global Information
    'Location for the FX3 Firmware
    Public Const M25P40_FX3_FIRST_PAGE As UInt64 = &H0 ' Address 0
    ''' <summary>
    ''' Pages 0 to &amp;H2FF fill sectors 0 to 2 exactly: &amp;H300 pages x &amp;H100 bytes =
    ''' &amp;H30000, the value of M25P40_FX3_SIZE.
    ''' </summary>
    Public Const M25P40_FX3_LAST_PAGE As UInt64 = &H2FF
    Public Const M25P40_FX3_FIRST_SECTOR As UInt64 = &H0
    Public Const M25P40_FX3_LAST_SECTOR As UInt64 = &H2
    Public Const M25P40_FX3_SIZE As UInt64 = &H30000
    Public Const M25P40_FX3_START_ADDRESS As UInt64 = &H0

    'Location for the FPGA Bit Stream
    Public Const M25P40_FPGA_FIRST_PAGE As UInt64 = &H300 'ADDRESS 0x30000
    Public Const M25P40_FPGA_LAST_PAGE As UInt64 = &H700
    ''' <summary>
    ''' &amp;H40000 covers sectors 3 to 6, four sectors of &amp;H10000 bytes running from
    ''' &amp;H30000 to &amp;H6FFFF.
    ''' </summary>
    Public Const M25P40_FPGA_SIZE As UInt64 = &H40000
    Public Const M25P40_FPGA_FIRST_SECTOR As UInt64 = &H3
    Public Const M25P40_FPGA_LAST_SECTOR As UInt64 = &H6
    Public Const M25P40_FPGA_START_ADDRESS As UInt64 = &H30000

    'Loaction for the EDID Programming
    Public Const M25P40_EDID_FIRST_PAGE As UInt64 = &H701
    Public Const M25P40_EDID_LAST_PAGE As UInt64 = &H7FF
    Public Const M25P40_EDID_SIZE As UInt64 = &H100 '256
    Public Const M25P40_EDID_SECTOR_SIZE As UInt64 = &H10000
    Public Const M25P40_EDID_FIRST_SECTOR As UInt64 = &H7
    Public Const M25P40_EDID_LAST_SECTOR As UInt64 = &H7
    ''' <summary>
    ''' &amp;H7FF00 is &amp;H7FF x &amp;H100, the start of the last page, so the &amp;H100-byte EDID
    ''' size ends exactly at SIZE_SPI_EEPROM.
    ''' </summary>
    Public Const M25P40_EDID_START_ADDRESS As UInt64 = &H7FF00 ' 16 Byte Serial #


    Public Const M25P80_FX3_FIRST_PAGE As UInt64 = &H0 ' Address 0
    Public Const M25P80_FX3_LAST_PAGE As UInt64 = &H2FF
    Public Const M25P80_FX3_FIRST_SECTOR As UInt64 = &H0
    Public Const M25P80_FX3_LAST_SECTOR As UInt64 = &H2
    Public Const M25P80_FX3_SIZE As UInt64 = &H30000
    Public Const M25P80_FX3_START_ADDRESS As UInt64 = &H0

    'Location for the FPGA Bit Stream
    Public Const M25P80_FPGA_FIRST_PAGE As UInt64 = &H300 'ADDRESS 0x30000
    Public Const M25P80_FPGA_LAST_PAGE As UInt64 = &HE00
    ''' <summary>
    ''' &amp;HB0000 is 11 sectors of &amp;H10000, which matches sectors 3 to &amp;HD from
    ''' &amp;H30000.
    ''' </summary>
    Public Const M25P80_FPGA_SIZE As UInt64 = &HB0000
    Public Const M25P80_FPGA_FIRST_SECTOR As UInt64 = &H3
    Public Const M25P80_FPGA_LAST_SECTOR As UInt64 = &HD
    Public Const M25P80_FPGA_START_ADDRESS As UInt64 = &H30000

    'Loaction for the EDID Programming
    Public Const M25P80_EDID_FIRST_PAGE As UInt64 = &HE01
    Public Const M25P80_EDID_LAST_PAGE As UInt64 = &HFFF
    Public Const M25P80_EDID_SIZE As UInt64 = &H100 '256
    Public Const M25P80_EDID_SECTOR_SIZE As UInt64 = &H10000
    Public Const M25P80_EDID_FIRST_SECTOR As UInt64 = &HF
    Public Const M25P80_EDID_LAST_SECTOR As UInt64 = &HF
    ''' <summary>
    ''' &amp;HFEF00 lies inside sector &amp;HF (&amp;HF0000 to &amp;HFFFFF), the sector the two
    ''' constants above name.
    ''' </summary>
    Public Const M25P80_EDID_START_ADDRESS As UInt64 = &HFEF00 ' 16 Byte Serial #


    ''' <summary>
    ''' These are instance fields, not Shared, so each HIDCommand builds its own six objects. The
    ''' first three use the M25P40 constants and the last three use the M25P80 ones.
    ''' </summary>
    Public ReadOnly FX3FirmwareInM25P40 As SPIEPROMLocation = New SPIEPROMLocation(M25P40_FX3_FIRST_PAGE, M25P40_FX3_LAST_PAGE, M25P40_FX3_FIRST_SECTOR, M25P40_FX3_LAST_SECTOR, M25P40_FX3_SIZE, M25P40_FX3_START_ADDRESS, SPILocationDesc.FX3)
    Public ReadOnly FPGABitStreamInM25P40 As SPIEPROMLocation = New SPIEPROMLocation(M25P40_FPGA_FIRST_PAGE, M25P40_FPGA_LAST_PAGE, M25P40_FPGA_FIRST_SECTOR, M25P40_FPGA_LAST_SECTOR, M25P40_FPGA_SIZE, M25P40_FPGA_START_ADDRESS, SPILocationDesc.FPGA)
    Public ReadOnly EDIDInM25P40 As SPIEPROMLocation = New SPIEPROMLocation(M25P40_EDID_FIRST_PAGE, M25P40_EDID_LAST_PAGE, M25P40_EDID_FIRST_SECTOR, M25P40_EDID_LAST_SECTOR, M25P40_EDID_SIZE, M25P40_EDID_START_ADDRESS, SPILocationDesc.EDID)
    Public ReadOnly FX3FirmwareInM25P80 As SPIEPROMLocation = New SPIEPROMLocation(M25P80_FX3_FIRST_PAGE, M25P80_FX3_LAST_PAGE, M25P80_FX3_FIRST_SECTOR, M25P80_FX3_LAST_SECTOR, M25P80_FX3_SIZE, M25P80_FX3_START_ADDRESS, SPILocationDesc.FX3)
    Public ReadOnly FPGABitStreamInM25P80 As SPIEPROMLocation = New SPIEPROMLocation(M25P80_FPGA_FIRST_PAGE, M25P80_FPGA_LAST_PAGE, M25P80_FPGA_FIRST_SECTOR, M25P80_FPGA_LAST_SECTOR, M25P80_FPGA_SIZE, M25P80_FPGA_START_ADDRESS, SPILocationDesc.FPGA)
    Public ReadOnly EDIDInM25P80 As SPIEPROMLocation = New SPIEPROMLocation(M25P80_EDID_FIRST_PAGE, M25P80_EDID_LAST_PAGE, M25P80_EDID_FIRST_SECTOR, M25P80_EDID_LAST_SECTOR, M25P80_EDID_SIZE, M25P80_EDID_START_ADDRESS, SPILocationDesc.EDID)
#End Region

#Region "HID Command"
    ''' <summary>
    ''' Numbered from 0 in declaration order (HID_DEBUG_WR = 8, HID_DEBUG_RD = 9) and sent as byte 1
    ''' of every request; ParseDeviceAnswer requires the device to echo that byte.
    ''' </summary>
    Public Enum Command
        HID_I2C_WR_CMD
        HID_I2C_RD_CMD
        HID_SPI_WR_CMD
        HID_SPI_RD_CMD
        HID_SPI_ERASE_CMD
        HID_SET_BOOT_CMD
        HID_FPGA_WR_CMD
        HID_FPGA_RD_CMD
        HID_DEBUG_WR
        HID_DEBUG_RD
    End Enum
#End Region

#Region "Register Information - Taked in realy"
    ''' <summary>
    ''' Indices for the Register byte of BuildGetFX3Register and BuildSetFX3Register. Implicit
    ''' members count up from 0, so REG_UART_BYTE_15 is 118 and the explicit REG_PIP_LAYOUT = 119
    ''' continues with no gap.
    ''' </summary>
    Public Enum FX3Register
        VersionMajor = 0
        VersionMinor
        SPIType
        FPGAVersion
        GeneralRegister
        REG_WIDTH_MSB
        REG_WIDTH_LSB
        REG_HEIGHT_MSB
        REG_HEIGHT_LSB
        REG_FRAME_RATE_MSB
        REG_FRAME_RATE_LSB
        REG_VIDEO_GENERAL
        EDID_VERSION
        REG_STATUS
        REG_WIDTH_MSB_2
        REG_WIDTH_LSB_2
        REG_HEIGHT_MSB_2
        REG_HEIGHT_LSB_2
        REG_FRAME_RATE_MSB_2
        REG_FRAME_RATE_LSB_2
        REG_VIDEO_GENERAL_2
        REG_DEBUG_REG_7
        REG_DEBUG_REG_8
        REG_DEBUG_REG_9
        REG_DEBUG_REG_10
        REG_GET_GPIF_STATE
        REG_GET_GPIF_STATE_RETURN
        REG_RESET_MEMORY
        REG_DEBUG_A
        REG_DEBUG_B
        REG_FLOW_CTRL
        REG_LINE_RATE_MSB
        REG_LINE_RATE
        REG_LINE_RATE_LSB
        REG_UVC_FRAMERATE_1
        REG_UVC_FRAMERATE_2
        REG_UVC_FRAMERATE_3
        REG_UVC_FRAMERATE_4
        REG_UVC_PIX_FORMAT
        REG_UVC_FRAME
        REG_NO_INPUT_COLOR
        REG_AUDIO_SELECTOR
        REG_USB_PHY_ERR_MSB
        REG_USB_PHY_ERR_LSB
        REG_USB_LINK_ERR_MSB
        REG_USB_LINK_ERR_LSB
        REG_USB_PHY_ERR_CNT_MSB
        REG_USB_PHY_ERR_CNT_LSB
        REG_USB_LINK_ERR_CNT_MSB
        REG_USB_LINK_ERR_CNT_LSB
        REG_USB_PHY_TRAIN_MSB
        REG_USB_PHY_TRAIN_LSB
        REG_USB_PHY_CRC32_MSB
        REG_USB_PHY_CRC32_LSB
        REG_USB_PHY_CRC16_MSB
        REG_USB_PHY_CRC16_LSB
        REG_USB_PHY_CRC5_MSB
        REG_USB_PHY_CRC5_LSB
        REG_USB_PHY_DISP_MSB
        REG_USB_PHY_DISP_LSB
        REG_USB_PHY_UFW_MSB
        REG_USB_PHY_UFW_LSB
        REG_USB_PHY_OFW_MSB
        REG_USB_PHY_OFW_LSB
        REG_USB_PHY_DECODE_MSB
        REG_USB_PHY_DECODE_LSB
        REG_USB_LNK_14_MSB
        REG_USB_LNK_14_LSB
        REG_USB_LNK_13_MSB
        REG_USB_LNK_13_LSB
        REG_USB_LNK_12_MSB
        REG_USB_LNK_12_LSB
        REG_USB_LNK_11_MSB
        REG_USB_LNK_11_LSB
        REG_USB_LNK_10_MSB
        REG_USB_LNK_10_LSB
        REG_USB_LNK_9_MSB
        REG_USB_LNK_9_LSB
        REG_USB_LNK_8_MSB
        REG_USB_LNK_8_LSB
        REG_USB_LNK_7_MSB
        REG_USB_LNK_7_LSB
        REG_USB_LNK_6_MSB
        REG_USB_LNK_6_LSB
        REG_USB_LNK_5_MSB
        REG_USB_LNK_5_LSB
        REG_USB_LNK_4_MSB
        REG_USB_LNK_4_LSB
        REG_USB_LNK_3_MSB
        REG_USB_LNK_3_LSB
        REG_USB_LNK_2_MSB
        REG_USB_LNK_2_LSB
        REG_USB_LNK_1_MSB
        REG_USB_LNK_1_LSB
        REG_USB_LNK_0_MSB
        REG_USB_LNK_0_LSB
        REG_SERIAL_NUMBER_1
        REG_SERIAL_NUMBER_2
        REG_SERIAL_NUMBER_3
        REG_SERIAL_NUMBER_4
        REG_SELECTED_ANALOG_INPUT
        REG_UART_READ_ID
        REG_UART_READ_SIZE
        REG_UART_BYTE_0
        REG_UART_BYTE_1
        REG_UART_BYTE_2
        REG_UART_BYTE_3
        REG_UART_BYTE_4
        REG_UART_BYTE_5
        REG_UART_BYTE_6
        REG_UART_BYTE_7
        REG_UART_BYTE_8
        REG_UART_BYTE_9
        REG_UART_BYTE_10
        REG_UART_BYTE_11
        REG_UART_BYTE_12
        REG_UART_BYTE_13
        REG_UART_BYTE_14
        REG_UART_BYTE_15
        REG_PIP_LAYOUT = 119
        REG_PIP0_TOP_PIX_LSB = 120
        REG_PIP0_TOP_PIX_MSB = 121
        REG_PIP0_TOP_LINE_LSB = 122
        REG_PIP0_TOP_LINE_MSB = 123
        REG_PIP0_BOT_PIX_LSB = 124
        REG_PIP0_BOT_PIX_MSB = 125
        REG_PIP0_BOT_LINE_LSB = 126
        REG_PIP0_BOT_LINE_MSB = 127
        REG_PIP1_TOP_PIX_LSB = 128
        REG_PIP1_TOP_PIX_MSB = 129
        REG_PIP1_TOP_LINE_LSB = 130
        REG_PIP1_TOP_LINE_MSB = 131
        REG_PIP1_BOT_PIX_LSB = 132
        REG_PIP1_BOT_PIX_MSB = 133
        REG_PIP1_BOT_LINE_LSB = 134
        REG_PIP1_BOT_LINE_MSB = 135
    End Enum


    Public Const REG_GENERAL_STOP_FPGA_DOWNLOAD As Byte = &H1

#End Region

#Region "FPGA Status Register Mapping"
    ''' <summary>
    ''' The implicit members after Version are LineRatesLSB = 1, LineRatesMSB = 2 and FixedAB = 3;
    ''' LineRatesFract jumps to &amp;H10.
    ''' </summary>
    Public Enum FPGAStatRegister
        Version = &H0
        LineRatesLSB
        LineRatesMSB
        FixedAB
        LineRatesFract = &H10
    End Enum


#End Region

#Region "ADV7612 Sub Map Index"
    ''' <summary>
    ''' Indices 0 to 7, in the same order as the I2C address constants below.
    ''' </summary>
    Public Enum HDMIRxMap
        IO
        CEC
        INFO
        DPLL
        KSV
        EDID
        HDMI
        CP
    End Enum

    'IO MAP
    Public Const AVD7612_I2C_ADDRESS_IO As Byte = &H98
    Public Const AVD7612_I2C_ADDRESS_CEC As Byte = &H80
    Public Const AVD7612_I2C_ADDRESS_INFO As Byte = &H7C
    Public Const AVD7612_I2C_ADDRESS_DPLL As Byte = &H4C
    Public Const AVD7612_I2C_ADDRESS_KSV As Byte = &H64
    Public Const AVD7612_I2C_ADDRESS_EDID As Byte = &H6C
    Public Const AVD7612_I2C_ADDRESS_HDMI As Byte = &H68
    Public Const AVD7612_I2C_ADDRESS_CP As Byte = &H44

#End Region

#Region "Line Rate Constantes"
    ''' <summary>
    ''' Each value is total lines times frame rate. For example, 67500 = 1125 x 60 and 45000 = 750 x
    ''' 60.
    ''' </summary>
    Public Const LINE_RATE_1080p60 As UInt64 = 67500
    Public Const LINE_RATE_1080p59 As UInt64 = 67430
    Public Const LINE_RATE_1080p50 As UInt64 = 56250
    Public Const LINE_RATE_1080p30 As UInt64 = 33750
    Public Const LINE_RATE_1080p29 As UInt64 = 33720
    Public Const LINE_RATE_1080p25 As UInt64 = 28130
    Public Const LINE_RATE_1080p24 As UInt64 = 27000
    Public Const LINE_RATE_1080p23 As UInt64 = 26980
    ''' <summary>
    ''' 1080i60 and 1080p30 share 33750, and 1080i50 and 1080p25 share 28130. GetFrameRate can tell
    ''' them apart only through the active line count.
    ''' </summary>
    Public Const LINE_RATE_1080i60 As UInt64 = 33750
    Public Const LINE_RATE_1080i59 As UInt64 = 33720
    Public Const LINE_RATE_1080i50 As UInt64 = 28130
    Public Const LINE_RATE_720p60 As UInt64 = 45000
    Public Const LINE_RATE_720p59 As UInt64 = 44960
    Public Const LINE_RATE_720p50 As UInt64 = 37500
    Public Const LINE_RATE_720p30 As UInt64 = 22500
    Public Const LINE_RATE_720p29 As UInt64 = 22480
    Public Const LINE_RATE_720p25 As UInt64 = 18750
    Public Const LINE_RATE_720p24 As UInt64 = 18000
    Public Const LINE_RATE_720p23 As UInt64 = 17990
    ''' <summary>
    ''' &amp;H64 is 100, applied on both sides of each nominal rate. The 1080p30 window (33650 to
    ''' 33850) contains the 1080p29 value 33720, so that rate resolves to 3000.
    ''' </summary>
    Public Const TOLERANCELINE_RATE As UInt64 = &H64
#End Region

    ''' <summary>
    ''' Payload caps in bytes per request. Of the builders here, only BuildReadFPGA and
    ''' BuildWriteFPGA apply a cap, and they use the FPGA values.
    ''' </summary>
    Public Const MAXIMUM_SPI_READ_SIZE As Byte = 59
    Public Const MAXIMUM_SPI_WRITE_SIZE As Byte = 56
    Public Const MAXIMUM_FPGA_READ_SIZE As Byte = 58
    Public Const MAXIMUM_FPGA_WRITE_SIZE As Byte = 59
    ''' <summary>
    ''' The highest error byte ParseDeviceAnswer passes through from the device; it equals
    ''' HID_FPGA_NOT_CONFIGURED.
    ''' </summary>
    Public Const MAXIMUM_FX3_ERROR_CODE As Byte = 12
    ''' <summary>
    ''' Unlike the constants around it, this is Shared and writable, so a change affects every
    ''' instance.
    ''' </summary>
    Public Shared MAXIMUM_FX3_REGISTER_INDEX As Byte = 3

#Region "Video"
    ''' <summary>
    ''' VIEW_MODE_NUMBER comes last, so its value 9 equals the number of modes before it.
    ''' </summary>
    Public Enum ViewMode
        VIEW_MODE_SINGLE1
        VIEW_MODE_SINGLE2
        VIEW_MODE_SIDE_BY_SIDE
        VIEW_MODE_BIG_AND_SMALL
        VIEW_MODE_PIP_TL
        VIEW_MODE_PIP_TR
        VIEW_MODE_PIP_BL
        VIEW_MODE_PIP_BR
        VIEW_MODE_CUSTOM
        VIEW_MODE_NUMBER
    End Enum

    ''' <summary>
    ''' Of these fields, GetFrameRate reads only ActiveLinesF0.
    ''' </summary>
    Public Structure VideoFormat
        Public Locked As Byte
        Public ActiveLinesF0 As UInt16
        Public ActivesPixel As UInt16
        Public TotalLine As UInt16
    End Structure
#End Region

    ''' <summary>
    ''' Starts at 1 and advances on every read of MessageId.
    ''' </summary>
    Private _MessageID As Byte = &H1

    ''' <summary>
    ''' Selects a branch by ActiveLinesF0 (720, 1080, or 540 for a 1080i field), then returns the
    ''' first nominal rate whose window of plus or minus TOLERANCELINE_RATE contains Linerate. For
    ''' example, 1080 lines at 67430, the 59.94 value, falls in 67400 to 67600 and gives 6000.
    ''' 59.94, 29.97 and 23.98 sources therefore map to the whole-number code.
    ''' </summary>
    Public Shared Function GetFrameRate(ByVal format As VideoFormat, ByVal Linerate As UInt64) As UInt64


        If format.ActiveLinesF0 = 720 Then
            If (Linerate >= LINE_RATE_720p60 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_720p60 + TOLERANCELINE_RATE) Then
                Return 6000
            ElseIf (Linerate >= LINE_RATE_720p50 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_720p50 + TOLERANCELINE_RATE) Then
                Return 5000
            ElseIf (Linerate >= LINE_RATE_720p30 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_720p30 + TOLERANCELINE_RATE) Then
                Return 3000
            ElseIf (Linerate >= LINE_RATE_720p25 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_720p25 + TOLERANCELINE_RATE) Then
                Return 2500
            ElseIf (Linerate >= LINE_RATE_720p24 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_720p24 + TOLERANCELINE_RATE) Then
                Return 2400
            End If
        ElseIf format.ActiveLinesF0 = 1080 Then
            If (Linerate >= LINE_RATE_1080p60 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080p60 + TOLERANCELINE_RATE) Then
                Return 6000
            ElseIf (Linerate >= LINE_RATE_1080p50 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080p50 + TOLERANCELINE_RATE) Then
                Return 5000
            ElseIf (Linerate >= LINE_RATE_1080p30 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080p30 + TOLERANCELINE_RATE) Then
                Return 3000
            ElseIf (Linerate >= LINE_RATE_1080p25 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080p25 + TOLERANCELINE_RATE) Then
                Return 2500
            ElseIf (Linerate >= LINE_RATE_1080p24 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080p24 + TOLERANCELINE_RATE) Then
                Return 2400
            End If
        ElseIf format.ActiveLinesF0 = 540 Then
            If (Linerate >= LINE_RATE_1080i60 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080i60 + TOLERANCELINE_RATE) Then
                Return 6000
            ElseIf (Linerate >= LINE_RATE_1080i50 - TOLERANCELINE_RATE) AndAlso (Linerate <= LINE_RATE_1080i50 + TOLERANCELINE_RATE) Then
                Return 5000
            End If
        End If
        ' Returned for any other line count, or for a rate outside every window tested.
        Return 0

    End Function


    ''' <summary>
    ''' Each Get returns the current id and then advances it through 1, 2, ..., 255 and back to 1,
    ''' so 0 is never issued. Every read uses up an id.
    ''' </summary>
    ReadOnly Property MessageId() As Byte

        Get
            Dim id As Byte = _MessageID
            If (_MessageID < &HFF) Then
                _MessageID = _MessageID + 1
            Else
                _MessageID = &H1
            End If
            Return id
        End Get

    End Property


    ''' <summary>
    ''' Starts with no stored request, so ParseDeviceAnswer rejects every answer until a Build
    ''' method runs.
    ''' </summary>
    Sub New()

        clear()

    End Sub

    ''' <summary>
    ''' Drops the stored request. From then on ParseDeviceAnswer returns HID_NO_RESPONSE_OR_INVALID
    ''' for any answer until the next Build call.
    ''' </summary>
    Public Sub clear()

        _Primitive = Nothing

    End Sub

    ''' <summary>
    ''' The last request built. Build methods return this array itself, so the caller's array and
    ''' this field are the same object until the next ReDim allocates a new one.
    ''' </summary>
    Private _Primitive() As Byte

    ' MessageID(1byte) + CommandID(1byte)+ Data Length(1 byte) + ErrorCode(1 byte) + (OPTIONAL RETURN DATA)
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte, ByRef ReturnAnswerData() As Byte) As ErrorCode

        ' Checks run in this order: the answer has at least 4 bytes, a request is stored, the
        ' message id and command bytes match it, the length byte is at least 1, and then the error
        ' byte is read.
        If Answer Is Nothing OrElse Answer.Length < 4 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If
        If _Primitive Is Nothing OrElse _Primitive.Length < 3 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If
        If _Primitive(0) <> Answer(0) Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If
        If Answer(1) <> _Primitive(1) Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If
        ' Byte 2 counts the error byte plus any data, so 1 means no data follows.
        If Answer(2) < 1 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If
        ' A nonzero error returns at once and leaves ReturnAnswerData untouched, as every early
        ' return does. Codes 1 to 12 come back as they are, and larger codes become
        ' HID_NO_RESPONSE_OR_INVALID.
        If Answer(3) <> 0 Then
            If (Answer(3) > MAXIMUM_FX3_ERROR_CODE) Then
                Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Else
                Return CType(Answer(3), ErrorCode)
            End If
        End If

        ' For example, {id, cmd, 3, 0, a, b} gives DataLen 2 and ReturnAnswerData = {a, b}.
        ' Array.Copy throws if the answer holds fewer than 4 + DataLen bytes.
        Dim DataLen As Integer = Answer(2) - 1

        ' When DataLen is 0, the caller's array keeps whatever it held before.
        If DataLen <> 0 Then

            ReDim ReturnAnswerData(DataLen - 1)
            Array.Copy(Answer, 4, ReturnAnswerData, 0, DataLen)
        End If

        ' Execution reaches this line only when Answer(3) is 0, so the result here is HID_ACK.
        Return CType(Answer(3), ErrorCode)

    End Function

    ''' <summary>
    ''' For commands that return no data; any data bytes copied out are discarded.
    ''' </summary>
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte) As ErrorCode

        Dim ReturnArray() As Byte = Nothing

        Return ParseDeviceAnswer(Answer, ReturnArray)

    End Function

    ''' <summary>
    ''' Builds the 4-byte request {id, 9, 1, Register}; the length byte 1 counts only the Register
    ''' byte.
    ''' </summary>
    Public Function BuildGetFX3Register(ByVal Register As Byte) As Byte()

        Try
            ReDim _Primitive(3)
            _Primitive(0) = MessageId
            _Primitive(1) = Command.HID_DEBUG_RD
            _Primitive(2) = &H1
            _Primitive(3) = Register
            Return _Primitive
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the 5-byte request {id, 8, 2, Register, Value}.
    ''' </summary>
    Public Function BuildSetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As Byte()

        ReDim _Primitive(4)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_DEBUG_WR
        _Primitive(2) = &H2
        _Primitive(3) = Register
        _Primitive(4) = Value
        Return _Primitive

    End Function

    ''' <summary>
    ''' Builds the 6-byte request {id, 1, 3, I2CAddress, Register, Len}. The bytes read come back
    ''' after the error byte and are extracted by ParseDeviceAnswer.
    ''' </summary>
    Public Function BuildI2CRead(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Len As Byte) As Byte()

        ReDim _Primitive(5)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_I2C_RD_CMD
        _Primitive(2) = &H3
        _Primitive(3) = I2CAddress
        _Primitive(4) = Register
        _Primitive(5) = Len
        Return _Primitive

    End Function


    Public Function BuildGetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte) As Byte()
        Return BuildI2CRead(I2CAddress, Register, &H1)
    End Function

    ''' <summary>
    ''' The packet is Data.Length + 5 bytes with length byte Data.Length + 2. For example, two data
    ''' bytes give {id, 0, 4, addr, reg, d0, d1}.
    ''' </summary>
    Public Function BuildI2CWrite(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Data() As Byte) As Byte()

        ReDim _Primitive(64)
        Dim DataLen As Integer = Data.Length()
        ReDim _Primitive(DataLen + 4)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_I2C_WR_CMD
        _Primitive(2) = DataLen + 2
        _Primitive(3) = I2CAddress
        _Primitive(4) = Register

        Array.Copy(Data, 0, _Primitive, 5, DataLen)
        Return _Primitive

    End Function

    ''' <summary>
    ''' The single value becomes a one-element array, so the request is 6 bytes with length byte 3.
    ''' </summary>
    Public Function BuildSetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As Byte()
        Dim bin() As Byte = {Value}
        Return BuildI2CWrite(I2CAddress, Register, bin)
    End Function

    ''' <summary>
    ''' Builds {id, 3, 5, port, A2, A1, A0, Len}, where only the low 24 bits of Address are sent,
    ''' most significant byte first.
    ''' </summary>
    Public Function BuildReadSPIEEPROMFX3(ByVal Address As UInt64, ByVal Len As Byte) As Byte()

        ReDim _Primitive(7)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_SPI_RD_CMD
        _Primitive(2) = &H5
        _Primitive(3) = SPIPortSelect.SPI_EEPROM_PORT
        ' For example, &H30000, the FPGA region start, goes out as 03 00 00; any bits above bit 23
        ' are dropped by the masks.
        _Primitive(4) = (Address And &HFF0000) >> 16
        _Primitive(5) = (Address And &HFF00) >> 8
        _Primitive(6) = (Address And &HFF)
        _Primitive(7) = Len
        Return _Primitive

    End Function

    ''' <summary>
    ''' The packet is Data.Length + 7 bytes, with the header {id, 2, Data.Length + 4, port, A2, A1,
    ''' A0} followed by the data. A 56-byte chunk (MAXIMUM_SPI_WRITE_SIZE) gives length byte 60 and
    ''' a 63-byte packet.
    ''' </summary>
    Public Function BuildWriteSPIEEPROMFX3(ByVal Address As UInt64, ByVal Data() As Byte) As Byte()

        ReDim _Primitive(64)
        Dim DataLen As Integer = Data.Length()
        ReDim _Primitive(DataLen + 6)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_SPI_WR_CMD
        _Primitive(2) = DataLen + 4
        _Primitive(3) = SPIPortSelect.SPI_EEPROM_PORT
        _Primitive(4) = (Address And &HFF0000) >> 16
        _Primitive(5) = (Address And &HFF00) >> 8
        _Primitive(6) = (Address And &HFF)

        Array.Copy(Data, 0, _Primitive, 7, DataLen)
        Return _Primitive

    End Function

    ''' <summary>
    ''' Sector is a sector number, not a byte address. For example, 3 is the first FPGA sector
    ''' according to M25P40_FPGA_FIRST_SECTOR.
    ''' </summary>
    Public Function BuildEraseEEPROMSectorSPIFX3(ByVal Sector As Byte) As Byte()

        ReDim _Primitive(4)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_SPI_ERASE_CMD
        _Primitive(2) = &H2
        _Primitive(3) = SPIPortSelect.SPI_EEPROM_PORT
        _Primitive(4) = Sector
        Return _Primitive

    End Function


    ''' <summary>
    ''' Builds {id, 7, 3, control, Register, Len}. Len above MAXIMUM_FPGA_READ_SIZE is cut to 58
    ''' without any warning.
    ''' </summary>
    Public Function BuildReadFPGA(ByVal control As Byte, ByVal Register As Byte, ByVal Len As Byte) As Byte()

        ReDim _Primitive(5)

        If Len > HIDCommand.MAXIMUM_FPGA_READ_SIZE Then
            Len = HIDCommand.MAXIMUM_FPGA_READ_SIZE
        End If


        ' Setting bit 0 here, while BuildWriteFPGA clears it, lets callers pass the same control
        ' value to both builders.
        control = control Or &H1 ' Set Bit 0 to 1

        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_FPGA_RD_CMD
        _Primitive(2) = &H3
        _Primitive(3) = control
        _Primitive(4) = Register
        _Primitive(5) = Len

        Return _Primitive

    End Function

    ''' <summary>
    ''' Data longer than MAXIMUM_FPGA_WRITE_SIZE is cut to its first 59 bytes and a Debug.Print
    ''' warning is issued. A full 59 bytes give length byte 61 and a 64-byte packet.
    ''' </summary>
    Public Function BuildWriteFPGA(ByVal control As Byte, ByVal Register As Byte, ByVal Data() As Byte) As Byte()

        Try
            ReDim _Primitive(64)
            Dim DataLen As Integer = Data.Length()
            If (DataLen > MAXIMUM_FPGA_WRITE_SIZE) Then
                DataLen = MAXIMUM_FPGA_WRITE_SIZE
                Debug.Print("WARNING FPGA MAXIMUM PAYLOAD SIZE REACHED")
            End If

            control = control And &HFE ' Clear Bit 0
            ReDim _Primitive(DataLen + 4)

            _Primitive(0) = MessageId
            _Primitive(1) = Command.HID_FPGA_WR_CMD
            _Primitive(2) = DataLen + 2
            _Primitive(3) = control
            _Primitive(4) = Register

            ' Only DataLen bytes are copied, so the bytes beyond 59 are dropped rather than sent
            ' later.
            Array.Copy(Data, 0, _Primitive, 5, DataLen)
            Return _Primitive
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
