Imports System.Data.SQLite
Imports TalviLix

''' <summary>
''' Local songs for the request tests: silent MP3 files of one album, brought into the library by
''' cLocal.ImportDirectory as the import of a music folder does. The folder is given with
''' backslashes, as the program builds its paths (MONO_IOMAP maps them).
''' </summary>
Friend Module RequestSongs

    ''' <summary>
    ''' Album songs are cached by album name for the whole test run. Each album is made and imported
    ''' once, and later tests reuse its ids.
    ''' </summary>
    Private ReadOnly albums As New Dictionary(Of String, List(Of String))

    Public Function Album(ByVal fixture As PlayerFixture, ByVal name As String, Optional ByVal count As Integer = 3) As List(Of String)
        SyncLock albums
            If Not albums.ContainsKey(name) Then
                Dim dir As String = fixture.Folder & "\music\" & name
                Directory.CreateDirectory(dir)
                For i As Integer = 1 To count
                    ' Every file is 30 seconds long. For example, Album(fixture, "Pořadí") makes
                    ' 1.mp3 to 3.mp3, titled "Pořadí 1" to "Pořadí 3", all by "Interpret Pořadí".
                    Mp3.Make(dir & "\" & i & ".mp3", 30, name & " " & i, "Interpret " & name, name)
                Next
                Media.local.ImportDirectory(dir, "Interpret " & name, name)
                ' The ids are looked up by title in the order 1 to count, so index i - 1 holds
                ' track i. A later call for a cached name returns this list whatever count it
                ' passes.
                albums(name) = (From i In Enumerable.Range(1, count) Select SQL.SQLoneRow(Nothing, "SELECT id FROM song WHERE name=@name", True, {New SQLiteParameter("@name", name & " " & i)})("id")).ToList
            End If
            Return albums(name)
        End SyncLock
    End Function

    ''' <summary>Makes the current playlist hold these songs, in this order.</summary>
    Public Sub Fill(ByVal ids As IEnumerable(Of String))
        ' The playlist is emptied first so that it holds exactly these ids in the given order.
        Playlist.Empty()
        For Each id As String In ids
            Playlist.AddSong(id)
        Next
    End Sub

    Public Function TrackChange(ByVal fixture As PlayerFixture, ByVal id As String, Optional ByVal timeoutSeconds As Integer = 30) As XElement
        ' Gives Nothing if no onTrackChange for this id arrives within the timeout.
        Return fixture.Client.WaitFor(Function(x) x.@name = "onTrackChange" AndAlso x.<id>.Value = id, timeoutSeconds)
    End Function

End Module

''' <summary>
''' The player's requests (clientinit, playerplay, pause, forward, previous, move, volume, remove
''' queue) from GUIinput.Request to the events the client gets, and the dispatch of actions.
''' </summary>
<Collection("Player")>
Public Class RequestPlayerTests

    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' rank counts from 1. For example, rank 2 plays ids(1), the song "Pořadí 2". The kept messages
    ''' are cleared after the fill so only the change caused by this play can match.
    ''' </summary>
    Private Function PlayRank(ByVal ids As List(Of String), ByVal rank As Integer) As XElement
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><rank><%= rank %></rank></r>)
        Return TrackChange(fixture, ids(rank - 1))
    End Function

    <Fact>
    Public Sub ClientInitSendsPlayerUserPlaylistAndHomeScreen()
        fixture.Client.Clear()
        fixture.Request("clientinit")
        Dim init As XElement = fixture.Client.WaitFor(Function(x) x.<responses>.<clientinit>.Any)
        Assert.NotNull(init)
        Assert.Equal(CStr(Player.volume), init.<responses>.<clientinit>.<player>.<volume>.Value)
        Assert.Equal("0", init.<responses>.<clientinit>.<user>.<id>.Value)
        Assert.Equal(CStr(Playlist.id), init.<responses>.<playlistinit>.<id>.Value)
        Assert.Equal(CStr(Playlist.count), init.<responses>.<playlistinit>.<count>.Value)
        ' Exactly one hometracks response must come with the clientinit.
        Assert.Single(init.<responses>.<hometracks>)
    End Sub

    <Fact>
    Public Sub HomeScreenLastGivesTheNewestPlayedSong()
        Dim id As String = LocalSong(fixture, "Naposledy Hrana", "Naposledy Band", "Naposledy Album")
        ' lastplayed is set an hour ahead, so this song sorts as newer than any song played during
        ' other tests. That makes it the only track expected.
        SQL.SQLexecute(Nothing, "UPDATE song SET pcount=1, lastplayed=datetime('now','+1 hour') WHERE id=@id", True, {New SQLiteParameter("@id", id)})
        Assert.Equal({id}, Media.local.HomeScreenData("last").<lastplayed>.<track>.<id>.Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub PlayByRankPlaysThatPlaylistPosition()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Dim ev As XElement = PlayRank(ids, 2)
        Assert.NotNull(ev)
        Assert.Equal("Pořadí 2", ev.<name>.Value)
        ' The playlist position counts from 1, the same as rank, so rank 2 leaves position 2.
        Assert.Equal(2, Playlist.position)
    End Sub

    <Fact>
    Public Sub ForwardAndPreviousMoveAlongThePlaylist()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Assert.NotNull(PlayRank(ids, 2))
        ' Forward from position 2 must play ids(2), the third song.
        fixture.Request("playerforward")
        Assert.NotNull(TrackChange(fixture, ids(2)))
        ' Clearing first drops the onTrackChange for ids(1) left by PlayRank, so only the one
        ' caused by "previous" can match.
        fixture.Client.Clear()
        fixture.Request("playerprevious")
        Assert.NotNull(TrackChange(fixture, ids(1)))
        Assert.Equal(2, Playlist.position)
    End Sub

    <Fact>
    Public Sub PauseStopsThePlayingSong()
        Assert.NotNull(PlayRank(Album(fixture, "Pořadí"), 1))
        fixture.Request("playerpause")
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlayerTick" AndAlso x.<playstate>.Value = "paused"))
    End Sub

    <Fact>
    Public Sub MoveSeeksToThousandthsOfTheDuration()
        Assert.NotNull(PlayRank(Album(fixture, "Pořadí"), 1))
        ' The percent value is read as thousandths: 500 of a 30-second song is 15 seconds.
        fixture.Request("playermove", <r><percent>500</percent></r>)
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlayerTick" AndAlso CInt(x.<position>.Value) >= 15, 5))
        ' The upper bound leaves room for playback going on after the seek.
        Assert.InRange(Player.position, 14.5, 20)
    End Sub

    <Fact>
    Public Sub VolumeIsSetKeptAndAnnounced()
        fixture.Client.Clear()
        fixture.Request("playervolume", <r><percent>37</percent></r>)
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onVolumeChange" AndAlso x.<percent>.Value = "37"))
        Assert.Equal(37, Player.volume)
        ' The new volume is also kept in the local source's "player-volume" setting.
        Assert.Equal("37", Media.local("player-volume"))
    End Sub

    <Fact>
    Public Sub PlayByIdPlaysALocalSong()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        fixture.Client.Clear()
        ' ids(2) is the third song, whose title is "Pořadí 3".
        fixture.Request("playerplay", <r><id><%= ids(2) %></id></r>)
        Assert.Equal("Pořadí 3", TrackChange(fixture, ids(2)).<name>.Value)
    End Sub

    <Fact>
    Public Sub PlayByIdDownloadsABandZoneTrackFirst()
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><id>5-112</id></r>)
        ' The 90-second wait leaves time for the download that comes before playback.
        Assert.NotNull(TrackChange(fixture, "5-112", 90))
        Assert.Equal("1", SQL.SQLoneRow(Nothing, "SELECT status FROM song WHERE id='5-112'", True)("status"))
    End Sub

    <Fact>
    Public Sub PlayByIdThatCannotBeQueuedFailsAndPlaysNothing()
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><id>9-1</id></r>)
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlayerFailed" AndAlso x.<id>.Value = "9-1"))
        ' After the failure, no track change for that id may follow within 2 seconds.
        Assert.Null(TrackChange(fixture, "9-1", 2))
    End Sub

    <Fact>
    Public Sub PlayBySampleIdPlaysTheShopSample()
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><sampleid>1-1010</sampleid></r>)
        Dim ev As XElement = TrackChange(fixture, "1-1010", 60)
        Assert.NotNull(ev)
        Assert.Equal("Espresso", ev.<name>.Value)
        Assert.Equal("3", ev.<destination>.Value)
    End Sub

    <Fact>
    Public Sub PlayByStationIdPlaysTheStreamWithItsTrackInfo()
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><stationid>1</stationid></r>)
        ' The stream's event is matched by its destination value rather than by an id.
        Dim ev As XElement = fixture.Client.WaitFor(Function(x) x.@name = "onTrackChange" AndAlso x.<destination>.Value = "2", 60)
        Assert.NotNull(ev)
        Assert.Equal("Modrá Kočka - Tramvaj", ev.<name>.Value)
    End Sub

    <Fact>
    Public Sub PlayUnsortedFilePlaysItUnderItsUnsortedId()
        Dim before As String = SQL.SQLoneRow(Nothing, "SELECT path FROM storage WHERE id=2", True)("path")
        Dim storage As String = NewTempDir() & "/"
        ' Storage 2 is pointed at a fresh empty folder, so the unsorted import lists only the file
        ' made here.
        SQL.SQLexecute(Nothing, "UPDATE storage SET path='" & storage & "' WHERE id=2", True)
        Mp3.Make(storage & "nesetridena.mp3", 20, "Nesetříděná", "Někdo")
        Media.db(4).DataImport()
        ' The unsorted file's path is stored relative to its storage, and its rowid becomes the
        ' "4-" id that is played.
        Dim rowid As String = SQL.SQLoneRow(Nothing, "SELECT rowid FROM tmp_unsortedfiles WHERE path='nesetridena.mp3'", True)("rowid")
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><unsorted>4-<%= rowid %></unsorted></r>)
        Dim ev As XElement = TrackChange(fixture, "4-" & rowid)
        ' The file is deleted, the old path restored and the list re-imported before the asserts,
        ' so a failing assert leaves storage 2 as it was.
        File.Delete(storage & "nesetridena.mp3")
        SQL.SQLexecute(Nothing, "UPDATE storage SET path='" & before & "' WHERE id=2", True)
        Media.db(4).DataImport()
        Assert.NotNull(ev)
        Assert.Equal("Nesetříděná", ev.<name>.Value)
    End Sub

    <Fact>
    Public Sub PlayByPositionTrackIdFindsItInThePlaylistOrPlaysItById()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><positiontrackid><%= ids(1) %></positiontrackid></r>)
        Assert.NotNull(TrackChange(fixture, ids(1)))
        ' A song already in the playlist is played at its own position, here 2.
        Assert.Equal(2, Playlist.position)

        Dim other As String = Album(fixture, "Mimo", 1)(0)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><positiontrackid><%= other %></positiontrackid></r>)
        Assert.NotNull(TrackChange(fixture, other))
        ' With positions counted from 1, the expected 0 shows the song from the other album played
        ' without being placed in the playlist.
        Assert.Equal(0, Playlist.GetPositionOfSongID(other))
    End Sub

    <Fact>
    Public Sub RemoveQueueForgetsTheSongWaitedFor()
        ' The queued song is set directly, without any download, so only playerremovequeue can
        ' empty it.
        Player.WaitForDWLsongID(0) = "5-999"
        fixture.Client.Clear()
        fixture.Request("playerremovequeue")
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlayerQueue" AndAlso x.<id>.Value = ""))
        Assert.Equal("", Player.WaitForDWLsongID(0))
    End Sub

    <Fact>
    Public Sub KnownActionRunsItsHandlerAndUnknownRunsNothing()
        fixture.Client.Clear()
        fixture.Request("nosuchaction", <r><tracker>t1</tracker></r>)
        fixture.Request("getplaylists", <r><tracker>t2</tracker></r>)
        ' The known action is sent after the unknown one. Once its response and its jrequestend
        ' with tracker t2 arrive, the unknown request has had its turn.
        Assert.NotNull(fixture.Client.Response("getplaylists"))
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@function = "jrequestend" AndAlso x.<tracker>.Value = "t2"))
        ' Nothing with tracker t1 and no echo of the unknown action may arrive within 2 seconds.
        Assert.Null(fixture.Client.WaitFor(Function(x) x.<tracker>.Value = "t1" OrElse x.<request>.@action = "nosuchaction", 2))
        Assert.Null(Controls.Process("nosuchaction"))
    End Sub

End Class
