' Keeps songs, albums and interpreters in a local SQLite library and reports which local list
' types are available. AddSong is the entry point: it resolves a song id, possibly given as
' "id|path", against rows already stored, and only when nothing matches does it fetch the song's
' data from the parent media object and hand it to _AddSong. _AddSong builds missing paths, finds
' or creates the interpreter, album and song rows, and advances per-source id counters while
' holding LocaldataLock. Exist is the shared lookup used by both methods, and the caller's
' connection can be passed through so that all of the steps reuse it.
Imports System.Data.SQLite

<System.Runtime.InteropServices.ComVisible(False)>
Partial Friend Class cLocal
    Inherits cMediaVirtual

    ''' <summary>
    ''' Parent media object that AddSong asks for a song's download data when the song is not stored
    ''' locally yet.
    ''' </summary>
    Private _parent As cMedia

    ''' <summary>
    ''' Each Add call stores a display label under a type key such as "albums". Because
    ''' Collection.Add throws on a duplicate key, each key may appear only once.
    ''' </summary>
    Public Overrides Function GetAvailableTypes() As Microsoft.VisualBasic.Collection
        GetAvailableTypes = New Microsoft.VisualBasic.Collection
        GetAvailableTypes.Add("Lokální alba", "albums")
        GetAvailableTypes.Add("Lokální interpreti", "interpreters")
        GetAvailableTypes.Add("Lokální skladby", "tracks")
        GetAvailableTypes.Add("Lokální playlisty", "playlists")
    End Function

    ''' <summary>
    ''' Looks up a single id or txtid in the song, interpreter or album table and is True when the
    ''' returned id is not "0". Any other value of what gives False without running a query. A quote
    ''' in the id is doubled, so O'Neil is searched as O''Neil. CloseSQLconnect is passed on, so
    ''' callers that reuse the connection pass False.
    ''' </summary>
    Function Exist(ByVal whatID As String, Optional ByVal what As what = cLocal.what.song, Optional ByVal column As column = column.id, Optional ByRef SQLconnect As SQLiteConnection = Nothing, Optional ByVal CloseSQLconnect As Boolean = True) As Boolean

        Dim table As String
        Select Case what
            Case cLocal.what.song : table = "song"
            Case cLocal.what.interpreter : table = "interpreter"
            Case cLocal.what.album : table = "album"
            Case Else : Return False
        End Select

        ' The connection is ByRef, so a connection created here is handed back to the caller.
        If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection

        Return SQL.SQLoneRow(SQLconnect, "SELECT id FROM " & table & " WHERE " & IIf(column = column.id, "id", "txtid") & "='" & Replace(whatID, "'", "''") & "'", CloseSQLconnect).Item("id") <> "0"

    End Function

    ''' <summary>
    ''' Makes sure a song is present locally and rewrites songID to the id actually stored. It
    ''' returns True when the song was found, reused or inserted and False when the insert fails or
    ''' any exception occurs.
    ''' </summary>
    Function AddSong(ByRef songID As String, Optional ByRef SQLconnect As SQLiteConnection = Nothing, Optional ByVal CloseSQLconnect As Boolean = True _
                     , Optional ByVal SongInfo As XElement = Nothing, Optional ByVal XMLdbData As XElement = Nothing) As Boolean

        Try
            If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection

            Dim songID_clean As String = songID
            ' For "abc|C:\music\x.mp3", songID_clean becomes "abc" and the text after the first
            ' bar is used as the file path.
            If songID.IndexOf("|") <> -1 Then songID_clean = songID.Substring(0, songID.IndexOf("|"))
            If songID.IndexOf("|") <> -1 Then
                'ověření zda song existuje, pokud používám detekci duplicity - $fname=..., pak hledám song podle putpath
                Dim sid As String
                Try
                    ' Storage path and song path are joined and compared without regard to case. A
                    ' match makes the found id the result, and the rest of the method is skipped.
                    sid = SQL.SQLoneRow(Nothing, "SELECT song.id FROM song LEFT JOIN storage ON storage.id=song.storage_id WHERE lower(storage.path || song.path) = lower('" & Replace(songID.Substring(songID.IndexOf("|") + 1), "'", "''") & "')").Item("id")
                    If sid <> "0" Then
                        songID = sid
                        Return True
                    End If
                Catch : End Try
            End If

            ' False is passed so that the shared connection stays open for the later steps.
            If Not Media.local.Exist(songID_clean, , , SQLconnect, False) Then

                Dim putPath As String = String.Empty
                ' GetDBid receives the full songID and putPath, and its result selects the entry
                ' of _parent whose DWLdataInfo gives the song's XML.
                Dim DWLdata As XElement = _parent(_parent.GetDBid(songID, putPath)).DWLdataInfo(putPath, XMLdbData)


                If SongInfo IsNot Nothing Then ' doplnění o nové údaje pokud je asociace
                    ' If association data is supplied, it is merged over the fetched XML before
                    ' insertion.
                    DWLdata = XMLreplace(DWLdata, SongInfo)
                End If

                SQLconnect = SQL.NewSQLconnection

                ' The fetched XML may carry a different id. When that id already exists locally,
                ' it is returned and no insert is done.
                If songID <> DWLdata.<song>.<id>.Value _
                AndAlso Media.local.Exist(DWLdata.<song>.<id>.Value, , , SQLconnect, False) Then
                    'přidání bylo úspěšné a je možné získat skutečné songID
                    songID = DWLdata.<song>.<id>.Value
                    Log.Add("cLocal.AddSong", "Song s tímto ID (" & songID & ") již existuje, není nutné jej přidávat", cLog.msgType.information)
                Else
                    ' _AddSong returns Nothing on failure, and that becomes False here.
                    songID = _AddSong(DWLdata, SQLconnect)
                    If songID Is Nothing Then Return False
                End If

            End If


            ' True means the song was found, reused or inserted.
            Return True

        Catch ex As Exception
            Log.Add("cLocal.AddSong", ex.Message, cLog.msgType.critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts the interpreter, album and song described by the XML and returns the song id, or
    ''' Nothing after logging any exception. Empty album and song ids are first matched by name and
    ''' then generated; ids that are given are inserted only if they are missing.
    ''' </summary>
    Function _AddSong(ByVal xml As XElement, ByRef SQLconnect As SQLiteConnection) As String

        Try

            Dim saveCover As Boolean = False

            ' With no song path, one is built as interpreter\album\song from the names, each
            ' converted by NameToPathString with 50.
            If xml.<song>.<path>.Value = "" Then
                xml.<song>.<path>.Value = _
                 NameToPathString(xml.<album>.<interpreter>.<name>.Value, 50) _
                 & "\" & NameToPathString(xml.<album>.<name>.Value, 50) _
                 & "\" & NameToPathString(xml.<song>.<name>.Value, 50)
            End If
            ' The album path is the song path up to its last backslash or slash, so "A\B\C" gives
            ' "A\B". A path with neither makes Substring throw, and the method then logs the error
            ' and returns Nothing. Each call also appends another path element to the album node of
            ' the XML it was given.
            xml.Element("album").Add(New XElement("path", xml.<song>.<path>.Value.Substring(0, xml.<song>.<path>.Value.LastIndexOfAny("\/".ToCharArray))))

            ' Reading a counter, inserting and writing the counter back all happen under one lock,
            ' so concurrent calls cannot take the same number.
            SyncLock LocaldataLock

                If SQLconnect Is Nothing Then SQLconnect = SQL.NewSQLconnection

                If xml Is Nothing Then Return Nothing

                Dim dbID As String

                Dim interpreter As XElement = xml.Element("interpreter")
                ' The interpreter id returned by _AddSong_Interpreter is written back into the XML
                ' so that the song insert can use it.
                interpreter.<id>.Value = _AddSong_Interpreter(interpreter, SQLconnect)

                'akce s albem
                If xml.<album>.<id>.Value = "" Then
                    ' Albums match on "interpreterTxtid@albumTxtid" among ids beginning with the
                    ' album's db prefix. For db "L", SUBSTR(album.id,1,1) must equal 'L'.
                    Dim sqlQuery As String = "SELECT album.id FROM album LEFT JOIN interpreter ON album.interpreter_id=interpreter.id WHERE (interpreter.txtid || '@' || album.txtid)='" _
                         & SQL.CheckInput(GetTXTid(xml.<album>.<interpreter>.<name>.Value)) & "@" & SQL.CheckInput(GetTXTid(xml.<album>.<name>.Value)) _
                           & "' AND SUBSTR(album.id,1," & xml.<album>.<db>.Value.Length & ")='" & SQL.CheckInput(xml.<album>.<db>.Value) & "'"
                    dbID = SQL.SQLoneRow(SQLconnect, sqlQuery, False).Item("id")

                    If dbID = "0" Then
                        ' The next number is the stored counter for this db plus one. With db "L"
                        ' and a counter of 41, the new id is "L-42".
                        Dim maxId As Long = Convert.ToInt64(Me("table-album-id-db" & xml.<album>.<db>.Value, SQLconnect, False)) + 1
                        xml.<album>.<id>.Value = xml.<album>.<db>.Value & "-" & maxId
                        If SQL.SQLexecute(SQLconnect, "INSERT INTO album (id,name,txtid,interpreter_id,storage_id,path,count,duration,year) VALUES ('" & SQL.CheckInput(xml.<album>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<name>.Value) & "','" _
                                           & SQL.CheckInput(GetTXTid(xml.<album>.<name>.Value)) & "','" & SQL.CheckInput(_AddSong_Interpreter(xml.Element("album").Element("interpreter"), SQLconnect)) & "','" _
                                           & SQL.CheckInput(xml.<song>.<storage>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<path>.Value) & "','" _
                                           & SQL.CheckInput(xml.<album>.<trackcount>.Value) & "','" & SQL.CheckInput(xml.<album>.<duration>.Value) & "','" _
                                           & SQL.CheckInput(xml.<album>.<year>.Value) & "')", False) <> 0 Then
                            ' The counter is advanced only after a successful insert.
                            Me("table-album-id-db" & xml.<album>.<db>.Value, Nothing, True) = CStr(maxId)
                            If xml.<album>.<cover>.Value <> "" Then saveCover = True
                        Else
                            ' When the insert fails, the counter is recomputed from the table by
                            ' _getMaxID instead of being left at the number that was tried.
                            Me("table-album-id-db" & xml.<album>.<db>.Value, Nothing, True) = CStr(_getMaxID("album", xml.<album>.<db>.Value))
                        End If
                    Else
                        'album již je v databázi, jen aktualizace id v trackInfo
                        xml.<album>.<id>.Value = dbID
                    End If
                ElseIf Not Exist(xml.<album>.<id>.Value, cLocal.what.album, , SQLconnect, False) Then
                    'pokud jsem našel id ale neexistuje (hledá se pod id, která je v tracke) tak se zapisuje nové id se stejnejm txtid se novým ID 
                    Dim sqlQuery As String = "INSERT INTO album (id,name,txtid,interpreter_id,storage_id,path,count,duration,year) " & _
                                        "VALUES ('" & SQL.CheckInput(xml.<album>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<name>.Value) & "','" _
                                           & SQL.CheckInput(GetTXTid(xml.<album>.<name>.Value)) & "','" _
                                           & SQL.CheckInput(CStr(IIf(xml.<album>.<interpreter>.<id>.Value = "", _AddSong_Interpreter(xml.Element("album").Element("interpreter"), SQLconnect), xml.<album>.<interpreter>.<id>.Value))) & "','" _
                                           & SQL.CheckInput(xml.<song>.<storage>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<path>.Value) & "','" _
                                           & SQL.CheckInput(xml.<album>.<trackcount>.Value) & "','" & SQL.CheckInput(xml.<album>.<duration>.Value) & "','" _
                                           & SQL.CheckInput(xml.<album>.<year>.Value) & "')"
                    SQL.SQLexecute(SQLconnect, sqlQuery, False)
                    ' Cover saving is flagged only when an album row was inserted and the XML has
                    ' a cover.
                    If xml.<album>.<cover>.Value <> "" Then saveCover = True
                End If

                ' Songs are matched the same way as albums, using the song interpreter's txtid and
                ' the song db prefix. Play count starts at 0, and the file size is read from the
                ' song path.
                If xml.<song>.<id>.Value = "" Then
                    Dim sqlQuery As String = "SELECT song.id FROM song LEFT JOIN interpreter ON song.interpreter_id=interpreter.id WHERE (interpreter.txtid || '@' || song.txtid)='" _
                          & SQL.CheckInput(GetTXTid(xml.<interpreter>.<name>.Value)) & "@" & SQL.CheckInput(GetTXTid(xml.<song>.<name>.Value)) _
                           & "' AND SUBSTR(song.id,1," & xml.<song>.<db>.Value.Length & ")='" & SQL.CheckInput(xml.<song>.<db>.Value) & "'"
                    dbID = SQL.SQLoneRow(SQLconnect, sqlQuery, False).Item("id")

                    If dbID = "0" Then
                        Dim maxId As Long = Convert.ToInt64(Me("table-song-id-db" & xml.<song>.<db>.Value, SQLconnect, False)) + 1
                        xml.<song>.<id>.Value = xml.<song>.<db>.Value & "-" & maxId
                        If SQL.SQLexecute(SQLconnect, "INSERT INTO song (id,txtid,name,interpreter_id,album_id,storage_id,path,status,tnum,duration,pcount,fsize) VALUES ('" & SQL.CheckInput(xml.<song>.<id>.Value) & "','" _
                                            & SQL.CheckInput(GetTXTid(xml.<song>.<name>.Value)) & "','" & SQL.CheckInput(xml.<song>.<name>.Value) & "','" _
                                            & SQL.CheckInput(xml.<interpreter>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<id>.Value) & "','" _
                                            & SQL.CheckInput(xml.<song>.<storage>.<id>.Value) & "','" & SQL.CheckInput(xml.<song>.<path>.Value) & "','" & SQL.CheckInput(xml.<song>.<status>.Value) & "','" & SQL.CheckInput(xml.<song>.<track>.Value) & "','" _
                                            & SQL.CheckInput(xml.<song>.<duration>.Value) & "',0,'" & GetFileSize(xml.<song>.<path>.Value) & "')", False) <> 0 Then
                            ' The song counter follows the same rule as the album counter: it is
                            ' advanced on success and recomputed on failure.
                            Me("table-song-id-db" & xml.<song>.<db>.Value, Nothing, True) = CStr(maxId)
                        Else
                            Me("table-song-id-db" & xml.<song>.<db>.Value, Nothing, True) = CStr(_getMaxID("song", xml.<song>.<db>.Value))
                        End If
                    Else
                        'skladba již je v databázi, jen aktualizace id v trackInfo
                        xml.<song>.<id>.Value = dbID
                    End If
                ElseIf Not Exist(xml.<song>.<id>.Value, cLocal.what.song, , SQLconnect, False) Then
                    ' A given song id that is missing from the table is inserted unchanged.
                    If SQL.SQLexecute(SQLconnect, "INSERT INTO song (id,txtid,name,interpreter_id,album_id,storage_id,path,status,tnum,duration,pcount,fsize) VALUES ('" & SQL.CheckInput(xml.<song>.<id>.Value) & "','" _
                                        & SQL.CheckInput(GetTXTid(xml.<song>.<name>.Value)) & "','" & SQL.CheckInput(xml.<song>.<name>.Value) & "','" _
                                        & SQL.CheckInput(xml.<interpreter>.<id>.Value) & "','" & SQL.CheckInput(xml.<album>.<id>.Value) & "','" _
                                        & SQL.CheckInput(xml.<song>.<storage>.<id>.Value) & "','" & SQL.CheckInput(xml.<song>.<path>.Value) & "','" & SQL.CheckInput(xml.<song>.<status>.Value) & "','" & SQL.CheckInput(xml.<song>.<track>.Value) & "','" _
                                        & SQL.CheckInput(xml.<song>.<duration>.Value) & "',0,'" & GetFileSize(xml.<song>.<path>.Value) & "')", False) = 0 Then
                    End If
                End If

            End SyncLock


            'pokud soubor v xml obsazuje cover a bylo provedeno prvotní nebo obnova alba s uložením, pak je cover přidán do DB samostatným procesem
            If saveCover Then _AddSong_SaveCoverAlbum(xml.<album>.<cover>.Value, xml.<song>.<storage>.<path>.Value & xml.<album>.<path>.Value)

            ' This is the id that was generated, matched or supplied, so AddSong can return the id
            ' actually stored.
            Return xml.<song>.<id>.Value

        Catch ex As Exception
            Log.Add("cLocal._AddSong", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try

    End Function

End Class
