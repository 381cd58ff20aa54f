''' <summary>
''' Adds some information about the SYRILIA device to the base object.
''' </summary>
Partial Public Class SYRILIAInfo
    Inherits SYRILIADVI_2_USB3
    ''' <summary>
    ''' Text that EDIDVersionString, USB3ControllerVersionString and VideoProcessorVersionString
    ''' return when the last RefreshVersionInfo did not get an acknowledged reply from that part.
    ''' </summary>
    Public Const DEVICE_NOT_DETECTED As String = "Device Not Detected"

#Region "Public types"
    ''' <summary>
    ''' Snapshot of the detected input. RefreshVideoInfo fills it, and zero height, width and frame
    ''' rate mean no input is seen.
    ''' </summary>
    Public Structure VideoFormat
        Public Height As Long
        Public Width As Long
        Public FrameRate As Single
        Public Locked As Boolean

        Public Sub New(Height As Long, Width As Long, FrameRate As Single, Locked As Boolean)
            Me.Height = Height
            Me.Width = Width
            Me.FrameRate = FrameRate
            Me.Locked = Locked
        End Sub
    End Structure
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised at most once per RefreshVersionInfo call, and only when at least one stored version,
    ''' detection or status field actually changed.
    ''' </summary>
    Public Event OnVersionInfoChanged(ByVal Sender As Object)
    Public Event OnVideoInfoChanged(ByVal Sender As Object)
    ''' <summary>
    ''' Only RefreshConfigInfo raises this; exceptions in the two Refresh*Info methods end the
    ''' refresh without any event.
    ''' </summary>
    Public Event OnError(ByVal Sender As Object, ByVal ErrorDescription As String)
#End Region
#Region "Private Member Variables"
    ''' <summary>
    ''' Serializes the three Refresh methods so that device exchanges and field updates do not
    ''' interleave. A Mutex belongs to the thread that takes it, so each method releases it in its
    ''' own Finally.
    ''' </summary>
    Private MyMutex As System.Threading.Mutex

    'Configuration
    ' The Device path
    Private _isConnected As Boolean
    ''' <summary>
    ''' Read only by the attach handler, which reconnects to _DevicePathName when this is set.
    ''' </summary>
    Private _AutoConnect As Boolean
    Private _DevicePathName As String
    ''' <summary>
    ''' This and the four pattern fields are a local store only; RefreshConfigInfo packs them into
    ''' one register value and writes it to the device.
    ''' </summary>
    Private _FluidTechnologyEnabled As Boolean

    'Test Pattern
    Private _PatternEnabled As Boolean
    Private _PatternIs720P As Boolean
    Private _PaternRotating As Boolean
    Private _PatternColorSwap As Boolean

    'EEPROM Version info
    Private _EDIDDetected As Boolean
    Private _EDIDVersion As Byte

    ''' <summary>
    ''' Each Detected flag records whether the last RefreshVersionInfo got an HID_ACK for that part;
    ''' the matching version keeps the value read back with it.
    ''' </summary>
    Private _USB3ControllerDetected As Boolean
    Private _USB3ControllerVersion As SYRILIADVI_2_USB3.version

    Private _VideoProcessorDetected As Boolean
    Private _VideoProcessorVersion As SYRILIADVI_2_USB3.version
    Private _VideoProcessorStatusIsOK As Boolean

    'Video input detection
    'No need to check periodically because the selected input is not automatically switched
    Private _VideoInputDetected As Boolean
    ''' <summary>
    ''' Written only by RefreshVideoInfo, and only when a compared field differs from the new
    ''' reading.
    ''' </summary>
    Private _VideoFormatDetected As VideoFormat

#End Region

#Region "Object terminate"
    ''' <summary>
    ''' The connection is closed before the mutex reference is dropped. No Refresh method may be
    ''' called afterwards, because each one calls WaitOne on MyMutex before entering its Try.
    ''' </summary>
    Public Sub Terminate()
        CloseConnection()
        MyMutex = Nothing
        MyBase.Terminate()
    End Sub
#End Region


#Region "Public Member Variables"

    Public ReadOnly Property isConnected() As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Public ReadOnly Property DevicePathName() As String
        Get
            Return _DevicePathName
        End Get
    End Property

    ''' <summary>
    ''' Read and Set whether or Not to Write to non volatile memory used primarily
    ''' in Fluid Technology
    ''' </summary>
    Public Property FluidTechnologyEnabled() As Boolean
        Get
            Return _FluidTechnologyEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Setting this, or any pattern property below, changes nothing on the device until
            ' RefreshConfigInfo is called.
            _FluidTechnologyEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Read and Set whether or Not to display a pattern for testing
    ''' </summary>
    Public Property PatternEnabled() As Boolean
        Get
            Return _PatternEnabled
        End Get
        Set(ByVal value As Boolean)
            _PatternEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Read a Set what kind of pattern (720P or 1080P) to display for testing
    ''' </summary>
    Public Property PatternIs720P() As Boolean
        Get
            Return _PatternIs720P
        End Get
        Set(ByVal value As Boolean)
            _PatternIs720P = value
        End Set
    End Property

    ''' <summary>
    ''' Read and Set whether or Not to have pattern move for testing
    ''' </summary>
    Public Property PaternRotating() As Boolean
        Get
            Return _PaternRotating
        End Get
        Set(ByVal value As Boolean)
            _PaternRotating = value
        End Set
    End Property

    ''' <summary>
    ''' Read and Set whether or Not to swap the color on the test pattern
    ''' </summary>
    Public Property PatternColorSwap() As Boolean
        Get
            Return _PatternColorSwap
        End Get
        Set(ByVal value As Boolean)
            _PatternColorSwap = value
        End Set
    End Property

    Public ReadOnly Property EDIDDetected() As Boolean
        Get
            Return _EDIDDetected
        End Get
    End Property

    ''' <summary>
    ''' Provides EDID version
    ''' </summary>
    Public ReadOnly Property EDIDVersion() As Byte
        Get
            Return _EDIDVersion
        End Get
    End Property

    ''' <summary>
    ''' Provides EDID version String
    ''' </summary>
    Public ReadOnly Property EDIDVersionString() As String
        Get
            ' The stored version is reported only while the detected flag is set, so a stale
            ' number is never shown for a part that stopped answering.
            If _EDIDDetected Then
                Return _EDIDVersion.ToString()
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property

    Public ReadOnly Property USB3ControllerDetected() As Boolean
        Get
            Return _USB3ControllerDetected
        End Get
    End Property

    Public ReadOnly Property USB3ControllerVersion() As SYRILIADVI_2_USB3.version
        Get
            Return _USB3ControllerVersion
        End Get
    End Property

    Public ReadOnly Property USB3ControllerVersionString() As String
        Get
            If _USB3ControllerDetected Then
                ' For example, Major 1 and Minor 4 give "1.4".
                Return String.Format("{0}.{1}", _USB3ControllerVersion.Major, _USB3ControllerVersion.Minor)
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property

    Public ReadOnly Property VideoProcessorDetected() As Boolean
        Get
            Return _VideoProcessorDetected
        End Get
    End Property

    Public ReadOnly Property VideoProcessorVersion() As SYRILIADVI_2_USB3.version
        Get
            Return _VideoProcessorVersion
        End Get
    End Property

    Public ReadOnly Property VideoProcessorVersionString() As String
        Get
            ' The status suffix comes from a separate IsVideoProcessorOK read, so a detected
            ' processor with a false status gives, for example, "2.5 (In Error)".
            If _VideoProcessorDetected Then
                If _VideoProcessorStatusIsOK Then
                    Return String.Format("{0}.{1} (Ok)", _VideoProcessorVersion.Major, _VideoProcessorVersion.Minor)
                Else
                    Return String.Format("{0}.{1} (In Error)", _VideoProcessorVersion.Major, _VideoProcessorVersion.Minor)
                End If
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property


    Public ReadOnly Property VideoInputDetected() As Boolean
        Get
            Return _VideoInputDetected
        End Get
    End Property

    Public ReadOnly Property VideoFormatDetected() As VideoFormat
        Get
            Return _VideoFormatDetected
        End Get
    End Property

    Public ReadOnly Property VideoProcessorStatusIsOK() As Boolean
        Get
            Return _VideoProcessorStatusIsOK
        End Get
    End Property

#End Region

#Region "Private Sub_Functions"

    ''' <summary>
    ''' The handler reconnects to the stored path, not to the Device argument, and only when
    ''' AutoConnect was requested and the object is currently disconnected.
    ''' </summary>
    Private Sub SYRILIAInfo_OnDeviceAttached(ByVal Sender As Object, ByVal Device As String) Handles MyBase.OnDeviceAttached
        If _AutoConnect AndAlso Not _isConnected Then
            _isConnected = Connect(_DevicePathName, False)
        End If
    End Sub

    Private Sub SYRILIAInfo_OnDeviceDisconnected(ByVal Sender As Object, ByVal Device As String) Handles MyBase.OnDeviceDisconnected
        ' The flag is cleared without looking at Device. The retry loops check _isConnected on
        ' every pass, so an exchange in progress stops after its current attempt.
        _isConnected = False
    End Sub

#End Region

#Region "Public Interface: Sub/Functions"

    ''' <summary>
    ''' Writes the configuration local store to the SYRILIA device
    ''' </summary>
    Public Sub RefreshConfigInfo()
        ' WaitOne runs before the Try, and the Finally releases the mutex on every exit, including
        ' the early Exit Sub when disconnected.
        MyMutex.WaitOne()
        Try
            If Not _isConnected Then Exit Sub

            Dim Address As Byte = 0
            Dim Page As Byte = 0

            Dim ecode As HIDCommand.ErrorCode
            Dim ControlRegValue As Byte = 0
            ' Bit 5 (32) is set when Fluid Technology is off. Bits 0 to 3 hold pattern on (1),
            ' 720p (2), rotating (4) and color swap (8). For example, a rotating 720p pattern with
            ' Fluid Technology off gives 32 Or 1 Or 2 Or 4 = 39.
            If Not _FluidTechnologyEnabled Then ControlRegValue = CByte(ControlRegValue Or 32)
            If _PatternEnabled Then ControlRegValue = CByte(ControlRegValue Or 1)
            If _PatternIs720P Then ControlRegValue = CByte(ControlRegValue Or 2)
            If _PaternRotating Then ControlRegValue = CByte(ControlRegValue Or 4)
            If _PatternColorSwap Then ControlRegValue = CByte(ControlRegValue Or 8)


            ' The whole configuration goes out as one write to register address 0, page 0.
            ecode = SetFPGARegister(Address, Page, ControlRegValue)


        Catch ex As Exception
            ' Any exception is passed to listeners as its full text instead of being thrown to the
            ' caller.
            RaiseEvent OnError(Me, ex.ToString())
        Finally
            MyMutex.ReleaseMutex()
        End Try
    End Sub

#End Region
#Region "ReadOnly infos"

    ''' <summary>
    ''' Refreshes the version information local store from the SYRILIA device
    ''' </summary>
    ''' <remarks>can be called based on a timer loop </remarks>
    Public Sub RefreshVersionInfo()
        ' These locals deliberately share names with the fields. Inside this method an unqualified
        ' name means the local, so every field access must use Me.
        Dim _EDIDDetected As Boolean = False
        Dim _EDIDVersion As Byte = 0

        Dim _USB3Detected As Boolean = False
        Dim _USB3Version As New SYRILIADVI_2_USB3.version(0, 0)

        Dim _VideoProcessorDetected As Boolean = False
        Dim _VideoProcessorVersion As New SYRILIADVI_2_USB3.version(0, 0)
        Dim _VideoProcessorStatusIsOK As Boolean = False

        Dim ValueChanged As Boolean = False

        MyMutex.WaitOne()
        Try
            Dim ecode As HIDCommand.ErrorCode
            Dim RetryCount As Integer = 0

            ' When disconnected, every version field is reset to false or zero. The event fires
            ' only if something was previously non-zero, so repeated calls while unplugged stay
            ' silent.
            If Not _isConnected Then
                If Me._EDIDDetected OrElse Me._EDIDVersion <> 0 Then ValueChanged = True
                Me._EDIDDetected = False
                Me._EDIDVersion = 0

                If _USB3ControllerDetected OrElse _USB3ControllerVersion.Major <> 0 OrElse _USB3ControllerVersion.Minor <> 0 Then ValueChanged = True
                Me._USB3ControllerDetected = False
                Me._USB3ControllerVersion.Major = 0
                Me._USB3ControllerVersion.Minor = 0

                If Me._VideoProcessorDetected OrElse Me._VideoProcessorVersion.Major <> 0 OrElse Me._VideoProcessorVersion.Minor <> 0 Then ValueChanged = True
                Me._VideoProcessorDetected = False
                Me._VideoProcessorVersion.Major = 0
                Me._VideoProcessorVersion.Minor = 0

                If Me._VideoProcessorStatusIsOK Then ValueChanged = True
                Me._VideoProcessorStatusIsOK = False

                If ValueChanged Then RaiseEvent OnVersionInfoChanged(Me)

                Exit Sub
            End If

            ' Retry pattern used throughout: up to 3 counted attempts, a 50 ms wait after any
            ' reply other than HID_ACK, and HID_BUSY replies do not use up an attempt. Seeding
            ' ecode with HID_PC_EXCEPTION only makes sure the first pass runs.
            RetryCount = 3
            ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
            While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                ecode = GetUSB3ControllerVersion(_USB3Version)
                If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                    RetryCount -= 1
                End If
            End While
            If ecode = HIDCommand.ErrorCode.HID_ACK Then
                _USB3Detected = True
            Else
                _USB3Detected = False
            End If
            ' Comparing before copying makes the final OnVersionInfoChanged fire only on a real
            ' difference. For example, reading 1.4 again over a stored, detected 1.4 leaves
            ' ValueChanged false.
            If Me._USB3ControllerDetected = _USB3Detected AndAlso Me._USB3ControllerVersion.Major = _USB3Version.Major AndAlso Me._USB3ControllerVersion.Minor = _USB3Version.Minor Then
                ' No need to refresh the value
            Else
                ValueChanged = True
                Me._USB3ControllerDetected = _USB3Detected
                Me._USB3ControllerVersion.Major = _USB3Version.Major
                Me._USB3ControllerVersion.Minor = _USB3Version.Minor
            End If


            RetryCount = 3
            ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
            While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                ' The result goes into the local _VideoProcessorVersion; Me._VideoProcessorVersion
                ' is updated below only when it differs.
                ecode = GetVideoProcessorVersion(_VideoProcessorVersion)
                If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                    RetryCount -= 1
                End If
            End While
            If ecode = HIDCommand.ErrorCode.HID_ACK Then
                _VideoProcessorDetected = True
            Else
                _VideoProcessorDetected = False
            End If
            If Me._VideoProcessorDetected = _VideoProcessorDetected AndAlso Me._VideoProcessorVersion.Major = _VideoProcessorVersion.Major AndAlso Me._VideoProcessorVersion.Minor = _VideoProcessorVersion.Minor Then
                ' No need to refresh the value
            Else
                ValueChanged = True
                Me._VideoProcessorDetected = _VideoProcessorDetected
                Me._VideoProcessorVersion.Major = _VideoProcessorVersion.Major
                Me._VideoProcessorVersion.Minor = _VideoProcessorVersion.Minor
            End If

            'Checks the Video Processor Errors
            RetryCount = 3
            ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
            While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                ' The status has no detected flag of its own. Whatever the local holds after the
                ' loop is compared and stored, whatever the final reply code was.
                ecode = IsVideoProcessorOK(_VideoProcessorStatusIsOK)
                If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                    RetryCount -= 1
                End If
            End While
            If Me._VideoProcessorStatusIsOK <> _VideoProcessorStatusIsOK Then
                ValueChanged = True
                Me._VideoProcessorStatusIsOK = _VideoProcessorStatusIsOK
            End If

            'EDID version information:
            RetryCount = 3
            ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
            While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                ecode = GetEDIDVersion(_EDIDVersion)
                If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                    RetryCount -= 1
                End If
            End While
            If ecode = HIDCommand.ErrorCode.HID_ACK Then
                _EDIDDetected = True
            Else
                _EDIDDetected = False
            End If

            ' The EDID group is updated last, and the single event below covers every change found
            ' in this call.
            If _EDIDDetected <> Me._EDIDDetected OrElse _EDIDVersion <> Me._EDIDVersion Then
                Me._EDIDDetected = _EDIDDetected
                Me._EDIDVersion = _EDIDVersion
                ValueChanged = True
            End If
            If ValueChanged Then
                RaiseEvent OnVersionInfoChanged(Me)
            End If

        Catch ex As Exception
        Finally
            MyMutex.ReleaseMutex()
        End Try

    End Sub

    Public Sub RefreshVideoInfo()
        Dim _VideoInputDetected As Boolean = False 'Needed for a value, not to change _VideoInputDetected
        Dim _VideoFormatDetected As New VideoFormat(0, 0, 0, False)
        ' Set only on the path for processor major version 3 and above, where it can supply the
        ' frame rate directly.
        Dim FPGAFrameRateSPIPrecise As Double
        Dim ValueChanged As Boolean = False
        ' Becomes true only on the path for major version 3 and above. It is true when neither the
        ' precise frame rate nor the 23.98 override produced a rate, and it triggers the fallback
        ' read after the branches.
        Dim ShouldCompute As Boolean = False

        MyMutex.WaitOne()
        Try
            Dim ecode As HIDCommand.ErrorCode
            Dim RetryCount As Integer = 0

            If Not _isConnected Then
                ' Mirrors the version reset: the stored input data is zeroed only if it held
                ' something, so the event fires once per disconnect rather than on every poll.
                If Me._VideoInputDetected OrElse Me._VideoFormatDetected.FrameRate <> 0 OrElse Me._VideoFormatDetected.Height <> 0 OrElse Me._VideoFormatDetected.Width <> 0 Then
                    ValueChanged = True
                    Me._VideoInputDetected = False
                    Me._VideoFormatDetected.FrameRate = 0
                    Me._VideoFormatDetected.Height = 0
                    Me._VideoFormatDetected.Width = 0
                End If

                If ValueChanged Then
                    RaiseEvent OnVideoInfoChanged(Me)
                End If
                Exit Sub
            End If

            Dim FPGAFrameRate As UInt16
            Dim FPGAVideoFormat As HIDCommand.VideoFormat

            ' The method is chosen from the stored video processor version, so RefreshVersionInfo
            ' must have run first. While that version is still 0.0 the older path below is always
            ' taken; for example, 2.9 uses it and 3.0 does not.
            If _VideoProcessorVersion.Major < 3 Then
                RetryCount = 3
                ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                    ecode = GetVideoInputFX3(FPGAVideoFormat)
                    If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                    If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                        RetryCount -= 1
                    End If
                End While
                If ecode = HIDCommand.ErrorCode.HID_ACK Then
                    _VideoInputDetected = True
                    ' Height comes from the active lines of field 0 and width from the active
                    ' pixels per line, and any non-zero Locked value counts as locked.
                    _VideoFormatDetected.Height = FPGAVideoFormat.ActiveLinesF0
                    _VideoFormatDetected.Width = FPGAVideoFormat.ActivesPixel
                    If FPGAVideoFormat.Locked <> 0 Then _VideoFormatDetected.Locked = True Else _VideoFormatDetected.Locked = False
                Else
                    _VideoInputDetected = False
                End If
                If _VideoInputDetected Then
                    RetryCount = 3
                    ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                    While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                        ecode = GetFrameRateFX3ErrorCode(FPGAFrameRate)
                        If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                        If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                            RetryCount -= 1
                        End If
                    End While
                    If ecode = HIDCommand.ErrorCode.HID_ACK Then
                        ' The device reports hundredths of a frame per second, so a reading of
                        ' 2997 becomes 29.97.
                        _VideoFormatDetected.FrameRate = FPGAFrameRate / 100.0F
                    Else
                        ' The input counts as detected only when both the format read and the
                        ' frame rate read were acknowledged.
                        _VideoInputDetected = False
                    End If
                End If
            Else
                ecode = GetVideoInputFX3(FPGAVideoFormat)
                RetryCount = 3
                ecode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While RetryCount > 0 AndAlso ecode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected
                    ecode = GetVideoInputFX3(FPGAVideoFormat)
                    If ecode <> HIDCommand.ErrorCode.HID_ACK Then VBLibraries.Utils.BaseUtility.Time.Wait(50)
                    If ecode <> HIDCommand.ErrorCode.HID_BUSY Then
                        RetryCount -= 1
                    End If
                End While
                If ecode = HIDCommand.ErrorCode.HID_ACK Then
                    _VideoInputDetected = True
                    _VideoFormatDetected.Height = FPGAVideoFormat.ActiveLinesF0
                    _VideoFormatDetected.Width = FPGAVideoFormat.ActivesPixel
                    If FPGAVideoFormat.Locked <> 0 Then _VideoFormatDetected.Locked = True Else _VideoFormatDetected.Locked = False
                Else
                    _VideoInputDetected = False
                End If

                FPGAFrameRateSPIPrecise = 0.0
                If _VideoInputDetected Then
                    RetryCount = 3
                    Dim IsOK As Boolean = False
                    ' Unlike the HID loops, every failed attempt here counts, so the precise read
                    ' is tried at most 3 times, with a 50 ms wait after each failure.
                    While RetryCount > 0 AndAlso Not IsOK AndAlso _isConnected
                        IsOK = GetFrameRateSPIPrecise(FPGAVideoFormat, FPGAFrameRateSPIPrecise)
                        If Not IsOK Then
                            VBLibraries.Utils.BaseUtility.Time.Wait(50)
                        End If
                        RetryCount -= 1
                    End While
                    ShouldCompute = True
                    If IsOK Then
                        _VideoFormatDetected.FrameRate = FPGAFrameRateSPIPrecise
                        ShouldCompute = False
                    Else
                        ShouldCompute = True
                    End If

                    ' -1 marks no line rate measured. Only a positive value reaches the division
                    ' below, which keeps it from dividing by zero or producing a negative
                    ' frequency.
                    Dim VideoHTotal As Double = -1
                    ' The 23.98 override is considered only for a locked input whose line rate
                    ' could be measured.
                    If FPGAVideoFormat.Locked <> 0 Then
                        If GetLineRatePrecise(VideoHTotal) Then
                            If VideoHTotal > 0 Then
                                ' For example, a VideoHTotal of 1,000,000 gives 256 / 0.01 =
                                ' 25,600. That is below the 1080p24 line rate (27,000) that limits
                                ' 1920-wide input but above the 720p24 one (18,000) for 1280-wide
                                ' input.
                                Dim ComputedClockFrequency As Double = 256 / (VideoHTotal * 0.00000001)
                                ' A 1920-wide input measured below the 1080p24 line rate is
                                ' reported as 1080 lines at 23.98 fps, and this replaces any
                                ' precise or fallback frame rate.
                                If FPGAVideoFormat.ActivesPixel = 1920 AndAlso ComputedClockFrequency < HIDCommand.LINE_RATE_1080p24 Then
                                    FPGAVideoFormat.TotalLine = 1125
                                    _VideoFormatDetected.Height = 1080
                                    _VideoFormatDetected.FrameRate = 23.98
                                    ShouldCompute = False
                                ElseIf FPGAVideoFormat.ActivesPixel = 1280 AndAlso ComputedClockFrequency < HIDCommand.LINE_RATE_720p24 Then
                                    FPGAVideoFormat.TotalLine = 750
                                    _VideoFormatDetected.Height = 720
                                    _VideoFormatDetected.FrameRate = 23.98
                                    ShouldCompute = False
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Fallback for the major version 3 and above path, using the same
            ' hundredths-per-second register as the older path.
            If ShouldCompute Then
                ecode = GetFrameRateFX3(FPGAFrameRate)
                _VideoFormatDetected.FrameRate = FPGAFrameRate / 100.0F
            End If


            ' Locked is compared too, so a lock change alone with the same format still updates
            ' the fields and raises OnVideoInfoChanged.
            If Me._VideoInputDetected <> _VideoInputDetected OrElse _VideoFormatDetected.FrameRate <> Me._VideoFormatDetected.FrameRate OrElse _VideoFormatDetected.Height <> Me._VideoFormatDetected.Height OrElse _VideoFormatDetected.Width <> Me._VideoFormatDetected.Width OrElse _VideoFormatDetected.Locked <> Me._VideoFormatDetected.Locked Then
                ValueChanged = True
                Me._VideoInputDetected = _VideoInputDetected
                Me._VideoFormatDetected.FrameRate = _VideoFormatDetected.FrameRate
                Me._VideoFormatDetected.Height = _VideoFormatDetected.Height
                Me._VideoFormatDetected.Width = _VideoFormatDetected.Width
                Me._VideoFormatDetected.Locked = _VideoFormatDetected.Locked
            End If

            If ValueChanged Then
                RaiseEvent OnVideoInfoChanged(Me)
            End If


        Catch ex As Exception
        Finally
            MyMutex.ReleaseMutex()
        End Try

    End Sub


#End Region

#Region "Object Construction and Destruction"

    ''' <summary>
    ''' Connects to DevicePathName, as ListSYRILIADevice gives it. With AutoConnect, the device is
    ''' connected again when it is attached after a removal.
    ''' </summary>
    Public Sub New(ByVal DevicePathName As String, ByVal AutoConnect As Boolean)
        ' Set-up order matters: the mutex exists before Connect is called, and the path and
        ' AutoConnect flag are stored before any attach event can read them.
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        MyMutex = New System.Threading.Mutex()
        _DevicePathName = DevicePathName
        _AutoConnect = AutoConnect
        ' A failed first connection still leaves a usable object. The Refresh methods then report
        ' nothing detected, and with AutoConnect a later attach event retries the connection.
        _isConnected = Connect(_DevicePathName, False)
    End Sub

    Private Sub SYRILIAInfo_Load(sender As Object, e As EventArgs)

    End Sub

#End Region

End Class
