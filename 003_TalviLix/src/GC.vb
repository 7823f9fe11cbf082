Module GC
    Public Declare Function SetProcessWorkingSetSize Lib "kernel32" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer

    Friend Sub ReleaseMemory()
        ' http://support.microsoft.com/kb/330539/en-us
        Try
            ' Collect all generations of memory.
            System.GC.Collect()
            ' Finalizers run before trimming, so memory they release is included.
            System.GC.WaitForPendingFinalizers()

            ' If the platform is Microsoft Windows NT.
            If System.Environment.OSVersion.Platform = PlatformID.Win32NT Then
                ' We have to use declared externally function.
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess.Handle, New IntPtr(-1), New IntPtr(-1))
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, so callers never see an exception.
            Log.Add("ReleaseMemory", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
End Module
