Imports System.Threading

''' <summary>
''' Keeps playlists in the local SQLite tables playlist and playlist_data, copies the working list
''' in playlist_current into them, and exchanges shared playlists with the server through
''' User.ServerAction. The sign of synch_in is the incoming-synch switch: positive means on,
''' negative means off, and its absolute value is the server id.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cPlaylists
    ''' <summary>
    ''' Shared by every method here: it keeps a local INSERT and its MAX(id) read together, and
    ''' makes the busy-flag check and set in SynchIn and SynchOut one atomic step.
    ''' </summary>
    Private dataLock As New Object
    ''' <summary>
    ''' True while a SynchIn pass runs. It is cleared outside the lock at the end of the pass.
    ''' </summary>
    Private SynchInIamBusy As Boolean = False
    Private SynchOutIamBusy As Boolean = False
    ''' <summary>
    ''' A SynchIn call that arrives during a run stores its forced value here. The running pass
    ''' repeats once only if the latest such caller passed True, so a later unforced call cancels an
    ''' earlier forced request.
    ''' </summary>
    Private SynchInRepeatIt As Boolean = False
    Private SynchOutRepeatIt As Boolean = False

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal, for example O'Brien
    ''' becomes O''Brien. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Sub SaveCurrentPlaylist()

        Try
            ' Ids of 0 or below mean no saved playlist is open, and then nothing is written. The
            ' batch replaces the stored songs with playlist_current, keeping rank, and bumps
            ' edited. The new edited value no longer equals synch_out_stamp, which is what makes
            ' SynchOut pick the playlist up.
            If Playlist.id > 0 Then
                Dim sql As String = "DELETE FROM playlist_data WHERE playlist_id=" & Playlist.id &
                    ";INSERT INTO playlist_data (playlist_id, song_id, rank) SELECT " &
                                    Playlist.id & ", song_id, rank FROM playlist_current;" &
                                    "UPDATE playlist SET edited=datetime('now'), count='" & Playlist.count & "', duration='" & Playlist.duration & "' WHERE id=" & Playlist.id
                SyncLock dataLock
                    Dim conn As SQLite.SQLiteConnection = NewSQLconnection()
                    SQLexecute(conn, sql)
                End SyncLock
                ' Reached only when the SQL did not throw, so after a failure saveRequired keeps
                ' its old value.
                Playlist.saveRequired = 0

                ' Runs the push on a new thread so the caller does not wait for the server.
                ' Passing True means a push already running will repeat once and include this
                ' change.
                SynchOutAsynch(True)
            End If
        Catch ex As Exception
            Log.Add("cPlaylists.SaveCurrentPlaylist", ex.Message, cLog.msgType.critical)
        End Try
    End Sub


    ''' <summary>
    ''' Creates a new playlist row with the current count and duration, copies playlist_current into
    ''' it, and returns the new id. It returns -1 if anything throws before the id is known.
    ''' </summary>
    Public Function SaveCurrentPlaylistAs(ByVal playlistName As String, ByVal userID As Integer, Optional ByVal publicPls As String = "0") As Integer
        Dim SQLconnect As SQLite.SQLiteConnection
        Dim sql As String
        Dim returnedID As Integer = -1

        Try
            SQLconnect = NewSQLconnection()
            ' SQLconnect goes in ByRef, so the connection used for the insert is reused for the
            ' song copy below.
            returnedID = _createPlaylist(playlistName, userID, Playlist.count, Playlist.duration, "0", publicPls, SQLconnect, False)

            SyncLock dataLock
                If returnedID > 0 Then
                    sql = "INSERT INTO playlist_data (playlist_id, song_id, rank) SELECT " & returnedID & ", song_id, rank FROM playlist_current"
                    SQLexecute(SQLconnect, sql)
                End If
            End SyncLock
            Playlist.saveRequired = 0

            ' Clients are told which id now holds the saved copy; this step is skipped if an
            ' exception jumped to the Catch.
            Clients.broadcast(<event name="onPlaylistReady">
                                      <id><%= returnedID %></id>
                                  </event>)
        Catch ex As Exception
            Log.Add("cPlaylists.SaveCurrentPlaylistAs", ex.Message, cLog.msgType.critical)
        End Try

        Return returnedID
    End Function

    ''' <summary>
    ''' Creates an empty playlist (count 0, duration 0). SynchID becomes its synch_in value and
    ''' pubPls its public flag. It returns -1 on any exception.
    ''' </summary>
    Public Function CreateNew(ByVal playlistName As String, ByVal userID As Integer, Optional ByVal SynchID As String = "0", Optional ByVal pubPls As String = "0") As Integer
        Dim returnedID As Integer = -1
        Try
            returnedID = _createPlaylist(playlistName, userID, 0, 0, SynchID, pubPls)
        Catch ex As Exception
            Log.Add("cPlaylists.CreateNew", ex.Message, cLog.msgType.critical)
        End Try

        Return returnedID
    End Function

    ''' <summary>
    ''' Inserts the playlist row and returns its id. Both synch stamps start as '0000-00-00
    ''' 00:00:00', so edited never equals synch_out_stamp at first, and a public playlist is
    ''' therefore always pending for SynchOut.
    ''' </summary>
    Private Function _createPlaylist(ByVal name As String, ByVal userID As Integer, Optional ByVal count As Integer = 0,
                                    Optional ByVal duration As Integer = 0, Optional ByVal synchInID As String = "0", Optional ByVal publicPls As String = "0",
                                    Optional ByRef SQLconnect As SQLite.SQLiteConnection = Nothing, Optional CloseSQLconnect As Boolean = True) As Integer
        Dim newPlsID As Integer

        ' Because the parameter is ByRef, a connection created here is also visible to the caller.
        If SQLconnect Is Nothing Then SQLconnect = NewSQLconnection()
        SyncLock dataLock
            SQLexecute(SQLconnect, "INSERT INTO playlist (name,created,edited,count,duration,public,user_id,synch_out_stamp,synch_in_stamp,synch_in) " &
                       "VALUES ('" & SqlText(name) & "', datetime('now'), datetime('now'), '" & count & "', '" & duration & "', '" & publicPls & "', '" & userID & "', '0000-00-00 00:00:00', '0000-00-00 00:00:00', '" & synchInID & "')", False)
            ' The new id is read as MAX(id) inside the same lock as the INSERT, so no other insert
            ' from this class can land between the two statements.
            newPlsID = Convert.ToInt64(SQLoneRow(SQLconnect, "SELECT MAX(id) as maxid FROM playlist", False)("maxid"))
        End SyncLock

        ' A non-"0" public flag pushes just this playlist to the server at once, on the calling
        ' thread.
        If publicPls <> "0" Then SynchOut(True, newPlsID)

        Clients.broadcast(<event name="onPlaylistCreate">
                                  <id><%= newPlsID %></id>
                                  <name><%= name %></name>
                                  <synchid><%= synchInID %></synchid>
                                  <public><%= publicPls %></public>
                              </event>)

        Return newPlsID
    End Function

    ''' <summary>
    ''' A blank or all-space name is stored as "Unnamed". Bumping edited marks the playlist as
    ''' changed for SynchOut, and the in-memory name is kept in step when it is the open playlist.
    ''' </summary>
    Public Sub Rename(ByVal plsID As Integer, ByVal newName As String)
        Try
            If newName.Trim = "" Then newName = "Unnamed"
            SyncLock dataLock
                Dim conn As SQLite.SQLiteConnection = NewSQLconnection()
                SQLexecute(conn, "UPDATE playlist SET name='" & SqlText(newName) & "', edited=datetime('now') WHERE id='" & plsID & "'", False)
            End SyncLock

            If plsID = Playlist.id Then Playlist.name = newName
        Catch ex As Exception
            Log.Add("cPlaylists.Rename", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    Public Function Remove(ByVal plsID As Integer, ByVal request As cRequest, Optional ByVal plsIDglobal As Integer = 0)
        Try

            Dim conn As SQLite.SQLiteConnection = Nothing
            ' Looks up the row only if it belongs to the requesting user, so another user's
            ' playlist id finds no local row.
            Dim data As Dictionary(Of String, String) = SQLoneRow(conn, "SELECT id, synch_in FROM playlist WHERE id=" & plsID & " AND user_id='" & request.userID & "'")

            ' A local row counts as found when data("id") is not "0". Without one, a non-zero
            ' plsIDglobal still lets a delete be sent for a playlist known only by its server id.
            If data("id") <> "0" Or plsIDglobal <> 0 Then
                'prepare data for server
                Dim UserData As XElement
                Dim result As XElement

                ' The server id is plsIDglobal when no local row exists, otherwise synch_in. For
                ' example, local id 12 with synch_in 57 sends id 57 and localid 12.
                UserData = <data>
                                   <playlistdelete>
                                       <id><%= IIf(data("id") = 0, plsIDglobal, data("synch_in")) %></id>
                                       <localid><%= data("id") %></localid>
                                   </playlistdelete>
                               </data>

                result = User.ServerAction("playlist", UserData)
                Dim status As String = result.<responses>.<response>.<status>.<code>.Value
                ' Local deletion needs both a local row and a server status of 0 to 3. Any other
                ' status returns False. A server-only delete also returns False after the request
                ' has been sent.
                If data("id") <> "0" AndAlso (status = "0" Or status = "1" Or status = "2" Or status = "3") Then
                    _remove(plsID)
                    Clients.broadcast(<event name="onPlaylistRemove">
                                              <id><%= plsID %></id>
                                          </event>)

                    ' Clients get a refreshed list of the requesting user's playlists after a
                    ' delete, with up to four entries in each group.
                    Clients.broadcast(<goq>
                                              <responses>
                                                  <lastplaylists><%= Playlists.GetPlaylists(4, "", Nothing, request).Elements %></lastplaylists>
                                              </responses>
                                          </goq>)

                Else
                    Return False
                End If

            End If
            ' Also reached when no local row matched and plsIDglobal is 0; in that case no server
            ' call is made.
            Return True
        Catch ex As Exception
            Log.Add("cPlaylists.Remove", ex.Message, cLog.msgType.critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the header row first and then its songs, as two separate statements. conn is reset
    ''' to Nothing so the second call is handed the same initial state as the first.
    ''' </summary>
    Public Sub _remove(ByVal plsID As Integer)
        Dim conn As SQLite.SQLiteConnection = Nothing
        SQLexecute(conn, "DELETE FROM playlist WHERE id=" & plsID)
        conn = Nothing
        SQLexecute(conn, "DELETE FROM playlist_data WHERE playlist_id=" & plsID)
    End Sub

    ''' <summary>
    ''' Turns incoming synch on by making a negative synch_in positive, for example -57 becomes 57.
    ''' A value that is already positive is left alone, so repeated calls never toggle it back. The
    ''' result is True only if a row changed.
    ''' </summary>
    Public Function SynchInOn(ByVal plsID As Integer) As Boolean
        Dim conn As SQLite.SQLiteConnection = Nothing
        Dim rows As Integer = SQLexecute(conn, "UPDATE playlist SET synch_in=-1*synch_in WHERE id=" & plsID & " AND synch_in<0")
        Return (rows <> 0)
    End Function

    ''' <summary>
    ''' The mirror of SynchInOn: only a positive synch_in is negated, and the result is True only if
    ''' a row changed.
    ''' </summary>
    Public Function SynchInOff(ByVal plsID As Integer) As Boolean
        Dim conn As SQLite.SQLiteConnection = Nothing
        Dim rows As Integer = SQLexecute(conn, "UPDATE playlist SET synch_in=-1*synch_in WHERE id=" & plsID & " AND synch_in>0")
        Return (rows <> 0)
    End Function

    ''' <summary>
    ''' Returns a data element with two result sets, "my" and "shared", each capped at limit and
    ''' ordered newest-edited first. A row is shared when synch_in is non-zero and its absolute
    ''' value differs from synch_out. For example, synch_in 57 with synch_out 0 is shared, while
    ''' 57/57 or synch_in 0 is "my".
    ''' </summary>
    Public Function GetPlaylists(Optional ByVal limit As Integer = 4, Optional ByVal query As String = "", Optional ByRef Total As String = Nothing, Optional ByVal request As cRequest = Nothing) As XElement
        Dim resultType As String
        Dim NOT_ As String
        Dim userFilter As String
        Dim result As XElement
        Dim sqlQuery As String
        Dim rowTemplate As XElement

        rowTemplate = <playlist>
                                <id>%id%</id>
                                <name>%name%</name>
                                <duration>%duration%</duration>
                                <count>%count%</count>
                            </playlist>

        result = <data></data>

        ' Without a request, rows of every user are listed.
        If request Is Nothing Then
            userFilter = "user_id>=0"
        Else
            userFilter = "user_id='" & request.userID & "'"
        End If

        Try
            For i As Integer = 1 To 2
                If i = 1 Then
                    NOT_ = "NOT"
                    resultType = "my"
                Else
                    NOT_ = ""
                    resultType = "shared"
                End If

                ' The first pass wraps the shared condition in NOT, so the two passes split the
                ' rows with no overlap.
                sqlQuery = "SELECT id, name, duration, count FROM playlist WHERE (" & userFilter & ")" &
                    IIf(query = "", "", " AND name LIKE('%" & SqlText(query) & "%')") &
                    " AND " & NOT_ & "(NOT synch_in=0 AND NOT ABS(synch_in)=ABS(synch_out))" &
                    " ORDER BY edited DESC LIMIT " & limit

                result.Add(SQLtoXML(NewSQLconnection(), sqlQuery, rowTemplate.ToString(), True, resultType, Total))
            Next

            Return result
        Catch ex As Exception
            Log.Add("cPlaylists.GetPlaylists", ex.Message, cLog.msgType.critical)
            ' Returns Nothing on failure, so callers that read .Elements from the result will
            ' throw.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Each call starts its own thread. Overlapping pushes are limited only by the busy flag in
    ''' SynchOut.
    ''' </summary>
    Private Sub SynchOutAsynch(Optional ByVal forced As Boolean = False)
        Dim paramThread As New Thread(AddressOf _SynchOut_withParameter)
        paramThread.Start(forced)
    End Sub

    Private Sub _SynchOut_withParameter(ByVal forced As Boolean)
        SynchOut(forced)
    End Sub

    ''' <summary>
    ''' Pushes this user's public playlists whose edited differs from synch_out_stamp, or only plsID
    ''' when it is non-zero. For each server reply, the returned server id is stored in both
    ''' synch_out and synch_in, which is why pushed playlists count as "my" in GetPlaylists.
    ''' </summary>
    Public Sub SynchOut(Optional ByVal forced As Boolean = False, Optional ByVal plsID As Integer = 0)
        Dim UserData As XElement
        Dim sql As String
        Dim eachResponse As XElement

        ' Checked and set under one lock, so two calls at once cannot both run.
        SyncLock dataLock
            If SynchOutIamBusy Then
                ' forced only decides whether the pass already running repeats; this call does no
                ' work itself.
                SynchOutRepeatIt = forced
                Exit Sub
            End If
            SynchOutIamBusy = True
        End SyncLock

        'Prepare data for server
        UserData = <playlist>
                           <id>%synch_out%</id>
                           <localid>%id%</localid>
                           <userid>%user_id%</userid>
                           <synchin>%synch_in%</synchin>
                           <name>%name%</name>
                           <count>%count%</count>
                           <duration>%duration%</duration>
                           <public>%public%</public>
                           <stamp>%stamp%</stamp>
                       </playlist>

        ' The GUI process entry is removed with the same key at the end. Both Try blocks catch, so
        ' the removal is reached after errors too.
        Media.local.GUIprocessAdd("pls-synch-out", "Odchozí aktualizace sdílených playlistů")
        Try
            'Collect data from client for processing
            sql = "SELECT synch_out, synch_in, id, user_id, name, count, duration, public, datetime(edited) as stamp FROM playlist WHERE user_id='" & User.localUserID & "' AND (public>0)" &
                " AND NOT(edited=synch_out_stamp)" & IIf(plsID = 0, "", " AND id=" & plsID)

            ' All pending playlists go to the server in one request, and each reply element
            ' carries its localid attribute.
            Dim response As XElement = User.ServerAction("playlist", SQLtoXML(NewSQLconnection(), sql, UserData.ToString()))
            For Each eachResponse In response.<responses>.Elements
                ' A failure on one playlist is logged and the loop moves on to the next.
                Try
                    ''update SynchOutID
                    Dim conn As SQLite.SQLiteConnection = NewSQLconnection()
                    SQLexecute(conn, "UPDATE playlist SET synch_out='" & SqlText(eachResponse.<id>.Value) & "', " &
                               "synch_in='" & SqlText(eachResponse.<id>.Value) & "' " &
                               "WHERE id='" & SqlText(eachResponse.@localid) & "'")

                    ' A non-empty synched value means the server needs only the metadata. edited
                    ' and synch_out_stamp are both set to that time, so the row drops out of the
                    ' next selection.
                    If eachResponse.<synched>.Value <> "" Then
                        conn = NewSQLconnection()
                        SQLexecute(conn, "UPDATE playlist SET edited=datetime('" & SqlText(eachResponse.<synched>.Value) & "'), " &
                                   "synch_out_stamp=datetime('" & SqlText(eachResponse.<synched>.Value) & "') " &
                                   "WHERE id='" & SqlText(eachResponse.@localid) & "'")
                    Else
                        ''SEND PLAYLIST DATA
                        'aby vše fungovalo optimálně je další dotaz (pro každý sdílený pls)

                        Dim payload As XElement
                        ' The full song list goes in a second request, one per playlist.
                        payload = <root>
                                          <playlistout>
                                              <id><%= eachResponse.<id>.Value %></id>
                                              <localid><%= eachResponse.@localid %></localid>
                                              <stamp><%= eachResponse.@stamp %></stamp>
                                              <playlist><%= _getPlaylistData(CType(eachResponse.@localid, Integer)) %></playlist>
                                          </playlistout>
                                      </root>

                        Dim xresponseData As XElement = User.ServerAction("playlist", payload, 3, 120)

                        ' Stamps are recorded only on status "0". Otherwise the playlist stays
                        ' pending and is sent again on the next pass.
                        If xresponseData.<responses>.<response>.<status>.<code>.Value = "0" Then
                            ''update SynchInStamp
                            conn = NewSQLconnection()
                            SQLexecute(conn, "UPDATE playlist SET synch_out_stamp=datetime('" & SqlText(eachResponse.@stamp) & "'), " &
                                       "synch_in_stamp=datetime('" & SqlText(eachResponse.@stamp) & "') " &
                                       "WHERE id='" & SqlText(eachResponse.@localid) & "'")
                        End If
                    End If
                Catch ex As Exception
                    Log.Add("cPlaylist.SynchOut.pls", ex.Message, cLog.msgType.critical)
                End Try

            Next

        Catch ex As Exception
            Log.Add("cPlaylists.SynchOut", ex.Message, cLog.msgType.critical)
        End Try

        Media.local.GUIprocessRemove("pls-synch-out")
        SynchOutIamBusy = False
        ' The repeat runs with plsID 0, so it covers every pending playlist, not just the one an
        ' earlier caller named.
        If SynchOutRepeatIt Then SynchOutRepeatIt = False : SynchOut()
    End Sub

    ''' <summary>
    ''' Pulls server changes for playlists whose incoming synch is on, or for SynchPlsID whatever
    ''' its sign. Status 3 deletes the local copy. changed = 1 overwrites the name, count, duration
    ''' and stamp, and replaces the songs.
    ''' </summary>
    Public Sub SynchIn(Optional ByVal forced As Boolean = False, Optional ByVal SynchPlsID As Integer = 0)
        Dim UserData As XElement, sqlData As XElement, response As XElement, answer As XElement
        Dim statusCode As String, localID As String, sql As String, PlsSongs() As String, insertPrefix As String
        Dim pendingSelects As String
        Dim SynchID As String
        Dim i, DataCounter As Integer

        ' Checked and set under one lock, so two calls at once cannot both run.
        SyncLock dataLock
            If SynchInIamBusy Then
                SynchInRepeatIt = forced
                Exit Sub
            End If
            SynchInIamBusy = True
        End SyncLock
        ' Collects the comma-separated local ids of changed playlists for a single broadcast after
        ' the loop.
        SynchID = ""

        'Prepare data to send to server
        UserData = <playlistin>
                           <id>%synch_in%</id>
                           <localid>%id%</localid>
                           <stamp>%stamp%</stamp>
                       </playlistin>

        Media.local.GUIprocessAdd("pls-synch-in", "Aktualizace sdílených playlistů")

        Try
            sql = "SELECT synch_in, id, datetime(synch_in_stamp) as stamp FROM playlist WHERE user_id='" & User.localUserID & "' AND " &
                IIf(SynchPlsID = 0, "(synch_in>0)", "(id='" & SynchPlsID & "')")
            sqlData = SQLtoXML(NewSQLconnection(), sql, UserData.ToString())
            answer = User.ServerAction("playlist", sqlData)

            ' pendingSelects and i are declared outside the loop, so they carry over between
            ' playlists. They are handed to InsertDataToDB after every song with 250, and with 0
            ' after the last song of each playlist.
            pendingSelects = ""
            i = 0
            insertPrefix = "INSERT INTO playlist_data (playlist_id,song_id,rank)"
            For Each response In answer.<responses>.Elements
                Try
                    localID = response.@localid
                    statusCode = response.<status>.<code>.Value

                    ' The local playlist is deleted, including its songs.
                    If statusCode = "3" Then
                        'nemam plst je vypnuty synch (je zakazne uzivatele)
                        _remove(Convert.ToInt32(localID))
                    Else

                        If response.<changed>.Value = "1" Then
                            Dim conn As SQLite.SQLiteConnection
                            SynchID = SynchID & IIf(SynchID = "", "", ",") & localID

                            conn = NewSQLconnection()
                            SQLexecute(conn, "UPDATE playlist SET name='" & SqlText(response.<name>.Value) &
                                             "', count='" & SqlText(response.<count>.Value) &
                                             "', duration='" & SqlText(response.<duration>.Value) &
                                             "', synch_in_stamp=datetime('" & SqlText(response.<synched>.Value) &
                                             "') WHERE id='" & SqlText(response.@localid) & "'", False)

                            conn = NewSQLconnection()
                            ' Old songs are cleared first, so the stored list matches the server
                            ' list exactly. An empty playlist value leaves the playlist with no
                            ' songs and skips the download check.
                            SQLexecute(conn, "DELETE FROM playlist_data WHERE playlist_id='" & SqlText(localID) & "'")

                            If response.<playlist>.Value <> "" Then
                                ' Song ids are pipe-separated, and DataCounter gives a 1-based
                                ' rank, so "a|b|c" is stored with ranks 1, 2 and 3.
                                PlsSongs = Split(response.<playlist>.Value, "|")
                                For DataCounter = 1 To PlsSongs.Count
                                    pendingSelects = pendingSelects &
                                                 IIf(pendingSelects = "", "", " UNION ALL") & " SELECT '" & SqlText(localID) & "','" & SqlText(PlsSongs(DataCounter - 1)) & "','" & DataCounter & "'"

                                    InsertDataToDB(insertPrefix, pendingSelects, i, 250)
                                Next

                                'last time insert rest of events
                                InsertDataToDB(insertPrefix, pendingSelects, i, 0)

                                ' Runs after the songs are stored, so the download check sees the
                                ' new list.
                                Media.local.CheckPlaylistAndDownloadSongs(localID)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Log.Add("cPlaylists.SynchIn.pls", ex.Message, cLog.msgType.critical)
                End Try
            Next
        Catch ex As Exception
            Log.Add("cPlaylists.SynchIn", ex.Message, cLog.msgType.critical)
        End Try

        ' Sent once per pass, and only if at least one playlist changed.
        If SynchID <> "" Then
            Clients.broadcast(<event name="onPlaylistSynched">
                                      <id><%= SynchID %></id>
                                  </event>)
        End If


        Media.local.GUIprocessRemove("pls-synch-in")
        SynchInIamBusy = False
        ' The repeat uses SynchPlsID 0, so it covers all synched playlists.
        If SynchInRepeatIt Then SynchInRepeatIt = False : SynchIn()
    End Sub

    ''' <summary>
    ''' Sends the server one playlist's server id (the absolute value of synch_in), its public flag,
    ''' and whether incoming synch is on (synch_in &gt; 0 gives 1, otherwise 0).
    ''' </summary>
    Public Sub SendPlaylistMirror(ByVal playlistID As Integer)
        Dim UserData As XElement, sqlData As XElement, answer As XElement
        Dim sql As String

        UserData = <playlistmirror>
                           <id>%globalid%</id>
                           <public>%public%</public>
                           <synched>%xsynched%</synched>
                       </playlistmirror>
        Try
            sql = "SELECT ABS(synch_in) AS globalid, public, (synch_in>0) AS xsynched FROM playlist WHERE id=" & playlistID
            sqlData = SQLtoXML(NewSQLconnection(), sql, UserData.ToString())
            answer = User.ServerAction("playlist", sqlData)


        Catch ex As Exception
            Log.Add("cPlaylists.SendPlaylistMirror", ex.Message, cLog.msgType.critical)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the song ids in rank order, with "-" replaced by ":", joined by "|". For example,
    ''' rows 3-7 and 5 give "3:7|5". No rows give an empty array and so "", and an error also
    ''' returns "".
    ''' </summary>
    Private Function _getPlaylistData(ByVal playlistID As Integer) As String
        Dim sqlData As XElement
        Dim songIDs() As String
        Dim i As Integer
        Try
            sqlData = SQLtoXML(NewSQLconnection(), "SELECT song_id FROM playlist_data WHERE playlist_id='" & playlistID & "' ORDER BY rank", "<id>%song_id%</id>")
            ReDim songIDs(sqlData.Elements.Count - 1)
            For i = 0 To sqlData.Elements.Count - 1
                songIDs(i) = sqlData.Elements.ElementAt(i).Value.Replace("-", ":")
            Next
            Return Join(songIDs, "|")
        Catch ex As Exception
            Log.Add("cPlaylists._getPlaylistData", ex.Message, cLog.msgType.critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a comma-joined list of every positive synch_in and synch_out across all users. A
    ''' playlist this user pushed has both values equal, so its id appears twice. An error or no
    ''' matches returns "".
    ''' </summary>
    Public Function getSynchInPlsList()
        Dim SynchID As String = ""
        Dim sqlData As XElement
        Dim El As XElement
        Try
            sqlData = SQLtoXML(NewSQLconnection(), "SELECT synch_in AS synchid FROM playlist WHERE synch_in>0 UNION ALL SELECT synch_out AS synchid FROM playlist WHERE synch_out>0",
                           (<id>%synchid%</id>).ToString(), True, "playlists")

            For Each El In sqlData.Elements
                SynchID = SynchID & IIf(SynchID = "", "", ",") & El.Value
            Next
        Catch ex As Exception
            Log.Add("cPlaylists.getSynchInPlsList", ex.Message, cLog.msgType.critical)
        End Try
        Return SynchID
    End Function

    ''' <summary>
    ''' Selects the extra filter Search applies; popularOnly matches nothing.
    ''' </summary>
    Enum tSearchType
        allItems = 0
        userOnly = 1
        sharedOnly = 2
        popularOnly = 3
    End Enum
    ''' <summary>
    ''' Pages by offset times limit: offset 2 with limit 20 gives LIMIT 40,20, which is rows 41 to
    ''' 60 in name order. The query text goes through CheckInput rather than SqlText.
    ''' </summary>
    Public Function Search(ByVal query As String, ByVal offset As Integer, ByVal limit As Integer, Optional ByVal request As cRequest = Nothing, Optional ByRef total As String = Nothing,
                           Optional ByVal type As tSearchType = tSearchType.allItems) As XElement
        Dim listUserID As String
        Dim Sql As String, SQLSubType As String
        Dim UserData As XElement

        If request Is Nothing Then
            listUserID = "user_id>=0"
        Else
            listUserID = "user_id='" & request.userID & "'"
        End If

        Select Case type
            Case tSearchType.allItems
                SQLSubType = ""
            Case tSearchType.userOnly
                ' Keeps the rows GetPlaylists lists as "my": synch_in is 0, or its absolute value
                ' equals synch_out.
                SQLSubType = " AND NOT(NOT synch_in=0 AND NOT ABS(synch_in)=ABS(synch_out))=1"
            Case tSearchType.sharedOnly
                ' Keeps rows whose public flag is 0, which are the same rows the shared column
                ' marks with 1.
                SQLSubType = " AND (public=0)=1"
            Case tSearchType.popularOnly
                SQLSubType = " AND 0" 'nenimplementováno, vždy vrací žadné výsledky
            Case Else
                SQLSubType = ""
        End Select

        UserData = <playlist>
                           <id>%id%</id>
                           <name>%name%</name>
                           <duration>%duration%</duration>
                           <count>%count%</count>
                           <public>%public%</public>
                           <synchin_on>%synchinon%</synchin_on>
                           <username></username>
                           <user>%user%</user>
                           <popular>0</popular>
                           <shared>%shared%</shared>
                           <isSynched>1</isSynched>
                       </playlist>
        Try
            ' user is 1 for "my" rows, synchinon is 1 when incoming synch is on, and shared is 1
            ' when public is 0.
            Sql = "SELECT id, name, duration, count, public, (synch_in>0) as synchinon, NOT(NOT synch_in=0 AND NOT ABS(synch_in)=ABS(synch_out)) as user, (public=0) as shared FROM playlist WHERE (" & listUserID & ")" & SQLSubType &
                    " AND name LIKE('%" & CheckInput(query) & "%') ORDER BY name LIMIT " & limit * offset & "," & limit
            Return SQLtoXML(Nothing, Sql, UserData.ToString(), True, "autocomplete", total)
        Catch ex As Exception
            Log.Add("cPlaylists.Search", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a server id to the local id of this user's playlist, whichever way its synch_in sign
    ''' points. On a non-numeric globalID or no matching row, the error is logged and the function
    ''' returns Integer's default of 0.
    ''' </summary>
    Public Function GetIDbyGlobalID(ByVal globalID As String) As Integer
        Try
            GetIDbyGlobalID = Convert.ToInt32(SQLoneRow(Nothing, "SELECT id FROM playlist WHERE user_id='" & User.localUserID & "' AND ABS(synch_in)=" & Convert.ToInt32(globalID))("id"))
        Catch ex As Exception
            Log.Add("cPlaylists.GetIDbyGlobalID", ex.Message, cLog.msgType.critical)
        End Try
    End Function
End Class
