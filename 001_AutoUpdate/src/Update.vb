Imports Ionic.Zip
Imports System.IO

Module Update
    ''' <summary>
    '''  Mutex aplikace
    ''' </summary>
    ''' <remarks></remarks>
    Public AppMutex As Threading.Mutex
    ''' <summary>
    ''' Hlavní metoda pro aktualizaci aplikace
    ''' </summary>
    ''' <param name="wait">počká před aktualizací a poté spustí mazání dočasných souborů</param>
    ''' <remarks></remarks>
    Sub UpdateFiles(Optional ByVal wait As Boolean = False)
        ' Stays Nothing until every archive has been extracted, so a failure during extraction
        ' skips the restore loop.
        Dim files() As String = Nothing
        If wait Then
            Threading.Thread.Sleep(5000)
        End If
        Try
            'Get files for update
            Dim addFiles() As String = Directory.GetFiles(Application.StartupPath & "\..\data\tmp", "*.tmp", SearchOption.TopDirectoryOnly)


            'Copy files from temp
            For Each addFile As String In addFiles
                Using zip As ZipFile = ZipFile.Read(addFile)
                    ' Each .tmp file is a zip archive extracted to data\new under its name without
                    ' the extension, e.g. data\tmp\plugins-codec.tmp goes to
                    ' data\new\plugins-codec.
                    zip.ExtractAll(Application.StartupPath & "\..\data\new\" & GetFileName(addFile), ExtractExistingFileAction.OverwriteSilently)
                End Using
            Next
            files = addFiles

            'Backup components
            For Each addFile As String In addFiles
                ' Every component is backed up before any is replaced, so a restore can put all of
                ' them back.
                If Not BackupComponent(addFile) Then
                    GoTo BackupRestore
                End If
            Next
            'Start upgrade components
            Try
                For Each addFile As String In addFiles
                    ' A False result jumps to the restore; exceptions thrown in this loop are
                    ' caught just below and the update carries on.
                    If Not UpdateComponent(addFile) Then
                        GoTo BackupRestore
                    End If
                Next
            Catch ex As Exception

            End Try

            'Delete temp files
            For Each addFile As String In addFiles
                Try
                    ' Each archive is deleted on its own and failures are ignored; GetFileName
                    ' needs these files to exist, so names cannot be derived after this point.
                    IO.File.Delete(addFile)
                Catch

                End Try
            Next

            'Start deleting of the update temp folder
            If wait Then
                ' The relaunched instance waits three seconds and then deletes update_tmp.
                Shell(Application.StartupPath & "\..\update\AutoUpdate.exe delete-tmp", AppWinStyle.MinimizedFocus)
            End If

            End
        Catch ex As Exception
            ' Errors from listing, extracting or backing up end here.
            GoTo BackupRestore
        End Try
        Exit Sub

' Moves each backed-up component back to its installed folder, then reports the error and ends the
' process.
BackupRestore:
        'Return backup
        If files IsNot Nothing Then
            For Each file As String In files
                BackupRestore(file)
            Next
        End If

        MsgBox("Chyba při aktualizaci komponent.", MsgBoxStyle.Critical, "izyPlayer")
        End
    End Sub

    ''' <summary>
    ''' Provede zálohu komponenty
    ''' </summary>
    ''' <param name="fileName">jméno komponenty bez přípony</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BackupComponent(ByVal fileName As String) As Boolean
        Try
            ' An older backup is deleted only when the installed folder exists, e.g.
            ' plugins-codec.tmp maps to the installed folder plugins\codec and the backup
            ' data\backup\plugins-codec.
            If IO.Directory.Exists(Application.StartupPath & "\..\" & GetFileName(fileName, True)) Then
                If IO.Directory.Exists(Application.StartupPath & "\..\data\backup\" & GetFileName(fileName)) Then
                    Directory.Delete(Application.StartupPath & "\..\data\backup\" & GetFileName(fileName), True)
                End If
            End If
            Try
                ' Move failures are swallowed, so a component with no installed folder still
                ' counts as backed up.
                DirectoryMove(Application.StartupPath & "\..\" & GetFileName(fileName, True), Application.StartupPath & "\..\data\backup\" & GetFileName(fileName))
            Catch ex As Exception

            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pro danou komponentu zkopíruje nové verze z temp do aplikačních adresářů
    ''' </summary>
    ''' <param name="fileName">jméno zálohované komponenty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateComponent(ByVal fileName As String) As Boolean
        Try
            ' Moves the extracted files from data\new over the installed folder; on failure it
            ' shows the archive path and the error message.
            DirectoryMove(Application.StartupPath & "\..\data\new\" & GetFileName(fileName), Application.StartupPath & "\..\" & GetFileName(fileName, True))
            Return True
        Catch ex As Exception
            MsgBox("upCom: " & fileName & vbNewLine & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Provede restauraci komponenty
    ''' </summary>
    ''' <param name="fileName">jméno komponenty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BackupRestore(ByVal fileName As String) As Boolean
        Try
            ' Reverses the backup move from data\backup to the installed folder.
            DirectoryMove(Application.StartupPath & "\..\data\backup\" & GetFileName(fileName), Application.StartupPath & "\..\" & GetFileName(fileName, True))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Function GetFileName(ByVal path As String, Optional ByVal subDirCorect As Boolean = False) As String
        Try
            If IO.File.Exists(path) Then
                Dim nfo As New IO.FileInfo(path)
                ' Drops the last four characters, the .tmp extension; a path that is not an
                ' existing file yields an empty string.
                Dim n As String = nfo.Name.Substring(0, nfo.Name.Length - 4)
                If subDirCorect Then
                    ' Hyphens become backslashes so one archive name can address a nested folder.
                    n = n.Replace("-", "\")
                End If
                Return n
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub DirectoryMove(ByVal oldPath As String, ByVal newPath As String)
        Dim moveError As Exception = Nothing
        ' Trimming a trailing backslash makes the Replace below leave a leading one, e.g. oldPath
        ' x\new\a and file x\new\a\sub\f.dll give newPath\sub\f.dll.
        If oldPath.Substring(oldPath.Length - 1, 1) = "\" Then oldPath = oldPath.Substring(0, oldPath.Length - 1)
        If newPath.Substring(newPath.Length - 1, 1) = "\" Then newPath = newPath.Substring(0, newPath.Length - 1)
        ' Only files move; the source folder tree is left in place.
        For Each oldFileName As String In Directory.GetFiles(oldPath, "*.*", SearchOption.AllDirectories)
            Dim newFileName As String = newPath & oldFileName.Replace(oldPath, "")
            Try
                If Not Directory.Exists(GetFileDirectoryName(newFileName)) Then
                    Directory.CreateDirectory(GetFileDirectoryName(newFileName))
                End If
                If IO.File.Exists(newFileName) Then
                    ' File.Move fails when the target exists, so the old file is deleted first.
                    IO.File.Delete(newFileName)
                End If

                IO.File.Move(oldFileName, newFileName)
            Catch ex As Exception
                ' Keeps only the last error and goes on moving the remaining files, then throws it
                ' after the loop.
                moveError = ex
            End Try
        Next
        If moveError IsNot Nothing Then Throw moveError

    End Sub

    Private Function GetFileDirectoryName(ByVal path As String) As String
        Try
            Dim nfo As New IO.FileInfo(path)
            Return nfo.DirectoryName
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
