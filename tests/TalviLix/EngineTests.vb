Imports System.Data.SQLite
Imports System.Threading
Imports TalviLix

''' <summary>
''' The player engine (Player: two cPlayer over WMPLib) playing MP3 files the tests make, and the
''' import of unsorted MP3 files into the library.
''' </summary>
<Collection("Player")>
Public Class EngineTests

    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' A song in the library for a new MP3 of this length, added as the import adds local files
    ''' ("2-|" and the path). The path is written the Windows way, with a backslash before the file
    ''' name, as the library expects (MONO_IOMAP maps it).
    ''' </summary>
    Private Function LibrarySong(ByVal seconds As Double) As String
        Dim dir As String = Path.Combine(fixture.Folder, "engine")
        Directory.CreateDirectory(dir)
        Dim name As String = "Engine " & Guid.NewGuid().ToString("N")
        Mp3.Make(Path.Combine(dir, name & ".mp3"), seconds, name, "Engine Artist", "Engine Album")
        Dim songID As String = "2-|" & dir & "\" & name & ".mp3"
        Assert.True(Media.local.AddSong(songID, Nothing, True, Nothing, Nothing))
        Assert.StartsWith("2-", songID)
        Return songID
    End Function

    ''' <summary>The current playlist holds just these songs, nothing plays and no message is kept.</summary>
    Private Sub PlaylistOf(ByVal ParamArray songs() As String)
        Player.StopPlaying()
        Playlist.Empty()
        For Each song As String In songs
            Assert.True(Playlist.AddSong(song))
        Next
        fixture.Client.Clear()
    End Sub

    Private Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutSeconds As Double = 5, Optional ByVal what As String = "")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed.TotalSeconds > timeoutSeconds Then Throw New TimeoutException(what)
            Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub PlaysALocalFilePausesAndPlaysOn()
        Dim song As String = LibrarySong(6)
        PlaylistOf()
        Try
            fixture.Request("playerplay", <r><id><%= song %></id></r>)
            Assert.NotNull(TrackChange(fixture, song, 10))
            WaitUntil(Function() Player.playing)
            Assert.InRange(Player.duration, 5.8, 6.2)
            Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onPlayerTick" AndAlso x.<playstate>.Value = "playing" AndAlso x.<duration>.Value = "6"))
            Thread.Sleep(800)

            fixture.Request("playerpause")
            WaitUntil(Function() Not Player.playing)
            Dim paused As Double = Player.position
            Thread.Sleep(500)
            Assert.Equal(paused, Player.position)
            Assert.True(paused > 0.7, "paused at " & paused)

            Player.Play()
            WaitUntil(Function() Player.playing)
            Thread.Sleep(500)
            Assert.InRange(Player.position, paused + 0.3, paused + 1.5)
        Finally
            Player.StopPlaying()
        End Try
    End Sub

    ''' <summary>A pause during the crossfade stops the old song too, not only the new one.</summary>
    <Fact>
    Public Sub PauseDuringTheCrossfadeSilencesBothSongs()
        Dim a As String = LibrarySong(6), b As String = LibrarySong(6)
        PlaylistOf(a, b)
        Try
            fixture.Request("playerplay", <r><rank>1</rank></r>)
            Assert.NotNull(TrackChange(fixture, a, 10))
            Thread.Sleep(2500)
            fixture.Request("playerforward")
            Assert.NotNull(TrackChange(fixture, b, 10))
            Thread.Sleep(300)
            Assert.Equal(cPlayer.tPlayState.playing, Player.Player1.PlayState)
            Assert.Equal(cPlayer.tPlayState.playing, Player.Player2.PlayState)

            fixture.Request("playerpause")
            WaitUntil(Function() Player.Player1.PlayState <> cPlayer.tPlayState.playing AndAlso Player.Player2.PlayState <> cPlayer.tPlayState.playing, 1)
        Finally
            Player.StopPlaying()
        End Try
    End Sub

    <Fact>
    Public Sub StartsTheNextSongWhenTwoSecondsRemain()
        Dim a As String = LibrarySong(5), b As String = LibrarySong(5)
        PlaylistOf(a, b)
        Try
            fixture.Request("playerplay", <r><rank>1</rank></r>)
            Assert.NotNull(TrackChange(fixture, a, 10))
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Assert.NotNull(TrackChange(fixture, b, 10))
            Assert.InRange(watch.Elapsed.TotalSeconds, 2.5, 3.8)
            Assert.Equal(b, Player.song.<id>.Value)
            Assert.Equal(2, Playlist.position)
        Finally
            Player.StopPlaying()
        End Try
    End Sub

    ''' <summary>
    ''' Over the new song's first 2 s its player rises from near 0 to 100 while the old one falls
    ''' by as much (each tick's pair adds up to 100); then the old player stops.
    ''' </summary>
    <Fact>
    Public Sub CrossfadesTheTwoPlayersVolumes()
        Dim a As String = LibrarySong(8), b As String = LibrarySong(8)
        PlaylistOf(a, b)
        Dim changes As New List(Of KeyValuePair(Of cPlayer, Byte))
        ' The watchdog raises these on the UI thread; the list is read after they are removed.
        Dim p1 As cPlayer.VolumeChangeEventHandler = Sub(v) changes.Add(New KeyValuePair(Of cPlayer, Byte)(Player.Player1, v))
        Dim p2 As cPlayer.VolumeChangeEventHandler = Sub(v) changes.Add(New KeyValuePair(Of cPlayer, Byte)(Player.Player2, v))
        Try
            fixture.Request("playerplay", <r><rank>1</rank></r>)
            Assert.NotNull(TrackChange(fixture, a, 10))
            Thread.Sleep(2500)
            Dim oldPlayer As cPlayer = IIf(Player.Player1.PlayState = cPlayer.tPlayState.playing, Player.Player1, Player.Player2)
            Dim newPlayer As cPlayer = IIf(oldPlayer Is Player.Player1, Player.Player2, Player.Player1)
            Assert.Equal(100, oldPlayer.volume)

            AddHandler Player.Player1.VolumeChange, p1
            AddHandler Player.Player2.VolumeChange, p2
            fixture.Request("playerforward")
            Assert.NotNull(TrackChange(fixture, b, 10))
            Thread.Sleep(2500)
            RemoveHandler Player.Player1.VolumeChange, p1
            RemoveHandler Player.Player2.VolumeChange, p2

            Dim rising As List(Of Integer) = changes.Where(Function(c) c.Key Is newPlayer).Select(Function(c) CInt(c.Value)).ToList
            Dim falling As List(Of Integer) = changes.Where(Function(c) c.Key Is oldPlayer).Select(Function(c) CInt(c.Value)).ToList
            Assert.True(rising.Count >= 8, "ticks: " & rising.Count)
            Assert.Equal(rising.Count, falling.Count)
            Assert.True(rising.First() < 30, "first: " & rising.First())
            Assert.Equal(100, rising.Last())
            Assert.Equal(0, falling.Last())
            For i As Integer = 0 To rising.Count - 1
                Assert.Equal(100, rising(i) + falling(i))
                If i > 0 Then Assert.True(rising(i) >= rising(i - 1), String.Join(",", rising))
            Next
            Assert.Equal(cPlayer.tPlayState.stopped, oldPlayer.PlayState)
            Assert.Equal(cPlayer.tPlayState.playing, newPlayer.PlayState)
        Finally
            RemoveHandler Player.Player1.VolumeChange, p1
            RemoveHandler Player.Player2.VolumeChange, p2
            Player.StopPlaying()
        End Try
    End Sub

    ''' <summary>
    ''' The engine's volume goes to the clients as onVolumeChange and into the options.
    ''' </summary>
    <Fact>
    Public Sub VolumeGoesToTheClientsAndTheOptions()
        Dim before As Integer = Player.volume
        fixture.Client.Clear()
        Try
            fixture.Request("playervolume", <r><percent>37</percent></r>)
            Assert.NotNull(fixture.Client.WaitFor(Function(x) x.@name = "onVolumeChange" AndAlso x.<percent>.Value = "37", 10))
            Assert.Equal(37, Player.volume)
            Assert.Equal("37", CStr(Media.local.options("player-volume")))
        Finally
            Player.volume = before
        End Try
    End Sub

    <Fact>
    Public Sub SeeksWithinTheSong()
        Dim song As String = LibrarySong(6)
        PlaylistOf()
        Try
            fixture.Request("playerplay", <r><id><%= song %></id></r>)
            Assert.NotNull(TrackChange(fixture, song, 10))
            WaitUntil(Function() Player.playing)
            fixture.Request("playermove", <r><percent>750</percent></r>)
            WaitUntil(Function() Player.position > 4)
            Assert.InRange(Player.position, 4.4, 5)
            Assert.InRange(Player.position(cPlayer.positionType.toEnd), 1, 1.6)
        Finally
            Player.StopPlaying()
        End Try
    End Sub

    ''' <summary>A file whose tags can't be read still goes into the library, as "Unknown".</summary>
    <Fact>
    Public Sub AddsAFileWithUnreadableTagsAsUnknown()
        Dim dir As String = Path.Combine(fixture.Folder, "engine")
        Directory.CreateDirectory(dir)
        Dim name As String = Guid.NewGuid().ToString("N") & ".mp3"
        File.WriteAllText(Path.Combine(dir, name), "no audio here")
        Dim songID As String = "2-|" & dir & "\" & name
        Assert.True(Media.local.AddSong(songID, Nothing, True, Nothing, Nothing))
        Dim row As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT song.name, song.status, interpreter.name AS iname FROM song LEFT JOIN interpreter ON interpreter.id=song.interpreter_id WHERE song.id=@id", True, {New SQLiteParameter("@id", songID)})
        Assert.Equal("Unknown", row("name"))
        Assert.Equal("Unknown interpreter", row("iname"))
        Assert.Equal("1", row("status"))
    End Sub

    ''' <summary>A song of a new album that comes with a cover gets the cover in its folder.</summary>
    <Fact>
    Public Sub SavesTheCoverOfANewAlbum()
        Dim dir As String = Path.Combine(fixture.Folder, "cover-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim name As String = "Cover " & Guid.NewGuid().ToString("N")
        Mp3.Make(Path.Combine(dir, name & ".mp3"), 2, name, "Cover Artist", name)
        Dim picture As String = Path.Combine(fixture.Folder, name & ".jpg")
        File.WriteAllBytes(picture, {&HFF, &HD8, &HFF, &HD9})
        Dim songID As String = "2-|" & dir & "\" & name & ".mp3"
        Assert.True(Media.local.AddSong(songID, Nothing, True, <data><album><cover><%= New Uri(picture).AbsoluteUri %></cover></album></data>, Nothing))
        Assert.Equal({&HFF, &HD8, &HFF, &HD9}, File.ReadAllBytes(Path.Combine(dir, "cover.jpg")))
    End Sub

    ''' <summary>A song that can't be stored (its path names no folder) is not reported as added.</summary>
    <Fact>
    Public Sub ASongThatCannotBeStoredIsNotAdded()
        Dim songID As String = "2-|" & Guid.NewGuid().ToString("N") & ".mp3"
        Assert.False(Media.local.AddSong(songID, Nothing, True, Nothing, Nothing))
    End Sub

    ''' <summary>
    ''' The unsorted-files scan: the folder is chosen in the dialog (here the one it offers, chosen
    ''' before), the MP3 in it is listed, the "kamikadze" import adds it to the library with its
    ''' tags, and the next listing leaves it out.
    ''' </summary>
    <Fact>
    Public Sub ImportsAnUnsortedMp3WithItsTags()
        Dim folder As String = Path.Combine(fixture.Folder, "unsorted-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim title As String = "Unsorted " & Guid.NewGuid().ToString("N")
        Mp3.Make(Path.Combine(folder, title & ".mp3"), 2, title, "Import Artist", "Import Album", 2009, "Rock", 7)
        Dim storage As New SQLiteParameter("@id", Media.local("unsortedfiles-storage-id", Nothing, True))
        Dim before As String = SQL.SQLoneRow(Nothing, "SELECT path FROM storage WHERE id=@id", True, {storage})("path")
        SQL.SQLexecute(Nothing, "UPDATE storage SET path=@path WHERE id=@id", True, {New SQLiteParameter("@path", folder & "/"), storage})
        Dim listed As Func(Of String) = Function() SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS n FROM tmp_unsortedfiles WHERE path LIKE @p", True, {New SQLiteParameter("@p", "%" & title & ".mp3")})("n")
        Try
            fixture.Request("unsortedscan", Nothing, "engine-scan")
            Dim dialog As String = ""
            WaitUntil(Function()
                          dialog = Tool("xdotool", "search --name ""^Browse For Folder$""").Trim
                          Return dialog <> ""
                      End Function, 20, "dialog")
            Thread.Sleep(500)
            Tool("xdotool", "key --window " & dialog.Split(vbLf)(0) & " Return")
            WaitUntil(Function() listed() = "1", 20, "listed")

            fixture.Request("unsortedscan", <r><kamikadze>1</kamikadze></r>, "engine-import")
            Dim done As XElement = fixture.Client.WaitFor(Function(x) x.<request>.@tag = "engine-import")
            Assert.Equal("1", done.<responses>.<importfinal>.<tracks>.Value)

            Dim row As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT song.status, song.tnum, interpreter.name AS iname, album.name AS aname, album.year FROM song LEFT JOIN interpreter ON interpreter.id=song.interpreter_id LEFT JOIN album ON album.id=song.album_id WHERE song.name=@name", True, {New SQLiteParameter("@name", title)})
            Assert.Equal("1", row("status"))
            Assert.Equal("7", row("tnum"))
            Assert.Equal("Import Artist", row("iname"))
            Assert.Equal("Import Album", row("aname"))
            Assert.Equal("2009", row("year"))
            WaitUntil(Function() listed() = "0", 10, "listed after import")
        Finally
            SQL.SQLexecute(Nothing, "UPDATE storage SET path=@path WHERE id=@id", True, {New SQLiteParameter("@path", before), storage})
        End Try
    End Sub

End Class
