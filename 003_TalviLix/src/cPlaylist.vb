' Manages the current playlist, stored in the SQLite table playlist_current where each row's rank
' is its 1-based position, and keeps the playing rank in _posPlaying next to a cached song count
' and total duration. Reordering methods (MoveSong, _AddSong, DeleteSong, _CheckPlaylist) rewrite
' ranks in three steps: the ranks to shift are made negative, the target row is placed, and the
' negative ranks are turned back positive with the shift applied. Each mutation runs its SQL under
' dataLock, then updates the persisted save status through _saveRequired and raises
' OnPlaylistChange so views repaint from the first changed rank. Switch_Playlist saves the current
' rows into a numbered slot in playlist_data and loads another slot. MyRadio sets _autoBiding,
' which makes NextSong start a thread that inserts a related song after the playing one.
Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class cPlaylist
    ''' <summary>
    ''' Serializes the SQL rank rewrites with the updates of _count and _posPlaying made in the same
    ''' block; NextSong, PreviousSong and GoToSong change _posPlaying without taking it.
    ''' </summary>
    Private dataLock As New Object
    Private _count As Integer
    Private _duration As Integer
    Private _public As Integer
    Private _synchin As Integer
    Private _synchout As Integer
    ''' <summary>
    ''' 1-based rank of the song being played in playlist_current; Empty sets it to 0, and each
    ''' method that shifts ranks adjusts it so it keeps pointing at the same row.
    ''' </summary>
    Private _posPlaying As Integer
    Private _name As String = String.Empty
    Private _id As Integer = 0
    ''' <summary>
    ''' Persisted as "playlist-save-status"; edits set it to 1 and LoadPlaylist sets it to 0, while
    ''' the saveRequired getter can override it with 2.
    ''' </summary>
    Private _saveStatus As Integer = 0
    Private _userid As Integer
    Private _abortAlbumAdd As Boolean = False
    ''' <summary>
    ''' True while a MyRadio list is active; NextSong uses it to decide whether to add a radio song
    ''' after advancing.
    ''' </summary>
    Private _autoBiding As Boolean = False
    ''' <summary>
    ''' Guards against starting a second radio thread while one is still adding a song;
    ''' AddSongFromMyRadioList sets it back to True when done.
    ''' </summary>
    Private _autoBidingReady As Boolean = True


    ''' <summary>
    ''' ChangeAtPosition is the lowest rank that views should repaint, where 0 comes only from
    ''' status changes; highlight is a rank to mark, or 0 for none.
    ''' </summary>
    Public Event OnPlaylistChange(ByVal ChangeAtPosition As Integer, ByVal highlight As Integer)

    ''' <summary>
    ''' Moves the row at rank pos so it follows rank after, or becomes rank 1 when after is 0.
    ''' Example pos=5, after=2: ranks 3 and 4 become -3 and -4, rank 5 becomes 3, and -1*rank+1
    ''' turns -3 and -4 into 4 and 5. Returns False for pos &lt;= 0 or pos = after, and True once a
    ''' command was built, whether or not the SQL succeeded.
    ''' </summary>
    Public Function MoveSong(ByVal pos As Integer, ByVal after As Integer) As Boolean
        If pos <= 0 Then Exit Function
        Dim paintPosMin As Integer = 0, strExecute As String = Nothing
        If pos > after Then
            strExecute = "UPDATE playlist_current SET rank=rank*-1 WHERE rank>" & after & " AND rank<" & pos & ";" & _
                "UPDATE playlist_current SET rank=" & (after + 1) & " WHERE rank=" & pos & ";" & _
                "UPDATE playlist_current SET rank=-1*rank+1 WHERE rank<0;"
            paintPosMin = after + 1
        ElseIf after > pos Then
            ' Moving down, example pos=2, after=5: ranks 3 to 5 become -3 to -5, rank 2 becomes 5,
            ' and -1*rank-1 turns them into 2 to 4.
            strExecute = "UPDATE playlist_current SET rank=rank*-1 WHERE rank>" & pos & " AND rank<=" & after & ";" & _
                "UPDATE playlist_current SET rank=" & after & " WHERE rank=" & pos & ";" & _
                "UPDATE playlist_current SET rank=-1*rank-1 WHERE rank<0;"
            paintPosMin = pos
        End If
        If Not strExecute Is Nothing Then
            SyncLock dataLock
                Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
                If SQL.SQLexecute(SQLconnect, strExecute, True) Then
                    ' Keeps _posPlaying on the same song. Example playing 4 with pos=6, after=1:
                    ' the moved row lands at 2 and pushes ranks 2 to 5 down, so playing becomes 5.
                    If pos = _posPlaying AndAlso after < _posPlaying Then
                        _posPlaying = after + 1
                    ElseIf pos = _posPlaying AndAlso after > _posPlaying Then
                        _posPlaying = after
                    ElseIf pos > _posPlaying AndAlso after < _posPlaying Then
                        _posPlaying = _posPlaying + 1
                    ElseIf pos < _posPlaying AndAlso after >= _posPlaying Then
                        _posPlaying = _posPlaying - 1
                    End If
                    ' Wraps to the first song if the adjusted rank runs past the cached count.
                    If _posPlaying > _count Then _posPlaying = 1
                End If
            End SyncLock
            MoveSong = True
        Else
            MoveSong = False
        End If
        _saveRequired(1, False)
        ' The highlight is the moved row's new rank: after+1 when it moved up and after when it
        ' moved down.
        RaiseEvent OnPlaylistChange(paintPosMin, after + IIf(pos > after, 1, 0))
    End Function
    ''' <summary>
    ''' Registers the song through Media.local.AddSong, then inserts it into the playlist. A song
    ''' whose status is not "1" (not ready to play) is also queued in DownloadManager, passing
    ''' afterAdd along so the action can run after the download. A ready song is played at once when
    ''' afterAdd asks for it. A connection that SQLconnect creates is handed back to the caller
    ''' through ByRef. Exceptions are logged and the result stays False.
    ''' </summary>
    Public Function AddSong(ByVal songID As String, Optional ByVal after As Integer = -1, Optional ByRef SQLconnect As SQLite.SQLiteConnection = Nothing, Optional ByVal CloseSQLconnect As Boolean = True, Optional ByVal afterAdd As cDownloader.afterDwlType = cDownloader.afterDwlType.none) As Boolean
        AddSong = False
        Try
            If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection(Nothing)
            If Media.local.AddSong(songID, SQLconnect, False, Nothing, Nothing) Then
                If songID = "" Or songID = "0" Then
                    Log.Add("cPlaylist.AddSong", "Bad SongID: " & songID, cLog.msgType.critical)
                Else
                    ' A status of "1" is the same ready test that _GetSong uses before it hands a
                    ' file path to the player.
                    Dim songValid As Boolean = SQL.SQLoneRow(SQLconnect, "SELECT status FROM song WHERE id='" & Replace(songID, "'", "''") & "'", False).Item("status") = "1"

                    'vlozime do downloadu
                    If Not songValid Then DownloadManager.AddSong(songID, "", False, 2, SQLconnect, False, afterAdd, Nothing)

                    'prida pies. do playlist
                    AddSong = _AddSong(songID, after, SQLconnect, False)

                    If songValid AndAlso afterAdd = cDownloader.afterDwlType.playSongInPlaylist Then Player.PlayAtPositionWhereIsSongID(songID, False)
                End If
            End If
        Catch ex As Exception
            Log.Add("cPlaylist.AddSong", ex.Message, cLog.msgType.critical)
        End Try
    End Function
    ''' <summary>
    ''' Inserts songID after rank after; -1 adds a row without a rank, so its position comes from
    ''' the table definition. A value of after above the count is clamped to the count. Example with
    ''' 5 songs and after=2: ranks 3 to 5 go negative, the new row takes rank 3, and -1*rank+1 turns
    ''' the old rows into 4 to 6.
    ''' </summary>
    Private Function _AddSong(ByVal songID As String, Optional ByVal after As Integer = -1, Optional ByRef SQLconnect As SQLite.SQLiteConnection = Nothing, Optional ByVal CloseSQLconnect As Boolean = True) As Boolean
        _AddSong = False
        If songID = "0" Or songID = "" Then Exit Function
        If after > _count Then after = _count
        If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection(Nothing)
        Dim strExecute As String
        If after = -1 Then
            strExecute = "INSERT INTO playlist_current (song_id) VALUES ('" & Replace(songID, "'", "''") & "')"
        Else
            strExecute = "UPDATE playlist_current SET rank=rank*-1 WHERE rank>" & after & ";" & _
                "INSERT INTO playlist_current (rank, song_id) VALUES (" & (after + 1) & ", '" & Replace(songID, "'", "''") & "');" & _
                "UPDATE playlist_current SET rank=-1*rank+1 WHERE rank<0;"
        End If
        SyncLock dataLock
            SQL.SQLexecute(SQLconnect, strExecute, False)
            ' Refreshes _count and _duration before _posPlaying is compared, so later calls see
            ' the new size.
            _LoadPlaylistInfo()
            ' The playing rank moves up only when the insert lands before it. Example playing 3,
            ' after=2: the new row takes 3, so playing becomes 4.
            If after > -1 AndAlso after < _posPlaying Then _posPlaying = _posPlaying + 1
        End SyncLock
        _saveRequired(1, False)
        ' With after = -1 this reports rank 0 as both the repaint start and the highlight.
        RaiseEvent OnPlaylistChange(after + 1, after + 1)
        Return True
    End Function
    ''' <summary>
    ''' Removes the row at a 1-based position; positions outside 1 to _count are ignored. Example
    ''' deleting 2 of 5: ranks 3 to 5 go negative, row 2 is deleted, and -1*rank-1 gives 2 to 4.
    ''' </summary>
    Public Sub DeleteSong(ByVal position As Integer)
        If position > 0 AndAlso position <= _count Then
            Dim strExecute As String = "UPDATE playlist_current SET rank=rank*-1 WHERE rank>" & position & ";DELETE FROM playlist_current WHERE rank=" & position & ";" & _
                "UPDATE playlist_current SET rank=-1*rank-1 WHERE rank<0;"
            SyncLock dataLock
                Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
                SQL.SQLexecute(SQLconnect, strExecute, True)
                _LoadPlaylistInfo()
                ' When the playing row is deleted, the player is told to play the rank it had,
                ' which now holds the next song. Otherwise an earlier deletion shifts the playing
                ' rank down by one.
                If position = _posPlaying Then
                    Player.Play(_posPlaying)
                    Player.ActualSongWasRemovedFromPlaylist()
                Else
                    If position <= _posPlaying Then _posPlaying = _posPlaying - 1
                End If
            End SyncLock
            _saveRequired(1, False)
            RaiseEvent OnPlaylistChange(position, 0)
        End If
    End Sub

    ''' <summary>
    ''' Replaces playlist_current with the rows of saved playlist ID in their saved rank order and
    ''' reloads the name and sharing fields from the playlist table. IDs below 1 are ignored.
    ''' Position resets to 1 and save status to 0. A background thread then checks the list and
    ''' downloads songs that are missing. Exceptions are logged at information level.
    ''' </summary>
    Public Sub LoadPlaylist(ByVal ID As Integer)
        Try
            If ID < 1 Then Exit Sub
            _id = ID
            Dim strExecute As String = "DELETE FROM playlist_current;" & _
            "INSERT INTO playlist_current (song_id) SELECT song_id FROM playlist_data WHERE playlist_id=" & _id & " ORDER BY rank;"
            SyncLock dataLock
                Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
                SQL.SQLexecute(SQLconnect, strExecute, True)
                _LoadPlaylistInfo(True)
            End SyncLock
            _posPlaying = 1
            Media.local("playlist-id") = _id

            Player.ActualSongWasRemovedFromPlaylist()
            _saveRequired(0, False)
            Dim checkThread As New Thread(AddressOf Media.local.CheckPlaylistAndDownloadSongs)
            checkThread.Start(_id.ToString)
            ' Resets the player's destination flag from "1" to "0" whenever a playlist is loaded.
            If Player.song.<destination>.Value = "1" Then
                Player.song.<destination>.Value = "0"
            End If
            RaiseEvent OnPlaylistChange(_posPlaying, 0)
        Catch ex As Exception
            Log.Add("cPlaylist.LoadPlaylist", ex.Message, cLog.msgType.information)
        End Try
    End Sub
    ''' <summary>
    ''' Sets "playlist-virtual5-noizy" to "1" only when specialID is longer than 8 characters and
    ''' starts with "playlist". It then fetches a pipe-separated song list for specialID from the
    ''' web API, using the session hash and the configured search timeout, and rewrites slot 5 of
    ''' playlist_data with it. After that, Media.local.CheckPlaylistAndDownloadSongs processes slot
    ''' 5.
    ''' </summary>
    Public Sub LoadSpecialPlaylist(ByVal specialID As String, Optional ByVal request As cRequest = Nothing)
        Try
            Media.local("playlist-virtual5-noizy") = IIf(specialID.Length > 8 AndAlso specialID.Substring(0, 8) = "playlist", "1", "0")
            Dim playlist As XElement = XElement.Parse(Http.GetContent(UrlArgs("http://203.0.113.10/api.php?action=izyplaylist&playlist={1}&hash={2}", specialID, User.sessionHash), 0, False, GlobalSettings.<catalogue>.<sylaza>.<timeout>.<search>.Value, request, 2))
            Dim dataString As String = "", rank As Integer = 0
            Dim sqlInsertBegining As String = "INSERT INTO playlist_data (playlist_id,song_id,rank)"
            Dim PlaylistDataID As String = "5"
            SQL.SQLexecute(Nothing, "DELETE FROM playlist_data WHERE playlist_id='" & PlaylistDataID & "'", True)
            If playlist.<playlist>.Value <> "" Then
                Dim songs() As String = Split(playlist.<playlist>.Value, "|")
                For e As Integer = 1 To songs.Count
                    ' Each song adds one SELECT row joined with UNION ALL, with its 1-based loop
                    ' index as rank, and any quotes in the ID are doubled.
                    dataString &= IIf(dataString = "", "", " UNION ALL") & " SELECT '" & PlaylistDataID & "','" & Replace(songs(e - 1), "'", "''") & "','" & e & "'"
                    ' Called after every row with 250 and once after the loop with 0, sharing
                    ' dataString and rank with those calls.
                    SQL.InsertDataToDB(sqlInsertBegining, dataString, rank, 250)
                Next
                'posledny zapis do db - uplatnenie zisnenej zvysnej casti
                SQL.InsertDataToDB(sqlInsertBegining, dataString, rank, 0)
            End If
            Media.local.CheckPlaylistAndDownloadSongs(PlaylistDataID, "", <data><playlist><%= specialID %></playlist></data>)
        Catch ex As Exception
            Log.Add("cPlaylist.LoadSpecialPlaylist", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the playing song's file path, or "" when it is not ready, and loads its details into
    ''' Player as a side effect.
    ''' </summary>
    Public Function GetSong() As String
        GetSong = _GetSong()
    End Function
    ''' <summary>
    ''' Advances one rank and wraps to 1 past the end, then lets _CheckPlaylist pull the next ready
    ''' song up to that rank before reading it.
    ''' </summary>
    Public Function NextSong() As String
        _posPlaying = _posPlaying + 1
        If _posPlaying > _count Then _posPlaying = 1
        _CheckPlaylist()
        NextSong = _GetSong()
        If _autoBiding AndAlso _autoBidingReady Then
            ' Cleared here, not only in the thread, so a quick second call starts no second thread.
            _autoBidingReady = False
            Dim radioThread As New Thread(AddressOf AddSongFromMyRadioList)
            radioThread.Start()
        End If
    End Function
    ''' <summary>
    ''' Looks up a radio song for the current song's interpreter and inserts it right after the
    ''' playing rank. With afterAddPlay the song is played at once if ready, or after its download
    ''' finishes.
    ''' </summary>
    Public Sub AddSongFromMyRadioList(Optional ByVal afterAddPlay As Boolean = False)
        _autoBidingReady = False ' preventuje naraz mnoho vlakien s rovnakymi piesnami notifikacia, naraz = uz pocas volania Player.next() to znovu zavola nextsong z onstop
        Dim hitID As String = Media.local.GetSongIDfromMyRadio(Player.song.<interpreter>.<id>.Value)
        If hitID <> "" Then _
            AddSong(hitID, _posPlaying, Nothing, True, IIf(afterAddPlay, cDownloader.afterDwlType.playSongInPlaylist, cDownloader.afterDwlType.none))
        _autoBidingReady = True
    End Sub
    ''' <summary>
    ''' An empty interpreterID turns radio mode off. A new interpreter ID generates a fresh radio
    ''' list. The ID already stored reuses the list and, when AddSongs is set, adds two songs. It
    ''' then counts myradio_data rows, broadcasts the result to clients, and sets _autoBiding to
    ''' match.
    ''' </summary>
    Public Sub MyRadio(Optional ByVal interpreterID As String = "", Optional ByVal AddSongs As Boolean = True, Optional ByVal request As cRequest = Nothing)
        Dim title As String = "", count As String = ""
        If interpreterID = "" Then 'vypne MyRadio
            _autoBiding = False
        Else 'vytvori alebo vrati MyRadio
            If Media.local("playlist-myradio-id") <> interpreterID Then
                Media.local.GenerateMyRadio(interpreterID, request, title, AddSongs)
            Else
                If AddSongs Then
                    AddSongFromMyRadioList(True)
                    ' The first song is added after the old playing rank and played. The second
                    ' goes after rank 1, right behind the song that is now playing.
                    _posPlaying = 1 'reset position so we can add next song at position before curent, where current playing song is right now (async stuff in cplayer -> creating cplaylist)
                    AddSongFromMyRadioList()
                End If
                title = Media.local("playlist-myradio-name")
            End If
            Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
            count = SQL.SQLoneRow(SQLconnect, "SELECT COUNT(*) AS count FROM myradio_data", True).Item("count")
        End If

        Dim result As XElement
        ' When radio is being turned off, count is still "", so this branch is not taken and the
        ' off case reaches the empty onMyRadio event instead.
        If count = "0" Then '1, playlist sa z nejakeho dovodu nepodarilo generovat
            _autoBiding = False
            result = <event name="onMyRadioFailed"></event>
            ' A failed generation falls back to slot 1 through Switch_Playlist.
            Switch_Playlist(1) 'default playlist
        ElseIf interpreterID = "" Then
            result = <event name="onMyRadio">
                         <id></id>
                         <name></name>
                     </event>
        Else
            _autoBiding = True
            result = <event name="onMyRadio">
                         <%= myRadioStatus.Elements %>
                     </event>
        End If
        If Not Clients Is Nothing Then Clients.broadcast(result)
    End Sub
    ''' <summary>
    ''' Steps back one rank and wraps to the last song before rank 1; on an empty list the rank
    ''' becomes 0.
    ''' </summary>
    Public Function PreviousSong() As String
        _posPlaying = _posPlaying - 1
        If _posPlaying < 1 Then _posPlaying = _count
        _CheckPlaylist()
        PreviousSong = _GetSong()
    End Function
    ''' <summary>
    ''' Clamps position into 1 to _count before jumping. On an empty list any position above 0
    ''' becomes 0.
    ''' </summary>
    Public Function GoToSong(ByVal position As Integer) As String
        If position < 1 Then
            position = 1
        ElseIf position > _count Then
            position = _count
        End If
        _posPlaying = position
        _CheckPlaylist()
        GoToSong = _GetSong()
    End Function
    Public Function LoadSongInfoToMemory() As Boolean
        ' True when the playing song is ready; as a side effect, it loads that song into Player.
        LoadSongInfoToMemory = (_GetSong() <> "")
    End Function

    ''' <summary>
    ''' Reads the row at the playing rank, joined with interpreter, album, storage and the local
    ''' user's rating. A ready song's path is the storage path followed by the song path. Its cover
    ''' is the storage path, then the album path, then \cover.jpg. The playing position is persisted
    ''' only when the song is ready.
    ''' </summary>
    Private Function _GetSong() As String
        Dim strSQL As String = "SELECT song.id, song.name, " & _
                                    "song.status, " & _
                                    "song.path, " & _
                                    "song_rate.rate, " & _
                                    "song.duration, " & _
                                    "interpreter.id as iid, interpreter.name as iname, album.id as aid, album.name as aname, album.path as apath, " & _
                                    "storage.path as spath " & _
                                    "FROM playlist_current " & _
                                    "LEFT JOIN song ON song.id=playlist_current.song_id " & _
                                    "LEFT JOIN interpreter ON interpreter.id=song.interpreter_id " & _
                                    "LEFT JOIN album ON album.id=song.album_id " & _
                                    "LEFT JOIN storage ON storage.id=song.storage_id " & _
                                    "LEFT JOIN song_rate ON song_rate.song_id=song.id AND song_rate.user_id=" & User.localUserID & " " & _
                                    "WHERE playlist_current.rank=" & _posPlaying & " LIMIT 1"
        Dim SQLConnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
        Dim dataRow As Dictionary(Of String, String) = SQL.SQLoneRow(SQLConnect, strSQL, True)
        If dataRow.Item("status") = "1" Then
            _GetSong = dataRow.Item("spath") & dataRow.Item("path")
            Player.setSong(dataRow.Item("id"), dataRow.Item("name"), "1", dataRow.Item("rate"), dataRow.Item("iid"), dataRow.Item("iname"), dataRow.Item("aid"), dataRow.Item("aname"), dataRow.Item("spath") & dataRow.Item("apath") & "\cover.jpg", dataRow.Item("duration"), _posPlaying, "")
            Media.local("playlist-playing-position") = CStr(_posPlaying)
        Else
            _GetSong = ""
        End If
    End Function
    ''' <summary>
    ''' Recomputes the count and total duration of playlist_current. With loadStaticData it also
    ''' reloads the name, public flag, sync IDs and owner from the playlist row for _id. Errors are
    ''' shown in a message box instead of being raised.
    ''' </summary>
    Private Sub _LoadPlaylistInfo(Optional ByVal loadStaticData As Boolean = False)
        Try
            Dim strSQL As String = "SELECT COUNT(*) as count, SUM(song.duration) as duration FROM playlist_current LEFT JOIN song ON playlist_current.song_id=song.id"
            Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
            Dim rowPlayList As Dictionary(Of String, String) = SQL.SQLoneRow(SQLconnect, strSQL, True)
            _count = CInt(rowPlayList("count"))
            _duration = CInt(rowPlayList("duration"))
            If loadStaticData Then
                SQLconnect = SQL.NewSQLconnection(Nothing)
                Dim rowPlaylistInfo As Dictionary(Of String, String) = SQL.SQLoneRow(SQLconnect, "SELECT name, public, synch_in, synch_out, user_id FROM playlist WHERE id=" & _id, True)
                _name = rowPlaylistInfo.Item("name")
                _public = rowPlaylistInfo.Item("public")
                _synchin = rowPlaylistInfo.Item("synch_in")
                _synchout = rowPlaylistInfo.Item("synch_out")
                _userid = rowPlaylistInfo.Item("user_id")
            End If
        Catch ex As Exception
            MsgBox("LoadPlaylistInfo: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Restores the playlist ID, playing rank and save status saved in Media.local, and loads the
    ''' current song into Player. Slot 4 resumes radio mode without adding songs. The playing rank
    ''' is clamped to 1 only after those calls.
    ''' </summary>
    Public Sub New()
        _posPlaying = CInt(Media.local("playlist-playing-position"))
        _id = CInt(Media.local("playlist-id"))
        _LoadPlaylistInfo(True)
        _saveStatus = Media.local("playlist-save-status")
        _GetSong()
        If _id = 4 Then
            MyRadio(Media.local("playlist-myradio-id"), False)
        End If
        If _posPlaying > _count Then _posPlaying = 1
    End Sub

    Public ReadOnly Property duration() As Integer
        Get
            duration = _duration
        End Get
    End Property
    Public ReadOnly Property count() As Integer
        Get
            count = _count
        End Get
    End Property
    Public ReadOnly Property position() As Integer
        Get
            position = _posPlaying
        End Get
    End Property
    Public Property name() As String
        Set(ByVal value As String)
            _name = value
        End Set
        Get
            name = _name
        End Get
    End Property
    Public ReadOnly Property id() As Integer
        Get
            id = _id
        End Get
    End Property
    Public ReadOnly Property publicSetting() As Integer
        Get
            publicSetting = _public
        End Get
    End Property
    Public ReadOnly Property synchInId() As Integer
        Get
            synchInId = _synchin
        End Get
    End Property
    Public ReadOnly Property userID() As Integer
        Get
            userID = _userid
        End Get
    End Property
    Public ReadOnly Property playlistIsMine() As Boolean
        Get
            ' True when no sync-in ID is set, or the sync-in and sync-out IDs match in absolute
            ' value.
            playlistIsMine = (_synchin = 0 Or Math.Abs(_synchin) = Math.Abs(_synchout))
        End Get
    End Property
    Public ReadOnly Property myRadioStatus() As XElement
        Get
            ' A leading "s" in the stored radio ID marks similar-artist mode; it is stripped and
            ' reported as similars=1. The empty Catch covers an ID too short to index.
            Dim id As String = Media.local("playlist-myradio-id")
            Dim similiar As String = "0"
            Try
                If id(0) = "s" Then
                    id = id.Substring(1)
                    similiar = "1"
                End If
            Catch : End Try
            myRadioStatus = <myradio>
                                <status><%= IIf(_autoBiding, "1", "0") %></status>
                                <id><%= id %></id>
                                <name><%= Media.local("playlist-myradio-name") %></name>
                                <similars><%= similiar %></similars>
                            </myradio>
        End Get
    End Property
    ''' <summary>
    ''' Returns up to count tracks starting at 1-based fromPos, which is clamped into 1 to _count,
    ''' as a "tracks" element built from the template. Example: fromPos=11 and count=10 give LIMIT
    ''' 10,10, skipping 10 rows. Each length is then turned into a display string, with an empty
    ''' length treated as 0.
    ''' </summary>
    Public Function GetPlaylist(ByVal fromPos As Integer, ByVal count As Integer) As XElement
        Dim trackTemplate As XElement = <track>
                                            <rank>%rank%</rank>
                                            <id>%id%</id>
                                            <name>%name%</name>
                                            <status>%status%</status>
                                            <length>%duration%</length>
                                            <interpreter>
                                                <id>%iid%</id>
                                                <name>%iname%</name>
                                            </interpreter>
                                            <album>
                                                <id>%aid%</id>
                                            </album>
                                        </track>
        If fromPos > _count Then
            fromPos = _count
        ElseIf fromPos < 1 Then
            fromPos = 1
        End If
        Dim strSQL As String = "SELECT playlist_current.rank, song.id, song.name, song.duration, song.status, " & _
                    "interpreter.id as iid, interpreter.name as iname, " & _
                    "song.album_id as aid " & _
                "FROM playlist_current " & _
                    "LEFT JOIN song ON song.id=playlist_current.song_id " & _
                    "LEFT JOIN interpreter ON interpreter.id=song.interpreter_id " & _
                "LIMIT " & (fromPos - 1) & "," & count
        Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
        Dim playlist As XElement = SQL.SQLtoXML(SQLconnect, strSQL, trackTemplate.ToString, True, "tracks", Nothing)
        For Each element As XElement In playlist.Elements
            element.<length>.Value = Media.local.DurationString(IIf(element.<length>.Value = "", 0, element.<length>.Value))
        Next
        Return playlist
    End Function
    ''' <summary>
    ''' Finds the first rank from the playing one whose song has status 1 and no downloader row. If
    ''' that is the playing rank, nothing changes and no event is raised. A later match is moved up
    ''' to the playing rank. If nothing matches, the list is rotated so the playing row becomes rank
    ''' 1, and the search runs once more from the start.
    ''' </summary>
    Private Function _CheckPlaylist() As Boolean
        Dim wasAutocreated As Boolean = True, paintPosMin As Integer = 0
        Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
        Do
            Dim sqlSearchNonLoadedSong As String = "SELECT playlist_current.rank FROM playlist_current LEFT JOIN downloader ON playlist_current.song_id=downloader.song_id LEFT JOIN song ON playlist_current.song_id=song.id WHERE playlist_current.rank>=" & _posPlaying & " AND song.status=1 AND (downloader.song_id IS NULL) LIMIT 1"
            Dim search As String
            SyncLock dataLock
                search = SQL.SQLoneRow(SQLconnect, sqlSearchNonLoadedSong, False).Item("rank")
                If search = _posPlaying Then Exit Do

                Dim sqlCmd As String = ""
                If search = 0 Then 'bola initnuta neprehrata skladba - vseobecne vsetky zakazane skladby

                    ' Rotation example with 5 songs playing 4: ranks 1 to 3 become -1 to -3, and 4
                    ' and 5 become 1 and 2.
                    sqlCmd = "UPDATE playlist_current SET rank=-1*rank WHERE rank<" & _posPlaying & ";" & _
                            "UPDATE playlist_current SET rank=rank-" & _posPlaying - 1 & " WHERE rank>=" & _posPlaying & ";"
                    SQL.SQLexecute(SQLconnect, sqlCmd, False)
                    ' The count of positive rows is the offset for the negated ones. With a count
                    ' of 2 in the example, -1*rank+2 turns -1 to -3 into 3 to 5.
                    sqlCmd = "UPDATE playlist_current SET rank=-1*rank+" & SQL.SQLoneRow(SQLconnect, "SELECT COUNT(*) as step FROM playlist_current WHERE rank>0", False).Item("step") & " WHERE rank<0;"
                    _posPlaying = 1

                    ' Only the first rotation runs and repeats the search. On a second pass the
                    ' pending command is left for the shared execute below.
                    If wasAutocreated Then
                        SQL.SQLexecute(SQLconnect, sqlCmd, False)
                        wasAutocreated = False
                        Continue Do
                    Else
                        _CheckPlaylist = False
                    End If

                ElseIf search > _posPlaying Then
                    ' Example playing 3 with a match at 5: ranks 3 and 4 go negative, 5 becomes 3,
                    ' and -1*rank+1 turns the skipped rows into 4 and 5.
                    sqlCmd = "UPDATE playlist_current SET rank=-1*rank WHERE rank>=" & _posPlaying & " AND rank<" & search & ";" & _
                        "UPDATE playlist_current SET rank=" & _posPlaying & " WHERE rank=" & search & ";" & _
                        "UPDATE playlist_current SET rank=-1*rank+1 WHERE rank<0;"
                End If
                If sqlCmd <> "" Then SQL.SQLexecute(SQLconnect, sqlCmd, True)
                paintPosMin = _posPlaying
            End SyncLock
            Exit Do
        Loop
        If paintPosMin > 0 Then RaiseEvent OnPlaylistChange(paintPosMin, paintPosMin)
        Return True
    End Function
    ''' <summary>
    ''' Deletes every row, sets the playing rank to 0, tells the player its song is gone, and marks
    ''' the list as changed. Exceptions are logged at information level.
    ''' </summary>
    Public Sub Empty()
        Try
            SyncLock dataLock
                Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
                SQL.SQLexecute(SQLconnect, "DELETE FROM playlist_current", True)
                _LoadPlaylistInfo()
                _posPlaying = 0
            End SyncLock
            Player.ActualSongWasRemovedFromPlaylist()
            _saveRequired(1, False)
            RaiseEvent OnPlaylistChange(1, 0)
        Catch ex As Exception
            Log.Add("cPlaylist.Empty", ex.Message, cLog.msgType.information)
        End Try
    End Sub
    Public Property saveRequired() As Integer
        Get
            ' Slots 0, 2, 3, 4 and 5 always report 2. So does a list whose positive sync-in ID
            ' differs from its sync-out ID. Any other list reports the stored status.
            Return IIf((((_synchin > 0) And (_synchin <> _synchout)) Or _id = 0 Or _id = 2 Or _id = 3 Or _id = 4 Or _id = 5), 2, _saveStatus) '2=nesom synchronizovany
        End Get
        Set(ByVal value As Integer)
            ' Setting from outside also raises a status-only change event; internal callers pass
            ' False to avoid it.
            _saveRequired(value, True)
        End Set
    End Property
    ''' <summary>
    ''' Stores and persists the status, raising OnPlaylistChange(0, 0) only on request.
    ''' </summary>
    Private Sub _saveRequired(ByVal value As Integer, ByVal RaiseEvnt As Boolean)
        _saveStatus = value
        Media.local("playlist-save-status") = _saveStatus
        If RaiseEvnt Then RaiseEvent OnPlaylistChange(0, 0)
    End Sub
    ''' <summary>
    ''' Rebuilds playlist_current in random order through a temporary table, so every row gets a new
    ''' rank from insertion order. The playing rank is then found again from the player's current
    ''' song ID. An empty list is left unchanged.
    ''' </summary>
    Public Sub Shuffle()
        If _count = 0 Then Exit Sub

        'http://www.sqlite.org/lang_createtable.html
        '1. vytvorenie docasnych tabuliek
        '2. presypanie v random poradi
        '3. vymazanie povodnej
        '4. vytvorenie povodnej
        '5. opatovne natiahnutie povodnej
        '6. vymazanie a drop tmp tabuliek
        Dim strExecute As String = "CREATE TABLE IF NOT EXISTS `playlist_current_tmp` (`song_id` TEXT NOT NULL);" & _
            "DELETE FROM `playlist_current_tmp`;" & _
            "INSERT INTO `playlist_current_tmp` (song_id) SELECT song_id FROM `playlist_current` ORDER BY RANDOM();" & _
            "DELETE FROM `playlist_current`;" & _
            "INSERT INTO `playlist_current` (song_id) SELECT song_id FROM `playlist_current_tmp`;" & _
            "DELETE FROM `playlist_current_tmp`;DROP TABLE `playlist_current_tmp`;"
        SyncLock dataLock
            Dim SQLconnect As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
            SQL.SQLexecute(SQLconnect, strExecute, True)
        End SyncLock
        _saveRequired(1, False)
        _posPlaying = GetPositionOfSongID(Player.song.<id>.Value)
        RaiseEvent OnPlaylistChange(1, 0)
    End Sub
    Public Function GetPositionOfSongID(ByVal songID As String) As Integer
        Try
            ' Uses the lowest rank when the song appears more than once; on an exception it logs
            ' and returns 0.
            GetPositionOfSongID = Convert.ToInt32(SQL.SQLoneRow(Nothing, "SELECT MIN(rank) as rank FROM playlist_current WHERE song_id='" & Replace(songID, "'", "''") & "' LIMIT 1", True).Item("rank"))
        Catch ex As Exception
            Log.Add("cPlaylist.GetPositionOfSongID", ex.Message, cLog.msgType.critical)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Slots 1 to 4 are built in, and any ID above 4 is a saved list kept in slot 1. LoadForced
    ''' sets _id to -1, so the same-ID shortcut cannot skip the reload. With Empty, the current list
    ''' is stored in its slot and cleared without loading plsID. Otherwise plsID is loaded and its
    ''' stored position is restored when it lies in 1 to _count. Clients then receive the switch
    ''' event and the full current playlist.
    ''' </summary>
    Public Sub Switch_Playlist(ByVal plsID As Integer, Optional ByVal Empty As Boolean = False, Optional ByVal LoadForced As Boolean = False)
        Try
            Dim fromID As Integer = _id
            If LoadForced Then _id = -1 'vynuti reload

            If plsID <= 4 Then
                If _id = plsID Then
                    If Empty Then Me.Empty()
                Else
                    If Empty Then
                        ' A current list with an ID above 4 is saved into slot 1.
                        _CurrentPutAway(IIf(_id > 4, 1, _id), True)
                    Else
                        _CurrentPutAway(IIf(_id > 4, 1, _id))
                        Playlist.LoadPlaylist(plsID)
                        Dim curPos As String = Media.local("playlist-virtual" & plsID & "-position") 'nacitava sa len pri not empty switchi
                        If Not (curPos <= 0 OrElse curPos > _count) Then
                            _posPlaying = curPos
                        Else
                            _posPlaying = 1
                        End If
                        If plsID = 1 Then _playlistDataInfoLoad(Media.local("playlist-virtual1-data"))
                    End If
                    ' Slot 1 takes on the saved list ID that was stored with it, so _id reports
                    ' that list instead of 1.
                    _id = IIf(plsID = 1, Media.local("playlist-virtual1-id"), plsID)
                    Media.local("playlist-id") = _id
                End If
            Else
                ' For IDs above 4, only slots 2 to 4 are saved here, and nothing is loaded.
                If _id = 2 Or _id = 3 Or _id = 4 Then _CurrentPutAway(_id)
            End If

            ' Slot 4 starts radio mode from the stored ID unless radio is already on or the stored
            ' ID is "0". Any other slot turns radio mode off.
            If plsID = 4 Then
                If Not _autoBiding Then
                    Dim ID As String = Media.local("playlist-myradio-id")
                    If ID <> "0" Then MyRadio(ID, False) 'ak autobiding uz je zapnute tak MyRadio sa spusti pri prvom volani NextSong() ktory je volany pri onstop eventy(), direct cgi-bin request
                End If
            ElseIf _autoBiding Then
                MyRadio() 'vypne ak koliduje s inym playlistom
            End If

            ' Clients see IDs above 4 as slot 1.
            Dim event_ As XElement = <event name="onPlaylistSwitch"><id><%= IIf(plsID > 4, 1, plsID) %></id></event>
            Clients.broadcast(event_)
            event_ = <solsatix>
                         <request>
                             <playlist>current</playlist>
                         </request>
                         <responses>
                             <%= GetPlaylistInit() %>
                         </responses>
                     </solsatix>
            Clients.broadcast(event_)
        Catch ex As Exception
            Log.Add("cPlaylist.Switch_Playlist", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    ''' <summary>
    ''' For slots 1 to 4 only, copies playlist_current with its ranks into playlist_data under the
    ''' slot ID and stores the playing rank. Slot 1 also stores the list ID and the flag string read
    ''' back by _playlistDataInfoLoad.
    ''' </summary>
    Private Sub _CurrentPutAway(ByVal specialPlsID As Integer, Optional ByVal EmptyCurrent As Boolean = False)
        If specialPlsID = 1 Or specialPlsID = 2 Or specialPlsID = 3 Or specialPlsID = 4 Then 'update in SQL - backup specialPlsID is the same as ID in SQL
            Dim sqlCmd As String = "DELETE FROM playlist_data WHERE playlist_id=" & specialPlsID & ";" & _
                "INSERT INTO playlist_data (playlist_id, song_id, rank) SELECT " & specialPlsID & ", song_id, rank FROM playlist_current;"
            SQL.SQLexecute(Nothing, sqlCmd, True)
            Media.local("playlist-virtual" & specialPlsID & "-position") = _posPlaying

            If specialPlsID = 1 Then 'list
                Media.local("playlist-virtual1-id") = _id
                Media.local("playlist-virtual1-data") = _playlistDataInfoGetString()
            End If
            ' Emptied only after the slot's data string is stored, since Empty sets the save
            ' status to 1.
            If EmptyCurrent Then Empty()
        End If
    End Sub
    Private Function _playlistDataInfoGetString() As String
        ' Colon-separated in the order save status, sync-in, sync-out, public, owner, for example
        ' "1:7:7:0:3"; _playlistDataInfoLoad reads the fields back by index, so both must keep the
        ' same order.
        _playlistDataInfoGetString = _saveStatus & ":" & _synchin & ":" & _synchout & ":" & _public & ":" & _userid
    End Function
    Private Sub _playlistDataInfoLoad(ByVal dataString As String)
        Try
            ' Fewer than five fields raise an index error that is caught and logged, leaving the
            ' fields set before it assigned.
            Dim p() As String = dataString.Split(":"c)
            _saveRequired(p(0), False)
            _synchin = p(1)
            _synchout = p(2)
            _public = p(3)
            _userid = p(4)
        Catch ex As Exception
            Log.Add("cPlaylist._playlistDataInfoLoad", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    Public Property abortAlbumAdd() As Boolean
        Set(ByVal value As Boolean)
            _abortAlbumAdd = value
        End Set
        Get
            Return _abortAlbumAdd
        End Get
    End Property

    'pomocna funkcia pre download managera (pre prevenciu prerusenia behu aplikacie pri prvom spusteni (misto niekede v internej pamati radsej ponechat praznu converzevanu playlistu))
    Public Function firstSongIsReady(Optional ByRef songID As String = "") As Boolean
        ' Reports the song ID at rank 1 through ByRef and whether that song has status 1.
        Dim row As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT playlist_current.song_id, song.status FROM playlist_current LEFT JOIN song ON song.id=playlist_current.song_id WHERE playlist_current.rank=1", True)
        songID = row.Item("song_id")
        Return row.Item("status") = "1"
    End Function
    Public Sub SongWasDownloaded(ByVal songID As String)
        ' When the song appears more than once, only the rank in the returned row is repainted; a
        ' rank of "0" means it is not in the list.
        Dim row As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT rank FROM playlist_current WHERE song_id='" & Replace(songID, "'", "''") & "'", True)
        If row.Item("rank") <> "0" Then
            RaiseEvent OnPlaylistChange(CInt(row.Item("rank")), 0)
        End If
    End Sub
End Class
