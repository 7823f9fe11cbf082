Imports System.Data.SQLite
Imports System.Xml.Linq
Imports System.Collections.Generic

Partial Friend Class cLocal
    Inherits cMediaVirtual
    ''' <summary>
    ''' Pending option changes are copied out and the queue is cleared while holding
    ''' _optionsListLock; the database writes then run outside the lock, so threads that queue new
    ''' options are not held up by SQLite. Nothing happens when the queue is empty, and then the hit
    ''' counter is not reset either.
    ''' </summary>
    Public Sub optionsSave()
        If _optionsList_save.Count > 0 Then
            Dim tempCount As Integer = _optionsList_save.Count
            Dim tempList As New Dictionary(Of String, String)
            SyncLock (_optionsListLock)
                ' Each key appears at most once in the copy because it comes from a dictionary, so
                ' every option gets exactly one write below.
                For Each i As KeyValuePair(Of String, String) In _optionsList_save
                    tempList.Add(i.Key, i.Value)
                Next
                _optionsList_save.Clear()
            End SyncLock
            For Each i As KeyValuePair(Of String, String) In tempList
                Dim SQLconnect As SQLite.SQLiteConnection = Nothing
                ' An UPDATE is tried first; when SQLexecute returns 0 for it, the item is written
                ' with INSERT OR REPLACE instead. Single quotes in both key and value are doubled,
                ' so a value like it's becomes it''s inside the SQL literal.
                If SQL.SQLexecute(SQLconnect, "UPDATE options SET data='" & Replace(i.Value, "'", "''") & "' WHERE item='" & Replace(i.Key, "'", "''") & "'", False) = 0 Then
                    ' SQLconnect is set back to Nothing before the INSERT, so the second call gets
                    ' the same empty starting connection argument as the UPDATE did.
                    SQLconnect = Nothing
                    SQL.SQLexecute(SQLconnect, "INSERT OR REPLACE INTO options (item,data) VALUES ('" & Replace(i.Key, "'", "''") & "','" & Replace(i.Value, "'", "''") & "')", False)
                End If
            Next
            ' The log line compares the number of rows written with _optionsListHits, and the
            ' counter is then zeroed to start the next period.
            Log.Add("cLocal.optionsSave", tempCount & " options items saved (instead of " & _optionsListHits & " hits in previous period)", cLog.msgType.information)
            _optionsListHits = 0
        End If
    End Sub




    ''' <summary>
    ''' Builds one catalogue element by walking the requested section names in order and appending a
    ''' section for each. The order matters: with type "album", only the "album" section fills
    ''' InterpreterID, so "albums" or "interpreter" must come after it. For example, type "album"
    ''' with what = {"album","albums"} yields the album and then that interpreter's albums with this
    ''' one listed first. The reverse order jumps to EndFunction at once. One connection is opened
    ''' here and shared by every section query.
    ''' </summary>
    Public Overrides Function Catalogue(request As cRequest, type As String, id As String, what() As String) As XElement
        Dim xml As Xml.Linq.XNamespace = ""
        Dim xmlElementCatalogue As XName = xml.GetName("catalogue")
        Dim xmlElementInterpreter As XName = xml.GetName("interpreter")
        Dim xmlElementInterpreterID As XName = xml.GetName("id")
        Dim xmlElementInterpreterName As XName = xml.GetName("name")
        Dim xmlElementAlbum As XName = xml.GetName("album")
        Dim xmlElementAlbumCount As XName = xml.GetName("count")
        Dim xmlElementAlbumDuration As XName = xml.GetName("duration")
        Dim xmlElementAlbumYear As XName = xml.GetName("year")
        Dim xmlElementAlbumStatus As XName = xml.GetName("status")
        Dim xmlElementAlbumCover As XName = xml.GetName("cover")
        Dim xmlTempElement As XElement
        Dim xmlOutput As XElement = <catalogue></>
        Try
            ' With type "interpreter", the id is the interpreter itself; with any other type it
            ' starts empty and may be filled in later.
            Dim InterpreterID As String = IIf(type = "interpreter", id, "")
            Dim SQLconnect As SQLiteConnection = SQL.NewSQLconnection(Nothing)
            For Each x As String In what
                'data budou bud vzdycky pro interpreta, nebo pro album
                'pokud by neco zkombinovali nebo nebylo zadane ID, odchytne ten IF
                If x = "albums" Then
                    ' GoTo leaves the loop, so any sections after this one are skipped and only
                    ' what was built so far is returned.
                    If InterpreterID = "" Then GoTo EndFunction 'zadny interpret, tak neni PRO jaky album
                    ' count starts as the string "0" and is passed ByRef as Total, so the helper's
                    ' total comes back through it.
                    Dim count As String = 0 'pocet celkovejch albumu tohohle interpreta, nez se osekaj limitem
                    ' With type "album", the album id is passed so that album sorts first. Passing
                    ' False keeps the shared connection open for the remaining sections. If the
                    ' helper fails, it returns Nothing, and the albums element is added empty.
                    xmlOutput.Add(New XElement("albums", _AlbumsByInterpreter(InterpreterID, count, IIf(type = "album", id, ""), SQLconnect, False)))
                    xmlOutput.Element("albums").Add(New XElement("total", count))
                ElseIf x = "interpreter" Then
                    If InterpreterID = "" Then GoTo EndFunction 'zadny interpret, tak neni co posilat
                    ' The template holds %id% and %name% placeholders named after the query's
                    ' columns, and its text is handed to SQLtoXML as the row pattern.
                    xmlTempElement = New XElement(xmlElementInterpreter, New XElement(xmlElementInterpreterID, "%id%"), New XElement(xmlElementInterpreterName, "%name%")) 'interpreterID a jeho predpokladane atributy
                    xmlOutput.Add(SQL.SQLtoXML(SQLconnect, "SELECT id, name FROM interpreter WHERE id='" & Replace(InterpreterID, "'", "''") & "'", xmlTempElement.ToString, False, Nothing, Nothing))

                ElseIf type = "album" AndAlso x = "tracks" Then
                    ' Tracks are listed for the requested album id over the shared connection. The
                    ' helper's Total is not collected here.
                    xmlOutput.Add(New XElement("tracks", _TracksByAlbum(id, , SQLconnect, False)))
                ElseIf type = "album" AndAlso x = "album" Then
                    ' This template has the same shape as the one in _AlbumsByInterpreter, with
                    ' status fixed at "1" and a nested interpreter filled from the iid and iname
                    ' aliases.
                    xmlTempElement = New XElement(xmlElementAlbum, New XElement(xmlElementInterpreterID, "%id%"), New XElement(xmlElementInterpreterName, "%name%"), New XElement(xmlElementAlbumCount, "%count%"), New XElement(xmlElementAlbumDuration, "%duration%"), New XElement(xmlElementAlbumYear, "%year%"), New XElement(xmlElementAlbumStatus, "1"), New XElement(xmlElementInterpreter, New XElement(xmlElementInterpreterID, "%iid%"), New XElement(xmlElementInterpreterName, "%iname%")), New XElement(xmlElementAlbumCover, "%cover%")) 'albumID a jeho predpokladane atributy

                    ' The cover path is built by joining storage.path, album.path and \cover.jpg.
                    ' With LEFT JOINs the album row still returns when its interpreter or storage
                    ' row is missing.
                    xmlOutput.Add(SQL.SQLtoXML(SQLconnect, "SELECT album.id, album.name, album.count, album.duration, album.year, storage.path||album.path||'\cover.jpg' as cover" & _
                                                             ", interpreter.id as iid, interpreter.name as iname" & _
                                                             " FROM album" & _
                                                             " LEFT JOIN interpreter ON interpreter.id=album.interpreter_id" & _
                                                             " LEFT JOIN storage ON storage.id=album.storage_id" & _
                                                             " WHERE album.id='" & Replace(id, "'", "''") & "'", xmlTempElement.ToString, False, Nothing, Nothing))
                    ' Elements(...).Value reads and writes the first matching element, so only the
                    ' first album's seconds are turned into m:ss text.
                    xmlOutput.Elements(xmlElementAlbum).Elements(xmlElementAlbumDuration).Value = DurationString(xmlOutput.Elements(xmlElementAlbum).Elements(xmlElementAlbumDuration).Value)
                    ' The album's interpreter id is taken from the result, so a later "albums" or
                    ' "interpreter" section in the same request can use it.
                    InterpreterID = xmlOutput.Elements(xmlElementAlbum).Elements(xmlElementInterpreter).Elements(xmlElementInterpreterID).Value
                End If
            Next
        Catch ex As Exception
            ' Any exception is logged and the partly filled xmlOutput is still returned instead of
            ' being rethrown.
            Log.Add("cLocal.Catalogue", ex.Message, cLog.msgType.critical)
        End Try
EndFunction:
        Return xmlOutput
    End Function
    ''' <summary>
    ''' Returns one page of albums for an interpreter. An album counts when its own interpreter_id
    ''' matches or when any of its songs has that interpreter.
    ''' </summary>
    Private Function _AlbumsByInterpreter(InterpreterID As String, Optional ByRef Total As String = Nothing, Optional SelectAlbumID As String = "", Optional ByVal SQLconnect As SQLiteConnection = Nothing, Optional CloseSQLconnect As Boolean = True, Optional offset As Integer = 0) As XElement 'SelectAlbumID - id albumu, ktry se zajimame mimo pocet omezenych vysledku
        Dim xml As Xml.Linq.XNamespace = ""
        Dim xmlElementAlbum As XName = xml.GetName("album")
        Dim xmlElementAlbumID As XName = xml.GetName("id")
        Dim xmlElementAlbumName As XName = xml.GetName("name")
        Dim xmlElementAlbumCount As XName = xml.GetName("count")
        Dim xmlElementAlbumDuration As XName = xml.GetName("duration")
        Dim xmlElementAlbumYear As XName = xml.GetName("year")
        Dim xmlElementAlbumStatus As XName = xml.GetName("status")
        Dim xmlElementInterpreter As XName = xml.GetName("interpreter")
        Dim xmlElementAlbumCover As XName = xml.GetName("cover")
        Dim xmlElementCatalogue As XName = xml.GetName("catalogue")
        Dim xmlElementLocal As XName = xml.GetName("local")
        Dim xmlElementLimit As XName = xml.GetName("limit")
        Dim xmlElementAlbums As XName = xml.GetName("albums")
        Dim outputXML As XElement
        Dim limit As Integer
        Dim sqlText As String
        Try
            ' The row template uses the same placeholder names as the column aliases in sqlText
            ' below.
            outputXML = New XElement(xmlElementAlbum, New XElement(xmlElementAlbumID, "%id%"), New XElement(xmlElementAlbumName, "%name%"), New XElement(xmlElementAlbumCount, "%count%"), New XElement(xmlElementAlbumDuration, "%duration%"), New XElement(xmlElementAlbumYear, "%year%"), New XElement(xmlElementAlbumStatus, "1"), New XElement(xmlElementInterpreter, New XElement(xmlElementAlbumID, "%iid%"), New XElement(xmlElementAlbumName, "%iname%")), New XElement(xmlElementAlbumCover, "%cover%")) 'albumID a jeho predpokladane atributy
            ' The page size is read from the global settings path catalogue/local/limit/albums,
            ' and the string value is converted to Integer.
            limit = GlobalSettings.Elements(xmlElementCatalogue).Elements(xmlElementLocal).Elements(xmlElementLimit).Elements(xmlElementAlbums).Value
            ' A connection is opened here only when the caller passed none; CloseSQLconnect still
            ' decides whether SQLtoXML closes it.
            If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection(Nothing)
            ' The ORDER BY term album.id!='X' is 0 for the selected album and 1 for all others, so
            ' that album sorts before the name order. LIMIT offset*limit,limit picks the page:
            ' with limit 20 and offset 2 it becomes LIMIT 40,20, which is rows 41 to 60.
            sqlText = "SELECT album.id, album.name, album.count, album.duration, album.year, storage.path||album.path||'\cover.jpg' as cover" & _
                                                             ", interpreter.id as iid, interpreter.name as iname" & _
                                                             " FROM album" & _
                                                             " LEFT JOIN interpreter ON interpreter.id=album.interpreter_id" & _
                                                             " LEFT JOIN storage ON storage.id=album.storage_id" & _
                                                             " WHERE album.interpreter_id='" & Replace(InterpreterID, "'", "''") & "' " & _
                                                              " OR album.id IN(SELECT album_id FROM song WHERE interpreter_id='" & Replace(InterpreterID, "'", "''") & "')" & _
                                                             "ORDER BY " & IIf(SelectAlbumID = "", "", "album.id!='" & Replace(SelectAlbumID, "'", "''") & "', ") & "album.name " & _
                                                             "LIMIT " & (offset * limit) & "," & limit
            ' The "data" argument and the ByRef Total are passed through. Total is how Catalogue
            ' receives the count it places in the total element.
            outputXML = SQL.SQLtoXML(SQLconnect, sqlText, outputXML.ToString, CloseSQLconnect, "data", Total)
            ' Each album's duration in seconds is rewritten as m:ss text after the XML is built.
            _DurationInXml(outputXML)
            Return outputXML
        Catch ex As Exception
            Log.Add("cLocal._AlbumsByInterpreter", ex.Message, cLog.msgType.critical)
            ' On failure, Nothing is returned after logging, and callers receive no element at
            ' all.
            Return Nothing
        End Try
    End Function
    Public Overrides Function TracksByAlbum(AlbumID As String, request As cRequest) As XElement
        ' The request is not used. Defaults apply, so a new connection is opened and
        ' CloseSQLconnect is True.
        Return _TracksByAlbum(AlbumID)
    End Function
    Private Function _TracksByAlbum(AlbumID As String, Optional ByRef Total As String = Nothing, Optional ByVal SQLconnect As SQLiteConnection = Nothing, Optional CloseSQLconnect As Boolean = True) As XElement
        Dim Xml As Xml.Linq.XNamespace = ""
        Dim xmlElementTrack As XName = Xml.GetName("track")
        Dim xmlElementTrackID As XName = Xml.GetName("id")
        Dim xmlElementTrackName As XName = Xml.GetName("name")
        Dim xmlElementTrackDuration As XName = Xml.GetName("duration")
        Dim xmlElementTrackOrder As XName = Xml.GetName("rank")
        Dim xmlElementTrackStatus As XName = Xml.GetName("status")
        Dim xmlElementTrackLastplayed As XName = Xml.GetName("lastplayed")
        Dim xmlElementTrackPcount As XName = Xml.GetName("pcount")
        Dim xmlElementInterpreter As XName = Xml.GetName("interpreter")
        Dim outputXML As XElement
        Dim sqlText As String
        Try
            ' The rank element is filled from song.tnum, and lastplayed and pcount are passed
            ' through as the query returns them.
            outputXML = New XElement(xmlElementTrack, New XElement(xmlElementTrackID, "%id%"), New XElement(xmlElementTrackName, "%name%"), New XElement(xmlElementTrackDuration, "%duration%"), New XElement(xmlElementTrackOrder, "%tnum%"), New XElement(xmlElementTrackStatus, "%status%"), New XElement(xmlElementTrackLastplayed, "%lastplayed%"), New XElement(xmlElementTrackPcount, "%pcount%"), New XElement(xmlElementInterpreter, New XElement(xmlElementTrackID, "%iid%"), New XElement(xmlElementTrackName, "%iname%")))
            If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection(Nothing)
            ' Tracks come back in track-number order. SQLite's datetime(...,'localtime') turns the
            ' stored lastplayed into local time before it reaches the XML.
            sqlText = "SELECT song.id, song.name, song.duration, song.tnum, song.status, datetime(song.lastplayed,'localtime') as lastplayed, song.pcount" & _
                                ", interpreter.id as iid, interpreter.name as iname" & _
                                " FROM song" & _
                                " LEFT JOIN interpreter ON interpreter.id=song.interpreter_id" & _
                                " WHERE song.album_id='" & Replace(AlbumID, "'", "''") & "'" & _
                                " ORDER BY song.tnum"
            outputXML = SQL.SQLtoXML(SQLconnect, sqlText, outputXML.ToString, CloseSQLconnect, "data", Total)
            ' Each track's duration becomes m:ss text in the same way as for albums.
            _DurationInXml(outputXML)
            Return outputXML
        Catch ex As Exception
            Log.Add("cLocal._TracksByAlbum", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function
    Public Function DurationString(duration As Integer) As String 'vraci delku: 4:45
        ' Dividing by 60 in VB gives a Double, which is floored to whole minutes. For 285 seconds
        ' that is Floor(4.75) = 4.
        Dim minute As Integer = Math.Floor(duration / 60)
        ' The remainder is 285 - 4*60 = 45. So 285 gives "4:45" and 65 gives "1:05", because
        ' seconds under 10 get a leading zero.
        Dim second As Integer = duration - minute * 60
        Return minute & ":" & IIf(second < 10, "0" & second, second)
    End Function
    Public Overrides ReadOnly Property db As Integer
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Local paths are returned unchanged.
    ''' </summary>
    Public Overrides Function GetAdjustRemoteURL(path As String) As String
        Return path
    End Function
    ''' <summary>
    ''' The data argument is ignored and True is always returned.
    ''' </summary>
    Public Overrides Function UnlockData(data As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Rewrites the duration child of every direct child of the given element from seconds to m:ss.
    ''' The Try wraps the whole loop, so the first value that fails to convert stops the loop
    ''' silently and leaves later items in seconds.
    ''' </summary>
    Private Sub _DurationInXml(ByRef xmlElements As XElement)
        'pouziva to: _InterpretersByAlbum _AlbumsByInterpreter _TracksByAlbum
        Dim xml As Xml.Linq.XNamespace = ""
        Dim xdur As XName = xml.GetName("duration") 'atribut duration se vymeni za string, ze je z tickety premeneny na /:min,sek/
        Try
            For Each item As XElement In xmlElements.Elements
                item.Elements(xdur).Value = DurationString(item.Elements(xdur).Value)
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Looks up one song and returns its file path made from the storage path and the song path.
    ''' When loadSongToMemoryAsActual is True, it also hands the song's details to Player.setSong.
    ''' </summary>
    Public Function GetSong(SongID As String, Optional loadSongToMemoryAsActual As Boolean = True, Optional SongIDisPath As Boolean = False) As String '!nevraci retezec s type="", ale url songu(!), loadSongToMemoryAsActual=true nacte data songu z databaze do pameti playeru
        Dim where As String = "song.id='" & Replace(SongID, "'", "''") & "'"
        ' In path mode the full storage-plus-song path is compared with lower() on both sides, so
        ' the match ignores letter case.
        If SongIDisPath Then where = "lower(storage.path || song.path) = lower('" & Replace(SongID, "'", "''") & "')"
        ' The rating comes from song_rate for User.localUserID only. With the LEFT JOIN, a song
        ' without a rating is still found.
        Dim SQLstring As String = "SELECT song.id, song.name, song.path, song_rate.rate, song.duration" & _
                                  ", interpreter.id as iid, interpreter.name as iname" & _
                                  ", album.id as aid, album.name as aname, album.path as apath" & _
                                  ", storage.path as spath" & _
                                  " FROM song" & _
                                  " LEFT JOIN interpreter ON interpreter.id=song.interpreter_id" & _
                                  " LEFT JOIN album ON album.id=song.album_id" & _
                                  " LEFT JOIN storage ON storage.id=song.storage_id" & _
                                  " LEFT JOIN song_rate ON song_rate.song_id=song.id AND song_rate.user_id=" & User.localUserID & " " & _
                                  "WHERE " & where
        Dim SQLconnect As SQLiteConnection = SQL.NewSQLconnection(Nothing)
        Dim Data As Dictionary(Of String, String) = SQL.SQLoneRow(SQLconnect, SQLstring, True)
        If loadSongToMemoryAsActual = True Then
            ' The cover path passed to the player is built as storage path, album path and
            ' \cover.jpg, the same pattern as the catalogue queries.
            Player.setSong(Data("id"), Data("name"), "0", Data("rate"), Data("iid"), Data("iname"), Data("aid"), Data("aname"), Data("spath") & Data("apath") & "\cover.jpg", Data("duration"), -1, "")
        End If
        Dim address As String = Data("spath") & Data("path")
        ' An address of "00" means both parts read as "0", and it is returned as an empty string
        ' instead of a path.
        Return IIf(address = "00", "", address)
    End Function
    ''' <summary>
    ''' Builds a song element from one row: rating and tags for the local user, play count,
    ''' last-played time in local time, interpreter, album and cover path. The duration stays in raw
    ''' seconds here.
    ''' </summary>
    Public Function GetSongInfo(SongID As String) As XElement
        Dim SQLstring As String = "SELECT song.id, song.name, song.path, datetime(song.lastplayed,'localtime') as lastplayed, song.pcount" & _
                                  ", song_rate.rate, song_rate.tags" & _
                                  ", song.duration" & _
                                  ", interpreter.id as iid, interpreter.name as iname" & _
                                  ", album.id as aid, album.name as aname, album.path as apath" & _
                                  ", storage.path as spath" & _
                                  " FROM song" & _
                                  " LEFT JOIN interpreter ON interpreter.id=song.interpreter_id" & _
                                  " LEFT JOIN album ON album.id=song.album_id" & _
                                  " LEFT JOIN storage ON storage.id=song.storage_id" & _
                                  " LEFT JOIN song_rate ON song_rate.song_id=song.id AND song_rate.user_id=" & User.localUserID & " " & _
                                  "WHERE song.id='" & Replace(SongID, "'", "''") & "'"
        Dim SQLconnect As SQLiteConnection = SQL.NewSQLconnection(Nothing)
        Dim Data As Dictionary(Of String, String) = SQL.SQLoneRow(SQLconnect, SQLstring, True)
        Dim Xml As Xml.Linq.XNamespace = ""
        Dim xmlElementSong As XName = Xml.GetName("song")
        Dim xmlElementSongID As XName = Xml.GetName("id")
        Dim xmlElementSongName As XName = Xml.GetName("name")
        Dim xmlElementSongRate As XName = Xml.GetName("rate")
        Dim xmlElementSongTags As XName = Xml.GetName("tags")
        Dim xmlElementSongDuration As XName = Xml.GetName("duration")
        Dim xmlElementSongPcount As XName = Xml.GetName("pcount")
        Dim xmlElementSongLastplayed As XName = Xml.GetName("lastplayed")
        Dim xmlElementInterpreter As XName = Xml.GetName("interpreter")
        Dim xmlElementAlbum As XName = Xml.GetName("album")
        Dim xmlElementAlbumCover As XName = Xml.GetName("cover")
        Dim xmlOutput As XElement = New XElement(xmlElementSong, New XElement(xmlElementSongID, Data("id")), _
                                                                 New XElement(xmlElementSongName, Data("name")), _
                                                                 New XElement(xmlElementSongRate, Data("rate")), _
                                                                 New XElement(xmlElementSongTags, IIf(Data("tags") = "0", "", Data("tags"))), _
                                                                 New XElement(xmlElementSongDuration, Data("duration")), _
                                                                 New XElement(xmlElementSongPcount, Data("pcount")), _
                                                                 New XElement(xmlElementSongLastplayed, Data("lastplayed")), _
                                                                 New XElement(xmlElementInterpreter, New XElement(xmlElementSongID, Data("iid")), _
                                                                                                     New XElement(xmlElementSongName, Data("iname"))), _
                                                                 New XElement(xmlElementAlbum, New XElement(xmlElementSongID, Data("aid")), _
                                                                                               New XElement(xmlElementSongName, Data("aname")), _
                                                                                               New XElement(xmlElementAlbumCover, Data("spath") & Data("apath") & "\cover.jpg")))
        Return xmlOutput
    End Function
    ''' <summary>
    ''' Updates a song's status under LocaldataLock, so calls from different threads run one at a
    ''' time. otherSettings is added verbatim as extra SET assignments. For example, status 3 with
    ''' "pcount=pcount+1" becomes UPDATE song SET status='3', pcount=pcount+1 WHERE id='...'.
    ''' </summary>
    Public Sub SetSongStatus(SongID As String, status As Integer, Optional ByRef SQLconnect As SQLiteConnection = Nothing, Optional CloseSQLconnect As Boolean = True, Optional otherSettings As String = Nothing)
        SyncLock (LocaldataLock)
            ' SQLconnect is ByRef, so a connection opened here is handed back to the caller for
            ' reuse.
            If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection(Nothing)
            SQL.SQLexecute(SQLconnect, "UPDATE song SET " & "status='" & status & "'" & IIf(otherSettings Is Nothing, "", ", " & otherSettings) & " WHERE id='" & Replace(SongID, "'", "''") & "'", False)
        End SyncLock
    End Sub
End Class
