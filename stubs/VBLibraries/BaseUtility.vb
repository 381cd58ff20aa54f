' Stand-in for the VBLibraries utility library (VBLibraries.Utils), which no registry serves.
' It holds only what MelmeTra calls: BaseUtility.Time.Wait.
Namespace Utils

    Public Class BaseUtility

        Public Class Time

            ''' <summary>
            ''' Waits Milliseconds while it keeps pumping Windows Forms messages, so that the
            ''' caller's window stays alive while a device answers or re-enumerates.
            ''' </summary>
            Public Shared Sub Wait(ByVal Milliseconds As Integer)
                Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                Do
                    Application.DoEvents()
                    If watch.ElapsedMilliseconds >= Milliseconds Then Exit Do
                    Threading.Thread.Sleep(CInt(Math.Min(10, Milliseconds - watch.ElapsedMilliseconds)))
                Loop
            End Sub

        End Class

    End Class

End Namespace
