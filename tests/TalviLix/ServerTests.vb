Imports System.Net
Imports TalviLix

''' <summary>
''' The jobs that talk to the servers (stand-ins in stubs/Servers behind http_proxy): sign-in,
''' offline and back, search, catalogue, downloads, my radio, playlist synch, played songs and
''' unsorted lists. What the player sent is read back with api.php?action=state.
''' </summary>
<Collection("Player")>
Public Class ServerTests

    ''' <summary>
    ''' The fixture of the "Player" collection, shared with the request tests.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>What the stand-in application server has kept, fetched through the proxy.</summary>
    Private Shared Function State() As XElement
        ' Fetches the server's record of what the player sent and parses it as UTF-8 XML, so names
        ' with accents compare exactly.
        Using wc As New WebClient
            wc.Encoding = System.Text.Encoding.UTF8
            Return XElement.Parse(wc.DownloadString("http://203.0.113.10/api.php?action=state"))
        End Using
    End Function

    ''' <summary>A tagged MP3 from the stand-in's file host, saved in a temp folder; its path as the program writes it.</summary>
    Private Shared Function SampleFile(ByVal trackID As String) As String
        ' Each sample goes into a new temp folder and is named after the track, so repeated calls
        ' do not collide.
        Dim file As String = Path.Combine(NewTempDir(), "sample" & trackID & ".mp3")
        Using wc As New WebClient
            wc.DownloadFile("http://subdown.sylaza.cz/ukazky/" & trackID & ".mp3", file)
        End Using
        Return file.Replace("/", "\")
    End Function

    ''' <summary>Sends a request with its own tag and returns every response to it, up to the one that matches last.</summary>
    Private Function Ask(ByVal action As String, ByVal body As XElement, ByVal last As Func(Of XElement, Boolean), Optional ByVal timeoutSeconds As Integer = 60) As List(Of XElement)
        ' A fresh tag per call, so replies of earlier requests with the same action are never
        ' mixed in.
        Dim tag As String = "srv-" & Guid.NewGuid.ToString("N")
        fixture.Request(action, body, tag)
        Dim mine As Func(Of XElement, Boolean) = Function(x) x.Name = "goq" AndAlso x.<request>.@tag = tag
        ' First waits until a reply with this tag satisfies last. Then a timeout-0 scan gathers
        ' every reply with the tag, in arrival order, ending with the matching one.
        Assert.NotNull(fixture.Client.WaitFor(Function(x) mine(x) AndAlso last(x.<responses>.Elements.First), timeoutSeconds))
        Dim found As New List(Of XElement)
        fixture.Client.WaitFor(Function(x)
                                   If mine(x) Then found.Add(x.<responses>.Elements.First)
                                   Return False
                               End Function, 0)
        Return found
    End Function

    Private Function SongStatus(ByVal id As String) As String
        ' The status column of one song as text, e.g. "1" after a finished download.
        Return SQL.SQLoneRow(Nothing, "SELECT status FROM song WHERE id='" & id & "'", True)("status")
    End Function

    <Fact>
    Public Sub SignInAcceptsAUserAndRefusesAWrongPasswordAndASubscription()
        fixture.Client.Clear()
        ' A right password gives status "0". A system userlogin message then carries user id "1",
        ' and the server records a session with the player's hash.
        Dim ok As XElement = Ask("formsubmit", <r><name>userlogin</name><username>alice</username><password>alice123</password></r>, Function(x) x.Name = "formsubmit").Last
        Assert.Equal("0", ok.<status>.Value)
        Assert.Equal("1", fixture.Client.WaitFor(Function(x) x.Name = "system" AndAlso x.@name = "userlogin").<id>.Value)
        Assert.Contains(State().<sessions>.<session>, Function(s) s.@hash = User.sessionHash AndAlso s.@user = "1")

        Dim wrong As XElement = Ask("formsubmit", <r><name>userlogin</name><username>alice</username><password>bob456</password></r>, Function(x) x.Name = "formsubmit").Last
        Assert.Equal("1", wrong.<status>.Value)

        ' The second login form, for a subscription, is refused with status "2" and leaves
        ' licenseID at 0, which later download tests depend on.
        Dim subscription As XElement = Ask("formsubmit", <r><name>izyuserlogin</name><username>alice</username><password>alice123</password></r>, Function(x) x.Name = "formsubmit").Last
        Assert.Equal("2", subscription.<status>.Value)
        Assert.Equal(0, User.licenseID)
    End Sub

    ''' <summary>
    ''' The server stops answering: for this test alone every request goes to a proxy on a closed
    ''' port (WebRequest.DefaultWebProxy, which Mono's HttpWebRequest takes when it is created).
    ''' </summary>
    <Fact>
    Public Sub GoesOfflineWhenTheServerDoesNotAnswerAndBackOnline()
        ' Keeps the proxy, so it can be restored in Finally whatever fails.
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Try
            ' A proxy on closed port 9 makes every request fail. ServerAction returns Nothing, and
            ' the user drops out of online mode.
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:9")
            Assert.Null(User.ServerAction("ping", <data></data>))
            Assert.False(User.OnlineMode)
            Assert.False(User.appServerInitialized)
            ' Restoring the proxy alone is not enough: ServerAction still returns Nothing until
            ' ServerInit(True) brings the user back online.
            WebRequest.DefaultWebProxy = proxy
            Assert.Null(User.ServerAction("ping", <data></data>))

            User.ServerInit(True)
            Assert.True(User.OnlineMode)
            Assert.Equal("0", User.ServerAction("ping", <data></data>).<status>.<code>.Value)
        Finally
            WebRequest.DefaultWebProxy = proxy
            ' Re-initialises if the test stopped while offline, so later tests find the server
            ' reachable.
            If Not User.OnlineMode Then User.ServerInit(True)
        End Try
    End Sub

    <Fact>
    Public Sub SearchesLocalShopAndBandZone()
        ' Adds a downloaded sample to the library, so the local source has a match for the
        ' accented query.
        Assert.True(Media.local.AddSong("2-|" & SampleFile("1001")))
        Dim found As List(Of XElement) = Ask("search", <r><query>Déšť</query><media>local,sylaza,bandzone</media><what>interpreters,albums,tracks</what></r>, Function(x) x.<end>.Value = "1")
        Dim tracks As List(Of String) = found.SelectMany(Function(s) s.<tracks>.<data>.<track>.<id>).Select(Function(i) i.Value).ToList
        Assert.Contains(tracks, Function(i) i.StartsWith("2-"))
        Assert.Contains("1-1001", tracks)

        ' A query for one source only must yield exactly one track, one album and one interpreter,
        ' with those ids.
        found = Ask("search", <r><query>sklep</query><media>bandzone</media><what>interpreters,albums,tracks</what></r>, Function(x) x.<end>.Value = "1")
        Assert.Equal({"5-111"}, found.SelectMany(Function(s) s.<tracks>.<data>.<track>.<id>).Select(Function(i) i.Value))
        Assert.Equal({"5-11"}, found.SelectMany(Function(s) s.<albums>.<data>.<album>.<id>).Select(Function(i) i.Value))
        Assert.Equal({"5-1|Garážníci"}, found.SelectMany(Function(s) s.<interpreters>.<data>.<interpreter>).Select(Function(i) i.<id>.Value & "|" & i.<name>.Value))
    End Sub

    <Fact>
    Public Sub ShowsAnInterpretersAndAnAlbumsCatalogue()
        Dim found As List(Of XElement) = Ask("catalogue", <r><type>interpreter</type><id>1-10</id><what>interpreter,albums,toptracks,interpreters</what></r>, Function(x) x.<end>.Value = "1")
        ' Catalogue replies come from several sources; Last picks the last reply that holds
        ' albums.
        Dim shop As XElement = found.Last(Function(c) c.<albums>.Any)
        Assert.Equal({"1-100", "1-101"}, shop.<albums>.Descendants("album").Select(Function(a) a.<id>.Value))
        Assert.Equal(3, shop.<toptracks>.Descendants("track").Count)
        Assert.Contains("Jan Novák Trio", shop.<interpreters>.Descendants("name").Select(Function(n) n.Value))

        found = Ask("catalogue", <r><type>album</type><id>1-100</id><what>album,tracks</what></r>, Function(x) x.<end>.Value = "1")
        shop = found.Last(Function(c) c.<tracks>.Any)
        Assert.Equal("Noční Město", shop.<album>.<name>.Value)
        Assert.Equal({"1-1000", "1-1001"}, shop.<tracks>.Descendants("track").Select(Function(t) t.<id>.Value))
    End Sub

    <Fact>
    Public Sub DownloadsABandZoneTrackIntoTheLibrary()
        fixture.Client.Clear()
        fixture.Request("trackdownload", <r><id>5-112</id></r>)
        ' Waits up to 60 s for the "done" tick of this song. The song's status must then be "1",
        ' and its file must exist at the storage path joined with the song's path.
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onDownloadTick" AndAlso x.<id>.Value = "5-112" AndAlso x.<status>.Value = "done", 60))
        Assert.Equal("1", SongStatus("5-112"))
        Dim row As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT storage.path||song.path AS file FROM song LEFT JOIN storage ON storage.id=song.storage_id WHERE song.id='5-112'", True)
        Assert.True(File.Exists(row("file")), row("file"))
    End Sub

    ''' <summary>
    ''' A stopped download lets go of its connection: after two stopped downloads (as many
    ''' connections as a server gets at once) a third one from that server still goes through.
    ''' The server here (on this machine, so not behind the proxy) sends the start of a long file
    ''' and waits, or a short file whole.
    ''' </summary>
    <Fact>
    Public Sub AStoppedDownloadLetsGoOfItsConnection()
        ' Port 0 lets the system pick a free port, which the URL then uses.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim url As String = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/"
        Dim clients As New List(Of Sockets.TcpClient)
        Dim server As New Threading.Thread(Sub()
                                               Try
                                                   Do
                                                       Dim client As Sockets.TcpClient = listener.AcceptTcpClient()
                                                       SyncLock clients
                                                           clients.Add(client)
                                                       End SyncLock
                                                       Dim stream As Sockets.NetworkStream = client.GetStream()
                                                       Dim head(4095) As Byte
                                                       ' Reads the request head once and checks whether the
                                                       ' path contains /short.
                                                       Dim isShort As Boolean = Text.Encoding.ASCII.GetString(head, 0, stream.Read(head, 0, head.Length)).Contains("/short")
                                                       ' The long reply promises 1000000 bytes but sends
                                                       ' only 1000, so a download of it hangs until
                                                       ' stopped. The short reply is complete at 1000
                                                       ' bytes.
                                                       Dim reply As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & If(isShort, 1000, 1000000) & vbCrLf & vbCrLf)
                                                       stream.Write(reply, 0, reply.Length)
                                                       stream.Write(New Byte(999) {}, 0, 1000)
                                                   Loop
                                               Catch
                                               End Try
                                           End Sub)
        ' A background thread, so a server thread still blocked cannot keep the test process
        ' alive.
        server.IsBackground = True
        server.Start()
        Dim folder As String = NewTempDir()
        Dim third As Task(Of Boolean)
        Dim done As Boolean
        Try
            For i As Integer = 1 To 2
                Dim stopped As New cDwl
                ' Aborts each download as soon as it starts, so Download returns False with its
                ' connection given up.
                AddHandler stopped.DownloadStart, Sub() stopped.Abort()
                Assert.False(stopped.Download(url & "long.mp3", folder & "\long" & i & ".mp3"))
            Next
            ' Runs the third download on its own task, so a download stuck waiting for a free
            ' connection shows up as a timeout instead of a hung test.
            third = Task.Run(Function() (New cDwl).Download(url & "short.mp3", folder & "\short.mp3"))
            done = third.Wait(20000)
        Finally
            ' Stops the listener and closes every accepted socket, which ends the server thread
            ' and the hanging replies.
            listener.Stop()
            SyncLock clients
                clients.ForEach(Sub(c) c.Close())
            End SyncLock
        End Try
        Assert.True(done, "the third download still waits for a connection")
        Assert.True(third.Result)
        Assert.Equal(1000, New FileInfo(Path.Combine(folder, "short.mp3")).Length)
    End Sub

    ''' <summary>
    ''' Without a subscription (licenseID 0; the stand-in refuses every subscription login) the
    ''' downloader passes shop tracks by: queued before a BandZone track, the shop track is still
    ''' waiting when the BandZone one is done.
    ''' </summary>
    <Fact>
    Public Sub AShopTrackIsStoppedByTheLicence()
        Assert.Equal(0, User.licenseID)
        fixture.Client.Clear()
        fixture.Request("trackdownload", <r><id>1-1010</id></r>)
        ' The shop track is queued first and must reach its "insert" tick before the other song is
        ' requested.
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onDownloadTick" AndAlso x.<id>.Value = "1-1010" AndAlso x.<status>.Value = "insert"))
        fixture.Request("trackdownload", <r><id>5-111</id></r>)
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onDownloadTick" AndAlso x.<id>.Value = "5-111" AndAlso x.<status>.Value = "done", 60))
        ' After the other song is done, the shop track still has status "100" and a row in
        ' downloader. No tick other than "insert" was logged for it.
        Assert.Equal("100", SongStatus("1-1010"))
        Assert.Equal("1-1010", SQL.SQLoneRow(Nothing, "SELECT song_id FROM downloader WHERE song_id='1-1010'", True)("song_id"))
        Assert.Null(fixture.Client.WaitFor(Function(x) x.@name = "onDownloadTick" AndAlso x.<id>.Value = "1-1010" AndAlso x.<status>.Value <> "insert", 0))

        ' with a subscription the downloader would ask the licence server, which refuses
        Dim info As XElement = Media.db(1).DWLdataInfo("1010")
        Assert.NotEqual("", info.<song>.<contentid>.Value)
        Assert.False(Media.db(1).UnlockData(info.<song>.<contentid>.Value))
    End Sub

    <Fact>
    Public Sub MyRadioIsMadeFromTheServersList()
        fixture.Client.Clear()
        fixture.Request("myradio", <r><id>5-1</id></r>)
        ' Waits for onMyRadio for this interpreter, or for onMyRadioFailed. Failure then shows as
        ' a wrong event name instead of a timeout.
        Dim radio As XElement = fixture.Client.WaitFor(Function(x) x.Name = "event" AndAlso ((x.@name = "onMyRadio" AndAlso x.<id>.Value = "5-1") OrElse x.@name = "onMyRadioFailed"), 60)
        Assert.Equal("onMyRadio", radio.@name)
        ' The radio playlist takes its name from the server's list. The two songs of that list are
        ' stored in myradio_data.
        Assert.Equal("Rádio Garážníci", Media.local("playlist-myradio-name"))
        Assert.Equal("2", SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS count FROM myradio_data WHERE interpreter_id='5-1'", True)("count"))
    End Sub

    <Fact>
    Public Sub SynchsAPublicPlaylistOut()
        ' A random suffix makes the name unique, so the server's playlist list holds only this
        ' run's entry.
        Dim name As String = "Ven " & Guid.NewGuid.ToString("N").Substring(0, 6)
        ' public 1 makes the new playlist go out to the server. The test waits for the
        ' lastplaylists reply, after which the server has stored it.
        Ask("playlistnew", <r><synchid>0</synchid><playlistname><%= name %></playlistname><public>1</public></r>, Function(x) x.Name = "lastplaylists")
        Dim kept As XElement = State().<playlists>.<playlist>.FirstOrDefault(Function(p) p.@name = name)
        Assert.NotNull(kept)
        ' The server's id for the playlist must be stored locally in synch_out.
        Assert.Equal(kept.@id, SQL.SQLoneRow(Nothing, "SELECT synch_out FROM playlist WHERE name='" & name & "'", True)("synch_out"))
    End Sub

    ''' <summary>
    ''' Another player shares a playlist (sent to the stand-in as that player sends it); subscribing
    ''' to it brings its songs in, and a later change comes in with the next synch.
    ''' </summary>
    <Fact>
    Public Sub SynchsASharedPlaylistIn()
        ' Requests as user 2 put a shared playlist on the server as another player would. The
        ' first request returns the global id, and the second sends its song list.
        Dim api As String = "http://203.0.113.10/api.php?action=playlist&user=2&data="
        Dim globalID As String
        Using wc As New WebClient
            wc.Encoding = System.Text.Encoding.UTF8
            globalID = XElement.Parse(wc.DownloadString(api & Uri.EscapeDataString(<playlist><id>0</id><localid>7</localid><name>Sdílený</name><count>1</count><duration>8</duration><public>1</public><stamp>2026-01-02 03:04:05</stamp></playlist>.ToString)))...<id>.Value
            wc.DownloadString(api & Uri.EscapeDataString(<root><playlistout><id><%= globalID %></id><stamp>2026-01-02 03:04:05</stamp><playlist>5:111</playlist></playlistout></root>.ToString))
        End Using
        Dim songs As Func(Of String, String()) = Function(id) SQL.SQLtoXML(Nothing, "SELECT song_id FROM playlist_data WHERE playlist_id=" & id & " ORDER BY rank", "<id>%song_id%</id>", True, "data", Nothing).Elements.Select(Function(e) e.Value).ToArray

        ' A playlistnew with a synchid subscribes to the shared playlist. The local copy is found
        ' by synch_in and must hold the shared songs.
        Ask("playlistnew", <r><synchid><%= globalID %></synchid><playlistname>Sdílený</playlistname><public>0</public></r>, Function(x) x.Name = "lastplaylists")
        Dim local As String = SQL.SQLoneRow(Nothing, "SELECT id FROM playlist WHERE synch_in='" & globalID & "'", True)("id")
        Assert.Equal({"5-111"}, songs(local))

        Using wc As New WebClient
            ' Sends a changed song list with a later stamp. SynchIn(True, 0) must then replace the
            ' local songs in the new order.
            wc.DownloadString(api & Uri.EscapeDataString(<root><playlistout><id><%= globalID %></id><stamp>2026-01-03 03:04:05</stamp><playlist>5:112|5:111</playlist></playlistout></root>.ToString))
        End Using
        fixture.Client.Clear()
        Playlists.SynchIn(True, 0)
        Assert.Equal({"5-112", "5-111"}, songs(local))
        ' onPlaylistSynched lists the changed playlists as comma-separated ids, and the local copy
        ' must be among them.
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlaylistSynched" AndAlso x.<id>.Value.Split(","c).Contains(local)))
    End Sub

    <Fact>
    Public Sub SendsPlayedSongsAndUnsortedLists()
        ' Counts the played entries the server holds for this song, so one SongPlayed call must
        ' add exactly one.
        Dim played As Func(Of Integer) = Function() State().<played>.<played>.Count(Function(p) p.Value.StartsWith("5:111:0:"))
        Dim before As Integer = played()
        Media.local.SongPlayed("5-111")
        Assert.Equal(before + 1, played())

        Dim song As String = "2-|" & SampleFile("1100")
        Assert.True(Media.local.AddSong(song))
        ' Counts unsorted entries for this song whose track name is the sample's title.
        Dim unsorted As Func(Of Integer) = Function() State().<unsorted>.<unsorted>.Count(Function(u) u.<id>.Value = song AndAlso u.<track>.Value = "Návrat")
        before = unsorted()
        ' each call sends the 15 longest songs not yet checked; earlier tests leave others waiting
        For batch As Integer = 1 To 20
            Media.local.SendUnsortedSongs()
            If unsorted() > before Then Exit For
        Next
        Assert.Equal(before + 1, unsorted())
        ' A song that was sent has a lastcheck, so the next call must not send it again; the count
        ' stays at before + 1.
        Assert.NotEqual("", SQL.SQLoneRow(Nothing, "SELECT lastcheck FROM song WHERE id='" & song & "'", True)("lastcheck"))
        Media.local.SendUnsortedSongs()
        Assert.Equal(before + 1, unsorted())
    End Sub

End Class
