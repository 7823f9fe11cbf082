Imports System.Data.SQLite
Imports TalviLix

''' <summary>
''' The playlist's requests (scroll, move, delete, shuffle, new, rename, control, switch, the list
''' of playlists and the playlist actions) from GUIinput.Request to the database and the client.
''' </summary>
<Collection("Player")>
Public Class RequestPlaylistTests

    ''' <summary>
    ''' The fixture of the "Player" collection, shared with the other request tests, so a test sees
    ''' whatever playlists and playback state earlier tests left behind.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' Reads the stored order of one playlist straight from playlist_data by rank and joins the
    ''' song ids with commas. A playlist with no rows gives "", which the remove test relies on.
    ''' </summary>
    Private Shared Function Songs(ByVal playlistID As Integer) As String
        Return String.Join(",", From x In SQL.SQLtoXML(Nothing, "SELECT song_id FROM playlist_data WHERE playlist_id=@id ORDER BY rank", "<id>%song_id%</id>", True, "data", Nothing, {New SQLiteParameter("@id", playlistID)}).Elements Select x.Value)
    End Function

    ''' <summary>
    ''' Joins the ids of what Playlist.GetPlaylist(1, 1000) returns for the loaded playlist, giving
    ''' one comma-separated string that compares directly with String.Join of the expected ids.
    ''' </summary>
    Private Shared Function Current() As String
        Return String.Join(",", From x In Playlist.GetPlaylist(1, 1000).Elements Select x.<id>.Value)
    End Function

    Private Shared Function Row(ByVal sql As String, ByVal id As Integer) As Dictionary(Of String, String)
        Return TalviLix.SQL.SQLoneRow(Nothing, sql, True, {New SQLiteParameter("@id", id)})
    End Function

    ''' <summary>Waits up to 10 s for a request without an answer to take effect.</summary>
    Private Shared Sub Eventually(ByVal done As Func(Of Boolean))
        ' Tests use this for requests whose only effect is on the database or the Playlist state,
        ' because no reply arrives to wait on.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 100 ms and stops as soon as the condition holds or 10 s have passed.
        While Not done() AndAlso watch.Elapsed.TotalSeconds < 10
            Threading.Thread.Sleep(100)
        End While
        ' Checks the condition once more after the loop, so a condition met just at the deadline
        ' still passes and the failure shows the final state.
        Assert.True(done())
    End Sub

    <Fact>
    Public Sub ScrollSendsCountTracksFromThePointer()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        fixture.Client.Clear()
        ' The pointer counts ranks from 1: pointer 2 with count 2 yields ranks "2" and "3", which
        ' are ids(1) and ids(2) of the filled list.
        fixture.Request("playlistscroll", <r><pointer>2</pointer><count>2</count></r>)
        Dim tracks As XElement = fixture.Client.Response("playlistscroll").<tracks>.Single
        Assert.Equal({"2", "3"}, From t In tracks.<track> Select t.<rank>.Value)
        Assert.Equal({ids(1), ids(2)}, From t In tracks.<track> Select t.<id>.Value)
    End Sub

    <Fact>
    Public Sub AddTrackInsertsItAfterTheGivenRankAndThePositionFollows()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Dim other As String = Album(fixture, "Mimo", 1)(0)
        Fill(ids)
        fixture.Client.Clear()
        ' Plays rank 2, and waits for the track change, so that the position is 2 before the
        ' insert.
        fixture.Request("playerplay", <r><rank>2</rank></r>)
        Assert.NotNull(TrackChange(fixture, ids(1)))
        ' from 0 with an id adds that song instead of moving an existing rank. Inserting it after
        ' rank 1 pushes the playing ids(1) from rank 2 to rank 3, so the position has to follow to
        ' 3.
        fixture.Request("playlistmove", <r><from>0</from><id><%= other %></id><after>1</after></r>)
        Eventually(Function() Current() = String.Join(",", {ids(0), other, ids(1), ids(2)}) AndAlso Playlist.position = 3)
    End Sub

    <Fact>
    Public Sub AddUnknownAlbumStillEndsTheAlbumAdd()
        ' The count before the request, because an album that cannot be found must leave the
        ' playlist as it was.
        Dim before As Integer = Playlist.count
        fixture.Client.Clear()
        fixture.Request("playlistmove", <r><from>0</from><what>album</what><id>2-99999</id><after>0</after></r>)
        ' Even when nothing is added, the client still gets onAlbumEnd, with rank "0", so a page
        ' waiting for the end of the add is released.
        Assert.Equal("0", fixture.Client.EventNamed("onAlbumEnd").<rank>.Value)
        Assert.Equal(before, Playlist.count)
    End Sub

    <Fact>
    Public Sub AddAlbumAndPlayFillsPlaylistThreeAndPlaysItsFirstTrack()
        Dim ids As List(Of String) = Album(fixture, "Deska")
        ' Looks up the album of the first song in the song table, so the request names an album
        ' the library holds.
        Dim albumID As String = SQL.SQLoneRow(Nothing, "SELECT album_id FROM song WHERE id=@id", True, {New SQLiteParameter("@id", ids(0))})("album_id")
        fixture.Client.Clear()
        ' With play set and no <after>, the album goes into playlist 3 rather than the current
        ' list. The test expects 3 entries, onAlbumEnd with rank "3", and the first of them
        ' playing.
        fixture.Request("playlistmove", <r><from>0</from><what>album</what><id><%= albumID %></id><play>1</play></r>)
        Assert.NotNull(fixture.Client.EventNamed("onAlbumStart"))
        Dim done As XElement = fixture.Client.EventNamed("onAlbumEnd")
        Assert.Equal("3", done.<rank>.Value)
        Assert.Equal(3, Playlist.id)
        Assert.Equal(3, Playlist.count)
        Dim first As String = Playlist.GetPlaylist(1, 1).<track>.<id>.Value
        Assert.NotNull(TrackChange(fixture, first))
    End Sub

    <Fact>
    Public Sub MovePutsTheEntryAfterTheGivenRankAndThePositionFollows()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><rank>1</rank></r>)
        Assert.NotNull(TrackChange(fixture, ids(0)))
        ' Moving rank 3 to after rank 0 puts it first: [a, b, c] becomes [c, a, b]. The playing a
        ' moves from rank 1 to rank 2, and the position must move with it.
        fixture.Request("playlistmove", <r><from>3</from><after>0</after></r>)
        Eventually(Function() Current() = String.Join(",", {ids(2), ids(0), ids(1)}) AndAlso Playlist.position = 2)
    End Sub

    <Fact>
    Public Sub DeleteClosesTheGapAndDeletingThePlayingSongPlaysTheNext()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><rank>2</rank></r>)
        Assert.NotNull(TrackChange(fixture, ids(1)))
        ' Clears the log of the play request's events, so the track change checked after the
        ' delete comes from the delete.
        fixture.Client.Clear()
        ' Deleting the playing rank 2 closes the gap (ids(0), ids(2), count 2) and moves playback
        ' to ids(2), which now holds rank 2.
        fixture.Request("playlistdelete", <r><rank>2</rank></r>)
        Eventually(Function() Current() = String.Join(",", {ids(0), ids(2)}) AndAlso Playlist.count = 2)
        Assert.NotNull(TrackChange(fixture, ids(2)))
    End Sub

    <Fact>
    Public Sub ShuffleKeepsTheSongsAndFollowsThePlayingOne()
        ' Two albums, so the shuffle has more songs to reorder.
        Dim ids As List(Of String) = Album(fixture, "Pořadí").Concat(Album(fixture, "Deska")).ToList
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playerplay", <r><rank>2</rank></r>)
        Assert.NotNull(TrackChange(fixture, ids(1)))
        fixture.Client.Clear()
        fixture.Request("playlistshuffle")
        Assert.NotNull(fixture.Client.EventNamed("onPlaylistChange"))
        ' The shuffled order is random, so only the set of songs is compared: both sides are
        ' sorted before comparing.
        Assert.Equal(ids.OrderBy(Function(s) s), Current.Split(","c).OrderBy(Function(s) s))
        ' The playing ids(1) stays current: the position must be wherever the shuffle put that
        ' song.
        Assert.Equal(Playlist.GetPositionOfSongID(ids(1)), Playlist.position)
    End Sub

    <Fact>
    Public Sub NewCreatesThePlaylistAndSendsTheList()
        fixture.Client.Clear()
        ' synchid 0 and public 0 make a plain local playlist. The reply is the list of playlists;
        ' the new one is found there by name, and its user_id in the table must be "0".
        fixture.Request("playlistnew", <r><playlistname>Nový seznam</playlistname><synchid>0</synchid><public>0</public></r>)
        Dim list As XElement = fixture.Client.Response("playlistnew")
        Dim created As XElement = list.<my>.<playlist>.Single(Function(p) p.<name>.Value = "Nový seznam")
        Assert.Equal("0", Row("SELECT user_id FROM playlist WHERE id=@id", CInt(created.<id>.Value))("user_id"))
    End Sub

    <Fact>
    Public Sub RenameRenamesThePlaylist()
        Dim id As Integer = Playlists.CreateNew("Starý název", 0)
        fixture.Request("playlistrename", <r><id><%= id %></id><name>Nový název</name></r>)
        ' Rename sends no answer, so the test polls the stored name.
        Eventually(Function() Row("SELECT name FROM playlist WHERE id=@id", id)("name") = "Nový název")
    End Sub

    <Fact>
    Public Sub ControlSaveAsStoresTheCurrentSongsUnderANewPlaylist()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        fixture.Client.Clear()
        ' saveas stores the current songs under a new playlist. Its id comes only with
        ' onPlaylistReady, and its stored rank order must equal the filled order.
        fixture.Request("playlistcontrol", <r><playlist>current</playlist><save>1</save><saveas>Uložený</saveas></r>)
        Dim id As Integer = CInt(fixture.Client.EventNamed("onPlaylistReady").<id>.Value)
        Assert.Equal("Uložený", Row("SELECT name FROM playlist WHERE id=@id", id)("name"))
        Assert.Equal(String.Join(",", ids), Songs(id))
    End Sub

    <Fact>
    Public Sub ControlLoadLoadsASavedPlaylistAndPlaysIt()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        ' Saves the filled songs first, then fills the current list with a different album, so the
        ' load visibly replaces something.
        Dim id As Integer = Playlists.SaveCurrentPlaylistAs("K načtení", 0)
        Fill(Album(fixture, "Mimo", 1))
        fixture.Client.Clear()
        fixture.Request("playlistcontrol", <r><playlist>current</playlist><id><%= id %></id><play>1</play></r>)
        ' The reply carries the loaded id; after it, the current list must be the saved order, and
        ' the first song must start playing because of play 1.
        Assert.Equal(CStr(id), fixture.Client.Response("playlistcontrol").<id>.Value)
        Assert.Equal(String.Join(",", ids), Current())
        Assert.NotNull(TrackChange(fixture, ids(0)))
    End Sub

    <Fact>
    Public Sub ControlSaveWritesTheCurrentSongsBackToTheLoadedPlaylist()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        Fill(ids)
        Dim id As Integer = Playlists.SaveCurrentPlaylistAs("K uložení", 0)
        ' Loads the saved playlist and deletes rank 1 directly, so the current list differs from
        ' the stored one. A save without saveas must then write back to this loaded id and reset
        ' saveRequired to 0.
        Playlist.LoadPlaylist(id)
        Playlist.DeleteSong(1)
        fixture.Request("playlistcontrol", <r><playlist>current</playlist><save>1</save></r>)
        Eventually(Function() Songs(id) = String.Join(",", {ids(1), ids(2)}) AndAlso Playlist.saveRequired = 0)
    End Sub

    <Fact>
    Public Sub ControlEmptyEmptiesTheCurrentPlaylist()
        Fill(Album(fixture, "Pořadí"))
        ' id 0 asks for an empty current playlist rather than a stored one.
        fixture.Request("playlistcontrol", <r><playlist>current</playlist><id>0</id></r>)
        Eventually(Function() Playlist.count = 0 AndAlso Current() = "")
    End Sub

    <Fact>
    Public Sub ControlSpecialLoadsTheServersListIntoSlotFive()
        fixture.Client.Clear()
        ' A non-numeric id names a list kept by the server. It is loaded into playlist 5 with the
        ' server's songs in the server's order, and a song the library lacked gets its own row in
        ' song.
        fixture.Request("playlistcontrol", <r><playlist>current</playlist><id>top</id></r>)
        ' Filters on the playlist name, because other onPlaylistReady events may arrive first.
        Dim ready As XElement = fixture.Client.WaitFor(Function(x) x.@name = "onPlaylistReady" AndAlso x.<playlist>.Value = "top")
        Assert.Equal("5", ready.<id>.Value)
        Assert.Equal("1-1000,1-1100,5-111", Songs(5))
        Assert.Equal("5-111", SQL.SQLoneRow(Nothing, "SELECT id FROM song WHERE id='5-111'", True)("id"))
    End Sub

    <Fact>
    Public Sub SwitchPutsTheCurrentListAwayAndBringsItBack()
        Dim ids As List(Of String) = Album(fixture, "Pořadí")
        ' Starts in slot 1, so the filled songs belong to it. Switching to 2 and back must restore
        ' them unchanged.
        Playlist.Switch_Playlist(1)
        Fill(ids)
        fixture.Client.Clear()
        fixture.Request("playlistswitch", <r><id>2</id></r>)
        Assert.Equal("2", fixture.Client.EventNamed("onPlaylistSwitch").<id>.Value)
        Assert.Equal(2, Playlist.id)
        fixture.Client.Clear()
        fixture.Request("playlistswitch", <r><id>1</id></r>)
        Assert.Equal("1", fixture.Client.EventNamed("onPlaylistSwitch").<id>.Value)
        Assert.Equal(String.Join(",", ids), Current())
    End Sub

    <Fact>
    Public Sub GetPlaylistsListsTheUsersPlaylists()
        Dim listed As Integer = Playlists.CreateNew("V seznamu", 0)
        fixture.Client.Clear()
        fixture.Request("getplaylists")
        ' The new playlist's id must appear among the user's own playlists in the <my> part of the
        ' reply.
        Assert.Contains(CStr(listed), From p In fixture.Client.Response("getplaylists").<my>.<playlist> Select p.<id>.Value)
    End Sub

    <Fact>
    Public Sub ActionRemoveDeletesThePlaylistWithItsSongs()
        Fill(Album(fixture, "Pořadí"))
        Dim id As Integer = Playlists.SaveCurrentPlaylistAs("Ke smazání", 0)
        fixture.Client.Clear()
        fixture.Request("playlistaction", <r><id><%= id %></id><action>remove</action></r>)
        Assert.Equal(CStr(id), fixture.Client.EventNamed("onPlaylistRemove").<id>.Value)
        ' Remove deletes both the playlist row and its playlist_data rows, so the count is "0" and
        ' Songs gives "".
        Assert.Equal("0", Row("SELECT COUNT(*) AS n FROM playlist WHERE id=@id", id)("n"))
        Assert.Equal("", Songs(id))
    End Sub

    <Fact>
    Public Sub ActionSynchInOnAndOffTurnTheSignOfItsSharedId()
        ' Created with synch_in "-7". synchinon turns it into "7" and synchinoff back into "-7";
        ' neither request answers, so both are polled.
        Dim id As Integer = Playlists.CreateNew("Sdílený", 0, "-7")
        fixture.Request("playlistaction", <r><id><%= id %></id><action>synchinon</action></r>)
        Eventually(Function() Row("SELECT synch_in FROM playlist WHERE id=@id", id)("synch_in") = "7")
        fixture.Request("playlistaction", <r><id><%= id %></id><action>synchinoff</action></r>)
        Eventually(Function() Row("SELECT synch_in FROM playlist WHERE id=@id", id)("synch_in") = "-7")
    End Sub

    <Fact>
    Public Sub ActionSynchInDropsAPlaylistTheServerNoLongerShares()
        ' A playlist of the local user subscribed to shared id 999. On synchin the server no
        ' longer offers it, and its row must disappear.
        Dim id As Integer = Playlists.CreateNew("Zrušený sdílený", User.localUserID, "999")
        fixture.Request("playlistaction", <r><id><%= id %></id><action>synchin</action></r>)
        Eventually(Function() Row("SELECT COUNT(*) AS n FROM playlist WHERE id=@id", id)("n") = "0")
    End Sub

End Class
