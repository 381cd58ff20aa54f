Imports System.Runtime.InteropServices

''' <summary>
''' Turns the result of the last Win32 call into text for the debug report.
''' </summary>
Public Class Debugging

    ''' <summary>
    ''' The name of the call followed by the text of the Win32 error it left (Marshal's last error,
    ''' so the call must be declared with SetLastError).
    ''' </summary>
    Public Function ResultOfAPICall(ByVal FunctionName As String) As String
        Dim resultCode As Int32 = Marshal.GetLastWin32Error()
        Return FunctionName & Environment.NewLine & "  Result = " & New ComponentModel.Win32Exception(resultCode).Message
    End Function

End Class
