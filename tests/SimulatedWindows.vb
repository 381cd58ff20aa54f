Imports System.Reflection

''' <summary>
''' What Windows does for the tests: a fresh copy of the simulated devices of the Windows
''' stand-in for every test, and WM_DEVICECHANGE messages handed to a form's WndProc.
''' </summary>
Friend Module SimulatedWindows
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5

    ''' <summary>
    ''' Points the stand-in at a new copy of its device file, so the devices start from the file's
    ''' state, with ExtraLines added at the end (for the last device) or in place of the file.
    ''' </summary>
    Public Sub UseDevices(Optional ByVal ExtraLines As String = "", Optional ByVal ReplaceFile As Boolean = False)
        Dim defaultFile As String = Path.Combine(Path.GetDirectoryName(GetType(SimulatedWindows).Assembly.Location), "syrilia-devices.txt")
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "syrilia-devices-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(fileName, If(ReplaceFile, "", File.ReadAllText(defaultFile)) & vbLf & ExtraLines & vbLf)
        Environment.SetEnvironmentVariable("SYRILIA_SIM_DEVICES", fileName)
    End Sub

    ''' <summary>
    ''' Hands Form a WM_DEVICECHANGE whose LParam holds a DEV_BROADCAST_DEVICEINTERFACE naming
    ''' DevicePath, as Windows does on arrival and removal.
    ''' </summary>
    Public Sub SendDeviceChange(ByVal Form As Form, ByVal EventType As Integer, ByVal DevicePath As String)
        Dim size As Integer = 28 + (DevicePath.Length + 1) * 2
        Dim broadcast As IntPtr = Marshal.AllocHGlobal(size)
        Try
            Marshal.WriteInt32(broadcast, 0, size)
            Marshal.WriteInt32(broadcast, 4, DBT_DEVTYP_DEVICEINTERFACE)
            Marshal.WriteInt32(broadcast, 8, 0)
            Marshal.Copy(New Guid("4d1e55b2-f16f-11cf-88cb-001111000030").ToByteArray(), 0, IntPtr.Add(broadcast, 12), 16)
            Dim name() As Char = (DevicePath & ChrW(0)).ToCharArray()
            Marshal.Copy(name, 0, IntPtr.Add(broadcast, 28), name.Length)
            Dim message As Message = Message.Create(Form.Handle, WM_DEVICECHANGE, New IntPtr(EventType), broadcast)
            Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
            wndProc.Invoke(Form, New Object() {message})
        Finally
            Marshal.FreeHGlobal(broadcast)
        End Try
    End Sub

    ''' <summary>
    ''' A new file of Length bytes made by Value(index), deleted by the system's temp cleanup.
    ''' </summary>
    Public Function MakeFile(ByVal Length As Integer, ByVal Value As Func(Of Integer, Byte)) As String
        Dim data(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            data(i) = Value(i)
        Next
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllBytes(fileName, data)
        Return fileName
    End Function
End Module
