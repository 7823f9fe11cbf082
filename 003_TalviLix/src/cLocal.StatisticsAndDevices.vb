' Computes per-interpreter play-count statistics and returns them as a pie-chart image, and queues
' downloads for playlist songs that are not yet available locally, using a cloud catalogue lookup
' for some of them. It also rebuilds CD playlist 2 from the `.cda` files on the logical drives,
' and exports the current playlist into a Windows Media Player playlist before starting an
' external device-sync program. The database is reached through the `SQL` helper, and connected
' clients are notified through `Clients.broadcast`. The CD check keeps `_CDtracksCount` and
' `_CDavailable` between calls, so only a change in the total track count triggers a rebuild. The
' playlist check is wrapped in a `GUIprocessAdd` / `GUIprocessRemove` pair, so clients show a
' progress entry while it runs.
Imports System.Data.SQLite
Imports System.IO

Partial Class cLocal
    Inherits cMediaVirtual


#Region "Statistic"

#Region "Statistic XML"

    ''' <summary>
    ''' Stará se o načítání a aktualizaci statistik
    ''' </summary>
    Public Function Statistics(Optional ByVal limit As Integer = 10) As XElement
        Dim rowElement, result As XElement
        Dim SQLtextRows As String
        Dim cn As SQLiteConnection
        Dim steps As Single
        Dim valueSum As Integer
        Dim valueNames, valuePercents, chartURL As String
        Dim sumPercent, sumCount As Integer
        Dim row As XElement


        'new interpreter row
        rowElement = <interpreter>
                         <id>%id%</id>
                         <name>%name%</name>
                         <count>%x%</count>
                         <percent>0</percent>
                         <lastplayed>%lastplayed%</lastplayed>
                     </interpreter>

        'nacteni jednotlivych interpretu a souctu jejich skladeb
        cn = SQL.NewSQLconnection(Nothing)

        ' Sums `pcount` per `interpreter_id` over songs played at least once and lists the largest
        ' first, at most `limit` rows. Because of the LEFT JOIN, songs with no matching
        ' interpreter give a null id and name.
        SQLtextRows = "SELECT i.id, i.name, SUM(pcount) as x, datetime(MAX(lastplayed),'localtime') as lastplayed " & _
                      "FROM song AS s " & _
                      "LEFT JOIN interpreter AS i ON i.id=s.interpreter_id " & _
                      "WHERE(pcount > 0) " & _
                      "GROUP BY interpreter_id " & _
                      "ORDER BY x DESC " & _
                      "LIMIT " & limit

        ' The template's `%id%`, `%name%`, `%x%` and `%lastplayed%` placeholders match the query's
        ' column aliases. `percent` stays 0 here and is filled in below.
        result = SQL.SQLtoXML(cn, SQLtextRows, rowElement.ToString, False, "interpreters", Nothing)

        'nacteni celkoveho poctu skladeb
        valueSum = SQL.SQLoneRow(cn, "SELECT SUM(pcount) as sumx FROM song", True)("sumx")

        ' These running totals of rounded percents and counts are used afterwards to size the
        ' remainder slice.
        sumCount = 0
        sumPercent = 0

        'vypocet procent
        steps = IIf(valueSum = 0, 0, 100 / valueSum)
        valueNames = String.Empty
        valuePercents = String.Empty

        ' `steps` is 100 divided by the total play count, or 0 when that total is 0, which avoids
        ' a division by zero. Example: a total of 400 gives steps 0.25, so a count of 50 becomes
        ' 12.5, and `Math.Round` rounds the midpoint to even, giving 12.
        For Each row In result.Elements()
            ' Each row is rounded on its own, so the rounded percents may not add up to exactly
            ' 100. When their sum reaches 100 or more, no remainder slice is added.
            row.<percent>.Value = Math.Round(row.<count>.Value * steps)
            ' Diacritics are removed from each label. Labels are joined with "|" and percents with
            ' ",", which are the separators the chart URL uses for labels and data.
            valueNames &= IIf(valueNames = "", "", "|") & RemoveDiacritics(row.<name>.Value)
            valuePercents &= IIf(valuePercents = "", "", ",") & row.<percent>.Value

            sumPercent += row.<percent>.Value
            sumCount += row.<count>.Value
        Next
        'doplneni zbyvajici satu - ostatni interpreti
        If sumPercent < 100 Then
            ' The remainder slice covers everything outside the listed rows. Example: rows of 40,
            ' 35 and 12 sum to 87, giving an "Ostatni" slice of 13. With no rows at all, the slice
            ' is 100 with a count of 0.
            valueNames &= IIf(valueNames = "", "", "|") & "Ostatni"
            valuePercents &= IIf(valuePercents = "", "", ",") & 100 - sumPercent

            ' Copying the template element leaves `rowElement` itself unchanged. Id 0 and the
            ' zeroed timestamp mark this row as synthetic.
            row = New XElement(rowElement)
            With row
                .<id>.Value = 0
                .<name>.Value = "Ostatní interpreti"
                .<count>.Value = valueSum - sumCount
                .<percent>.Value = 100 - sumPercent
                .<lastplayed>.Value = "0000-00-00 00:00:00"
            End With
            result.Add(row)
        End If

        'cteni statistik google chart
        valueNames = valueNames.Replace("&", "%26").Replace("?", "%3f").Replace("#", "%23")
        ' Before this line, only `&`, `?` and `#` are escaped in the labels, because those
        ' characters would split the query string. The URL asks the Google Chart service for a 3D
        ' pie, with the percents as text-encoded data and the names as labels.
        chartURL = "http://chart.apis.google.com/chart?cht=p3&chs=600x200&chco=398EB5&chf=bg,s,000000&chd=t:" & valuePercents & "&chl=" & valueNames


        ' The XML literal stores the URL as attribute text, so its ampersands are escaped
        ' automatically in the serialized element.
        Return <img src=<%= chartURL %>/>
    End Function

#End Region

#End Region


#Region "Download"

#Region "Parallel download"

    ''' <summary>
    ''' Projde seznam skladeb v playlistu a zkusi je postupne stahnout na disk.
    ''' </summary>
    Public Function CheckPlaylistAndDownloadSongs(ByVal plsID As String, Optional ByVal TAGforDownloader As String = "", Optional ByVal dataForEvent As XElement = Nothing) As Boolean
        Dim cn As SQLiteConnection
        Dim SQLtext As String
        Dim plsXML, trackListXML As XElement
        Dim r1, r2 As XElement
        Dim idLIST As String
        Dim urlGetTrackList As String
        Dim success As Boolean

        trackListXML = Nothing
        idLIST = ""

        ' The progress entry is keyed by playlist id. Its removal runs after the Try block, so the
        ' entry is cleared whether or not synchronization fails.
        Media.local.GUIprocessAdd("pls-check-" & plsID, "Synchronizace playlistu")

        ' The query inside picks the playlist's distinct song ids that have no song row with
        ' status 1, 100, 101 or below 0. The playlist id is quote-doubled before it goes into the
        ' SQL text.
        Try
            Log.Add("cLocal.CheckPlaylistAndDownloadSongs", "Synchronizace skladeb playlistu (#" & plsID & ")", cLog.msgType.information)
            'take songs ID
            '--------------------------------------------------------------------
            cn = SQL.NewSQLconnection(Nothing)

            'vyberou se skladby, ktere neexistuji v DB nebo mají status 0 (smazane)
            SQLtext = "SELECT DISTINCT song_id FROM playlist_data WHERE playlist_id='" & Replace(plsID, "'", "''") & "' AND song_id NOT IN( SELECT DISTINCT id FROM song WHERE status=1 OR status=100 OR status=101 OR status<0 )"

            '<tracks>
            '   <track><id>id</id></track>
            '</tracks>
            plsXML = SQL.SQLtoXML(cn, SQLtext, <track>
                                                   <id>%song_id%</id>
                                               </track>.ToString, False, "tracks", Nothing)

            '--------------------------------------------------------------------

            If plsXML.Elements.Count > 0 Then
                'vytvor seznam s ID, ktera nejsouv cloudu
                '--------------------------------------------------------------------
                idLIST = ""
                For Each r1 In plsXML.Elements()
                    ' Only ids longer than 3 characters that start with "1-" go into the
                    ' "|"-joined catalogue request. For example, "1-123" is included, while a CD
                    ' id like "2-|D:\x.cda" is not. All ids are still queued for download below.
                    If r1.<id>.Value.Length > 3 Then
                        If r1.<id>.Value.Substring(0, 2) = "1-" Then
                            idLIST &= IIf(idLIST = "", "", "|") & r1.<id>.Value
                        End If
                    End If
                Next

                'gets information about tracks
                '--------------------------------------------------------------------
                If idLIST <> "" Then
                    'download song information from cloud server
                    Try
                        ' The trackset URL comes from `GlobalSettings`, and `UrlArgs` fills it
                        ' with the session hash and the id list. If the request or the parse
                        ' fails, the error is logged, `trackListXML` stays Nothing, and queuing
                        ' continues.
                        urlGetTrackList = GlobalSettings.<catalogue>.<sylaza>.<url>.<trackset>.Value

                        trackListXML = XElement.Parse(Http.GetContent(UrlArgs(urlGetTrackList, {User.sessionHash, idLIST}), 0, True, 0, Nothing, 2))
                    Catch ex As Exception
                        Log.Add("cLocal.CheckPlaylistAndDownloadSongs.trackList", ex.Message, cLog.msgType.critical)
                    End Try
                End If
                '--------------------------------------------------------------------

                'process playlist songs
                '------------------------------------------------------------------------
                'download stack creation
                For Each r2 In plsXML.Elements()
                    ' Every selected song is queued with the same tag and the same shared track
                    ' list, which may be Nothing.
                    DownloadManager.AddSong(r2.<id>.Value, _
                                            TAGforDownloader, _
                                            True, 2, _
                                            Nothing, True, _
                                            cDownloader.afterDwlType.none, trackListXML)
                Next
                '------------------------------------------------------------------------
            End If
            Log.Add("cLocal.CheckPlaylistAndDownloadSongs", "Synchronizace skladeb playlistu dokončena (#" & plsID & ")", cLog.msgType.information)
            ' Success only means no exception escaped. The `onPlaylistReady` event below is
            ' broadcast in both cases and carries the child elements of `dataForEvent`, if it was
            ' supplied.
            success = True
        Catch ex As Exception
            Log.Add("cLocal.CheckPlaylistAndDownloadSong", ex.Message, cLog.msgType.critical)
            success = False
        End Try

        'send event - playlist active now
        Clients.broadcast(<event name="onPlaylistReady">
                              <id><%= plsID %></id>
                              <%= If(dataForEvent IsNot Nothing, dataForEvent.Elements, Nothing) %>
                          </event>)

        Media.local.GUIprocessRemove("pls-check-" & plsID)

        Return success
    End Function

    ''' <summary>
    ''' Sends clients a `jsexecute` envelope that calls `jinsertprocess` with the tag and text. It
    ''' does nothing when `Clients` is not set.
    ''' </summary>
    Public Sub GUIprocessAdd(ByVal tag As String, ByVal text As String)
        Dim XML As XElement

        'envelope
        XML = <jsexecute function="jinsertprocess">
                  <tag><%= tag %></tag>
                  <text><%= text %></text>
              </jsexecute>

        If Clients IsNot Nothing Then
            Clients.broadcast(XML)
        End If
    End Sub
    ''' <summary>
    ''' The counterpart of `GUIprocessAdd`: the same tag must be passed so that clients remove the
    ''' matching entry.
    ''' </summary>
    Public Sub GUIprocessRemove(ByVal tag As String)
        Dim XML As XElement

        'envelope
        XML = <jsexecute function="jremoveprocess">
                  <tag><%= tag %></tag>
              </jsexecute>

        If Clients IsNot Nothing Then
            Clients.broadcast(XML)
        End If
    End Sub
#End Region

#End Region

#Region "CD"

    Public Overrides Sub DataImport()

    End Sub

    ''' <summary>
    ''' Kontroluje jestli je v CD roku nova deska
    ''' </summary>
    Public Sub CDcheckAndLoad()
        Dim tracksCount As Integer
        Dim WMP As WMPLib.WindowsMediaPlayer
        Dim i As Integer
        Dim drives() As String
        Dim files() As String
        Dim file As String
        Dim drive, songID As String
        Dim ex, ex1 As Exception
        Dim rank As Integer

        Try
            tracksCount = 0

            'zjisteni poctu stop v CDcku
            '----------------------------------------------------------------------------
            WMP = New WMPLib.WindowsMediaPlayerClass
            ' Adds up the track counts of every CD drive that Windows Media Player reports. This
            ' total is the only signature used to tell whether the disc changed.
            For i = 0 To WMP.cdromCollection.count - 1
                tracksCount += WMP.cdromCollection.Item(i).Playlist.count
            Next
            WMP = Nothing
            '----------------------------------------------------------------------------

            Log.Add("cLocal.CDcheckAndLoad", "CD detection: " & tracksCount & " tracks", cLog.msgType.information)

            'only update is not same as before
            '----------------------------------------------------------------------------
            rank = 0
            ' Playlist 2 is rebuilt only when the total differs from the last stored value. A disc
            ' with the same track count as the previous one leaves everything as it is.
            If _CDtracksCount <> tracksCount Then
                'delete old CD tracks from playlist_data
                SQL.SQLexecute(Nothing, "DELETE FROM playlist_data WHERE playlist_id='2'", True)

                ' The new count is stored before scanning, so a scan that fails is not repeated
                ' while the count stays the same.
                _CDtracksCount = tracksCount

                'pokud je v CDcku novy kompaktik, tak podle vyhledanych souboru priradi do playlistu_2 ID stop
                'seznam discu
                drives = Directory.GetLogicalDrives()

                'projiti discu
                For i = 0 To drives.Length - 1
                    drive = drives(i)

                    ' Each drive is searched in its own Try block, so a drive that cannot be read
                    ' is logged and the loop goes on to the next one.
                    Try
                        'hledani adresaru (= kompaktniho disku)
                        files = Directory.GetFiles(drive, "*.cda", SearchOption.TopDirectoryOnly)

                        For Each file In files
                            'procesing files

                            'load track ID from media system
                            songID = "2-|" & file
                            ' A CD track's song id is "2-|" followed by the full `.cda` path, and
                            ' the song is registered under that id.
                            Media.local.AddSong(songID, Nothing, True, Nothing, Nothing)

                            ' `rank` rises once per accepted file, starting at 1, so tracks from
                            ' all drives get consecutive ranks in scan order.
                            If songID <> "" AndAlso songID <> "0" Then
                                rank += 1
                                'add track to actual CD playlist
                                SQL.SQLexecute(Nothing, "INSERT INTO playlist_data (playlist_id, song_id, rank) VALUES ('2', '" & Replace(songID, "'", "''") & "', '" & rank & "')", True)
                            End If
                        Next
                    Catch ex1
                        Log.Add("cLocal.CDcheckAndLoad.drive", ex1.Message, cLog.msgType.exception)
                    End Try
                Next

                ' A rank of 0 means no `.cda` file was found on any drive. In that case clients
                ' are told the disc was ejected, playback switches to playlist 1 if playlist 2 is
                ' active, and `.cda` songs are deleted from the library.
                If rank = 0 Then
                    'no CD
                    _CDavailable = False
                    Clients.broadcast(<event name="onMusicCdEject"></event>)

                    'remove CD from actual playlist
                    If Playlist.id = 2 Then
                        Playlist.Switch_Playlist(1, False, False)
                    End If

                    'remove CD songs from library
                    SQL.SQLexecute(Nothing, "DELETE FROM song WHERE path LIKE '%.cda'", True)

                Else
                    'new CD
                    _CDavailable = True
                    ' A disc was found: clients are notified, and playlist 2 is reloaded if it is
                    ' the active one, so it shows the new tracks.
                    Clients.broadcast(<event name="onMusicCdLoad"></event>)

                    'Load CD playlist (refresh)
                    If Playlist.id = 2 Then
                        Playlist.LoadPlaylist(2)
                    End If
                End If
            End If
            '----------------------------------------------------------------------------

        Catch ex
            Log.Add("cLocal.CDcheckAndLoad", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

#End Region

#Region "Device synchronization"

    ''' <summary>
    ''' Synchronize media data with device
    ''' </summary>
    Public Sub DeviceSynch()
        Dim SQLcon As SQLiteConnection
        Dim SQLtext As String
        Dim XML As XElement
        Dim mediaXML, mediaPath As XElement
        Dim targetPlaylistName As String
        Dim WMP As WMPLib.WindowsMediaPlayer
        Dim targetPlaylist As WMPLib.IWMPPlaylist
        Dim targetPlaylists As WMPLib.IWMPPlaylistArray
        Dim ex, ex1 As Exception
        Dim wmpVersion As String
        Dim wmpVersionInt As Integer

        ' The same playlist name is used for the Windows Media Player playlist and passed to the
        ' external program, so the two must match.
        targetPlaylistName = "IZYPLAYER"
        WMP = New WMPLib.WindowsMediaPlayerClass
        wmpVersionInt = 0

        'wmp version check
        '---------------------------------------------------------------
        '10.0.0.3655 (wp_pmo_061220-1752.070327-1425)
        Try
            wmpVersion = WMP.versionInfo
            ' The major version is the text before the first dot; for example, "10.0.0.3655" gives
            ' 10. If reading it fails, the value stays 0 and is still passed on.
            wmpVersionInt = Convert.ToInt32(wmpVersion.Substring(0, wmpVersion.IndexOf(".")))
        Catch ex
            Log.Add("Local.DeviceSynch", "Selhalo zjištění verze WMP: " & ex.Message, cLog.msgType.critical)
        End Try

        '---------------------------------------------------------------

        'cteni aktualni playlist
        targetPlaylists = WMP.playlistCollection.getByName(targetPlaylistName)

        ' The first existing playlist with the name is reused, or a new one is created. It is then
        ' cleared so that it mirrors only the current list.
        If targetPlaylists.count = 0 Then
            targetPlaylist = WMP.playlistCollection.newPlaylist(targetPlaylistName)
        Else
            targetPlaylist = targetPlaylists.Item(0)
        End If
        targetPlaylist.clear()


        mediaPath = <song>
                        <path>%fullpath%</path>
                    </song>


        ' Each full path is the storage path joined with the song's relative path. Only songs with
        ' status 1 are taken, in `playlist_current` rank order.
        SQLtext = "SELECT storage.path || song.path AS fullpath " & _
                  "FROM playlist_current " & _
                  "LEFT JOIN song ON song.id=playlist_current.song_id " & _
                  "LEFT JOIN storage ON storage.id=song.storage_id " & _
                  "WHERE song.status=1 " & _
                  "ORDER BY playlist_current.rank"
        'ziskani seznamu songu v playlistu
        SQLcon = SQL.NewSQLconnection(Nothing)
        XML = SQL.SQLtoXML(SQLcon, SQLtext, mediaPath.ToString, True, "list", Nothing)
        For Each mediaXML In XML.Elements
            Try
                ' Each item is added in its own Try block, so one bad path is logged without
                ' stopping the rest of the export.
                targetPlaylist.appendItem(WMP.newMedia(mediaXML.Value))
            Catch ex1
                Log.Add("cLocal.DeviceSynch", ex1.Message, cLog.msgType.critical)
            End Try
        Next

        ' Windows Media Player is closed before the external program starts.
        WMP.close()

        'run external program for device synchronization
        Try
            ' The program receives the major version and the playlist name as arguments. If it
            ' cannot be started, the user gets a message box instead of an exception.
            Shell("izyPlayerPortableDevice.exe " & wmpVersionInt & " " & targetPlaylistName, AppWinStyle.NormalFocus)
        Catch ex1
            MsgBox("Synchronizační nástroj se nepodařilo otevřít.")
        End Try
    End Sub


#End Region


End Class
