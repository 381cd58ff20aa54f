''' <summary>
''' The host's part, in short: find the converters, connect to the first one through
''' SYRILIAInfo, print its versions and video input, send the test-pattern settings, and end.
''' </summary>
Module Program

    Sub Main()
        Dim devices() As String = SYRILIADVI_2_USB3.ListSYRILIADevice()
        If devices Is Nothing Then
            Console.WriteLine("No SYRILIA device found.")
            Return
        End If

        Dim info As New SYRILIAInfo(devices(0), True)
        Console.WriteLine("Device: " & info.DevicePathName)

        info.RefreshVersionInfo()
        Console.WriteLine("USB3 controller: " & info.USB3ControllerVersionString)
        Console.WriteLine("Video processor: " & info.VideoProcessorVersionString)
        Console.WriteLine("EDID: " & info.EDIDVersionString)

        info.RefreshVideoInfo()
        Dim format As SYRILIAInfo.VideoFormat = info.VideoFormatDetected
        If info.VideoInputDetected Then
            Console.WriteLine(String.Format("Video input: {0} x {1} at {2:0.00} fps, {3}", format.Width, format.Height, format.FrameRate, If(format.Locked, "locked", "not locked")))
        Else
            Console.WriteLine("Video input: none")
        End If

        info.PatternEnabled = True
        info.PatternIs720P = True
        info.RefreshConfigInfo()
        Console.WriteLine("Test pattern (720P) sent.")

        info.Terminate()
    End Sub

End Module
