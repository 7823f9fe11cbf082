Imports System.Data.SQLite
Imports System.Threading
Imports TalviLix

''' <summary>
''' The page's requests about tracks, search, autocomplete, catalogue and my radio, each sent as
''' the page sends it (GUIinput.Request) and checked by what the page gets back.
''' </summary>
<Collection("Player")>
Public Class RequestTrackTests

    ''' <summary>
    ''' The fixture of the "Player" collection, shared with the other request tests.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub TrackGivesTheSongsInfo()
        Dim id As String = LocalSong(fixture, "Info Song", "Info Band", "Info Album")
        ' Ask tags the request with its own tracker, and Reply waits for the first reply carrying
        ' that tag.
        Dim track As XElement = Reply(fixture, Ask(fixture, "track", <r><id><%= id %></id></r>))
        Assert.Equal(id, track.<id>.Value)
        Assert.Equal("Info Song", track.<name>.Value)
        Assert.Equal("Info Band", track.<interpreter>.<name>.Value)
        Assert.Equal("Info Album", track.<album>.<name>.Value)
    End Sub

    ''' <summary>A tab in a song's name reaches the page escaped, as JSON strings must have it.</summary>
    <Fact>
    Public Sub TrackReachesThePageAsValidJson()
        Dim id As String = LocalSong(fixture, "Tab" & vbTab & "Song", "Json Band", "Json Album")
        Dim track As XElement = Reply(fixture, Ask(fixture, "track", <r><id><%= id %></id></r>))
        Assert.Equal("Tab" & vbTab & "Song", track.<name>.Value)
        Assert.Contains("""name"":""Tab\u0009Song""", Xml2JSON(track))
    End Sub

    <Fact>
    Public Sub TrackStatusListsOnlyTheLocalSongsAsked()
        Dim id As String = LocalSong(fixture, "Status Song", "Status Band", "Status Album")
        ' Asks for one library song and one id the library does not hold. Only the library song
        ' comes back, as "id:1".
        Dim status As XElement = Reply(fixture, Ask(fixture, "trackstatus", <r><ids><%= id %>,1-999999</ids></r>))
        Assert.Equal({id & ":1"}, status...<track>.Select(Function(t) t.<id>.Value & ":" & t.<status>.Value).ToArray)
    End Sub

    <Fact>
    Public Sub TrackScoreKeepsTheRateAndTags()
        Dim id As String = LocalSong(fixture, "Score Song", "Score Band", "Score Album")
        ' Waits for the handler's jrequestend, so the rate and tags are stored before the track is
        ' read back.
        Finished(fixture, Ask(fixture, "trackscore", <r><id><%= id %></id><rate>4</rate><tags>klid,noc</tags></r>))
        Dim track As XElement = Reply(fixture, Ask(fixture, "track", <r><id><%= id %></id></r>))
        Assert.Equal("4", track.<rate>.Value)
        Assert.Equal("klid,noc", track.<tags>.Value)
    End Sub

    <Fact>
    Public Sub TrackEditRenamesThroughItsInputBox()
        Dim id As String = LocalSong(fixture, "Old Name", "Edit Band", "Edit Album")
        ' Started before the request, so the window list it snapshots does not yet contain the
        ' rename dialog. It types the new name, presses Return and yields the dialog's title.
        Dim box As Task(Of String) = AnswerWindow(, "nove jmeno")
        Dim tag As String = Ask(fixture, "trackedit", <r><id><%= id %></id><name>Old Name</name></r>)
        ' Result blocks until the dialog has been found and answered, or until AnswerWindow gives
        ' up.
        Assert.Equal("Změna názvu skladby", box.Result)
        ' Matches on the song id, because other onTrackEdit events may be in the log.
        Dim renamed As XElement = fixture.Client.WaitFor(Function(x) x.@name = "onTrackEdit" AndAlso x.<id>.Value = id)
        Assert.Equal("nove jmeno", renamed.<name>.Value)
        Assert.Equal("nove jmeno", Reply(fixture, Ask(fixture, "track", <r><id><%= id %></id></r>)).<name>.Value)
    End Sub

    <Fact>
    Public Sub AutoCompleteFindsPlaylistsInterpretersAndTracks()
        Dim id As String = LocalSong(fixture, "Doplnovana", "Doplneny Interpret", "Auto Album")
        ' One autocomplete kind per request. The first track found for the prefix must be the new
        ' song, and the first interpreter label its artist.
        Dim tracks As XElement = Reply(fixture, Ask(fixture, "autocomplete", <r><name>tracks</name><query>Doplnov</query><offset>0</offset><limit>5</limit></r>))
        Assert.Equal(id, tracks.<tracks>...<id>.First.Value)
        Dim interpreters As XElement = Reply(fixture, Ask(fixture, "autocomplete", <r><name>interpreters</name><query>Doplneny</query><offset>0</offset><limit>5</limit></r>))
        Assert.Equal("Doplneny Interpret", interpreters.<interpreters>...<label>.First.Value)
        Dim playlists As XElement = Reply(fixture, Ask(fixture, "autocomplete", <r><name>playlists</name><query></query><offset>0</offset><limit>5</limit></r>))
        ' An empty query for playlists still returns a total.
        Assert.NotEmpty(playlists.<playlists>.<total>.Value)
    End Sub

    <Fact>
    Public Sub CatalogueOfALocalAlbumGivesTheAlbumAndItsTracks()
        Dim id As String = LocalSong(fixture, "Katalog Pisen", "Katalog Band", "Katalog Album")
        ' Takes the album id the library gave the new song, so the catalogue request names a local
        ' album.
        Dim albumID As String = Media.local.GetSongInfo(id).<album>.<id>.Value
        Dim tag As String = Ask(fixture, "catalogue", <r><type>album</type><id><%= albumID %></id><what>album,tracks</what></r>)
        ' Catalogue answers in several replies, so the test waits until one of them has end "1".
        ' It then reads the second reply as the local album.
        Dim got As List(Of XElement) = Replies(fixture, tag, Function(all) all.Any(Function(r) r.<end>.Value = "1"))
        Dim local As XElement = got(1)
        Assert.Equal("Katalog Album", local.<album>.<name>.Value)
        Assert.Contains(id, local.<tracks>...<id>.Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub SearchFindsAPlaylistByItsNameWithSpacesAndAccents()
        Dim id As Integer = Playlists.CreateNew("Hledaný seznam", 0)
        ' The query keeps its space and accented letter. The playlist's id must be in the second
        ' reply, and the test waits for end "1" first.
        Dim got As List(Of XElement) = Replies(fixture, Ask(fixture, "search", <r><query>Hledaný seznam</query><media>local</media><what>playlists</what></r>), Function(all) all.Any(Function(r) r.<end>.Value = "1"))
        Assert.Contains(CStr(id), got(1)...<playlist>.<id>.Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub TotalCountsAQueryWithoutOrderOrLimit()
        LocalSong(fixture, "Spocitana", "Pocet Band", "Pocet Album")
        Dim total As String = ""
        ' Passing total asks SQLtoXML for the row count of the whole query. It must equal COUNT(*)
        ' of the same WHERE clause.
        SQL.SQLtoXML(Nothing, "SELECT id FROM song WHERE status=1", "<id>%id%</id>", True, "data", total)
        Assert.Equal(SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS n FROM song WHERE status=1", True)("n"), total)
    End Sub

    ''' <summary>
    ''' Rows of a batch insert that fails while another program holds the database (inserts wait
    ''' for it 1 s here instead of 30) go in with the next batch.
    ''' </summary>
    <Fact>
    Public Sub BatchInsertKeepsTheRowsABusyDatabaseRefused()
        ' Each row is one SELECT, so a batch is a chain of SELECTs joined by UNION ALL and
        ' appended to this INSERT.
        Dim query As String = "INSERT INTO myradio_data (interpreter_id,album_id,song_id)"
        ' A fresh marker in interpreter_id, so only this test's rows are counted and deleted.
        Dim mark As String = Guid.NewGuid().ToString("N")
        Dim rows As String = " SELECT '" & mark & "','1','1'"
        Dim count As Integer = 0
        Dim saved As String = DatabasePath
        ' A second connection takes the write lock with BEGIN IMMEDIATE, so the program's insert
        ' cannot write.
        Using other As New SQLiteConnection("Data Source=" & saved)
            other.Open()
            Using cmd As SQLiteCommand = other.CreateCommand()
                cmd.CommandText = "BEGIN IMMEDIATE"
                cmd.ExecuteNonQuery()
                ' Sets a timeout of 1 s on the program's connections, so the blocked insert fails
                ' quickly instead of waiting out its usual timeout.
                DatabasePath = saved & ";Default Timeout=1"
                Try
                    SQL.InsertDataToDB(query, rows, count, 1)
                Finally
                    DatabasePath = saved
                    cmd.CommandText = "ROLLBACK"
                    cmd.ExecuteNonQuery()
                End Try
            End Using
        End Using
        ' The test expects the refused row to still be in rows after the failed call. The next row
        ' is appended with UNION ALL, or alone if rows came back empty.
        rows &= IIf(rows = "", "", " UNION ALL") & " SELECT '" & mark & "','2','2'"
        SQL.InsertDataToDB(query, rows, count, 0)
        ' Two rows with the marker prove that the refused row went in with the second batch.
        Assert.Equal("2", SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS n FROM myradio_data WHERE interpreter_id=@mark", True, {New SQLiteParameter("@mark", mark)})("n"))
        ' Removes the marker rows, so myradio_data is left as it was.
        SQL.SQLexecute(Nothing, "DELETE FROM myradio_data WHERE interpreter_id=@mark", True, {New SQLiteParameter("@mark", mark)})
    End Sub

    <Fact>
    Public Sub MyRadioByInterpreterSimilarPreviousAndNew()
        ' Clears the log before each request, so the wait sees only this request's onMyRadio or
        ' onMyRadioFailed, for up to 60 s.
        Dim radio As Func(Of XElement, XElement) = Function(body)
                                                       fixture.Client.Clear()
                                                       Ask(fixture, "myradio", body)
                                                       Return fixture.Client.WaitFor(Function(x) x.@name = "onMyRadio" OrElse x.@name = "onMyRadioFailed", 60)
                                                   End Function
        Dim byInterpreter As XElement = radio(<r><id>1-10</id></r>)
        Assert.Equal({"onMyRadio", "1-10", "0"}, {byInterpreter.@name, byInterpreter.<id>.Value, byInterpreter.<similars>.Value})
        Dim similar As XElement = radio(<r><id>1-10</id><similars>1</similars></r>)
        Assert.Equal({"onMyRadio", "1-10", "1"}, {similar.@name, similar.<id>.Value, similar.<similars>.Value})
        ' id "_" repeats the previous radio, so the interpreter and the similars flag of the last
        ' request come back.
        Dim previous As XElement = radio(<r><id>_</id></r>)
        Assert.Equal({"onMyRadio", "1-10", "1"}, {previous.@name, previous.<id>.Value, previous.<similars>.Value})
        ' id 0 gives a reply without an interpreter id.
        Assert.Equal("", radio(<r><id>0</id></r>).<id>.Value)
    End Sub

End Class

''' <summary>What the request tests share: local songs, requests with their own tags, and dialogs.</summary>
Friend Module RequestHelp

    ''' <summary>
    ''' Numbers the tags. Interlocked keeps the numbers distinct when tests send requests from
    ''' several threads.
    ''' </summary>
    Private counter As Integer

    ''' <summary>Adds a song to the local library as an import does, and returns its id.</summary>
    Public Function LocalSong(ByVal fixture As PlayerFixture, ByVal title As String, ByVal artist As String, ByVal album As String) As String
        ' Builds lib\artist\album\title.mp3 under the fixture folder, so each song has its own
        ' file.
        Dim file As String = Path.Combine(fixture.Folder, "lib", artist, album, title & ".mp3")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Mp3.Make(file, 2, title, artist, album)
        ' The library id is "2-|" followed by the path, with slashes turned into backslashes as
        ' the program writes paths.
        Dim id As String = "2-|" & file.Replace("/", "\")
        ' AddSong must report success, or the tests that use the id would fail later and less
        ' clearly.
        Assert.True(Media.local.AddSong(id))
        Return id
    End Function

    ''' <summary>Sends a request with its own tag and tracker, and returns the tag.</summary>
    Public Function Ask(ByVal fixture As PlayerFixture, ByVal action As String, Optional ByVal body As XElement = Nothing) As String
        Dim tag As String = "rb" & Interlocked.Increment(counter)
        ' A request without a body still needs an element to carry the tracker.
        If body Is Nothing Then body = <r/>
        ' The tracker lets Finished match the handler's jrequestend, while the tag passed to
        ' Request marks the replies.
        body.Add(<tracker><%= tag %></tracker>)
        fixture.Request(action, body, tag)
        Return tag
    End Function

    ''' <summary>The replies to one request, once until holds for them (or after the timeout).</summary>
    Public Function Replies(ByVal fixture As PlayerFixture, ByVal tag As String, ByVal until As Func(Of List(Of XElement), Boolean), Optional ByVal timeoutSeconds As Integer = 30) As List(Of XElement)
        Dim found As New List(Of XElement)
        ' The predicate runs each time WaitFor checks. It re-collects every reply with this tag
        ' and stops once until holds for them.
        fixture.Client.WaitFor(Function(x)
                                   found = Collect(fixture, tag)
                                   Return until(found)
                               End Function, timeoutSeconds)
        ' After a timeout, found still holds the last collection, possibly empty.
        Return found
    End Function

    Private Function Collect(ByVal fixture As PlayerFixture, ByVal tag As String) As List(Of XElement)
        Dim all As New List(Of XElement)
        ' A timeout of 0 with a predicate that always returns False only walks over what the
        ' client already holds. Each goq reply with this tag adds its first response, in the order
        ' received.
        fixture.Client.WaitFor(Function(x)
                                   If x.Name = "goq" AndAlso x.<request>.@tag = tag Then all.Add(x.<responses>.Elements.First)
                                   Return False
                               End Function, 0)
        Return all
    End Function

    Public Function Reply(ByVal fixture As PlayerFixture, ByVal tag As String) As XElement
        ' Nothing if no reply arrives before the timeout.
        Return Replies(fixture, tag, Function(all) all.Count > 0).FirstOrDefault
    End Function

    ''' <summary>Waits until the request's handler has returned (its tracker's jrequestend).</summary>
    Public Sub Finished(ByVal fixture As PlayerFixture, ByVal tag As String, Optional ByVal timeoutSeconds As Integer = 60)
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@function = "jrequestend" AndAlso x.<tracker>.Value = tag, timeoutSeconds))
    End Sub

    ''' <summary>
    ''' Waits for the next window that shows up on the display, types text into it if given, presses
    ''' keys before it and then finalKey, and gives back the window's name (and its text, copied with
    ''' Ctrl+C, when copyText).
    ''' </summary>
    Public Function AnswerWindow(Optional ByVal keysBefore As String = Nothing, Optional ByVal text As String = Nothing, Optional ByVal finalKey As String = "Return", Optional ByVal timeoutSeconds As Integer = 30, Optional ByVal copyText As Boolean = False) As Task(Of String)
        ' The windows open before the task starts are ignored, so only a window that appears later
        ' is answered.
        Dim before As New HashSet(Of String)(Windows())
        Return Task.Run(Function()
                            Dim watch As Stopwatch = Stopwatch.StartNew()
                            While watch.Elapsed.TotalSeconds < timeoutSeconds
                                For Each win As String In Windows()
                                    If before.Contains(win) Then Continue For
                                    ' Waits 1.5 s after a new window shows up, giving it time to
                                    ' take keys before its name is read.
                                    Thread.Sleep(1500)
                                    Dim name As String = Tool("xdotool", "getwindowname " & win).Trim
                                    If copyText Then
                                        Tool("xdotool", "key --window " & win & " ctrl+c")
                                        Thread.Sleep(300)
                                        ' The clipboard read runs under timeout 3, so an empty
                                        ' clipboard cannot hang the task.
                                        name &= vbLf & Tool("timeout", "3 xclip -o -selection clipboard")
                                    End If
                                    If keysBefore IsNot Nothing Then Tool("xdotool", "key --window " & win & " " & keysBefore)
                                    If text IsNot Nothing Then Tool("xdotool", "type --window " & win & " """ & text & """")
                                    Thread.Sleep(300)
                                    If finalKey IsNot Nothing Then Tool("xdotool", "key --window " & win & " " & finalKey)
                                    ' Answers only the first new window, then returns. The task
                                    ' yields Nothing if none appears in time.
                                    Return name
                                Next
                                Thread.Sleep(200)
                            End While
                            Return Nothing
                        End Function)
    End Function

    Private Function Windows() As String()
        ' Visible top-level windows with any name, one window id per output line.
        Return Tool("xdotool", "search --onlyvisible --maxdepth 1 --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

End Module
