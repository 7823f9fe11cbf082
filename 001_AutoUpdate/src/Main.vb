Imports System.Threading

Module Main
    Sub Main()
        Dim res As Boolean
        ' The last argument is set True only when this process created the named mutex.
        AppMutex = New Mutex(False, "izyPlayer-update", res)
        ' A second running instance quits unless it was started only to clean up.
        If Not res AndAlso Command() <> "delete-tmp" Then
            Return
        End If

        If Command() = "delete-tmp" Then
            ' Waits three seconds, removes the sibling update_tmp folder, ignores any failure and
            ' exits.
            Thread.Sleep(3000)
            Try
                System.IO.Directory.Delete(Application.StartupPath & "\..\update_tmp", True)
            Catch

            End Try
            End
        ElseIf Command() = "izyupdate" Then
            'Start update
            Dim th As New Thread(New ParameterizedThreadStart(AddressOf UpdateFiles))
            ' Passing True makes UpdateFiles wait five seconds first and, on success, relaunch
            ' this program with delete-tmp; the hidden modal form keeps the process alive until
            ' UpdateFiles ends it.
            th.Start(True)
            Form1.ShowDialog()
        ElseIf Command() = "install" Then
            ' Runs the update on this thread, with no delay and no cleanup relaunch.
            UpdateFiles()
        Else
            End
        End If


    End Sub

End Module
