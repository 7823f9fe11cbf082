' Keeps the local music library's data in a SQLite database: it adds interpreters, normalises
' names into search keys and folder names, answers paged searches and builds song info from a
' file's ID3 tag. The constructor loads the options table into memory first, then fills
' SQLsettings with one query and one row template per search category. Search later reads
' SQLsettings by category name. Interpreter inserts depend on the options indexer, which holds a
' per-db id counter. Option writes go through a lock and are also copied into a pending-changes
' dictionary.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SQLite

Partial Friend Class cLocal
    Inherits cMediaVirtual

    Private LocaldataLock As New Object
    ''' <summary>
    ''' Current option values by name, filled by optionsLoad and read and written only through the
    ''' default options property.
    ''' </summary>
    Private _optionsList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Options whose value was added or changed since loading; only the property setter writes
    ''' here, and unchanged writes are not recorded.
    ''' </summary>
    Private _optionsList_save As New Dictionary(Of String, String)
    ''' <summary>
    ''' Guards both option dictionaries and the hit counter.
    ''' </summary>
    Private _optionsListLock As New Object
    ''' <summary>
    ''' Incremented on every get and set of an option, whether or not the name exists.
    ''' </summary>
    Private _optionsListHits As Integer = 0
    Private _CDtracksCount As Integer = 0
    Private _CDavailable As Boolean = False
    ''' <summary>
    ''' Category name ("albums", "interpreters", "tracks", "playlists") mapped to its SQL with
    ''' {query}/{offset}/{count} placeholders and an XML row template; filled in the constructor.
    ''' </summary>
    Private SQLsettings As New Dictionary(Of String, tSQLsettings)

    ''' <summary>
    ''' Returns the largest numeric suffix among ids of the form "&lt;DBid&gt;-&lt;n&gt;". For DBid
    ''' "3", rows are kept where the first 2 characters are "3-", and the text from character 3 on
    ''' is cast to an integer, so "3-17" counts as 17.
    ''' </summary>
    Private Function _getMaxID(table As String, DBid As String) As Integer

        Dim SQLconnect As SQLiteConnection = Nothing
        Return CInt(Convert.ToInt64(SQL.SQLoneRow(SQLconnect, "SELECT MAX(CAST(SUBSTR(id," & DBid.Count + 2 & ") AS INT)) AS maxid FROM " & table & " WHERE SUBSTR(id,1," & (DBid.Count + 1) & ") = '" & SQL.CheckInput(DBid) & "-'", True)("maxid")))

    End Function

    Private Function _AddSong_Interpreter(ByVal xml As XElement, ByRef SQLconnect As SQLiteConnection) As String

        Dim InterpreterID As String

        Dim XMLns As XNamespace = XNamespace.Get("")

        Dim _id As XName = XMLns.GetName("id")
        Dim name As XName = XMLns.GetName("name")
        Dim db As XName = XMLns.GetName("db")

        ' An empty id means the interpreter is identified only by its normalised name within the
        ' given db prefix.
        If CStr(xml.Elements(_id).Value) = "" Then

            Dim SQLinterpreterID As String = SQL.SQLoneRow(SQLconnect, "SELECT id FROM interpreter WHERE txtid='" & GetTXTid(CStr(xml.Elements(name).Value)) & "' AND SUBSTR(id,1," & CStr(xml.Elements(db).Value.Length) & ")='" & SQL.CheckInput(CStr(xml.Elements(db).Value)) & "'", False)("id")

            ' A result of "0" is treated as no matching row.
            If SQLinterpreterID = "0" Then

                Exist(GetTXTid(CStr(xml.Elements(name).Value)), what.interpreter, column.txtid, SQLconnect, False)

                ' The next id comes from an option counter named after the db; a missing counter
                ' reads as "0", so the first id is "<db>-1". With db "1" and counter "41" the new
                ' id is "1-42".
                Dim interpreterMaxID As Int64 = Convert.ToInt64(Me("table-interpreter-id-db" & CStr(xml.Elements(db).Value), SQLconnect, False)) + 1

                InterpreterID = CStr(xml.Elements(db).Value) & "-" & CStr(interpreterMaxID)

                ' The counter is advanced only after a successful insert. On failure it is
                ' resynchronised from the table's real maximum, so the next attempt does not reuse
                ' a taken suffix.
                If SQL.SQLexecute(SQLconnect, "INSERT INTO interpreter (id,name,txtid) VALUES ('" & SQL.CheckInput(InterpreterID) & "','" & SQL.CheckInput(CStr(xml.Elements(name).Value)) & "','" & GetTXTid(CStr(xml.Elements(name).Value)) & "')", False) Then
                    Me("table-interpreter-id-db" & CStr(xml.Elements(db).Value), Nothing, True) = CStr(interpreterMaxID)
                Else
                    Me("table-interpreter-id-db" & CStr(xml.Elements(db).Value), Nothing, True) = CStr(_getMaxID("interpreter", CStr(xml.Elements(db).Value)))
                    Log.Add("cLocal._AddSong_Interpreter", "(!) INSERT INTERPRETER ERROR", cLog.msgType.critical)
                End If

            Else
                InterpreterID = SQLinterpreterID
            End If

        Else

            ' An id supplied by the caller is kept as is; a row is inserted only when no
            ' interpreter already has that id.
            InterpreterID = CStr(xml.Elements(_id).Value)

            If Not Exist(CStr(xml.Elements(_id).Value), what.interpreter, column.id, SQLconnect, False) Then
                Exist(GetTXTid(CStr(xml.Elements(name).Value)), what.interpreter, column.txtid, SQLconnect, False)
                SQL.SQLexecute(SQLconnect, "INSERT INTO interpreter (id,name,txtid) VALUES ('" & SQL.CheckInput(InterpreterID) & "','" & SQL.CheckInput(CStr(xml.Elements(name).Value)) & "','" & GetTXTid(CStr(xml.Elements(name).Value)) & "')", False)
            End If

        End If

        Return InterpreterID

    End Function

    Private Sub _AddSong_SaveCoverAlbum(ByVal URL As String, ByVal AlbumPath As String)

        Try
            ' An existing cover.jpg is never overwritten. Download errors are only logged, so a
            ' missing cover never stops the song import.
            If Not IO.File.Exists(AlbumPath & "\cover.jpg") Then My.Computer.Network.DownloadFile(URL, AlbumPath & "\cover.jpg")
        Catch ex As Exception
            Log.Add("cLocal._AddSong_SaveCoverAlbum", ex.Message, cLog.msgType.exception)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a display name into a folder-safe token. Example: "  Café del Mar: Vol. 1 " becomes
    ''' "Cafe_del_Mar:_Vol._1", then loses ':' and '.', giving "Cafe_del_Mar_Vol_1". An all-stripped
    ''' name becomes "_", and the result is cut to maxLength characters.
    ''' </summary>
    Public Function NameToPathString(ByVal name As String, Optional ByVal maxLength As Integer = 50) As String

        name = RemoveDiacritics(name.Trim())
        name = name.Replace(" ", "_")
        name = Regex.Replace(name, "[^0-9a-zA-Z\+\&\-_\(\)]+?", "")
        If name = "" Then name = "_"
        If name.Length > maxLength Then name = name.Substring(0, maxLength)

        Return name

    End Function

    ''' <summary>
    ''' Builds the normalised key stored in the txtid columns and matched by the searches, so names
    ''' differing only in case, accents, bracketed notes, a leading "the" or delimiters compare
    ''' equal.
    ''' </summary>
    Public Function GetTXTid(ByVal name As String) As String

        name = RemoveDiacritics(name.Trim.ToLower())

        ' Drops an optional space plus any bracketed part, so "the beatles (live)" becomes "the
        ' beatles".
        name = Regex.Replace(name, "( |)(\(|\[|\{|\<)[^\)\]\}\>]*[^\(\[\{\<](\)|\]|\}|\>)+", "") 'popis v závorce
        name = Regex.Replace(name, "[^0-9a-z \,\;\+\&\-\.]+?", "") 'removing non-empty characters
        name = Regex.Replace(name, " {2,}", " ")
        name = Regex.Replace(name, "^the ", "") 'removing leading "the"
        ' Alternatives are tried left to right at each position, so whole delimiters such as " & "
        ' or " vs. " become one "-" before a lone space can match. "a vs. b" becomes "a-b", and
        ' "beatles & friends" becomes "beatles-friends".
        name = Regex.Replace(name, "(( |)&( |))|( and | a | vs | vs. | feat. | featuring )|(( |),( |))|(( |);( |))|(( |)\+( |))| ", "-") 'replace some delimiters
        name = Regex.Replace(name, "-{2,}", "-") 'two and more continuous "-" replace one "-"
        ' The final pass leaves only lowercase letters, digits and "-", removing leftovers such as
        ' "." from "feat.".
        name = Regex.Replace(name, "[^0-9a-z\-]+?", "") 'removing non-empty characters

        Return name

    End Function

    ''' <summary>
    ''' Form D splits an accented letter into its base letter plus a combining mark, and the marks
    ''' are then skipped, so "é" becomes "e". Letters with no decomposition are left unchanged. A
    ''' Nothing text ends in the catch and yields an empty string.
    ''' </summary>
    Public Function RemoveDiacritics(ByVal text As String)

        Dim sb As New StringBuilder
        Dim tempText As String
        Dim c As Char
        Dim cuc As UnicodeCategory

        Try
            tempText = text.Normalize(NormalizationForm.FormD)
            For Each c In tempText
                cuc = CharUnicodeInfo.GetUnicodeCategory(c)
                If cuc <> UnicodeCategory.NonSpacingMark Then
                    sb.Append(c)
                End If
            Next
        Catch ex As Exception
        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Runs one paged query per requested category, sends each result to the request as soon as it
    ''' is built, and returns the last one. It returns Nothing when what is empty.
    ''' </summary>
    Public Overrides Function Search(request As cRequest, query As String, what As String(), Optional offset As Integer = 0, Optional shortCount As Boolean = True) As XElement

        Dim XMLns As XNamespace = XNamespace.Get("")

        Dim _search As XName = XMLns.GetName("search")
        ' Page size; offset counts pages, so offset 2 with shortCount gives "LIMIT 14,7".
        Dim count As Integer = IIf(shortCount, 7, 11)

        Dim SQLconnect As SQLiteConnection = SQL.NewSQLconnection(Nothing)

        Dim XMLresult As XElement = Nothing

        Try

            For Each item As String In what
                XMLresult = New XElement(_search)
                XMLresult.Add("")
                XMLresult.Add(New XElement(item))
                XMLresult.Element(item).Add(New XElement("total", "0"))
                ' Playlists are matched on their raw name, while the other categories match the
                ' txtid column and therefore get the query in GetTXTid form. A category missing
                ' from SQLsettings throws, which ends the loop in the catch.
                XMLresult.Element(item).Add(SQL.SQLtoXML(SQLconnect, _
                                                         SQLsettings(item).SQL.Replace("{query}", SQL.CheckInput(IIf(item = "playlists", query, GetTXTid(query)))).Replace("{offset}", offset * count).Replace("{count}", count), _
                                                         SQLsettings(item).template.ToString, _
                                                         False, _
                                                         "data", _
                                                         XMLresult.Element(item).Element("total").Value))

                ' Only track and album rows carry durations that _DurationInXml post-processes.
                If item = "tracks" Or item = "albums" Then _DurationInXml(XMLresult.Element(item).Element("data"))

                ' Each category is delivered separately, and every pass builds a fresh <search>
                ' element.
                request.Send(XMLresult, True)
            Next

        Catch ex As Exception
            Log.Add("cLocal.Search", ex.Message, cLog.msgType.exception)
        End Try

        Return XMLresult

    End Function

    Public Sub New(ByVal parent As cMedia)

        Dim XMLns As XNamespace = XNamespace.Get("")

        Dim _album As XName = XMLns.GetName("album")
        Dim id As XName = XMLns.GetName("id")
        Dim name As XName = XMLns.GetName("name")
        Dim duration As XName = XMLns.GetName("duration")
        Dim count As XName = XMLns.GetName("count")
        Dim year As XName = XMLns.GetName("year")
        Dim status As XName = XMLns.GetName("status")
        Dim interpreter As XName = XMLns.GetName("interpreter")
        Dim cover As XName = XMLns.GetName("cover")
        Dim track As XName = XMLns.GetName("track")
        Dim playlist As XName = XMLns.GetName("playlist")
        Dim _public As XName = XMLns.GetName("public")
        Dim synchid As XName = XMLns.GetName("synchid")
        Dim user As XName = XMLns.GetName("user")

        _parent = parent

        ' Options must be loaded before anything else reads them through the indexer.
        optionsLoad()
        CheckLicensedSongs()

        Dim setting As tSQLsettings

        ' Each %name% placeholder in the template matches a column alias in the SELECT. Albums
        ' named 'Audio CD' and rows with an empty txtid are never returned.
        setting.SQL = "SELECT album.id as aid, album.name as aname, duration, count, year, storage.path||album.path||'\cover.jpg' as aimg, interpreter.id as iid, interpreter.name as iname FROM album LEFT JOIN interpreter ON album.interpreter_id=interpreter.id LEFT JOIN storage ON album.storage_id=storage.id WHERE NOT album.name='Audio CD' AND NOT album.txtid='' AND album.txtid LIKE('%{query}%') ORDER BY album.name LIMIT {offset},{count}"
        setting.template = New XElement(_album, New XElement(id, "%aid%"), New XElement(name, "%aname%"), New XElement(duration, "%duration%"), New XElement(count, "%count%"), New XElement(year, "%year%"), New XElement(status, "1"), New XElement(interpreter, New XElement(id, "%iid%"), New XElement(name, "%iname%")), New XElement(cover, "%aimg%"))
        SQLsettings("albums") = setting

        setting.SQL = "SELECT id, name FROM interpreter WHERE NOT name='Audio CD' AND NOT txtid='' AND txtid LIKE('%{query}%') ORDER BY name LIMIT {offset},{count}"
        setting.template = New XElement(interpreter, New XElement(id, "%id%"), New XElement(name, "%name%"))
        SQLsettings("interpreters") = setting

        setting.SQL = "SELECT song.id as tid, song.name as tname, song.duration as tduration, song.status as tstatus, album.id as aid, album.name as aname, interpreter.id as iid, interpreter.name as iname FROM song LEFT JOIN interpreter ON song.interpreter_id=interpreter.id LEFT JOIN album ON song.album_id=album.id WHERE NOT song.txtid='' AND song.txtid LIKE('%{query}%') ORDER BY song.name LIMIT {offset},{count}"
        setting.template = New XElement(track, New XElement(id, "%tid%"), New XElement(name, "%tname%"), New XElement(duration, "%tduration%"), New XElement(status, "%tstatus%"), New XElement(_album, New XElement(id, "%aid%"), New XElement(name, "%aname%")), New XElement(interpreter, New XElement(id, "%iid%"), New XElement(name, "%iname%")))
        SQLsettings("tracks") = setting

        ' user is 1 when synch_in is 0 or has the same absolute value as synch_out; for example 5
        ' and -5 give 1, while 3 and 7 give 0.
        setting.SQL = "SELECT id, name, duration, count, public, synch_in, NOT(NOT synch_in=0 AND NOT ABS(synch_in)=ABS(synch_out)) as user FROM playlist WHERE (user_id>=0) AND name LIKE('%{query}%') ORDER BY edited DESC LIMIT {offset},{count}"
        setting.template = New XElement(playlist, New XElement(id, "%id%"), New XElement(name, "%name%"), New XElement(duration, "%duration%"), New XElement(count, "%count%"), New XElement(_public, "%public%"), New XElement(synchid, "%synch_in%"), New XElement(user, "%user%"))
        SQLsettings("playlists") = setting

    End Sub

    ''' <summary>
    ''' Describes a local file for download handling, using only its ID3 tag. Ids are left empty, db
    ''' is "2", durations and track count are "0", and status is "1" only when the file exists.
    ''' </summary>
    Public Overrides Function DWLdataInfo(DataID As String, Optional XMLdbData As XElement = Nothing) As XElement

        Dim XMLns As XNamespace = XNamespace.Get("")

        Dim _data As XName = XMLns.GetName("data")
        Dim _song As XName = XMLns.GetName("song")
        Dim db As XName = XMLns.GetName("db")
        Dim id As XName = XMLns.GetName("id")
        Dim status As XName = XMLns.GetName("status")
        Dim path As XName = XMLns.GetName("path")
        Dim name As XName = XMLns.GetName("name")
        Dim genre As XName = XMLns.GetName("genre")
        Dim track As XName = XMLns.GetName("track")
        Dim duration As XName = XMLns.GetName("duration")
        Dim description As XName = XMLns.GetName("description")
        Dim storage As XName = XMLns.GetName("storage")
        Dim interpreter As XName = XMLns.GetName("interpreter")
        Dim _album As XName = XMLns.GetName("album")
        Dim year As XName = XMLns.GetName("year")
        Dim trackcount As XName = XMLns.GetName("trackcount")
        Dim cover As XName = XMLns.GetName("cover")

        Try

            ' Keeps only the text after the first "|": IndexOf is zero-based and Mid is one-based,
            ' hence +2. "abc|C:\x.mp3" gives "C:\x.mp3".
            If DataID.IndexOf("|") > -1 Then DataID = Mid(DataID, DataID.IndexOf("|") + 2)
            Dim ID3 As New SolsaTix.ID3tag.load(DataID)

            Dim xml As New XElement(_data, _
                                    New XElement(_song, _
                                                 New XElement(db, "2"), _
                                                 New XElement(id, ""), _
                                                 New XElement(status, IIf(IO.File.Exists(DataID), "1", "0")), _
                                                 New XElement(path, DataID), _
                                                 New XElement(name, ID3.title), _
                                                 New XElement(genre, ID3.genre), _
                                                 New XElement(track, ID3.track), _
                                                 New XElement(duration, "0"), _
                                                 New XElement(description, ID3.description), _
                                                 New XElement(storage, _
                                                              New XElement(id, "0"), _
                                                              New XElement(path, ""))), _
                                    New XElement(interpreter, _
                                                 New XElement(db, "2"), _
                                                 New XElement(id, ""), _
                                                 New XElement(name, ID3.artist)), _
                                    New XElement(_album, _
                                                 New XElement(db, "2"), _
                                                 New XElement(id, ""), _
                                                 New XElement(name, ID3.album), _
                                                 New XElement(year, ID3.year), _
                                                 New XElement(trackcount, "0"), _
                                                 New XElement(duration, "0"), _
                                                 New XElement(cover, ""), _
                                                 New XElement(interpreter, _
                                                              New XElement(db, "2"), _
                                                              New XElement(id, ""), _
                                                              New XElement(name, ID3.artist))))

            Return xml

        Catch ex As Exception
            Log.Add("cLocal.DWLdataInfo", ex.Message, cLog.msgType.exception)

            ' Any failure, such as an unreadable tag, falls back to the default info for the
            ' already-stripped path.
            Return DefaultDWLdataInfo(DataID, "2")
        End Try

    End Function

    ''' <summary>
    ''' The name-keyed indexer used as Me(name) elsewhere.
    ''' </summary>
    Default Public Property options(ByVal name As String, Optional SQLconnect As SQLiteConnection = Nothing, Optional CloseSQLconnect As Boolean = True) As String
        Get

            SyncLock _optionsListLock
                _optionsListHits += 1
                If _optionsList.ContainsKey(name) Then
                    Return _optionsList(name)
                Else
                    ' Missing options read as "0", which callers treat as "not set".
                    Return "0"
                End If
            End SyncLock

        End Get
        Set(value As String)

            Dim valueIsDifferent As Boolean = False

            SyncLock _optionsListLock
                _optionsListHits += 1
                If Not _optionsList.ContainsKey(name) Then
                    _optionsList.Add(name, value)
                    valueIsDifferent = True
                ElseIf Not _optionsList(name) = value Then
                    _optionsList(name) = value
                    valueIsDifferent = True
                End If
                ' Only a new or changed value is copied into the pending-changes dictionary, keyed
                ' by name, so writing an identical value records nothing.
                If valueIsDifferent Then
                    If Not _optionsList_save.ContainsKey(name) Then
                        _optionsList_save.Add(name, value)
                    Else
                        _optionsList_save(name) = value
                    End If
                End If
            End SyncLock

        End Set
    End Property

    Sub optionsLoad()

        Dim XMLns As XNamespace = XNamespace.Get("")

        Dim item As XName = XMLns.GetName("item")
        Dim name As XName = XMLns.GetName("name")
        Dim data As XName = XMLns.GetName("data")

        Dim rowTemplate As XElement = New XElement(item, New XElement(name, "%item%"), New XElement(data, "%data%"))

        ' Loads every row of the options table, mapping its item and data columns into <name> and
        ' <data> children.
        Dim dbXML As XElement = SQL.SQLtoXML(Nothing, "SELECT item, data FROM options", rowTemplate.ToString, True, "data", Nothing)

        SyncLock _optionsListLock
            For Each i As XElement In dbXML.Elements
                ' Dictionary.Add throws if the table holds the same item name twice.
                _optionsList.Add(i.Elements(name).Value, i.Elements(data).Value)
            Next
        End SyncLock

        ' An absent or zero storage limit is set to 5120. Because this goes through the setter,
        ' the value is also marked as a pending change.
        If Convert.ToInt32(options("storage-limit")) = 0 Then
            options("storage-limit") = 1024 * 5
        End If

        Log.Add("cLocal.optionsLoad", _optionsList.Count & " options items was loaded..", cLog.msgType.information)

    End Sub

End Class
