' Records song plays and user ratings in the local SQLite database and syncs them with the server.
' SongPlayed counts a play, works out a destination code from the current playlist and sends it
' through _SendToServerOrCacheIt, which writes the play to tmp_played when the server does not
' answer with code "0". SongPlayed_SendCachedData later sends all cached plays in one batch and
' deletes them on success. SongScore stores a rate or tags in song_rate, sends every row changed
' since the user's lastrate and merges the rates the server returns. The first local write in
' SongPlayed and in SongScore is made under LocaldataLock.
Partial Class cLocal
    Inherits cMediaVirtual


    Public Sub SongPlayed(ByVal SongID As String)
        'global "xml" namespace
        Dim xns As XNamespace = XNamespace.Get("")
        Dim s_destination As XName = xns.GetName("destination")
        Dim s_data As XName = xns.GetName("data")
        Dim s_played As XName = xns.GetName("played")
        Dim s_duration As XName = xns.GetName("duration")

        ' IDs without a dash are ignored without any logging; the dash is what later becomes the
        ' colon separator in the string sent to the server.
        If SongID.IndexOf("-") = -1 Then Exit Sub

        Try
            SyncLock LocaldataLock

                Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                ' Both the play count and lastplayed change before any server call, so they count
                ' the play even when sending fails.
                SQL.SQLexecute(sqlc, "UPDATE song SET lastplayed=datetime('now'), pcount=pcount+1 WHERE id='" & SqlText(SongID) & "'")

            End SyncLock

            ' Destination and duration are read from Player.song rather than looked up by SongID,
            ' so the values describe whatever song the player holds now.
            Dim destination As String = Player.song.Elements(s_destination).Value

            ' Only destination "1" is remapped by playlist; any other value is sent as it came.
            If destination = "1" Then 'if song is my own
                'check if playlist is MyPlaylist collab playlist?
                'if so pass it to destination too
                Select Case Playlist.id
                    Case 2 'myPlaylist.collab
                        destination = "12"

                    Case 3 'myPlaylist.wish
                        destination = "13"

                    Case 4 'myPlaylist.friends
                        destination = "14"

                    Case 5 'virtual playlist
                        ' For playlist 5 the local setting alone chooses between "10" and "15".
                        If Media.local("playlist-virtual5-noizy") = "1" Then
                            destination = "10"
                        Else
                            destination = "15"
                        End If

                    Case Else
                        ' For any other playlist, "1" is kept when the playlist is the user's own,
                        ' otherwise "10" is used.
                        If Playlist.playlistIsMine Then destination = "1" Else destination = "10"

                End Select
            End If

            'create played xml node
            Dim data As New XElement(s_data)
            ' Every dash becomes a colon and a fixed 0 is inserted, e.g. SongID "1-42" with
            ' destination "12" gives "1:42:0:12". If the send fails, the INSERT caches the dashed
            ' ID and destination in tmp_played for SongPlayed_SendCachedData.
            data.Add(New XElement(s_played, SongID.Replace("-", ":") & ":0:" & destination))

            'send it to server
            _SendToServerOrCacheIt("played", data,
                                   "INSERT INTO tmp_played (song_id,destination,pdate) VALUES ('" & SqlText(SongID) & "','" & destination & "', datetime('now'))")

            ' This test reads the destination from the song again, so a playlist remap above does
            ' not affect whether the duration is checked.
            If Player.song.Elements(s_destination).Value = "0" Or Player.song.Elements(s_destination).Value = "1" Then
                ' The stored duration is corrected only when it differs by more than 3, e.g.
                ' stored 200 and player 204.6 gives 4.6, so 205 is written.
                If Math.Abs(Player.duration - Player.song.Elements(s_duration).Value) > 3 Then
                    'update song duration
                    If Math.Round(Player.duration) > 0 Then
                        Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                        ' lastcheck is cleared together with the new duration.
                        SQL.SQLexecute(sqlc, "UPDATE song SET duration='" & Math.Round(Player.duration) & "', lastcheck=NULL WHERE id='" & SqlText(SongID) & "'")
                        Log.Add("cLocal.SongPlayed", "New song duration: " & Math.Round(Player.duration), cLog.msgType.information)

                        ' Only IDs starting with "1-" or "5-" report the correction to the server
                        ' log.
                        If Mid(SongID, 1, 2) = "1-" Or Mid(SongID, 1, 2) = "5-" Then
                            TalviLix.User.ServerLog(cUser.logType.durationCorrection, SongID & "|" & Math.Round(Player.duration))
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure is logged and swallowed; if it happens before the send, the play is
            ' neither sent nor cached.
            Log.Add("cLocal.SongPlayed", ex.Message, cLog.msgType.critical)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the server reply, or Nothing when offline or when the call throws. code starts as
    ''' "-1", so any path that gets no "0" from the server runs cacheSQLquery instead of
    ''' serverSuccessSQLquery; either query may be Nothing to skip that step.
    ''' </summary>
    Private Function _SendToServerOrCacheIt(ByVal serverActionName As String, ByVal serverActionData As XElement, Optional ByVal cacheSQLquery As String = Nothing, Optional ByVal serverSuccessSQLquery As String = Nothing, Optional ByVal userID As Integer = 0) As XElement
        Dim s_status As XName
        Dim s_code As XName
        Dim ret As XElement = Nothing

        Try
            'set XML namespace
            Dim xns As XNamespace = XNamespace.Get("")
            s_status = xns.GetName("status")
            s_code = xns.GetName("code")

            Dim code As String = "-1"

            'Try to send data to server
            If User.OnlineMode Then
                Try
                    ret = User.ServerAction(serverActionName, serverActionData, 3, 0, userID)
                    ' A reply without a status code, or with any code other than "0", is handled
                    ' as a failure.
                    code = ret.Elements(s_status).Elements(s_code).Value
                Catch ex As Exception
                    Log.Add("cLocal._SendToServerOrCacheIt-ServerAction", serverActionName & ": " & ex.Message, cLog.msgType.critical)
                End Try
            End If

            If code = "0" Then 'OK, i can remove saved db entry
                'SQL delete or update
                If Not serverSuccessSQLquery Is Nothing Then
                    Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                    SQL.SQLexecute(sqlc, serverSuccessSQLquery)
                End If
            Else
                If Not cacheSQLquery Is Nothing Then
                    Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                    SQL.SQLexecute(sqlc, cacheSQLquery)
                End If
            End If

        Catch ex As Exception
            Log.Add("cLocal._SendToServerOrCacheIt", serverActionName & ": " & ex.Message, cLog.msgType.critical)
        End Try

        ' ret can be a reply whose code was not "0", so callers must check the reply themselves.
        Return ret
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal, e.g. O'Brien becomes
    ''' O''Brien; Nothing is returned unchanged.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

#Region "score"
    ''' <summary>
    ''' Runs in two stages: an optional local store of rate and tags for SongID, then, for a
    ''' non-zero userID with ServerEnabled, a two-way sync with the server. rate -99 and tags
    ''' Nothing mean "leave unchanged".
    ''' </summary>
    Sub SongScore(ByVal userID As Integer, Optional ByVal SongID As String = Nothing, Optional ByVal rate As Integer = -99, Optional ByVal tags As String = Nothing, Optional ByVal ServerEnabled As Boolean = True, Optional ByVal sendNonUserRate As Boolean = False, Optional ByVal initSend As Boolean = False)
        Dim anonymousRatesWhere As String 'query clause for searching localy stored xsong_score data

        'set XML namespace
        Dim xns As XNamespace = XNamespace.Get("")
        Dim s_id As XName = xns.GetName("id")
        Dim s_rate As XName = xns.GetName("rate")
        Dim s_score As XName = xns.GetName("score")
        Dim s_song As XName = xns.GetName("song")
        Dim s_before As XName = xns.GetName("before")
        Dim s_tags As XName = xns.GetName("tags")
        Dim s_data As XName = xns.GetName("data")
        Dim s_updated As XName = xns.GetName("updated")

        ' Anonymous rates are user 0 rows for songs this user has not rated yet, so the user's own
        ' rating always wins over a rate given before logon.
        anonymousRatesWhere = "user_id=0 AND song_id NOT IN( SELECT song_id FROM song_rate WHERE user_id='" & userID & "' )"

        Try
            If SongID Is Nothing = False Then
                If SongID.IndexOf("-") = -1 Then Exit Sub
                If rate <> -99 Or tags Is Nothing = False Then
                    'Store data localy 
                    SyncLock LocaldataLock

                        Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                        ' With rate -99 the SET keeps "rate=rate", and tags are changed only when
                        ' given. When the UPDATE returns 0, a new row is inserted with rate 0 and
                        ' empty tags standing in for the missing values.
                        If SQL.SQLexecute(sqlc, "UPDATE song_rate SET rate=" & IIf(rate = -99, "rate", "'" & rate & "'") & IIf(tags Is Nothing, "", ", tags='" & SqlText(tags) & "'") & ", last=datetime('now') WHERE user_id='" & userID & "' AND song_id='" & SqlText(SongID) & "'", False) = 0 Then
                            SQL.SQLexecute(sqlc, "INSERT INTO song_rate (user_id,song_id,rate,tags,last) VALUES ('" & userID & "','" & SqlText(SongID) & "','" & IIf(rate = -99, 0, rate) & "','" & IIf(tags Is Nothing, "", SqlText(tags)) & "',datetime('now'))", False)
                        End If

                    End SyncLock

                    ' Keeps the player's copy in step when the rated song is the one playing.
                    If SongID = Player.song.Elements(s_id).Value Then 'update current song player data
                        If rate <> -99 Then
                            Player.song.Elements(s_rate).Value = rate
                        End If
                        If tags Is Nothing = False Then
                            Player.song.Elements(s_tags).Value = tags
                        End If
                    End If
                    HomeScreenData("rate", True)
                End If
            End If

            ' For an Integer this compares with 0, so the anonymous user 0 never syncs with the
            ' server.
            If userID <> Nothing Then
                If ServerEnabled Then
                    'Send to server
                    'get lastrate from localdb
                    Dim sqlc As Data.SQLite.SQLiteConnection = Nothing
                    ' lastratemin is the number of whole minutes since lastrate.
                    Dim lastrate As Dictionary(Of String, String) = SQL.SQLoneRow(sqlc, "SELECT datetime(lastrate) AS lastrate, round((julianday('now')-julianday(lastrate))*1440) as lastratemin FROM user WHERE id='" & userID & "'")

                    'send all rates after lastrate
                    'server will return rate changes at first call.

                    'create xml
                    Dim changedRates As XElement
                    Dim scoreTemplate As New XElement(s_score)
                    scoreTemplate.Add(New XElement(s_song, "%song_id%"))
                    scoreTemplate.Add(New XElement(s_before, "%rlast%"))
                    scoreTemplate.Add(New XElement(s_rate, "%rate%"))
                    scoreTemplate.Add(New XElement(s_tags, "%tags%"))

                    ' The normal pass sends the user's rows changed after lastrate; the anonymous
                    ' pass sends every row matching anonymousRatesWhere, whatever its age.
                    changedRates = SQL.SQLtoXML(Nothing, "SELECT song_id, rate, tags, round((julianday('now')-julianday(last))*1440) AS rlast FROM song_rate WHERE " & IIf(sendNonUserRate, anonymousRatesWhere, "user_id='" & userID & "'" & " AND last>datetime('" & lastrate("lastrate") & "')"),
                                           scoreTemplate.ToString, True, "scores")

                    'changedRates condition is correction of local score data after, for example clear local tables without cache local score data removing
                    Dim score As String = ""
                    For Each row As XElement In changedRates.Elements
                        ' Each row becomes song:minutesAgo:rate:tags with the song dash turned
                        ' into a colon, e.g. "1-42", 15, 4, "rock" gives "1:42:15:4:rock"; rows
                        ' are joined with "|".
                        score = score & IIf(score = "", "", "|") & row.Elements(s_song).Value.Replace("-", ":") & ":" & row.Elements(s_before).Value & ":" & row.Elements(s_rate).Value & ":" & row.Elements(s_tags).Value
                    Next

                    ' initSend forces a call even with nothing to send, so the server can still
                    ' return changes made elsewhere.
                    If score <> "" Or initSend = True Then
                        Dim data As New XElement(s_data)
                        ' A lastrate of "0" is sent as -1; otherwise the minutes since the last
                        ' sync are sent.
                        data.Add(New XElement(s_updated, IIf(lastrate("lastrate") = "0", "-1", lastrate("lastratemin"))))
                        data.Add(New XElement(s_score, score))
                        ' No cache query is given, because unsent rates stay in song_rate.
                        ' lastrate only moves forward on code "0", so rows newer than it are
                        ' picked up again on the next call. Sent anonymous rates move to userID
                        ' only then too.
                        Dim reply As XElement = _SendToServerOrCacheIt("score", data, Nothing,
                                                                      "UPDATE user SET lastrate=datetime('now') WHERE id='" & userID & "'" & IIf(sendNonUserRate, "; UPDATE song_rate SET user_id='" & userID & "' WHERE " & anonymousRatesWhere, ""), userID)

                        If reply Is Nothing = False Then
                            If reply.Elements(s_score).Value <> "" Then
                                'convert returned string to match with my local score table
                                Dim insertRows As String = ""
                                Dim rowCount As Integer = 0
                                Dim insertPrefix As String = "INSERT OR REPLACE INTO song_rate (user_id, song_id, rate, tags, last) "

                                Dim entry As String
                                Dim parts As String()

                                ' Each returned entry is song1:song2:minutesAgo:rate:tags, e.g.
                                ' "1:42:30:5:jazz" becomes song "1-42", rate 5, tags "jazz" and
                                ' last set to 30 minutes before now. INSERT OR REPLACE makes the
                                ' server's value overwrite a local row for the same key.
                                For Each entry In reply.Elements(s_score).Value.Split("|")
                                    Try
                                        parts = entry.Split(":")        'score1: song1:song2:rminago:rate:tags
                                        ' A malformed entry, such as one with fewer than five
                                        ' parts or non-numeric minutes, throws before insertRows
                                        ' changes, so it is logged and skipped while the rest are
                                        ' still taken.
                                        insertRows = insertRows & IIf(insertRows = "", "", " UNION ALL") & " SELECT '" & userID & "', '" & SqlText(parts(0)) & "-" & SqlText(parts(1)) & "', '" & SqlText(parts(3)) & "', '" & SqlText(parts(4)) & "', datetime('now', '-" & Convert.ToInt32(parts(2)) & " minute')"
                                        ' insertRows and rowCount go to SQL.InsertDataToDB after
                                        ' every entry with 250, and once more after the loop with
                                        ' 0, so the rows still held in insertRows are passed on at
                                        ' the end.
                                        SQL.InsertDataToDB(insertPrefix, insertRows, rowCount, 250)
                                    Catch ex As Exception
                                        Log.Add("cLocal.SongScore.scoreIn", "(" & entry & ") " & ex.Message, cLog.msgType.critical)
                                    End Try
                                Next
                                SQL.InsertDataToDB(insertPrefix, insertRows, rowCount, 0)
                            End If
                        End If
                    End If

                    ' The recursive call sends the anonymous rates, and only once the server has
                    ' taken them are they moved to userID, because after the move they no longer
                    ' match anonymousRatesWhere and would never be sent. The call passes sendNonUserRate
                    ' True, so it skips this block and does not recurse again.
                    If sendNonUserRate = False Then 'if userScore data comes from server! after all user score data has synchronized i can transfer sendNonUserRate rates (those wich i reecieved before logon) to correct user_id. This is done here only for optimization
                        ' initSend is left False here, so this call only contacts the server when
                        ' anonymous rows exist.
                        SongScore(userID, , , , True, True)
                    End If

                End If
            End If
        Catch ex As Exception
            ' Errors are only logged, so a failure in the first stage also skips the server sync.
            Log.Add("cLocal.SongScore", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends all cached plays in one "played" call and deletes them only when the server answers
    ''' with code "0".
    ''' </summary>
    Sub SongPlayed_SendCachedData()
        'Send stored played info to server.
        'i expect that played rows on "tmp_played" are 100% not sent to server
        'set XML namespace
        Dim xns As XNamespace = XNamespace.Get("")
        Dim s_data As XName = xns.GetName("data")
        Dim s_song As XName = xns.GetName("song")
        Dim s_destination As XName = xns.GetName("destination")
        Dim s_before As XName = xns.GetName("before")
        Dim s_status As XName = xns.GetName("status")
        Dim s_played As XName = xns.GetName("played")
        Dim s_code As XName = xns.GetName("code")


        Try
            ' Placeholders are named after the query columns, so each tmp_played row becomes one
            ' data element.
            Dim rowTemplate As New XElement(s_data)
            rowTemplate.Add(New XElement(s_song, "%song_id%"))
            rowTemplate.Add(New XElement(s_destination, "%destination%"))
            rowTemplate.Add(New XElement(s_before, "%pdate%"))

            ' Only the rows read here are deleted below, so plays cached meanwhile stay.
            Dim lastRow As Long = CLng(SQL.SQLoneRow(Nothing, "SELECT MAX(rowid) AS lastrow FROM tmp_played", True)("lastrow"))
            ' pdate is turned into whole minutes before now, so the server gets an age instead of
            ' a timestamp.
            Dim cachedPlays As XElement = SQL.SQLtoXML(SQL.NewSQLconnection, "SELECT song_id, destination, round((julianday('now')-julianday(pdate))*1440) AS pdate FROM tmp_played WHERE rowid<=@lastrow", rowTemplate.ToString, True, "data", Nothing, {New Data.SQLite.SQLiteParameter("@lastrow", lastRow)})

            Dim played As String = String.Empty
            For Each row As XElement In cachedPlays.Elements
                ' e.g. song "1-42" played 90 minutes ago with destination "12" gives "1:42:90:12".
                ' Here the age takes the place of the fixed 0 used by SongPlayed.
                played = played & IIf(played = "", "", "|") & row.Elements(s_song).Value.Replace("-", ":") & ":" & row.Elements(s_before).Value & ":" & row.Elements(s_destination).Value
            Next

            ' With no cached rows, the server is not called.
            If played.Length > 0 Then
                Try
                    ' Unlike _SendToServerOrCacheIt, this call does not check User.OnlineMode; a
                    ' failure is logged and the rows stay for the next attempt.
                    Dim reply As XElement = User.ServerAction("played", New XElement(s_data, New XElement(s_played, played)), 3, 0)
                    ' Any code other than "0" keeps the rows, so they are sent again on the next
                    ' call.
                    If reply.Elements(s_status).Elements(s_code).Value = "0" Then
                        Dim sqlc As Data.SQLite.SQLiteConnection = SQL.NewSQLconnection
                        SQL.SQLexecute(sqlc, "DELETE FROM tmp_played WHERE rowid<=@lastrow", True, {New Data.SQLite.SQLiteParameter("@lastrow", lastRow)})
                    End If
                Catch ex As Exception
                    Log.Add("cLocal.SongPlayed_SendCachedData.ServerAction", ex.Message, cLog.msgType.exception)
                End Try
            End If

        Catch ex As Exception
            Log.Add("cLocal.SongPlayed_SendCachedData", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    ''' <summary>
    ''' Always returns an empty string, whatever DataID and request hold.
    ''' </summary>
    Overrides Function SampleDataUrl(ByVal DataID As String, ByVal request As cRequest, Optional ByRef xml As XElement = Nothing) As String
        Return String.Empty
    End Function
#End Region

End Class
