' Builds a "my radio" pool of songs and picks songs from it. It also describes audio folders as
' XML for import, imports a folder's files, and renames or removes songs. GenerateMyRadio clears
' myradio_data, fetches a pipe-separated track list from the configured URL, stores interpreter,
' album and song id triples, optionally queues two songs, and saves the radio id and name.
' GetSongIDfromMyRadio reads that same table, so it only has rows to choose from after a
' generation has stored some. ImportDirectory passes every mp3 and wma file in a folder to
' AddSong, and SongDelete removes a song and then any album or interpreter left empty.
Imports System.Xml.Linq

Partial Class cLocal
    Inherits cMediaVirtual

#Region "myradio"

    ''' <summary>
    ''' Returns True only when no exception occurs and myradio_data holds at least one row
    ''' afterwards, because the Finally block recounts the rows and can turn a success into False.
    ''' radioName is ByRef and receives the name from the fetched XML. radioID is ByVal, so clearing
    ''' it only changes the id saved to the playlist-myradio-id setting, not the caller's variable.
    ''' </summary>
    Public Function GenerateMyRadio(radioID As String, Optional ByVal request As cRequest = Nothing, Optional ByRef radioName As String = "", Optional ByVal AddSongs As Boolean = True) As Boolean
        Dim insertRows As String = ""
        Dim i As Integer = 0           'counter for inserting
        Dim sqlQuery, beginQuery As String

        Dim myradio_struct As XElement
        Dim entries As String()
        Dim connection As SQLite.SQLiteConnection
        Dim myradioid As String = radioID

        Try
            GlobalModule.Media.local.GUIprocessAdd("myradio-generate", "Shromažďování informací pro sestavení rádia")

            connection = SQL.NewSQLconnection(Nothing)
            ' The old radio's rows are removed before anything is fetched, so a failed fetch
            ' leaves the table empty and the Finally block reports failure.
            SQL.SQLexecute(connection, "DELETE FROM myradio_data WHERE 1", True)

            'changing radioID to external radioID, schematic: "2-[id-tags]"
            If radioID.Length >= 3 AndAlso (radioID.Substring(0, 2) = "2-" Or radioID.Substring(0, 3) = "s2-") Then
                connection = Nothing
                ' A leading "s" is stripped before the lookup, so "s2-15" searches interpreter id
                ' '2-15'.
                Dim interpreter As Dictionary(Of String, String) = SQL.SQLoneRow(connection, "SELECT name FROM interpreter WHERE id='" & Replace(IIf(radioID.Substring(0, 1) = "s", radioID.Substring(1), radioID), "'", "''") & "'", True)
                ' Rebuilds the id from the interpreter's name and keeps the "s" prefix. For
                ' example, "s2-15" becomes "s2-" followed by GetTXTid of that interpreter's name.
                myradioid = IIf(radioID.Substring(0, 1) = "s", "s", "") & "2-" & GlobalModule.Media.local.GetTXTid(interpreter("name"))
            End If

            Dim myradioURL As String = GlobalModule.GlobalSettings.<catalogue>.<sylaza>.<url>.<izyradio>.Value
            ' The URL arguments are the possibly rebuilt radio id followed by the user's session
            ' hash.
            Dim data As String() = {myradioid, GlobalModule.User.sessionHash}
            beginQuery = "INSERT INTO myradio_data (interpreter_id,album_id,song_id)"
            ' The request timeout is taken from settings. A response that is not well-formed XML
            ' throws here, and the Catch then handles the whole run.
            myradio_struct = XElement.Parse(Http.GetContent(UrlArgs(myradioURL, data), 0, False, CInt(GlobalModule.GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))
            radioName = myradio_struct.<izyradio>.<name>.Value

            'add songs/albums/interpreters if any
            If myradio_struct.<izyradio>.<tracks>.Value <> "" Then
                ' Each entry is expected as "interpreter:album:song". An entry with fewer than
                ' three parts throws at ids(2) and ends the generation through the Catch.
                entries = Split(myradio_struct.<izyradio>.<tracks>.Value, "|")

                'queries
                For j As Integer = 0 To entries.Count - 1

                    'get ids
                    Dim ids As String() = Split(entries(j), ":")

                    'sql build
                    insertRows = insertRows & IIf(insertRows = "", "", " UNION ALL") & " SELECT '" & Replace(ids(0), "'", "''") & "','" & Replace(ids(1), "'", "''") & "','" & Replace(ids(2), "'", "''") & "'"
                    ' Each entry adds one SELECT to insertRows, so two entries give " SELECT
                    ' 'a','b','c' UNION ALL SELECT 'd','e','f'". The builder string and the
                    ' counter i go to InsertDataToDB after every row with 250, and once more after
                    ' the loop with 0.
                    SQL.InsertDataToDB(beginQuery, insertRows, i, 250)
                Next
                ' Called with 0 after the loop so that rows still held in insertRows reach the
                ' table.
                SQL.InsertDataToDB(beginQuery, insertRows, i, 0)   'insert all remaining


            End If

            'adding files :)
            If AddSongs Then
                'first try - use 2 songs (lastplayed) from myradio for quick stop of loading
                sqlQuery = "SELECT r.song_id FROM myradio_data as r LEFT JOIN song ON song.id=r.song_id ORDER BY song.lastplayed LIMIT 2"
                connection = Nothing
                ' Only two songs are queued, ordered by song.lastplayed ascending. Radio rows with
                ' no matching local song have a NULL lastplayed, and SQLite sorts NULLs first.
                Dim playlist As XElement = SQL.SQLtoXML(connection, sqlQuery, "<song>%song_id%</song>", True, "data", Nothing)
                If playlist IsNot Nothing Then
                    Dim x As Integer = 0

                    'fast songs
                    For Each song As XElement In playlist.Elements
                        If x = 0 Then   'first song
                            ' The first song goes in at the current playlist position and is told
                            ' to start playing once it is downloaded.
                            GlobalModule.Playlist.AddSong(song.Value, GlobalModule.Playlist.position, Nothing, True, cDownloader.afterDwlType.playSongInPlaylist)
                        Else
                            ' Later songs follow directly after the first one. With position 7,
                            ' the second song goes in at 8.
                            GlobalModule.Playlist.AddSong(song.Value, GlobalModule.Playlist.position + x, Nothing, True, cDownloader.afterDwlType.none)
                        End If
                        x += 1
                    Next
                End If
            End If

            GenerateMyRadio = True

        Catch ex As Exception
            GlobalModule.Log.Add("cSylaza.GeneratePlaylist", ex.Message, cLog.msgType.critical)
            GenerateMyRadio = False
            radioID = ""

        Finally
            connection = SQL.NewSQLconnection(Nothing)
            ' The count is checked in Finally so that an empty result clears the radio on both the
            ' normal path and the exception path.
            Dim temp As String = SQL.SQLoneRow(connection, "SELECT COUNT(*) AS count FROM myradio_data", True)("count")
            If temp = "0" Then
                GenerateMyRadio = False
                radioID = ""
            End If
            ' The id and name are saved even on failure. In that case the id saved is "", while
            ' the name keeps whatever value it held.
            GlobalModule.Media.local("playlist-myradio-id", Nothing, True) = radioID
            GlobalModule.Media.local("playlist-myradio-name", Nothing, True) = radioName
            GlobalModule.Media.local.GUIprocessRemove("myradio-generate")
        End Try

    End Function

    ''' <summary>
    ''' Each ORDER BY condition is a 0/1 value sorted ascending, so rows where it is false come
    ''' first. Songs by the current interpreter, by the three interpreters played most recently, and
    ''' those within four ranks of the playlist position are pushed back. After that the order is
    ''' least recently played, then id, then random. Offline mode only considers songs with status
    ''' 1.
    ''' </summary>
    Public Function GetSongIDfromMyRadio(Optional ByVal actualInterpreterID As String = "") As String
        Dim sqlQuery As String
        ' A song_id of "0", and the default when the query fails, both end as "" on the last line.
        GetSongIDfromMyRadio = "0"

        Try
            sqlQuery = "SELECT r.interpreter_id, r.song_id, song.name, song.lastplayed FROM myradio_data as r LEFT JOIN song ON song.id=r.song_id " &
                  IIf(GlobalModule.User.OnlineMode(), "", "WHERE song.status=1 ") &
                  "ORDER BY " &
                  IIf(actualInterpreterID <> "", "( r.interpreter_id='" & Replace(actualInterpreterID, "'", "''") & "' ), ", "") &
                  "( r.interpreter_id IN ( SELECT interpreter_id FROM song GROUP BY interpreter_id ORDER BY MAX(lastplayed) DESC LIMIT 3 ) ), " &
                  "( r.song_id IN ( SELECT song_id FROM playlist_current WHERE rank>" & GlobalModule.Playlist.position - 5 & " AND rank<" & GlobalModule.Playlist.position + 5 & " ) ), " &
                  "song.lastplayed, song.id, RANDOM() LIMIT 1"

            Dim connection As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
            GetSongIDfromMyRadio = SQL.SQLoneRow(connection, sqlQuery, True)("song_id")
        Catch ex As Exception
            GlobalModule.Log.Add("cLocal.GetSongIDfromMyRadio", ex.Message, cLog.msgType.critical)
        End Try
        GetSongIDfromMyRadio = IIf(GetSongIDfromMyRadio = "0", "", GetSongIDfromMyRadio)
    End Function

#End Region

#Region "filesystem and folders"

    ''' <summary>
    ''' Searches only the top folder of path for *.mp3 and *.wma files and returns how many of them
    ''' AddSong accepted. A folder that cannot be read gives 0.
    ''' </summary>
    Public Function ImportDirectory(ByVal path As String, Optional ByVal Interpreter As String = "", Optional ByVal Album As String = "") As Integer

        Dim i As Integer = 0
        Dim xElem As XElement
        Dim xData As XElement
        Dim ns As XNamespace = XNamespace.Get("")
        Dim ndata As XName = ns.GetName("data")
        Dim ninterpreter As XName = ns.GetName("interpreter")
        Dim nname As XName = ns.GetName("name")
        Dim nalbum As XName = ns.GetName("album")

        xData = New XElement(ndata)

        ' An empty interpreter name adds no interpreter, so the file's own stays. The same element
        ' is passed to AddSong for every file, so all files share one interpreter and album.
        xData.Add(IIf(Interpreter = "", Nothing, New XElement(ninterpreter, New XElement(nname, Interpreter))))

        ' The album element is always added. It holds the album name and the interpreter name only
        ' when those arguments are not empty.
        xData.Add(New XElement(nalbum,
                               IIf(Album = "", Nothing, New XElement(nname, Album)),
                               IIf(Interpreter = "", Nothing, New XElement(ninterpreter, New XElement(nname, Interpreter)))))

        xElem = xData

        For Each file As String In If(GetFilesMultiSearch(path, "*.mp3|*.wma"), New String() {})
            ' The "2-|" prefix is put in front of each full file path before it is passed to
            ' AddSong.
            If AddSong("2-|" & file, Nothing, True, xElem, Nothing) Then
                i += 1
            End If
        Next
        ImportDirectory = i

    End Function

    ''' <summary>
    ''' Treats path as an interpreter folder, and each direct subfolder holding audio files becomes
    ''' an album with its track count. For "C:\Music\Foo_Bar" the name is "Foo Bar", the folder is
    ''' "Foo_Bar", the id is the full path and the data path is "C:\Music". A path with no backslash
    ''' makes Substring throw, so the function logs the error and returns Nothing.
    ''' </summary>
    Public Function ImportGetInterpreterStructure(ByVal path As String) As XElement
        Dim pathOrg As String
        Dim pathSplit() As String
        Dim xElem, xAlbum As XElement
        Dim fileCount As Integer

        Dim ns As XNamespace = XNamespace.Get("")
        Dim ndata As XName = ns.GetName("data")
        Dim npath As XName = ns.GetName("path")
        Dim ninterpreter As XName = ns.GetName("interpreter")
        Dim nname As XName = ns.GetName("name")
        Dim nid As XName = ns.GetName("id")
        Dim nalbums As XName = ns.GetName("albums")
        Dim narray As XName = ns.GetName("array")
        Dim nalbum As XName = ns.GetName("album")
        Dim ntracks As XName = ns.GetName("tracks")

        Try
            If path <> "" Then
                pathSplit = path.Split("\")
                pathOrg = pathSplit(pathSplit.Length - 1)

                'create first interpreter
                xElem = New XElement(ndata,
                                     New XElement(npath, path.Substring(0, path.Length - pathOrg.Length - 1)),
                                     New XElement(ninterpreter,
                                                  New XElement(nname, pathOrg.Replace("_", " ")),
                                                  New XElement(npath, pathOrg),
                                                  New XElement(nid, path)),
                                     New XElement(nalbums, New XAttribute(narray, "1"), ""))

                'get all albums - level 1
                For Each dir As String In IO.Directory.GetDirectories(path)
                    pathSplit = dir.Split("\")
                    ' Only subfolders with audio files directly inside become albums. A
                    ' subfolder that cannot be read counts as having none.
                    fileCount = If(GetFilesMultiSearch(dir, "*.mp3|*.wma"), New String() {}).Length
                    If fileCount > 0 Then
                        xAlbum = New XElement(nalbum, New XElement(nname, pathSplit(pathSplit.Length - 1).Replace("_", " ")),      'first album
                                                      New XElement(npath, pathSplit(pathSplit.Length - 1)),
                                                      New XElement(nid, dir),
                                                      New XElement(ntracks, fileCount))
                        xElem.Element("albums").Add(xAlbum)
                    End If
                Next

                ImportGetInterpreterStructure = xElem
            Else
                ImportGetInterpreterStructure = Nothing
            End If
        Catch ex As Exception
            GlobalModule.Log.Add("cLocal.ImportGetInterpreterStructure", ex.Message, cLog.msgType.critical)
            ImportGetInterpreterStructure = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A path with more than two segments is read as "...\Interpreter\Album". Its album is listed
    ''' only if it holds audio files. A shorter path such as "D:\Album" gets an empty interpreter
    ''' and always lists its album, even with 0 tracks, with the data path set to the first segment,
    ''' "D:".
    ''' </summary>
    Public Function ImportGetAlbumStructure(ByVal path As String) As XElement
        Dim pathOrg, interpreterFolder, interpreterPath As String
        Dim pathSplit() As String
        Dim xElem, xAlbum As XElement
        Dim fileCount As Integer

        Dim ns As XNamespace = XNamespace.Get("")
        Dim ndata As XName = ns.GetName("data")
        Dim npath As XName = ns.GetName("path")
        Dim ninterpreter As XName = ns.GetName("interpreter")
        Dim nname As XName = ns.GetName("name")
        Dim nid As XName = ns.GetName("id")
        Dim nalbums As XName = ns.GetName("albums")
        Dim narray As XName = ns.GetName("array")
        Dim nalbum As XName = ns.GetName("album")
        Dim ntracks As XName = ns.GetName("tracks")

        pathSplit = path.Split("\")

        If pathSplit.Length > 2 Then    'get interpreter
            pathOrg = path
            interpreterPath = path.Substring(0, path.Length - pathSplit(pathSplit.Length - 1).Length - 1)
            interpreterFolder = pathSplit(pathSplit.Length - 2)

            ' For "C:\Music\Artist\Album", interpreterPath is "C:\Music\Artist", which is used as the
            ' interpreter id. interpreterFolder is "Artist", and path becomes "C:\Music".
            path = path.Substring(0, path.Length - pathSplit(pathSplit.Length - 1).Length - pathSplit(pathSplit.Length - 2).Length - 2)
            'create first interpreter
            xElem = New XElement(ndata,
                                 New XElement(npath, path),
                                 New XElement(ninterpreter,
                                              New XElement(nname, interpreterFolder.Replace("_", " ")),
                                              New XElement(npath, interpreterFolder),
                                              New XElement(nid, interpreterPath)),
                                 New XElement(nalbums, New XAttribute(narray, "1"), ""))


            'get this album as first data
            pathSplit = pathOrg.Split("\")
            ' Only files directly in the album folder are counted. A folder that cannot be read
            ' counts as 0, so no album is added.
            fileCount = If(GetFilesMultiSearch(pathOrg, "*.mp3|*.wma"), New String() {}).Length
            If fileCount > 0 Then
                xAlbum = New XElement(nalbum, New XElement(nname, pathSplit(pathSplit.Length - 1).Replace("_", " ")),      'first album
                                      New XElement(npath, pathSplit(pathSplit.Length - 1)),
                                      New XElement(nid, pathOrg),
                                      New XElement(ntracks, fileCount))
                xElem.Element("albums").Add(xAlbum)
            End If

            ImportGetAlbumStructure = xElem
        Else    'is album
            pathSplit = path.Split("\")
            fileCount = If(GetFilesMultiSearch(path, "*.mp3|*.wma"), New String() {}).Length

            xElem = New XElement(ndata,
                                 New XElement(npath, pathSplit(0)),
                                 New XElement(ninterpreter,
                                              New XElement(nname, ""),
                                              New XElement(npath, ""),
                                              New XElement(nid, "")),
                                 New XElement(nalbums, New XAttribute(narray, "1"),
                                                       New XElement(nalbum, New XElement(nname, pathSplit(pathSplit.Length - 1).Replace("_", " ")),      'first album
                                                                            New XElement(npath, pathSplit(pathSplit.Length - 1)),
                                                                            New XElement(nid, path),
                                                                            New XElement(ntracks, fileCount))
                                             ))

            ImportGetAlbumStructure = xElem
        End If

    End Function

    ''' <summary>
    ''' Runs one GetFiles call per "|"-separated pattern and joins the results in pattern order. If
    ''' any call throws, for example on a missing folder, the result is Nothing rather than a
    ''' partial list, so callers substitute an empty array.
    ''' </summary>
    Public Function GetFilesMultiSearch(ByVal path As String, ByVal searchPattern As String, Optional ByVal SearchOption As IO.SearchOption = IO.SearchOption.TopDirectoryOnly) As String()
        Dim output As New ArrayList
        Try
            For Each line As String In searchPattern.Split("|")
                output.AddRange(IO.Directory.GetFiles(path, line, SearchOption))
            Next
            GetFilesMultiSearch = CType(output.ToArray(GetType(String)), String())
        Catch ex As Exception
            GetFilesMultiSearch = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the subfolder of rootPath that follows lastPath in GetDirectories order, or the
    ''' first subfolder when lastPath is empty. rootPath defaults to the parent of lastPath. For
    ''' example, with folders A, B and C and lastPath "...\B", it returns "...\C". It returns ""
    ''' when lastPath is the last folder, is not found, or when an error occurs, including when both
    ''' arguments are empty.
    ''' </summary>
    Public Function GetNextDirectory(Optional ByVal rootPath As String = "", Optional ByVal lastPath As String = "") As Object
        Try
            Dim lastPathSplit() As String = lastPath.Split("\")
            If rootPath = "" Then
                rootPath = lastPath.Substring(0, lastPath.Length - lastPathSplit(lastPathSplit.Length - 1).Length - 1)
            End If

            Dim lastFound As Boolean = False
            For Each file As String In IO.Directory.GetDirectories(rootPath)
                If lastPath = "" Then
                    Return file
                Else
                    If lastFound Then
                        Return file
                    Else
                        If file = lastPath Then
                            lastFound = True
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            'file not found
        End Try
        Return ("")
    End Function


#End Region

#Region "song manipulation"
    ''' <summary>
    ''' The text id is recomputed from the new name so that it stays in step with the name. A result
    ''' of 0 from SQLexecute is read as nothing renamed.
    ''' </summary>
    Public Function SongRename(ByVal songID As String, ByVal newName As String) As Boolean
        Try
            Dim connection As SQLite.SQLiteConnection = Nothing
            If SQL.SQLexecute(connection, "UPDATE song SET " &
                                          "txtid='" & GetTXTid(newName) & "', " &
                                          "name='" & SQL.CheckInput(newName) & "' " &
                                          "WHERE id='" & Replace(songID, "'", "''") & "'", True) = 0 Then

                SongRename = False
            Else
                SongRename = True
            End If
        Catch ex As Exception
            SongRename = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the database reference is removed. It returns False when the song is not
    ''' found, when the file still exists after a disk delete, or, by the Boolean default, when an
    ''' exception occurs.
    ''' </summary>
    Public Function SongDelete(ByVal songID As String, Optional ByVal DeleteFromDisk As Boolean = False) As Boolean
        Try
            Dim connection As SQLite.SQLiteConnection = Nothing
            Dim data As Dictionary(Of String, String)

            'try to check ability to delete song
            data = SQL.SQLoneRow(connection, "SELECT song.id, song.interpreter_id, song.album_id, storage.path || song.path AS songurl FROM song LEFT JOIN storage ON storage.id=song.storage_id WHERE song.id='" & Replace(songID, "'", "''") & "'", True)
            ' songID is replaced by the stored id. The lookup returning "0" is then treated as no
            ' such song.
            songID = data.Item("id")
            Dim path As String = data.Item("songurl")
            Dim interpreterID As String = data.Item("interpreter_id")
            Dim albumID As String = data.Item("album_id")

            If songID = "0" Then
                SongDelete = False
                Exit Function
            End If

            'delete song from DISK
            If DeleteFromDisk Then
                Try
                    ' A failed disk delete is ignored here. The File.Exists check below decides
                    ' what happens next.
                    IO.File.Delete(path)
                Catch ex As Exception
                End Try
            End If

            'delete only reference
            If DeleteFromDisk = False Or IO.File.Exists(path) = False Then
                ' The row is removed only if disk deletion was not requested or the file is really
                ' gone. A file that could not be deleted therefore keeps its song row.
                connection = Nothing
                SQL.SQLexecute(connection, "DELETE FROM song WHERE id='" & Replace(songID, "'", "''") & "'", True)

                connection = Nothing
                ' The album is deleted only when this was its last song.
                If SQL.SQLoneRow(connection, "SELECT COUNT(id) as sngcount FROM song WHERE album_id='" & Replace(albumID, "'", "''") & "'", True)("sngcount") = "0" Then
                    Dim connection2 As SQLite.SQLiteConnection = Nothing
                    SQL.SQLexecute(connection2, "DELETE FROM album WHERE id='" & Replace(albumID, "'", "''") & "'", True)
                End If

                connection = Nothing
                ' The interpreter is deleted only when it has no albums left. This can happen even
                ' when the album check above removed nothing.
                If SQL.SQLoneRow(connection, "SELECT COUNT(id) as albumcount FROM album WHERE interpreter_id='" & Replace(interpreterID, "'", "''") & "'", True)("albumcount") = "0" Then
                    connection = Nothing
                    SQL.SQLexecute(connection, "DELETE FROM interpreter WHERE id='" & Replace(interpreterID, "'", "''") & "'", True)
                End If
                SongDelete = True
            Else
                SongDelete = False
            End If
        Catch ex As Exception
            GlobalModule.Log.Add("cLocal.DeleteSong", ex.Message, cLog.msgType.critical)
        End Try
    End Function
#End Region

End Class
