' Keeps the local song database in step with the files on disk, with licences and with the server,
' and builds XML for the home screen and for autocomplete. Most work runs as SQL through
' SQLoneRow, SQLexecute and SQLtoXML. SQLtoXML is given an XML template whose %name% placeholders
' match the query's column names. All methods share the song table's status column: SongNotFound
' and AutoReleaseDatabase set it to 0, CheckLicensedSongs flips its sign, and xmlStatusesFillIn
' and AutoCompleteTracks treat only status 1 as available. A file on disk is tied to its row by
' joining storage and concatenating storage.path with song.path.
Partial Class cLocal
    Inherits TalviLix.cMediaVirtual

    Public ReadOnly Property CDavailable
        Get
            Return _CDavailable
        End Get
    End Property

    Public Sub SongNotFound(songURL As String)
        Try
            ' The song is found by its full path, which is storage.path followed by song.path.
            ' Double quotes in the URL are doubled because the value sits inside a double-quoted
            ' SQL literal.
            Dim query As String = "SELECT song.id FROM song LEFT JOIN storage ON storage.id=song.storage_id WHERE storage.path || song.path = """ & Replace(songURL, """", """""") & """"
            ' Any failure from here on, including in the calls below, ends in the Catch block and
            ' is only logged.
            Dim songID As String = SQLoneRow(Nothing, query, True).Item("id")
            Dim dbID As Integer = Media.GetDBid(songID, Nothing)
            ' A song whose database number is 2 is deleted outright. Any other song keeps its row,
            ' with status 0.
            If dbID = 2 Then
                SongDelete(songID, False)
            Else
                SetSongStatus(songID, 0, Nothing, True, Nothing)
            End If
            ' A position of 0 means the song is not in the playlist, so the playlist is left
            ' alone.
            Dim pointer As Integer = Playlist.GetPositionOfSongID(songID)
            If pointer <> 0 Then
                Playlist.saveRequired = pointer
                ' Only songs from databases 1 and 5 that sit in the playlist are queued for
                ' download again.
                If dbID = 1 Or dbID = 5 Then
                    DownloadManager.AddSong(songID, "", True, 2, Nothing, True, cDownloader.afterDwlType.none, Nothing)
                End If
            End If
            ' The song ID is logged as critical on the success path too, not only on errors.
            Log.Add("cLocal.SongNotFound", songID, cLog.msgType.critical)
        Catch ex As Exception
            Log.Add("cLocal.SongNotFound", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    ''' <summary>Kontrola, zda hráči nejsou songy, jejichž licence již dobíhá — před zrovna pouštěným songem!</summary>
    Public Sub CheckLicensedSongs()
        ' The sign of status carries the licence state, so the original value survives a round
        ' trip. A song with status -1 whose licence is still valid (now before notafter) goes back
        ' to 1.
        SQLexecute(Nothing, "UPDATE song SET status=-1*status WHERE license_id IN (SELECT id FROM license WHERE datetime('now', 'localtime')<notafter) AND status<0", True)
        ' This runs after the restore above. A song with status 1 whose licence has expired
        ' becomes -1. Status 0 matches neither statement, and songs with no matching licence are
        ' never touched. The comparison is on text, so notafter must use the same format that
        ' datetime() returns.
        SQLexecute(Nothing, "UPDATE song SET status=-1*status WHERE license_id IN (SELECT id FROM license WHERE datetime('now', 'localtime')>notafter) AND status>0", True)
        Log.Add("cLocal.CheckLicensedSongs", "Byla provedena kontrola licencovaných songů.", cLog.msgType.information)
    End Sub
    ''' <summary>Generuje XML pro úvodní stránku</summary>
    ''' <param name="type">last/all/dwl</param>
    Public Function HomeScreenData(Optional ByVal type As String = "all", Optional ByVal sendData As Boolean = False) As XElement
        ' type "all" returns up to 20 rows per list. Any other type returns 1 row for its own list
        ' only, e.g. "dwl" returns just lastdownloaded with one track. An unknown type matches no
        ' list and yields an empty hometracks element.
        Dim rows As Integer = 20
        If type <> "all" Then
            rows = 1
        End If
        ' Each placeholder is filled from the query column of the same name. The cover path is
        ' built in SQL as storage path, album path and \cover.jpg.
        Dim xtrack As XElement = _
            <track>
                <id>%tid%</id>
                <name>%tname%</name>
                <duration>%tduration%</duration>
                <status>%tstatus%</status>
                <last>%last%</last>
                <album>
                    <id>%aid%</id>
                    <name>%aname%</name>
                    <cover>%cover%</cover>
                </album>
                <interpreter>
                    <id>%iid%</id>
                    <name>%iname%</name>
                </interpreter>
            </track>
        Dim listQueries As New Dictionary(Of String, String)
        ' Only songs played at least once (pcount not 0) are included, with at most one row per
        ' album. The inner query keeps the newest rows, and the outer query puts them back in
        ' order from oldest to newest.
        If type = "all" Or type = "last" Then listQueries("lastplayed") = "SELECT * FROM " & _
            "(SELECT song.id as tid, song.name as tname, song.duration as tduration, song.status as tstatus, " & _
            "album.id as aid, album.name as aname, storage.path||album.path||'\cover.jpg' as cover, " & _
            "interpreter.id as iid, interpreter.name as iname, " & _
            "song.lastplayed AS last " & _
            "FROM song " & _
            "LEFT JOIN interpreter ON song.interpreter_id=interpreter.id " & _
            "LEFT JOIN album ON song.album_id=album.id " & _
            "LEFT JOIN storage ON song.storage_id=storage.id " & _
            "WHERE NOT song.pcount=0 " & _
            "GROUP BY album.id " & _
            "ORDER BY song.lastplayed DESC LIMIT " & rows & ") " & _
            "ORDER BY last"
        ' No filter applies here, so every song is a candidate, ranked by lastdownload.
        If type = "all" Or type = "dwl" Then listQueries("lastdownloaded") = "SELECT * FROM " & _
            "(SELECT song.id as tid, song.name as tname, song.duration as tduration, song.status as tstatus, " & _
            "album.id as aid, album.name as aname, storage.path||album.path||'\cover.jpg' as cover, " & _
            "interpreter.id as iid, interpreter.name as iname, " & _
            "song.lastdownload AS last " & _
            "FROM song " & _
            "LEFT JOIN interpreter ON song.interpreter_id=interpreter.id " & _
            "LEFT JOIN album ON song.album_id=album.id " & _
            "LEFT JOIN storage ON song.storage_id=storage.id " & _
            "WHERE 1 " & _
            "ORDER BY song.lastdownload DESC LIMIT " & rows & ") " & _
            "ORDER BY last"
        ' type "rate" also selects this list. The WHERE on song_rate.user_id drops every song the
        ' local user has not rated, even though the join is a LEFT join.
        If type = "all" Or type = "rate" Then listQueries("lastrated") = "SELECT * FROM " & _
            "(SELECT song.id as tid, song.name as tname, song.duration as tduration, song.status as tstatus, " & _
            "album.id as aid, album.name as aname, storage.path||album.path||'\cover.jpg' as cover, " & _
            "interpreter.id as iid, interpreter.name as iname, " & _
            "song_rate.last AS last " & _
            "FROM song " & _
            "LEFT JOIN song_rate ON song.id=song_rate.song_id " & _
            "LEFT JOIN interpreter ON song.interpreter_id=interpreter.id " & _
            "LEFT JOIN album ON song.album_id=album.id " & _
            "LEFT JOIN storage ON song.storage_id=storage.id " & _
            "WHERE song_rate.user_id='" & User.localUserID & "' " & _
            "ORDER BY song_rate.last DESC LIMIT " & rows & ") " & _
            "ORDER BY last"
        Dim xout As New XElement("hometracks", "")
        For Each kvp As KeyValuePair(Of String, String) In listQueries
            ' Each list goes under an element named by its dictionary key, e.g. lastplayed.
            xout.Add(SQLtoXML(Nothing, kvp.Value, xtrack.ToString, True, kvp.Key, Nothing))
        Next
        If sendData Then
            ' Broadcasting to clients is optional. The same element is returned either way.
            Clients.broadcast(<solsatix><responses><%= xout %></responses></solsatix>)
        End If
        Return xout
    End Function
    ''' <summary>Pokud je storage local v databázi příliš velká, tak uvolní písničky tak, aby zase nebyla.</summary>
    ''' <remarks>Zde není třeba monitorování, jestli zde není lokální proces, vlastně monitorovat by se mělo, ale pokud ne, tak to taky nevadí.</remarks>
    Public Sub AutoReleaseDatabase()
        Dim freedCount As Integer = 0
        Dim watch As New System.Diagnostics.Stopwatch
        watch.Start()
        Try
            ' The setting is multiplied by 1024 before the comparison, so a setting of 2048 gives
            ' a limit of 2097152. A missing or non-numeric setting fails here and is only logged.
            Dim limit As Long = CLng(Media.local("storage-limit", Nothing, True)) * 1024
            ' Only available songs (status 1) whose IDs start with 1- or 5- count toward the size.
            Dim size As String = SQLoneRow(Nothing, "SELECT SUM(fsize) AS totalsize FROM song WHERE SUBSTR(id,1,2) IN ('1-','5-') AND status=1", True)("totalsize")
            If size > limit Then
                Dim xsong As XElement = <song>%sngpath%</song>
                ' dwlbefore is the number of minutes since download. Songs downloaded 60 minutes
                ' ago or less are never candidates, and neither are songs in playlist_current or
                ' in playlists with an ID below 6. (dwlbefore < 720) is 0 for songs downloaded 12
                ' hours ago or more, so those sort first. For example, a song downloaded 2 days
                ' ago comes before one downloaded 90 minutes ago, and ties go to the least
                ' recently played. At most 25 songs are released per run, and the total size is
                ' not checked again afterwards.
                Dim xml As XElement = SQLtoXML(Nothing, "SELECT storage.path || s.path AS sngpath, round((julianday('now')-julianday(s.lastdownload))*1440) AS dwlbefore FROM song AS s LEFT JOIN storage ON storage.id=s.storage_id WHERE SUBSTR(s.id,1,2) IN ('1-', '5-') AND s.status=1 AND dwlbefore>60 AND s.id NOT IN ( SELECT song_id FROM playlist_current UNION SELECT song_id FROM playlist_data WHERE playlist_id < 6 ) ORDER BY (dwlbefore < 720), s.lastplayed LIMIT 25", xsong.ToString, True, "data", Nothing)
                For Each x As XElement In xml.Elements
                    Try
                        Dim freed As Boolean = False
                        ' A file that is already gone counts as freed, so its row is still reset.
                        ' A file that cannot be deleted keeps its status.
                        If IO.File.Exists(x.Value) Then
                            Try
                                IO.File.Delete(x.Value)
                                freed = True
                            Catch e As Exception
                                freed = False
                            End Try
                        Else
                            freed = True
                        End If
                        If freed Then
                            ' Both sides are lowercased, so the path match ignores case. Every row
                            ' with that path is set to 0.
                            SQLexecute(Nothing, "UPDATE song SET status=0 WHERE id IN ( SELECT song.id FROM song LEFT JOIN storage ON storage.id=song.storage_id WHERE LOWER(storage.path||song.path)=""" & x.Value.ToLower & """ )", True)
                            freedCount += 1
                        End If
                    Catch ex As Exception
                        ' A failure on one song is logged, and the loop moves on to the next.
                        Log.Add("cLocal.AutoReleaseDatabase.For", ex.Message & ": " & x.Value, cLog.msgType.critical)
                    End Try
                Next
            End If
        Catch ex As Exception
            Log.Add("cLocal.AutoReleaseDatabase", ex.Message, cLog.msgType.critical)
        End Try
        ' This is logged on every run, even after an error. For example, 1234 ms shows as 1.23s.
        Log.Add("cLocal.AutoReleaseDatabase", "[ " & freedCount & " tracks -> " & Math.Round(watch.ElapsedMilliseconds / 1000, 2) & "s ]", cLog.msgType.information)
    End Sub
    ''' <summary>
    ''' Hromadná oprava statusů souboru z cesty od items od "cmd" až do "id".
    ''' </summary>
    ''' <param name="xmlElementsPath">Předpis pro cestu až k items. Pouze prvky musí být u items.</param>
    ''' <param name="rewriteStatus">Pokud je True, tak je status přepsán "to je, nebo není". Pokud je False, tak je zachován stará hodnota, jen se nastaví na "1", pokud je item dostupný a ten se nenastavuje na 0, pokud je nedostupný.</param>
    Public Sub xmlStatusesFillIn(ByVal xmlElementsPath As XElement, _
                                 Optional ByVal rewriteStatus As Boolean = True)
        Try
            Dim state As String = ""
            Dim itemsIN As String = ""
            'posbírat query pro verifikaci statusů
            For Each itm As XElement In xmlElementsPath.Elements
                ' The direct children of xmlElementsPath are the items. Their id values are
                ' collected into a quoted IN list, with apostrophes doubled.
                itemsIN &= IIf(itemsIN = "", "", ",") & "'" & Replace(itm.<id>.Value, "'", "''") & "'"
            Next
            ' With no items, nothing is queried and the XML is left unchanged.
            If itemsIN <> "" Then
                Dim foundIDs As New List(Of String)
                'najít všechny platné ID
                For Each itm As XElement In SQLtoXML(Nothing, "SELECT id FROM song WHERE status=1 AND id IN(" & itemsIN & ")", "<id>%id%</id>", True, "data", Nothing).Elements
                    foundIDs.Add(itm.Value)
                Next
                'zapsat nové status hodnoty do xml
                For Each itm As XElement In xmlElementsPath.Elements
                    If rewriteStatus Then 'hromadné ověření statusů a následná korekce XML
                        ' With rewriteStatus set, every item gets 1 or 0.
                        state = IIf(foundIDs.Contains(itm.<id>.Value), "1", "0")
                    Else
                        If foundIDs.Contains(itm.<id>.Value) Then
                            state = "1"
                        Else
                            ' Otherwise an unavailable item keeps its existing status, or gets 0
                            ' if it has none. For example, status -1 stays -1 here but would
                            ' become 0 with rewriteStatus set.
                            state = IIf(itm.<status>.Value = "", "0", itm.<status>.Value)
                        End If
                    End If
                    GlobalModule.xmlValue(itm, "status", state)
                Next
            End If
        Catch ex As Exception
            Log.Add("", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    ''' <summary>Vrátí XML s doplňováním písniček nebo autorů.</summary>
    Public Function AutoCompleteInterpreters(ByVal query As String, ByVal offset As Integer, ByVal limit As Integer, Optional ByRef total As String = Nothing) As XElement
        Dim xlst As XElement = _
            <interpreter>
                <id>%id%</id>
                <interpreterid>%id%</interpreterid>
                <albumid>0</albumid>
                <label>%name%</label>
                <type>interpreter</type>
            </interpreter>
        Try
            ' offset is a page number. With offset 2 and limit 10 the clause is LIMIT 20,10, which
            ' returns rows 21 to 30. The query text goes through GetTXTid and is matched as a
            ' substring of txtid. On error the method returns Nothing.
            Return SQLtoXML(Nothing, _
                            "SELECT id, name FROM interpreter " & _
                            "WHERE txtid LIKE('%" & Replace(GetTXTid(query), "'", "''") & "%') " & _
                            "ORDER BY name LIMIT " & limit * offset & "," & limit, _
                            xlst.ToString, True, "autocomplete", total)
        Catch ex As Exception
            Log.Add("cLocal.AutoCompleteInterpreters", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function
    ''' <summary>Vrátí XML s doplňováním písniček nebo autorů.</summary>
    Public Function AutoCompleteTracks(ByVal query As String, ByVal offset As Integer, ByVal limit As Integer, Optional ByRef total As String = Nothing, Optional onlyRated As Boolean = False) As XElement
        ' INNER keeps only songs the local user has rated. LEFT keeps all songs, with an empty
        ' rate for unrated ones.
        Dim rateJoiner As String = IIf(onlyRated, "INNER", "LEFT")
        Dim orderByRate As String = IIf(onlyRated, ", song_rate.rate DESC", "")
        Dim xlst As XElement = _
           <track>
               <id>%id%</id>
               <name>%name%</name>
               <interpreter_id>%interpreter_id%</interpreter_id>
               <interpreter>%iname%</interpreter>
               <album_id>%album_id%</album_id>
               <urate>%rate%</urate>
               <tcount>%pcount%</tcount>
           </track>
        Try
            ' Only available songs (status 1) are returned. Ordering puts an exact txtid match
            ' first, then, when onlyRated is set, higher ratings, then higher play counts, then
            ' txtid prefix matches. Paging works as in AutoCompleteInterpreters.
            Return SQLtoXML(Nothing, _
                            "SELECT song.id, song.name, song.album_id, song.interpreter_id, song.pcount, interpreter.name as iname, song_rate.rate " & _
                            "FROM song " & _
                            "LEFT JOIN interpreter ON interpreter.id=song.interpreter_id " & _
                            rateJoiner & " JOIN song_rate ON song_rate.song_id=song.id AND song_rate.user_id=" & User.localUserID & " " & _
                            "WHERE song.status=1 AND song.txtid LIKE('%" & Replace(GetTXTid(query), "'", "''") & "%') " & _
                            "ORDER BY (song.txtid='" & Replace(GetTXTid(query), "'", "''") & "') DESC" & _
                            orderByRate & ", song.pcount DESC, song.txtid LIKE('" & Replace(GetTXTid(query), "'", "''") & "%') DESC LIMIT " & limit * offset & "," & limit, _
                            xlst.ToString, True, "autocomplete", total)

        Catch ex As Exception
            Log.Add("cLocal.AutoCompleteTracks", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function
    ''' <summary>Hledá v databázi nezařazené songy. Ty si pak vyžádá ze serveru a pokud jsou, tak je označí za vyřešené. Prostě tam někde ještě chybějí info o nich v DB, takže se do nich obluje loop...</summary>
    Public Sub SendUnsortedSongs()
        ' The EXCEPT removes 2- songs whose lastcheck is set, so only songs never confirmed by the
        ' server remain. The longest 15 are sent per run.
        Dim query As String = "SELECT s.*, interpreter.name AS iname, album.name AS aname " & _
                            "FROM (SELECT id, name, duration, fsize, interpreter_id, album_id FROM song WHERE SUBSTR(id,1,2)='2-' EXCEPT SELECT id, name, duration, fsize, interpreter_id, album_id FROM song WHERE SUBSTR(id,1,2)='2-' AND lastcheck) AS s " & _
                            "LEFT JOIN interpreter ON interpreter.id=s.interpreter_id " & _
                            "LEFT JOIN album ON album.id=s.album_id " & _
                            "ORDER BY duration DESC LIMIT 15"
        Dim xtrack As XElement = _
            <unsorted>
                <id>%id%</id>
                <track>%name%</track>
                <interpreter>%iname%</interpreter>
                <album>%aname%</album>
                <duration>%duration%</duration>
                <fsize>%fsize%</fsize>
            </unsorted>
        Try
            Dim xlst As XElement = SQLtoXML(Nothing, query, xtrack.ToString, True, "data", Nothing)
            ' Nothing is sent when there are no such songs.
            If xlst.Elements.Count > 0 Then
                Dim response As XElement = User.ServerAction("unsorted", xlst, 3, 0, 0, Nothing)
                ' The songs are stamped with lastcheck only when the server answers with code 0,
                ' which takes them out of later runs. Any other answer leaves them to be sent
                ' again next time.
                If response.<status>.<code>.Value = "0" Then
                    Dim whereIN As String = ""
                    For Each itm As XElement In xlst.Elements
                        whereIN &= IIf(whereIN = "", "", ",") & "'" & Replace(itm.<id>.Value, "'", "''") & "'"
                    Next
                    ' The IDs are quoted with apostrophes doubled, in the same way as in
                    ' xmlStatusesFillIn.
                    SQLexecute(Nothing, "UPDATE song SET lastcheck=datetime('now') WHERE id IN(" & whereIN & ")", True)
                End If
            End If
            ' The count is logged even when it is zero or the server refused.
            Log.Add("cLocal.SendUnsortedSongs", xlst.Elements.Count & " unserted items sended", cLog.msgType.information)
        Catch ex As Exception
            Log.Add("cLocal.SendUnsortedSongs", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
End Class
