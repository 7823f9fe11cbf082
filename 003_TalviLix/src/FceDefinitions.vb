' Handles client requests for a music player: most Subs take a cRequest, read named child elements
' of request.xml, call the shared Player, Playlist, Playlists, Media, User and DownloadManager
' objects, and answer with request.Send or a Clients.broadcast event. Reading .Value on Elements
' gives the first match's text, or Nothing when the element is absent, and VB string comparison
' treats Nothing as "", so a missing parameter takes the same branch as an empty one. Most
' handlers catch every exception and only log it, so a failed request often gets no reply.
' Handlers that open Windows dialogs run that work on a new STA thread and block on Join until it
' ends. Some handlers write values back into request.xml before calling another handler, which
' then reads the changed values.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Partial Module FceDefinitions

    ''' <summary>
    ''' Blocks the calling thread for one millisecond and ignores the request.
    ''' </summary>
    Private Sub test(ByVal request As cRequest)
        System.Threading.Thread.Sleep(1)
    End Sub

    Sub PlaylistScroll(ByVal request As cRequest)

        ' The empty namespace makes every XName here a plain local name, matching the unqualified
        ' tags the client sends.
        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_playlistscroll As XName = xnm.GetName("playlistscroll")
        Dim xn_pointer As XName = xnm.GetName("pointer")
        Dim xn_count As XName = xnm.GetName("count")

        Try
            Dim response As XElement = New XElement(xn_playlistscroll)
            ' Adding an empty string gives the element empty text content, so it is written with
            ' separate start and end tags even if GetPlaylist adds nothing.
            response.Add("")
            ' Pointer and count are handed to GetPlaylist as raw strings; any parsing or range
            ' checks happen there.
            response.Add(GlobalModule.Playlist.GetPlaylist(request.xml.Elements(xn_pointer).Value, request.xml.Elements(xn_count).Value))
            request.Send(response, True)
        Catch ex As Exception
            Log.Add("FceDefinicions.PlaylistScroll", ex.Message, cLog.msgType.exception)
        End Try

    End Sub

    ''' <summary>
    ''' PlayForward, PlayPrevious and PlayerPause pass straight through to the player and send no
    ''' reply of their own.
    ''' </summary>
    Sub PlayForward(ByVal request As cRequest)
        Player.PlayNext()
    End Sub

    Sub PlayPrevious(ByVal request As cRequest)
        Player.PlayPrevious()
    End Sub

    Sub PlayerPause(ByVal request As cRequest)
        Player.Pause()
    End Sub

    ''' <summary>
    ''' Picks one play source, checked in this order: id, sampleid, stationid, unsorted,
    ''' positiontrackid, then rank as the fallback. Only the first non-empty parameter counts, so a
    ''' request carrying both id and sampleid plays the id.
    ''' </summary>
    Sub PlayerPlayTrack(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_event As XName = xnm.GetName("event")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_sampleid As XName = xnm.GetName("sampleid")
        Dim xn_null As XName = xnm.GetName("null")
        Dim xn_song As XName = xnm.GetName("song")
        Dim xn_interpreter As XName = xnm.GetName("interpreter")
        Dim xn_album As XName = xnm.GetName("album")
        Dim xn_cover As XName = xnm.GetName("cover")
        Dim xn_stationid As XName = xnm.GetName("stationid")
        Dim xn_unsorted As XName = xnm.GetName("unsorted")
        Dim xn_storage As XName = xnm.GetName("storage")
        Dim xn_path As XName = xnm.GetName("path")
        Dim xn_positiontrackid As XName = xnm.GetName("positiontrackid")
        Dim xn_rank As XName = xnm.GetName("rank")

        Try

            If request.xml.Elements(xn_id).Value <> "" Then

                ' Only a song whose status column is "1" is played straight from the local
                ' library; any other status sends it to DownloadManager with playSong as the
                ' after-download action, so playback starts once the download finishes.
                If SQL.SQLoneRow(Nothing, "SELECT status FROM song WHERE id='" & Replace(request.xml.Elements(xn_id).Value, "'", "''") & "'", True)("status") <> "1" Then
                    If DownloadManager.AddSong(request.xml.Elements(xn_id).Value, "TAG", True, 2, , True, cDownloader.afterDwlType.playSong, Nothing) = False Then
                        ' A download that cannot be queued is announced to every client as
                        ' onPlayerFailed with the song id, and nothing is played.
                        Clients.broadcast(New XElement(xn_event, New XAttribute(xn_name, "onPlayerFailed"), New XElement(xn_id, request.xml.Elements(xn_id).Value)))
                        Exit Sub
                    End If
                Else
                    Player.Play(Media.local.GetSong(request.xml.Elements(xn_id).Value, True, False), False)
                End If

            ElseIf request.xml.Elements(xn_sampleid).Value <> "" Then

                ' sampleInfo is handed to SampleDataUrl, and its song, interpreter and album
                ' children are read afterwards to fill Player.setSong; any child that is not there
                ' reads as Nothing.
                Dim sampleInfo As XElement = New XElement(xn_null, "")
                Dim sampleUrl As String = Media.db(Media.GetDBid(request.xml.Elements(xn_sampleid).Value, Nothing)).SampleDataUrl(request.xml.Elements(xn_sampleid).Value, request, sampleInfo)
                ' An empty URL means no sample could be found, which is reported to all clients as
                ' onPlayerFailed under the sample id.
                If sampleUrl = "" Then
                    Clients.broadcast(New XElement(xn_event, New XAttribute(xn_name, "onPlayerFailed"), New XElement(xn_id, request.xml.Elements(xn_sampleid).Value)))
                    Exit Sub
                End If
                ' setSong runs before Play so the player already has the track's names and cover
                ' when the sample URL starts.
                Player.setSong(sampleInfo.Elements(xn_song).Elements(xn_id).Value, sampleInfo.Elements(xn_song).Elements(xn_name).Value, "3", "", sampleInfo.Elements(xn_interpreter).Elements(xn_id).Value, sampleInfo.Elements(xn_interpreter).Elements(xn_name).Value, sampleInfo.Elements(xn_album).Elements(xn_id).Value, sampleInfo.Elements(xn_album).Elements(xn_name).Value, sampleInfo.Elements(xn_album).Elements(xn_cover).Value, "0", -1, "")
                Player.Play(sampleUrl, False)

            ElseIf request.xml.Elements(xn_stationid).Value <> "" Then

                Player.PlayStationID(request.xml.Elements(xn_stationid).Value)

            ElseIf request.xml.Elements(xn_unsorted).Value <> "" Then

                Dim dataID As String = String.Empty
                ' Called only to fill dataID through the second argument. The returned value
                ' is not used here.
                Media.GetDBid(request.xml.Elements(xn_unsorted).Value, dataID)
                ' Only the dataID that GetDBid filled in is used; the lookup always goes to
                ' Media.db(4), whatever index GetDBid returned.
                Dim file As XElement = Media.db(4).DWLdataInfo(dataID & "|%load", Nothing)
                ' The storage path and the song path are joined with no separator, so the storage
                ' path has to end in a backslash. The folder dialog in _ScanDirectory stores it
                ' that way.
                Player.PlayFile(file.Elements(xn_song).Elements(xn_storage).Elements(xn_path).Value & file.Elements(xn_song).Elements(xn_path).Value, request.xml.Elements(xn_unsorted).Value)

            ElseIf request.xml.Elements(xn_positiontrackid).Value <> "" Then

                ' When the song is not in the playlist, the track id is put into the request's id
                ' parameter and this handler runs again; because the id check comes first, the
                ' rerun plays the song locally or queues its download.
                If Player.PlayAtPositionWhereIsSongID(request.xml.Elements(xn_positiontrackid).Value, False) = False Then
                    xmlValue(request.xml, "id", request.xml.Elements(xn_positiontrackid).Value)
                    PlayerPlayTrack(request)
                End If

            Else

                ' A missing rank converts to 0 with Convert.ToInt16, while an empty or non-numeric
                ' rank throws and is logged as critical.
                Player.Play(Convert.ToInt16(request.xml.Elements(xn_rank).Value))

            End If

        Catch ex As Exception
            Log.Add("FceDefinicions.playerplaytrack", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub PlayerMove(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_percent As XName = xnm.GetName("percent")

        Try
            ' Percent is read in thousandths: with percent 250 and a duration of 200 the position
            ' becomes 200 * 0.25 = 50. VB's / gives a Double, so the division does not truncate to
            ' an integer.
            Player.position(cPlayer.positionType.fromStart) = Player.duration * (Convert.ToInt32(request.xml.Elements(xn_percent).Value) / 1000)
        Catch ex As Exception
            Log.Add("FceDefinicions.PlayerMove", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub PlayerVolume(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_percent As XName = xnm.GetName("percent")

        Try
            ' The value goes to the player unchanged; no range check is made here.
            Player.volume = Convert.ToInt32(request.xml.Elements(xn_percent).Value)
        Catch ex As Exception
            Log.Add("FceDefinicions.PlayerVolume", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    ''' <summary>
    ''' A from value of "0" inserts new content after the given position, either a whole album or
    ''' one song. Any other from value moves an existing playlist entry.
    ''' </summary>
    Sub PlaylistMove(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_from As XName = xnm.GetName("from")
        Dim xn_what As XName = xnm.GetName("what")
        Dim xn_event As XName = xnm.GetName("event")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_play As XName = xnm.GetName("play")
        Dim xn_after As XName = xnm.GetName("after")
        Dim xn_status As XName = xnm.GetName("status")
        Dim xn_rank As XName = xnm.GetName("rank")

        Try

            If request.xml.Elements(xn_from).Value = "0" Then

                If request.xml.Elements(xn_what).Value = "album" Then

                    ' Clearing the abort flag at the start lets PlaylistSwitch, which sets it to
                    ' True, stop this album loop at its next track.
                    Playlist.abortAlbumAdd = False
                    Clients.broadcast(New XElement(xn_event, New XAttribute(xn_name, "onAlbumStart"), New XElement(xn_id, request.xml.Elements(xn_id).Value)))

                    ' With play = 1 the album goes into playlist 3 and is inserted from position
                    ' 0, so the first added track can start playback at once.
                    If request.xml.Elements(xn_play).Value = "1" Then
                        Playlist.Switch_Playlist(3, True, False)
                        request.xml.Elements(xn_after).Value = "0"
                    End If

                    Dim insertAt As Integer = Convert.ToInt32(request.xml.Elements(xn_after).Value)

                    Dim albumTracks As XElement = Nothing
                    ' The album's own media source is asked only when a license is set or the id
                    ' starts with "5-"; otherwise the local library is used. An id shorter than
                    ' two characters makes Substring throw, which is logged and no onAlbumEnd is
                    ' sent.
                    If User.licenseID <> 0 Or request.xml.Elements(xn_id).Value.Substring(0, 2) = "5-" Then
                        albumTracks = Media.db(Media.GetDBid(request.xml.Elements(xn_id).Value, Nothing)).TracksByAlbum(request.xml.Elements(xn_id).Value, request)
                    End If
                    If albumTracks Is Nothing Then
                        ' If the album is not in the local library either, the code jumps to
                        ' AlbumEnd, so clients still get onAlbumEnd with the position unchanged.
                        If Media.local.Exist(request.xml.Elements(xn_id).Value, cLocal.what.album, cLocal.column.id, Nothing, True) = False Then
                            GoTo AlbumEnd
                        End If
                        albumTracks = Media.local.TracksByAlbum(request.xml.Elements(xn_id).Value, request)
                    End If

                    If albumTracks Is Nothing = False Then

                        Dim add As Integer = 0
                        For Each track As XElement In albumTracks.Elements
                            ' Checked before each track, so a playlist switch made during the loop
                            ' stops further adds while the tracks already added stay.
                            If Playlist.abortAlbumAdd Then GoTo AlbumEnd

                            ' Tracks whose status is 200, 201 or 403 are skipped and not counted.
                            If track.Elements(xn_status).Value <> "200" And track.Elements(xn_status).Value <> "201" And track.Elements(xn_status).Value <> "403" Then
                                add += 1
                                ' Only the first eligible track gets playSongInPlaylist. add
                                ' counts tracks tried, not tracks added, so if that first AddSong
                                ' fails, no later track gets the play action.
                                Dim afterPlay As cDownloader.afterDwlType = IIf(add = 1 AndAlso request.xml.Elements(xn_play).Value = "1", cDownloader.afterDwlType.playSongInPlaylist, cDownloader.afterDwlType.none)
                                If Playlist.AddSong(track.Elements(xn_id).Value, insertAt, , True, afterPlay) Then
                                    ' insertAt moves on only after a successful add, so the next
                                    ' track lands right after the last one added. With after = 5
                                    ' and three tracks added, they go to 5, 6 and 7, and
                                    ' onAlbumEnd reports rank 8.
                                    insertAt += 1
                                End If
                            End If
                        Next
                    End If

AlbumEnd:
                    ' Sent on every path that reaches the label, including an abort and an album
                    ' that could not be found, so the client can always close its album progress.
                    Clients.broadcast(New XElement(xn_event, New XAttribute(xn_name, "onAlbumEnd"), New XElement(xn_id, request.xml.Elements(xn_id).Value), New XElement(xn_rank, insertAt)))
                    Exit Sub
                End If

                ' A single song is added after the given position, with no play action; whether
                ' the add worked is not checked.
                Playlist.AddSong(request.xml.Elements(xn_id).Value, request.xml.Elements(xn_after).Value, , True, cDownloader.afterDwlType.none)

            Else

                ' Both values are passed as raw strings; MoveSong does any conversion and range
                ' checks.
                Playlist.MoveSong(request.xml.Elements(xn_from).Value, request.xml.Elements(xn_after).Value)

            End If
        Catch ex As Exception
            Log.Add("FceDefinicions.PlaylistMove", ex.Message, cLog.msgType.exception)
        End Try

    End Sub

    Sub PlaylistDeleteTrack(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_rank As XName = xnm.GetName("rank")
        Try
            ' The rank string is passed unchanged; a bad rank is logged as an exception, not
            ' reported to the client.
            Playlist.DeleteSong(request.xml.Elements(xn_rank).Value)
        Catch ex As Exception
            Log.Add("FceDefinicions.PlaylistDelete", ex.Message, cLog.msgType.exception)
        End Try

    End Sub


    Sub Track(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_track As XName = xnm.GetName("track")
        Dim xn_id As XName = xnm.GetName("id")

        Try
            Dim response As XElement = New XElement(xn_track)
            ' Only the children of the song info are copied under a new track root, so the reply's
            ' root is always track, whatever root GetSongInfo uses.
            response.Add(Media.local.GetSongInfo(request.xml.Elements(xn_id).Value).Elements)
            request.Send(response, True)
        Catch ex As Exception
            Log.Add("FceDefinitions.Track", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub TrackDownload(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_play As XName = xnm.GetName("play")

        Try
            ' play = 1 queues the song to start in the playlist when its download ends; any other
            ' value only downloads it.
            Dim afterDwl As cDownloader.afterDwlType = IIf(request.xml.Elements(xn_play).Value = "1", cDownloader.afterDwlType.playSongInPlaylist, cDownloader.afterDwlType.none)

            ' The result of AddSong is ignored and no reply is sent, unlike the id branch in
            ' PlayerPlayTrack, which reports a failure.
            DownloadManager.AddSong(request.xml.Elements(xn_id).Value, "TAG", True, 2, , True, afterDwl, Nothing)

        Catch ex As Exception
            Log.Add("FceDefinicions.TrackDownload", ex.Message, cLog.msgType.critical)
        End Try

    End Sub


    Sub Catalogue(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_catalogue As XName = xnm.GetName("catalogue")
        Dim xn_init As XName = xnm.GetName("init")
        Dim xn_what As XName = xnm.GetName("what")
        Dim xn_type As XName = xnm.GetName("type")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_end As XName = xnm.GetName("end")

        Try
            ' The init marker goes out before Media.Catalogue runs and the end marker after it, so
            ' the client can tell when results sent during the call start and stop.
            Dim response As XElement = New XElement(xn_catalogue)
            response.Add(New XElement(xn_init, "1"))
            request.Send(response, True)

            ' The what parameter is a comma list of item types, split with no trimming, so
            ' "albums, tracks" gives " tracks" with a leading space.
            Dim TypeOfItems() As String = Split(request.xml.Elements(xn_what).Value, ",")
            Media.Catalogue(request, request.xml.Elements(xn_type).Value, request.xml.Elements(xn_id).Value, TypeOfItems)

            Dim response2 As XElement = New XElement(xn_catalogue)
            response2.Add(New XElement(xn_end, "1"))
            request.Send(response2, True)
        Catch ex As Exception
            Log.Add("FceDefinition.Catalogue", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub Search(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_offset As XName = xnm.GetName("offset")
        Dim xn_search As XName = xnm.GetName("search")
        Dim xn_init As XName = xnm.GetName("init")
        Dim xn_query As XName = xnm.GetName("query")
        Dim xn_media As XName = xnm.GetName("media")
        Dim xn_what As XName = xnm.GetName("what")
        Dim xn_end As XName = xnm.GetName("end")

        Try
            ' A missing offset counts as 0. The Integer from If is stored into a String and passed
            ' on in that form.
            Dim offset As String = If(request.xml.Elements(xn_offset).Value = "", 0, Convert.ToInt32(request.xml.Elements(xn_offset).Value))
            Dim response As XElement

            response = New XElement(xn_search)
            response.Add(New XElement(xn_init, "1"))
            ' The query is echoed in both the init and end messages so the client can match them
            ' to its own search.
            response.Add(New XElement(xn_query, request.xml.Elements(xn_query).Value))
            request.Send(response, True)
            Dim zdroje() As String
            ' When media or what is missing, a default comma list is appended to request.xml, and
            ' the split below reads that default.
            If request.xml.Elements(xn_media).Value = "" Then request.xml.Add(New XElement("media", "local,sylaza,bandzone"))
            If request.xml.Elements(xn_what).Value = "" Then request.xml.Add(New XElement("what", "interpreters,albums,tracks"))
            zdroje = Split(request.xml.Elements(xn_media).Value, ",")
            Dim filtry() As String = Split(request.xml.Elements(xn_what).Value, ",")
            Media.Search(request, request.xml.Elements(xn_query).Value, filtry, zdroje, offset)
            response = New XElement(xn_search)
            response.Add(New XElement(xn_end, "1"))
            response.Add(New XElement(xn_query, request.xml.Elements(xn_query).Value))
            request.Send(response, True)
        Catch ex As Exception
            Log.Add("FceDefinitions.Search", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub PlaylistNew(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_synchid As XName = xnm.GetName("synchid")
        Dim xn_playlistname As XName = xnm.GetName("playlistname")
        Dim xn_public As XName = xnm.GetName("public")
        Dim xn_data As XName = xnm.GetName("data")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_lastplaylists As XName = xnm.GetName("lastplaylists")

        Try

            Dim playlistID As Integer = 0
            ' A leading or embedded "#" is removed, so "#12" becomes "12"; the stripped value is
            ' written back so the later checks and CheckPlaylistAndDownloadSongs see it.
            request.xml.Elements(xn_synchid).Value = request.xml.Elements(xn_synchid).Value.Replace("#", "")

            ' A synchid of "0" means the playlist is not synced; any other value is first looked
            ' up as an existing synced playlist of this user.
            If request.xml.Elements(xn_synchid).Value <> "0" Then

                Try
                    ' If no row matches, the lookup or the conversion throws and is swallowed
                    ' here, which leaves playlistID at 0 and leads to creating a new playlist
                    ' below.
                    playlistID = Convert.ToInt32(SQL.SQLoneRow(Nothing, "SELECT id FROM playlist WHERE user_id='" & request.userID & "' AND synch_in='" & Replace(request.xml.Elements(xn_synchid).Value, "'", "''") & "' LIMIT 1", True)("id"))
                Catch ex As Exception
                End Try

            End If

            If playlistID = 0 Then
                playlistID = Playlists.CreateNew(request.xml.Elements(xn_playlistname).Value, request.userID, request.xml.Elements(xn_synchid).Value, request.xml.Elements(xn_public).Value)
            End If

            If request.xml.Elements(xn_synchid).Value <> "0" Then

                ' SynchIn runs before the playlist's songs are checked, so the check works on the
                ' synced contents.
                Playlists.SynchIn(True, 0)

                Dim data As XElement = New XElement(xn_data)
                data.Add(New XElement(xn_synchid, request.xml.Elements(xn_synchid).Value))
                Media.local.CheckPlaylistAndDownloadSongs(playlistID, "", data)

            End If

            ' The id is written into the request so FormSubmit's playlistadd case can read it back
            ' after this Sub returns.
            request.xml.Elements(xn_id).Value = playlistID

            Dim response As XElement = New XElement(xn_lastplaylists)
            ' The reply is the same lastplaylists list that GetPlaylists and PlaylistControl send,
            ' so the client refreshes its list after the create.
            response.Add(Playlists.GetPlaylists(4, "", Nothing, request).Elements)

            request.Send(response, True)
        Catch ex As Exception
            Log.Add("FceDefinitions.PlaylistNew", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub PlaylistRename(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_name As XName = xnm.GetName("name")

        Try
            ' A non-numeric id throws in Convert.ToInt32 and is logged with the information type,
            ' not as critical.
            Playlists.Rename(Convert.ToInt32(request.xml.Elements(xn_id).Value), request.xml.Elements(xn_name).Value)
        Catch ex As Exception
            Log.Add("FceDefinitions.PlaylistRename", ex.Message, cLog.msgType.information)
        End Try

    End Sub

    ''' <summary>
    ''' Works only on the current playlist: it can save it, empty it, load a stored or special
    ''' playlist into it, and start playback. justSend decides whether the full playlist init goes
    ''' back to the client.
    ''' </summary>
    Sub PlaylistControl(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_globalid As XName = xnm.GetName("globalid")
        Dim xn_playlist As XName = xnm.GetName("playlist")
        Dim xn_save As XName = xnm.GetName("save")
        Dim xn_saveas As XName = xnm.GetName("saveas")
        Dim xn_public As XName = xnm.GetName("public")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_play As XName = xnm.GetName("play")
        Dim xn_lastplaylists As XName = xnm.GetName("lastplaylists")

        Try
            Dim justSend As Boolean = True
            Dim play As Boolean = False

            ' A globalid overrides id: it is turned into the local playlist id and written into
            ' the request, and the code below reads that id.
            If request.xml.Elements(xn_globalid).Value <> "" Then xmlValue(request.xml, "id", Playlists.GetIDbyGlobalID(request.xml.Elements(xn_globalid).Value))

            If request.xml.Elements(xn_playlist).Value = "current" Then

                If request.xml.Elements(xn_save).Value = "1" Then
                    ' With save = 1, an empty saveas saves over the current playlist and a
                    ' non-empty one saves a copy under that name.
                    If request.xml.Elements(xn_saveas).Value = "" Then
                        Playlists.SaveCurrentPlaylist()
                        justSend = False
                    Else
                        Playlists.SaveCurrentPlaylistAs(request.xml.Elements(xn_saveas).Value, request.userID, request.xml.Elements(xn_public).Value)
                        justSend = False
                    End If
                End If

                ' Id "0" empties the playlist, an all-digit id loads a stored playlist, and any
                ' other non-empty id loads a special playlist. Since justSend is set after saving,
                ' a save followed by a numeric load still sends the init.
                If request.xml.Elements(xn_id).Value = "0" Then 'empty
                    Playlist.Empty()
                    justSend = False
                ElseIf request.xml.Elements(xn_id).Value <> "" Then
                    If Regex.IsMatch(request.xml.Elements(xn_id).Value, "^[0-9]+$") Then 'playlist
                        Playlist.LoadPlaylist(request.xml.Elements(xn_id).Value)
                        justSend = True
                    Else
                        Playlist.LoadSpecialPlaylist(request.xml.Elements(xn_id).Value, request)
                        justSend = False
                    End If
                    ' Playback is asked for only after a load, and only when the loaded playlist
                    ' has at least one track.
                    If request.xml.Elements(xn_play).Value = "1" Then
                        If Playlist.count > 0 Then
                            play = True
                        End If
                    End If
                End If

            Else
                MsgBox("Zatím není podporováno..")
            End If

            If justSend Then request.Send(GlobalModule.GetPlaylistInit, True)
            If play Then

                Dim playerNeedDWLsongID As String = ""
                ' firstSongIsReady fills playerNeedDWLsongID when the first song still has to
                ' download; the player then waits on that song id for this playlist and starts
                ' when it arrives.
                If Playlist.firstSongIsReady(playerNeedDWLsongID) Then
                    Player.Play(1)
                Else
                    Player.WaitForDWLsongID(Playlist.id) = playerNeedDWLsongID
                End If

            End If

            ' The lastplaylists list is sent at the end of every path that does not throw.
            Dim response As XElement = New XElement(xn_lastplaylists)
            response.Add(Playlists.GetPlaylists(4, "", Nothing, request).Elements)
            request.Send(response, True)

        Catch ex As Exception
            Log.Add("FceDefinitions.PlaylistControl", ex.Message, cLog.msgType.information)
        End Try


    End Sub

    ''' <summary>
    ''' Unlike the other handlers this has no Try, so an exception goes on to the caller.
    ''' </summary>
    Sub GetPlaylists(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_lastplaylists As XName = xnm.GetName("lastplaylists")

        Dim response As XElement = New XElement(xn_lastplaylists)
        response.Add(Playlists.GetPlaylists(4, "", Nothing, request).Elements)
        request.Send(response, True)

    End Sub

    Sub PlaylistAction(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_globalid As XName = xnm.GetName("globalid")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_action As XName = xnm.GetName("action")

        Try
            ' A globalid takes precedence over id. globalid stays 0 unless one was given, and only
            ' Remove receives it.
            Dim id As Integer
            Dim globalid As Integer = 0
            If Not request.xml.Elements(xn_globalid).Value = "" Then
                id = Playlists.GetIDbyGlobalID(request.xml.Elements(xn_globalid).Value)
                globalid = Convert.ToInt32(request.xml.Elements(xn_globalid).Value)
            Else
                id = Convert.ToInt32(request.xml.Elements(xn_id).Value)
            End If

            Select Case request.xml.Elements(xn_action).Value

                Case "remove"
                    Playlists.Remove(id, request, globalid)

                ' The info, edit and public actions do nothing here.
                Case "info"

                Case "edit"

                Case "synchinon"
                    ' Turning sync on or off also sends the playlist mirror, so the change is
                    ' pushed out right away.
                    Playlists.SynchInOn(id)
                    Playlists.SendPlaylistMirror(id)

                Case "synchinoff"
                    Playlists.SynchInOff(id)
                    Playlists.SendPlaylistMirror(id)

                Case "synchin"
                    Playlists.SynchIn(True, id)

                Case "public"

            End Select
        Catch ex As Exception
            Log.Add("FceDefinition.PlaylistAction", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub TrackScore(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_tags As XName = xnm.GetName("tags")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_rate As XName = xnm.GetName("rate")

        Try
            ' A tags value of "0" means no tags and passes Nothing; any other value, even an empty
            ' one, is passed on as the tag string.
            If request.xml.Elements(xn_tags).Value = "0" Then
                Media.local.SongScore(request.userID, request.xml.Elements(xn_id).Value, Convert.ToInt32(request.xml.Elements(xn_rate).Value), Nothing, True, False, False)
            Else
                Media.local.SongScore(request.userID, request.xml.Elements(xn_id).Value, Convert.ToInt32(request.xml.Elements(xn_rate).Value), request.xml.Elements(xn_tags).Value, True, False, False)
            End If
        Catch ex As Exception
            Log.Add("FceDefinitions.TrackScore", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub UnsortedAdd(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_unsortedadd As XName = xnm.GetName("unsortedadd")

        Try
            Dim dataID As String = String.Empty
            ' GetDBid returns the media index used below and fills dataID through its second
            ' argument.
            Dim dbID As Integer = Media.GetDBid(request.xml.Elements(xn_id).Value, dataID)
            ' The reply echoes the requested id before the data info so the client can tell which
            ' item it describes.
            Dim response As XElement = New XElement(xn_unsortedadd)
            response.Add(New XElement(xn_id, request.xml.Elements(xn_id).Value))
            response.Add(Media.db(dbID).DWLdataInfo(dataID & "|%load", Nothing))

            request.Send(response, True)
        Catch ex As Exception
            Log.Add("FceDefinitions.UnsortedAdd", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub Cmd(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_jsexecute As XName = xnm.GetName("jsexecute")
        Dim xn_function As XName = xnm.GetName("function")
        Dim xn_html As XName = xnm.GetName("html")

        ' The client runs its function named jgrid with the statistics HTML as the html child; the
        ' same 10 is passed to Statistics on every call.
        Dim odpovedJS As New XElement(xn_jsexecute, New XAttribute(xn_function, "jgrid"))
        odpovedJS.Add(New XElement(xn_html, Media.local.Statistics(10).ToString()))

        request.Send(odpovedJS, False)
    End Sub

    Sub ClientInit(ByVal request As cRequest)
        ' The init data is built for this request and sent with the second Send argument set to
        ' False, like Cmd and TrackEdit.
        request.Send(GetInitData(request), False)
    End Sub

    Sub Abort()

    End Sub

    ''' <summary>
    ''' Builds one formsubmit reply for the form named in the request. The Send is outside the Try,
    ''' so the client gets a reply even when the work throws, carrying whatever was added before the
    ''' failure.
    ''' </summary>
    Sub FormSubmit(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_formsubmit As XName = xnm.GetName("formsubmit")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_username As XName = xnm.GetName("username")
        Dim xn_password As XName = xnm.GetName("password")
        Dim xn_status As XName = xnm.GetName("status")
        Dim xn_code As XName = xnm.GetName("code")
        Dim xn_id As XName = xnm.GetName("id")

        Dim xml As XElement = New XElement(xn_formsubmit)
        ' xml and toSend are the same element; the empty text gives it separate start and end tags
        ' when no child is added, as for an unknown form name.
        xml.Add("")
        Dim toSend As XElement = xml

        Try

            Select Case request.xml.Elements(xn_name).Value
                Case "izyuserlogin", "userlogin"

                    ' The license form name picks the license login and every other form name in
                    ' this case picks the user login.
                    Dim result As XElement = User.LogIn(IIf(request.xml.Elements(xn_name).Value = "izyuserlogin", cUser.loginType.license, cUser.loginType.user), request.xml.Elements(xn_username).Value, request.xml.Elements(xn_password).Value, request)
                    toSend.Add(New XElement("status"))
                    ' A Nothing result from LogIn is reported as status -1; otherwise the code
                    ' from the result's status element is sent.
                    toSend.Elements(xn_status).Value = If(result Is Nothing, "-1", result.Elements(xn_status).Elements(xn_code).Value)

                Case "playlistadd"

                    ' PlaylistNew sends its own lastplaylists reply first, then writes the new
                    ' playlist id into the request, which is copied here, so the client gets two
                    ' messages.
                    PlaylistNew(request)
                    toSend.Add(New XElement("id"))
                    toSend.Elements(xn_id).Value = request.xml.Elements(xn_id).Value

                Case "izyusertest"

                    toSend.Add(User.izyRegistration(request).Elements)

            End Select
        Catch ex As Exception
            Log.Add("FceDefinitions.FormSubmit", ex.Message, cLog.msgType.critical)
        End Try

        request.Send(toSend, True)
    End Sub

    Sub DeviceSync()
        Media.local.DeviceSynch()
    End Sub

    Sub PlaylistShuffle()
        Playlist.Shuffle()
    End Sub

    Sub ScanDirectory(ByVal request As cRequest)
        ' The dialog work runs on its own STA thread, and Join keeps this handler blocked until
        ' the dialog and the import end.
        Dim ThreadForImport As New System.Threading.Thread(AddressOf _ScanDirectory)
        ThreadForImport.SetApartmentState(Threading.ApartmentState.STA)
        ThreadForImport.Start(request)
        ThreadForImport.Join()
    End Sub

    Private Sub _ScanDirectory(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_kamikadze As XName = xnm.GetName("kamikadze")
        Dim xn_importfinal As XName = xnm.GetName("importfinal")
        Dim xn_tracks As XName = xnm.GetName("tracks")

        Dim actCesta As String
        Dim cesta As String = ""

        ' Both branches use the storage row registered for unsorted files; its path is the base
        ' folder for the import.
        Dim unsortedFilesStorageID As String = Media.local("unsortedfiles-storage-id", Nothing, True)
        Dim conn As SQLiteConnection = SQL.NewSQLconnection(Nothing)
        cesta = SQL.SQLoneRow(conn, "SELECT path FROM storage WHERE id='" & unsortedFilesStorageID & "'", True)("path")
        actCesta = cesta

        ' With kamikadze = 1 every path listed in tmp_unsortedfiles is imported with no dialog;
        ' the stored paths are relative and get the storage path in front.
        If request.xml.Elements(xn_kamikadze).Value = "1" Then

            Dim xmlValues As XElement = SQL.SQLtoXML(Nothing, "SELECT path FROM tmp_unsortedfiles WHERE 1", "<path>%path%</path>", True, "data", Nothing)
            Dim add As Integer = 0
            ' GUIprocessAdd and GUIprocessRemove bracket the loop so the progress entry is shown
            ' only while the import runs.
            Media.local.GUIprocessAdd("import-local-kamikadze", "Probíhá import nesetříděné hudby")
            For Each item As XElement In xmlValues.Elements
                ' The "2-|" prefix and storage path make the id that AddSong gets; only the songs
                ' it reports as added count toward the total sent in importfinal.
                If Media.local.AddSong("2-|" & cesta & item.Value, Nothing, True, Nothing, Nothing) Then
                    add += 1
                End If
            Next
            Media.local.GUIprocessRemove("import-local-kamikadze")
            request.Send(New XElement(xn_importfinal, New XElement(xn_tracks, add)), True)

        Else

            Dim folderDialog As New FolderBrowserDialog
            ' The dialog opens at the stored folder when it still exists and at the user's Music
            ' folder otherwise.
            folderDialog.SelectedPath = IIf(System.IO.Directory.Exists(cesta), cesta, System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyMusic))
            folderDialog.Description = "Vyberte adresář, který chcete načíst. Budou načteny pouze nesetříděné skladby, které zatím nejsou v katalogu."
            folderDialog.ShowNewFolderButton = False
            If folderDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                cesta = folderDialog.SelectedPath
                ' Ensures a trailing backslash: "D:\Music" becomes "D:\Music\", while "D:\" stays
                ' as it is.
                cesta &= IIf(cesta.LastIndexOf("\") = cesta.Length - 1, "", "\")
                ' The storage row is written only when the chosen folder differs from the stored
                ' one; a cancelled dialog leaves it unchanged.
                If cesta <> actCesta Then
                    SQL.SQLexecute(Nothing, "UPDATE storage SET path='" & Replace(cesta, "'", "''") & "' WHERE id='" & unsortedFilesStorageID & "'", True)
                End If
            End If

        End If
        ' DataImport runs after either branch, including a cancelled dialog.
        Media(4).DataImport()
    End Sub

    Sub MyRadio(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_similars As XName = xnm.GetName("similars")

        ' An id of "0" is treated as no id, so it starts a new radio.
        If request.xml.Elements(xn_id).Value = "0" Then request.xml.Elements(xn_id).Value = ""

        Try
            ' An empty id starts a new radio, "_" resumes the previous radio id saved in the local
            ' settings, and any other id starts a radio from that item.
            If request.xml.Elements(xn_id).Value = "" Then
                Playlist.MyRadio("", True, Nothing)
            ElseIf request.xml.Elements(xn_id).Value = "_" Then 'predchozi myradio
                Playlist.MyRadio(Media.local("playlist-myradio-id", Nothing, True), False, Nothing)
            Else
                ' The switch to playlist 4 happens only in the third case, before the radio is
                ' filled.
                Playlist.Switch_Playlist(4, True, False)
                ' With similars = 1 the id gets an "s" in front, so id 42 becomes "s42".
                Dim similars As String = IIf(request.xml.Elements(xn_similars).Value = "1", "s", "")
                Playlist.MyRadio(similars & request.xml.Elements(xn_id).Value, True, request)
            End If
        Catch ex As Exception
            Log.Add("FceDefinitions.MyRadio", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    ''' <summary>
    ''' The two logout handlers differ only in the login type passed to User.LogOut.
    ''' </summary>
    Sub LogoutLicense(ByVal request As cRequest)
        User.LogOut(cUser.loginType.license, request)
    End Sub

    Sub LogoutUser(ByVal request As cRequest)
        User.LogOut(cUser.loginType.user, request)
    End Sub

    Sub PlaylistSwitch(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_destination As XName = xnm.GetName("destination")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_play As XName = xnm.GetName("play")

        Try
            ' Setting the flag makes any running album add in PlaylistMove stop at its next track,
            ' so no tracks from the old request land after the switch.
            Playlist.abortAlbumAdd = True
            ' Whether music was playing is read before the switch, because the switch changes what
            ' the player and playlist report.
            Dim play As Boolean = Player.playing AndAlso Player.song.Elements(xn_destination).Value = "1"
            Playlist.Switch_Playlist(request.xml.Elements(xn_id).Value, False, False)
            If request.xml.Elements(xn_play).Value = "1" Then
                ' Playback resumes only if something was playing, the current song's destination
                ' was "1", and the new playlist has a position above 0.
                If play AndAlso Playlist.position > 0 Then
                    Player.Play(Playlist.position)
                End If
            End If
        Catch ex As Exception
            Log.Add("FceDefinitions.PlaylistSwitch", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub Import(ByVal request As cRequest)
        ' Runs _Import on its own STA thread and waits for it with Join, the same way
        ' ScanDirectory does.
        Dim ThreadForImport As New System.Threading.Thread(AddressOf _Import)
        ThreadForImport.SetApartmentState(Threading.ApartmentState.STA)
        ThreadForImport.Start(request)
        ThreadForImport.Join()
    End Sub

    Private Sub _Import(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_importfinal As XName = xnm.GetName("importfinal")
        Dim xn_tracks As XName = xnm.GetName("tracks")

        Try
            Dim cesta As String = DialogSelectDirectory("Vyberte adresář interpreta nebo alba, který chcete načíst do katalogu.", System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyMusic))
            ' Cancel, or a folder that does not exist, imports nothing.
            If cesta = "" Then Exit Sub
            ' Trailing backslashes are removed so the path has the form the structure lookups
            ' below are given.
            cesta = cesta.TrimEnd("\"c)

            ' A folder with album subfolders is an interpreter. Otherwise the folder is one album
            ' and its parent folder names the interpreter.
            Dim struktura As XElement = Media.local.ImportGetInterpreterStructure(cesta)
            If struktura Is Nothing OrElse struktura.<albums>.Elements.Count = 0 Then struktura = Media.local.ImportGetAlbumStructure(cesta)

            Dim add As Integer = 0
            Media.local.GUIprocessAdd("import-local", "Probíhá import hudby")
            ' Each album is imported under the interpreter name from the structure, and the counts
            ' ImportDirectory returns are added up into the total sent in importfinal.
            For Each album As XElement In struktura.<albums>.Elements
                add += Media.local.ImportDirectory(album.<id>.Value, struktura.<interpreter>.<name>.Value, album.<name>.Value)
            Next
            Media.local.GUIprocessRemove("import-local")
            request.Send(New XElement(xn_importfinal, New XElement(xn_tracks, add)), True)
        Catch ex As Exception
            Log.Add("FceDefinitions._Import", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub PlayerRemoveQueue(ByVal request As cRequest)

        ' Clears the download-wait entry at key 0; PlaylistControl sets entries at the key of the
        ' current playlist id.
        Player.WaitForDWLsongID(0) = ""

    End Sub

    Sub AppOptions(ByVal request As cRequest)
        ' The options window opens as a modal dialog on the calling thread and blocks it until
        ' closed.
        My.Forms.OptionsWindow.ShowDialog()
    End Sub

    Sub AlbumCover(ByVal request As cRequest)
        ' Same pattern as ScanDirectory: the file dialog needs an STA thread, and Join blocks this
        ' handler until it returns.
        Dim coverThread As New System.Threading.Thread(AddressOf _AlbumCover)
        coverThread.SetApartmentState(Threading.ApartmentState.STA)
        coverThread.Start(request)
        coverThread.Join()
    End Sub

    Sub _AlbumCover(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_event As XName = xnm.GetName("event")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_coverpath As XName = xnm.GetName("coverpath")

        Try
            Dim FileOpen As New OpenFileDialog
            FileOpen.Multiselect = False
            FileOpen.Title = "Vyberte obrázek pro album.."
            FileOpen.Filter = "Obrázek (*.jpg)|*.jpg"
            FileOpen.RestoreDirectory = True
            If FileOpen.ShowDialog() = DialogResult.OK Then
                ' The album folder is the storage path and the album path joined in SQL with no
                ' separator, so the album's full folder comes back as one value.
                Dim path As String = SQL.SQLoneRow(Nothing, "SELECT storage.path||album.path as path FROM album LEFT JOIN storage ON album.storage_id=storage.id WHERE album.id='" & Replace(request.xml.Elements(xn_id).Value, "'", "''") & "'", True)("path")
                ' The old cover is removed first because File.Copy without its overwrite flag
                ' throws when the target exists.
                If IO.File.Exists(path & "\cover.jpg") Then IO.File.Delete(path & "\cover.jpg")
                IO.File.Copy(FileOpen.FileName, path & "\cover.jpg")
                ' Every client is told about the new cover, not only the one that asked.
                Clients.broadcast(New XElement(xn_event, New XAttribute(xn_name, "onCoverUpdate"), New XElement(xn_id, request.xml.Elements(xn_id).Value), New XElement(xn_coverpath, path & "\cover.jpg")))

            End If
        Catch ex As Exception
            Log.Add("FceDefinitions._AlbumCover", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub TrackEdit(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_event As XName = xnm.GetName("event")

        ' The input box starts with the current name; Cancel returns an empty string, which leaves
        ' the name unchanged, as does an unchanged name.
        Dim novy As String = InputBox("Zadejte nový název skladby:", "Změna názvu skladby", request.xml.Elements(xn_name).Value)
        If novy = "" Then Exit Sub
        If novy = request.xml.Elements(xn_name).Value Then Exit Sub

        Media.local.SongRename(request.xml.Elements(xn_id).Value, novy)

        ' Only the requesting client gets onTrackEdit; unlike cover changes, this is not
        ' broadcast.
        request.Send(New XElement(xn_event, New XAttribute(xn_name, "onTrackEdit"), New XElement(xn_id, request.xml.Elements(xn_id).Value), New XElement(xn_name, novy)), False)

    End Sub

    Sub TrackBuy(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_catalogue As XName = xnm.GetName("catalogue")
        Dim xn_sylaza As XName = xnm.GetName("sylaza")
        Dim xn_url As XName = xnm.GetName("url")
        Dim xn_buytrack As XName = xnm.GetName("buytrack")
        Dim xn_id As XName = xnm.GetName("id")

        Try
            ' The buy URL comes from the settings, and UrlArgs puts the track id into it.
            Dim url As String = GlobalSettings.Elements(xn_catalogue).Elements(xn_sylaza).Elements(xn_url).Elements(xn_buytrack).Value
            Dim args(0) As String
            ' The first two characters of the id are removed, so "3-77" gives "77"; an id shorter
            ' than two characters throws and is logged.
            args(0) = request.xml.Elements(xn_id).Value.Substring(2)
            ' Process.Start on the URL opens it with the system's default handler, normally the
            ' browser.
            Process.Start(UrlArgs(url, args))
        Catch ex As Exception
            Log.Add("FceDefinitions.TrackBuy", ex.Message, cLog.msgType.critical)
        End Try


    End Sub

    Sub Server(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_action As XName = xnm.GetName("action")

        Try
            ' Each child of the ServerAction result is sent as a separate message, not wrapped in
            ' one root.
            Dim akcia As XElement = User.ServerAction(request.xml.Elements(xn_action).Value, request.xml, 3, 0, 0, Nothing)
            For Each item As XElement In akcia.Elements
                request.Send(item, True)
            Next
        Catch ex As Exception
            Log.Add("FceDefinition.Server", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Sub Api(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_catalogue As XName = xnm.GetName("catalogue")
        Dim xn_sylaza As XName = xnm.GetName("sylaza")
        Dim xn_timeout As XName = xnm.GetName("timeout")
        Dim xn_serverapi As XName = xnm.GetName("serverapi")

        Try

            Dim argumenty As String = ""

            ' Every non-empty child becomes a name=value pair joined with "&", so
            ' <query>abc</query><limit>5</limit> gives "query=abc&limit=5". The values are added
            ' as they are, with no escaping.
            For Each item As XElement In request.xml.Elements
                If item.Value <> "" Then
                    argumenty &= IIf(argumenty = "", "", "&") & item.Name.ToString & "=" & item.Value
                End If
            Next

            ' The timeout comes from the settings and the response must be XML; a parse or HTTP
            ' failure is logged and nothing is sent.
            Dim doc As XElement = XElement.Parse(Http.GetContent(UrlArgs("http://203.0.113.10/api.php?{1}", argumenty), 0, False, GlobalSettings.Elements(xn_catalogue).Elements(xn_sylaza).Elements(xn_timeout).Elements(xn_serverapi).Value, request, 2))

            ' Each child of the response root is sent as its own message.
            For Each item As XElement In doc.Elements
                request.Send(item, True)
            Next
        Catch ex As Exception
            Log.Add("FceDefinition.Api", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    Sub AutoComplete(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_name As XName = xnm.GetName("name")
        Dim xn_user As XName = xnm.GetName("user")
        Dim xn_shared As XName = xnm.GetName("shared")
        Dim xn_popular As XName = xnm.GetName("popular")
        Dim xn_query As XName = xnm.GetName("query")
        Dim xn_offset As XName = xnm.GetName("offset")
        Dim xn_limit As XName = xnm.GetName("limit")
        Dim xn_playlists As XName = xnm.GetName("playlists")
        Dim xn_total As XName = xnm.GetName("total")
        Dim xn_interpreters As XName = xnm.GetName("interpreters")
        Dim xn_rated As XName = xnm.GetName("rated")
        Dim xn_tracks As XName = xnm.GetName("tracks")
        Dim xn_autocomplete As XName = xnm.GetName("autocomplete")

        Dim findItemsAll As XElement = Nothing
        Dim findItems As XElement = Nothing
        Dim totalCountOfOneItem As String = ""

        Try
            Select Case request.xml.Elements(xn_name).Value

                Case "playlists"

                    Dim searchType As cPlaylists.tSearchType
                    ' The first flag set to "1" wins, in the order user, shared, popular; with
                    ' none set, all playlists are searched.
                    If request.xml.Elements(xn_user).Value = "1" Then
                        searchType = cPlaylists.tSearchType.userOnly
                    ElseIf request.xml.Elements(xn_shared).Value = "1" Then
                        searchType = cPlaylists.tSearchType.sharedOnly
                    ElseIf request.xml.Elements(xn_popular).Value = "1" Then
                        searchType = cPlaylists.tSearchType.popularOnly
                    Else
                        searchType = cPlaylists.tSearchType.allItems
                    End If

                    ' The search fills totalCountOfOneItem through its argument, and it goes
                    ' before the items in the total element.
                    findItems = Playlists.Search(request.xml.Elements(xn_query).Value, request.xml.Elements(xn_offset).Value, request.xml.Elements(xn_limit).Value, request, totalCountOfOneItem, searchType)

                    findItemsAll = New XElement(xn_playlists)
                    findItemsAll.Add(New XElement(xn_total, totalCountOfOneItem))
                    findItemsAll.Add(findItems)

                Case "interpreters"

                    findItems = Media.local.AutoCompleteInterpreters(request.xml.Elements(xn_query).Value, request.xml.Elements(xn_offset).Value, request.xml.Elements(xn_limit).Value, totalCountOfOneItem)

                    findItemsAll = New XElement(xn_interpreters)
                    findItemsAll.Add(New XElement(xn_total, totalCountOfOneItem))
                    findItemsAll.Add(findItems)

                Case "tracks"

                    findItems = Media.local.AutoCompleteTracks(request.xml.Elements(xn_query).Value, request.xml.Elements(xn_offset).Value, request.xml.Elements(xn_limit).Value, totalCountOfOneItem, request.xml.Elements(xn_rated).Value = "1")

                    findItemsAll = New XElement(xn_tracks)
                    findItemsAll.Add(New XElement(xn_total, totalCountOfOneItem))
                    findItemsAll.Add(findItems)

            End Select
        Catch ex As Exception
            Log.Add("FceDefinitions.AutoComplete", ex.Message, cLog.msgType.critical)
        End Try

        ' The reply is always sent. For an unknown name or a thrown search, findItemsAll stays
        ' Nothing, which XContainer.Add ignores, so the client gets an empty autocomplete element.
        Dim responded As New XElement(xn_autocomplete)
        responded.Add(findItemsAll)
        request.Send(responded, True)

    End Sub

    Sub TrackStatus(ByVal request As cRequest)

        Dim xnm As XNamespace = XNamespace.Get("")
        Dim xn_ids As XName = xnm.GetName("ids")
        Dim xn_track As XName = xnm.GetName("track")
        Dim xn_id As XName = xnm.GetName("id")
        Dim xn_status As XName = xnm.GetName("status")
        Dim xn_trackstatus As XName = xnm.GetName("trackstatus")

        Try
            Dim ids As String() = request.xml.Elements(xn_ids).Value.Split(","c)
            Dim idList As String = ""
            Dim rowTemplate As XElement

            rowTemplate = New XElement(xn_track)
            rowTemplate.Add(New XElement(xn_id, "%id%"))
            rowTemplate.Add(New XElement(xn_status, "%status%"))

            ' Each id is quoted with its quotes doubled and joined with commas, so a,b'c becomes
            ' 'a','b''c' for the IN list.
            For Each id As String In ids
                idList &= IIf(idList = "", "", ",") & "'" & Replace(id, "'", "''") & "'"
            Next

            ' Only songs whose status is 1, 100 or 101 come back; requested ids without such a row
            ' are left out of the reply. The template's %id% and %status% placeholders are given
            ' to SQLtoXML for each row.
            Dim vystupJinyXML As XElement = SQL.SQLtoXML(Nothing, "SELECT id, status FROM song WHERE (status=1 OR status=100 OR status=101) AND id IN(" & idList & ")", rowTemplate.ToString, True, "tracks", Nothing)

            request.Send(New XElement(xn_trackstatus, vystupJinyXML), True)
        Catch ex As Exception
            Log.Add("FceDefinitions.TrackStatus", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

End Module
