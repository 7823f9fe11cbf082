' Registers a file extension for a program under HKEY_CLASSES_ROOT: the extension key names a
' class, and the class key holds the description and an open command that receives the file path.
' A per-user Progid value for the extension is removed first, and the shell is notified once all
' keys are written and closed.
Imports Microsoft.Win32
Module FileAssociation

    Declare Auto Sub SHChangeNotify Lib "shell32.dll" _
    (ByVal wEventId As UInteger,
     ByVal uFlags As UInteger,
     ByVal dwItem1 As IntPtr,
     ByVal dwItem2 As IntPtr)

    Function CreateFileAssociation(ByVal extension As String, _
                                   ByVal className As String, _
                                   ByVal description As String, _
                                   ByVal exeProgram As String) As Boolean
        'http://support.microsoft.com/kb/256403

        If extension.Substring(0, 1) <> "." Then
            extension = "." & extension
        End If

        Dim pKeyCurrentUser As RegistryKey = Nothing
        Dim pKeyExtension As RegistryKey = Nothing
        Dim pKeyBaseBelongToApp As RegistryKey = Nothing
        Dim pKeyShell As RegistryKey = Nothing

        Try
            ' Failures here, including a missing per-user key, are swallowed so that the class
            ' registration below still runs.
            pKeyCurrentUser = Registry.CurrentUser.OpenSubKey(("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & extension), True)
            pKeyCurrentUser.DeleteValue("Progid")
        Catch ex As Exception

        End Try

        Try
            pKeyExtension = Registry.ClassesRoot.CreateSubKey(extension)
            pKeyExtension.SetValue("", className)

            pKeyBaseBelongToApp = Registry.ClassesRoot.CreateSubKey(className)
            pKeyBaseBelongToApp.SetValue("", description)

            pKeyShell = Registry.ClassesRoot.CreateSubKey((className & "\Shell\Open\Command"))
            ' The default value becomes, for example, app.exe "%1", quoting the file path so a
            ' path with spaces arrives as one argument.
            pKeyShell.SetValue("", exeProgram & " ""%1""")

        Catch ex As Exception
            ' Any write failure returns False without notifying the shell, and Finally still
            ' closes every key that was opened.
            Return False
        Finally
            If pKeyCurrentUser IsNot Nothing Then
                pKeyCurrentUser.Close()
            End If

            If pKeyExtension IsNot Nothing Then
                pKeyExtension.Close()
            End If

            If pKeyBaseBelongToApp IsNot Nothing Then
                pKeyBaseBelongToApp.Close()
            End If

            If pKeyShell IsNot Nothing Then
                pKeyShell.Close()
            End If
        End Try

        SHChangeNotify(134217728, 0, IntPtr.Zero, IntPtr.Zero)
        Return True


    End Function

End Module
