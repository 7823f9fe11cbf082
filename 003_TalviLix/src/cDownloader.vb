''' <summary>
''' Queues songs for download in the SQLite table downloader and runs one background worker that
''' takes the next row, fetches its download info, downloads it through cDwl, then records the
''' result and broadcasts onDownloadTick events to clients. AddSong and StartProcess each start a
''' thread running _Process. The IamBusy flag lets only one of these threads loop at a time, and
''' LockObj serializes queue inserts, queue reads and status writes. _actualSongID holds the song
''' being worked on, so the Dwl event handlers can tag their broadcasts with it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cDownloader
    ''' <summary>
    ''' True while a _Process loop owns the queue; a second worker that finds it true returns
    ''' without doing anything.
    ''' </summary>
    Private IamBusy As Boolean = False
    ''' <summary>
    ''' Single download engine shared by every loop iteration; its events are handled below and
    ''' turned into client broadcasts.
    ''' </summary>
    Private WithEvents Dwl As New cDwl
    ''' <summary>
    ''' Song the worker is processing; _sendDownloadStatus reads it as the event id, except for
    ''' "insert".
    ''' </summary>
    Private _actualSongID As String
    ''' <summary>
    ''' Guards the downloader table and IamBusy against AddSong callers and the worker running at
    ''' the same time.
    ''' </summary>
    Private LockObj As New Object

    Public Enum afterDwlType
        none
        playSong
        playSongInPlaylist
    End Enum

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Private Shared Function _sqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Puts a song in the queue and starts a worker. It returns False when the song cannot be
    ''' written to the local DB. The bad-ID branch returns Nothing, which converts to False here.
    ''' </summary>
    Public Function AddSong(ByVal SongID As String, ByVal Tag As String, Optional ByVal checkSongInDB As Boolean = True, Optional ByVal attempts As Byte = 2, Optional ByRef SQLconnect As SQLite.SQLiteConnection = Nothing, Optional ByVal CloseSQLconnect As Boolean = True, Optional ByVal afterDwl As afterDwlType = afterDwlType.none, Optional ByVal XMLdbData As XElement = Nothing) As Boolean
        Dim maxrank As Integer
        Dim sqlQuery As String
        Dim grp As Integer
        Dim thr As Threading.Thread

        ' SQLconnect is ByRef, so a connection opened here is handed back to the caller.
        If SQLconnect Is Nothing Then
            SQLconnect = SQL.NewSQLconnection(Nothing)
        End If

        ' Songs meant to play after download get grp 0 and plain queue entries get grp 1; _GetSong
        ' sorts by grp, so grp 0 rows are taken first.
        grp = IIf(afterDwl = afterDwlType.none, 1, 0)

        ' "0" is also the value _Process reads as an empty queue, so it cannot be a queued song.
        If SongID = "" Or SongID = "0" Then
            GlobalModule.Log.Add("cDownloader.AddSong", "Bad SongID: " & SongID, cLog.msgType.critical)
            Return Nothing
        End If

        ' _GetSong only picks rows with attempt>0, so a row stored with 0 attempts would never be
        ' downloaded.
        If attempts < 1 Then
            attempts = 1
        End If

        'když je checkSongInDB=true je ověřeno aby byla daná píseň v db
        If checkSongInDB = True Then
            ' Songs missing from the local song table are added first, optionally from XMLdbData,
            ' so later status updates have a row to change.
            If GlobalModule.Media.local.Exist(SongID, cLocal.what.song, cLocal.column.id, SQLconnect, False) = False Then
                'zapis songData do DB
                If GlobalModule.Media.local.AddSong(SongID, SQLconnect, False, Nothing, XMLdbData) = False Then
                    Return False
                End If
            End If
        End If

        SyncLock LockObj
            If afterDwl <> afterDwlType.none Then
                ' The player's wait slot is keyed by the current playlist id for
                ' playSongInPlaylist, or by 0 for playSong.
                GlobalModule.Player.WaitForDWLsongID(IIf(afterDwl = afterDwlType.playSongInPlaylist, GlobalModule.Playlist.id, 0)) = SongID
            End If

            ' The new row's rank is one above the highest grp-1 rank; for example, with a max of 7
            ' it gets 8, so it joins the end of the plain queue.
            maxrank = SQL.SQLoneRow(SQLconnect, "SELECT MAX(rank) as maxrank FROM downloader WHERE grp=1", False)("maxrank")

            ' Status 0 marks the row as queued; attempt holds how many tries are left.
            sqlQuery = _
                "INSERT INTO downloader (tag, rank, song_id, status, grp, attempt) " & _
                "VALUES ('" & _sqlText(Tag) & "', " & maxrank + 1 & ", '" & _sqlText(SongID) & "', 0, " & grp & ", '" & attempts & "')"

            SQL.SQLexecute(SQLconnect, sqlQuery, False)
        End SyncLock

        GlobalModule.Media.local.SetSongStatus(SongID, cLocal.songStatus.down0attempt, SQLconnect, False, Nothing)

        ' For "insert" the second argument carries the song id, because _actualSongID belongs to
        ' the worker.
        _sendDownloadStatus("insert", SongID)

        'spust process v novem threadu (kvuli abortu)
        thr = New Threading.Thread(AddressOf _Process)
        ' A new thread per call; if a worker is already looping, this one exits at once on
        ' IamBusy, and the running loop picks up the new row.
        thr.Start()

        Return True
    End Function

    ''' <summary>
    ''' Returns the whole queue as a "list" XML, one song element per row.
    ''' </summary>
    Public Function GetList() As XElement
        Dim nm As XNamespace = ""
        Dim rowTemplate As XElement
        Dim SQLconnect As SQLite.SQLiteConnection

        Dim XNameSong As XName = nm.GetName("song")
        Dim XNameGrp As XName = nm.GetName("grp")
        Dim XNameTag As XName = nm.GetName("tag")
        Dim XNameId As XName = nm.GetName("id")

        ' The %grp%, %tag% and %song_id% placeholders match the selected column names.
        rowTemplate = New XElement(XNameSong)
        rowTemplate.Add(New XElement(XNameGrp, "%grp%"))
        rowTemplate.Add(New XElement(XNameTag, "%tag%"))
        rowTemplate.Add(New XElement(XNameId, "%song_id%"))

        SQLconnect = SQL.NewSQLconnection(Nothing)
        Return SQL.SQLtoXML(SQLconnect, "SELECT song_id, tag, grp FROM downloader", rowTemplate.ToString, True, "list", Nothing)
    End Function

    ''' <summary>
    ''' Picks the next row with tries left. It takes grp 0 before grp 1, then songs from the current
    ''' playlist position onward before earlier ones, ordered by playlist rank. For example, at
    ''' position 5 with ranks 3, 5 and 8 queued, the order is 5, 8, 3. Without a license (licenseID
    ''' 0), ids starting with "1-" are skipped.
    ''' </summary>
    Private Function _GetSong() As String
        Dim sqlQuery As String

        'vrací první SongID ze seznamu
        sqlQuery = _
            "SELECT downloader.song_id FROM downloader " & _
            "LEFT JOIN playlist_current ON playlist_current.song_id=downloader.song_id " & _
            "WHERE downloader.attempt>0 " & _
            IIf(GlobalModule.User.licenseID = 0, "AND NOT SUBSTR(downloader.song_id,1,2)='1-' ", "") & _
            "ORDER BY grp, (playlist_current.rank='') DESC, NOT(playlist_current.rank>=" & GlobalModule.Playlist.position & "), playlist_current.rank " & _
            "LIMIT 1"

        SyncLock LockObj
            ' Each call opens its own connection; _Process treats a result of "0" as an empty
            ' queue.
            Return SQL.SQLoneRow(SQL.NewSQLconnection(Nothing), sqlQuery, True)("song_id")
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts a worker without queueing anything, so rows already in the table get processed; it
    ''' exits at once if another worker is looping.
    ''' </summary>
    Public Sub StartProcess()
        Dim thread As System.Threading.Thread
        thread = New Threading.Thread(AddressOf _Process)
        thread.Start()
    End Sub

    ''' <summary>
    ''' Worker loop: take the next row, mark it in progress, build the target path, download, unlock
    ''' DRM if needed, then write the result. It repeats until _GetSong returns "0".
    ''' </summary>
    Private Sub _Process()
        Dim mediaItem As cMediaVirtual
        Dim dbID As Integer
        Dim dataID As String
        Dim pathSongName As String
        Dim outcome As Byte
        Dim XresponseDataDWL As XElement

        Dim nm As XNamespace = ""
        Dim XNameAlbum As XName = nm.GetName("album")
        Dim XNameInterpreter As XName = nm.GetName("interpreter")
        Dim XNameName As XName = nm.GetName("name")
        Dim XNameSong As XName = nm.GetName("song")
        Dim XNameTrack As XName = nm.GetName("track")
        Dim XNamePath As XName = nm.GetName("path")
        Dim XNameStorage As XName = nm.GetName("storage")
        Dim XNameRemote As XName = nm.GetName("remotepath")
        Dim XNameContentID As XName = nm.GetName("contentid")
        Dim XNameId As XName = nm.GetName("id")

        GlobalModule.Log.Add("cDownloader._Process", "START PROCESS", cLog.msgType.information)

        'Inicializace Variables
        dataID = String.Empty
        ' Outcome codes: 1 success, 2 download failed, 3 license failed, 4 unknown media item, 5
        ' download info threw. Failures are stored as 100+outcome, e.g. 102.
        outcome = 9
        XresponseDataDWL = Nothing
        pathSongName = String.Empty

        'muze byt pouze jeden process, takze kdyz bezi vyhod ho a opust sub
        ' The check and the set happen under one lock, so two workers started together cannot
        ' both pass.
        SyncLock LockObj
            If IamBusy = True Then
                Exit Sub
            End If

            IamBusy = True
        End SyncLock
        Try
            Do While True
                ' An empty queue clears IamBusy under the lock AddSong inserts under, so a row
                ' queued meanwhile is either found here or its worker starts a new loop.
                SyncLock LockObj
                    _actualSongID = _GetSong()
                    If _actualSongID = "0" Then IamBusy = False
                End SyncLock
                GlobalModule.Log.Add("cDownloader._Process", "CHECK, songID: " & _actualSongID, cLog.msgType.information)

                'lze zpracovavat?
                If _actualSongID = "0" Then
                    Exit Do
                End If

                'Nastaveni statusu 101=zpracovava se
                Dim SQLconnect As SQLite.SQLiteConnection
                ' Marks the song in progress both in the local song table (down1process) and in
                ' the queue (status 1).
                SyncLock LockObj
                    SQLconnect = SQL.NewSQLconnection(Nothing)
                    GlobalModule.Media.local.SetSongStatus(_actualSongID, cLocal.songStatus.down1process, SQLconnect, False, Nothing)
                    SQL.SQLexecute(SQLconnect, "UPDATE downloader SET status=1 WHERE song_id='" & _sqlText(_actualSongID) & "'", True)
                End SyncLock

                ' dbID selects the media source; dataID is used for DWLdataInfo and in the
                ' duplicate-file suffix below.
                dbID = GlobalModule.Media.GetDBid(_actualSongID, dataID)

                mediaItem = GlobalModule.Media(dbID)

                '1- Zadany file v DB neexistuje
                If mediaItem Is Nothing Then
                    outcome = 4
                    GlobalModule.Log.Add("cDownloader._Process", "Bad ID: " & _actualSongID, cLog.msgType.information)
                Else

                    ' Set to False when the info request throws, which skips the path build and
                    ' download and leaves outcome 5.
                    Dim infoLoaded As Boolean = True
                    Try
                        XresponseDataDWL = mediaItem.DWLdataInfo(dataID, Nothing)
                    Catch ex As Exception
                        outcome = 5
                        GlobalModule.Log.Add("cDownloader._Process", ex.Message, cLog.msgType.information)
                        infoLoaded = False
                    End Try

                    ' The relative path is interpreter\album\track_title, each part passed through
                    ' NameToPathString with a limit of 50, plus ".wma" for dbID 1 or ".mp3" for
                    ' any other source.
                    If infoLoaded Then
                        'Cely path pisniciky
                        pathSongName = GlobalModule.Media.local.NameToPathString(XresponseDataDWL.Elements(XNameAlbum).Elements(XNameInterpreter).Elements(XNameName).Value, 50) & "\" & _
                            GlobalModule.Media.local.NameToPathString(XresponseDataDWL.Elements(XNameAlbum).Elements(XNameName).Value, 50) & "\" & _
                            GlobalModule.Media.local.NameToPathString(GlobalModule.TwoPlaceNum(XresponseDataDWL.Elements(XNameSong).Elements(XNameTrack).Value) & "_" & _
                            XresponseDataDWL.Elements(XNameSong).Elements(XNameName).Value, 50) & _
                            IIf(dbID = 1, ".wma", ".mp3")
                        ' The absolute target is the storage path plus the relative path;
                        ' pathSongName keeps only the relative part, which is what gets stored in
                        ' the DB.
                        XresponseDataDWL.Elements(XNameSong).Elements(XNamePath).Value = XresponseDataDWL.Elements(XNameSong).Elements(XNameStorage).Elements(XNamePath).Value & pathSongName

                        'jesli existuje plny file tak nastav jiny file:
                        If System.IO.File.Exists(XresponseDataDWL.Elements(XNameSong).Elements(XNamePath).Value) Then
                            Try
                                ' An existing file causes "_(" & dataID & ")" to be inserted before
                                ' the 4-character extension, e.g. "01_a.mp3" becomes
                                ' "01_a_(p).mp3" when dataID is "p".
                                pathSongName = pathSongName.Insert(pathSongName.Length - 4, "_(" & dataID & ")")
                            Catch
                            End Try

                            XresponseDataDWL.Elements(XNameSong).Elements(XNamePath).Value = XresponseDataDWL.Elements(XNameSong).Elements(XNameStorage).Elements(XNamePath).Value & pathSongName
                        End If

                        ' SafeFileName True makes cDwl write to a .tmp file and move it into place
                        ' only after the whole body has arrived.
                        If Dwl.Download(GlobalModule.Media(dbID).GetAdjustRemoteURL(XresponseDataDWL.Elements(XNameSong).Elements(XNameRemote).Value), XresponseDataDWL.Elements(XNameSong).Elements(XNamePath).Value, True) = True Then


                            ' A non-empty contentid means the file is DRM-protected and needs a
                            ' license before it counts as downloaded.
                            If XresponseDataDWL.Elements(XNameSong).Elements(XNameContentID).Value <> "" Then
                                _sendDownloadStatus("license")
                                'licence DRM
                                If mediaItem.UnlockData(XresponseDataDWL.Elements(XNameSong).Elements(XNameContentID).Value) = True Then
                                    outcome = 1
                                    _sendDownloadStatus("licensedone")
                                Else
                                    _sendDownloadStatus("licensefailed")
                                    outcome = 3
                                    GlobalModule.Log.Add("cDownloader._Process", "Chyba při licencování", cLog.msgType.critical)
                                    GlobalModule.User.ServerLog(cUser.logType.licenseFailed, _actualSongID)
                                End If
                            Else
                                'nepotrebuje licenci
                                outcome = 1
                            End If
                        Else
                            outcome = 2

                            GlobalModule.User.ServerLog(cUser.logType.downloadFailed, _actualSongID)
                        End If
                    End If
                End If

                ' Result handling runs under the lock, so AddSong cannot insert while this row is
                ' being updated or deleted.
                SyncLock LockObj

                    SQLconnect = SQL.NewSQLconnection(Nothing)

                    ' On success, the relative path, storage id, license id, time and file size
                    ' are stored, the queue row is deleted, and the player, playlist and home
                    ' screen are told.
                    If outcome = 1 Then
                        GlobalModule.Media.local.SetSongStatus(_actualSongID, cLocal.songStatus.ok, SQLconnect, False, _
                             "path='" & _sqlText(pathSongName) & "', storage_id='" & _sqlText(XresponseDataDWL.Elements(XNameSong).Elements(XNameStorage).Elements(XNameId).Value) & _
                             "', license_id='" & GlobalModule.User.licenseID & _
                             "', lastdownload=datetime('now'), " & _
                             "fsize='" & GlobalModule.GetFileSize(XresponseDataDWL.Elements(XNameSong).Elements(XNamePath).Value) & "'")

                        'downloader
                        SQL.SQLexecute(SQLconnect, "DELETE FROM downloader WHERE song_id='" & _sqlText(_actualSongID) & "'", True)

                        _sendDownloadStatus("done")

                        GlobalModule.Player.SongWasDownloaded(_actualSongID, True)
                        GlobalModule.Playlist.SongWasDownloaded(_actualSongID)

                        GlobalModule.Media.local.HomeScreenData("dwl", True)

                        'OK
                    Else
                        ' On failure the row stays queued with one fewer attempt, so _GetSong
                        ' retries it until attempt reaches 0.
                        GlobalModule.Media.local.SetSongStatus(_actualSongID, 100 + outcome, SQLconnect, False, Nothing)
                        SQL.SQLexecute(SQLconnect, "UPDATE downloader SET status='" & outcome & "', attempt=attempt-1 WHERE song_id='" & _sqlText(_actualSongID) & "'", True)

                        'if attempt=0 then disable DWL and event UI ikona / polozka seznamu s jiny barevny status na picka
                        If SQL.SQLoneRow(Nothing, "SELECT attempt FROM downloader WHERE song_id='" & _sqlText(_actualSongID) & "'", True)("attempt") = "0" Then
                            ' Only once every try is used up are the player and clients told that
                            ' the song failed.
                            GlobalModule.Player.SongWasDownloaded(_actualSongID, False)
                            _sendDownloadStatus("failed")
                        End If
                    End If

                End SyncLock

                GlobalModule.Log.Add("cDownloader._Process", "One loop done..", cLog.msgType.information)
                'pracuj dokud je co stahovat
            Loop

            ' IamBusy was cleared above with the empty check, and the catch clears it too, so a
            ' later StartProcess can run.
        Catch ex As Exception
            ' Any exception ends the whole loop; clearing IamBusy lets the next AddSong or
            ' StartProcess start a fresh worker.
            GlobalModule.Log.Add("cDownloader._Process", ex.Message, cLog.msgType.critical)
            IamBusy = False
        End Try
    End Sub

    Private Sub Dwl_DownloadAbort() Handles Dwl.DownloadAbort
        _sendDownloadStatus("abort")
    End Sub

    Private Sub Dwl_DownloadComplete() Handles Dwl.DownloadComplete
        _sendDownloadStatus("complete")
    End Sub

    Private Sub Dwl_DownloadFailed() Handles Dwl.DownloadFailed
        _sendDownloadStatus("failed")
    End Sub

    ''' <summary>
    ''' The Static timestamp persists across calls and starts at the first event, so that first
    ''' event is not sent. With events at 0, 200 and 600 ms, only the 600 ms one is broadcast.
    ''' </summary>
    Private Sub Dwl_DownloadProgressChanged(ByVal percent As Integer) Handles Dwl.DownloadProgressChanged
        Static lastProgressSent As Date = Date.Now

        'send max 2x per second
        If (Date.Now - lastProgressSent).TotalMilliseconds > 500 Then
            _sendDownloadStatus("progress", percent.ToString)
            lastProgressSent = Date.Now
        End If
    End Sub

    ''' <summary>
    ''' Builds an onDownloadTick event carrying id, status and percent and broadcasts it to all
    ''' clients. For "insert", the percent argument holds the song id instead.
    ''' </summary>
    Private Sub _sendDownloadStatus(ByVal status As String, Optional ByVal percent As String = "")
        Dim nm As XNamespace = ""
        Dim eventXml As XElement
        Dim XNameEvent As XName = nm.GetName("event")
        Dim XNameName As XName = nm.GetName("name")
        Dim XNameId As XName = nm.GetName("id")
        Dim XnameStatus As XName = nm.GetName("status")
        Dim XNamePercent As XName = nm.GetName("percent")
        Dim actualSongID As String = _actualSongID

        If status = "insert" Then
            actualSongID = percent
            percent = ""
        End If

        'odeslat K userovi:
        eventXml = New XElement(XNameEvent)
        eventXml.Add(New XAttribute(XNameName, "onDownloadTick"))
        eventXml.Add(New XElement(XNameId, actualSongID))
        eventXml.Add(New XElement(XnameStatus, status))
        eventXml.Add(New XElement(XNamePercent, percent))
        GlobalModule.Clients.broadcast(eventXml)

        GlobalModule.Log.Add("cDownloader._Process", "STATUS: " & status & " (" & percent & ")", cLog.msgType.information)

    End Sub

    Private Sub Dwl_DownloadStart() Handles Dwl.DownloadStart
        ' For "start", the current song id fills the percent element as well as id.
        _sendDownloadStatus("start", _actualSongID)
    End Sub
End Class
