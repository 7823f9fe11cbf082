' Plays audio through two cPlayer instances and cross-fades between them: each new track swaps
' which one is "actual", and a 100 ms timer ramps the new one up while the old one goes down.
' Public Play, PlayNext, PlayFile, PlayStationID and PlayDestination all lead into _PlayURL or
' _PlayPosition, then into __PreparePlayers and __PlayPrepareSong. Those set the shared flags
' (Fading, LoadNewSong, PlayStateExpect, SongLogged, NowPlayingStation) that WatchDog_Tick reads
' on each tick. The tick also advances near the end of a track, logs plays, detects stalled
' playback, refreshes online-station track names and broadcasts progress to clients.
Imports System.Xml.Linq
Imports System.Threading
Public Class cPlayerEngine
    Public WithEvents Player1 As cPlayer
    Public WithEvents Player2 As cPlayer
    ''' <summary>
    ''' The player currently heard. SecondPlayer holds the previous track; the two references are
    ''' swapped only in __PreparePlayers.
    ''' </summary>
    Private ActualPlayer As cPlayer
    Private SecondPlayer As cPlayer
    Private VolumeValue As Integer
    ''' <summary>
    ''' When False, the previous player is paused instead of stopped once the fade ends, and the
    ''' next PlayNext/PlayPrevious resumes it rather than loading a new URL.
    ''' </summary>
    Private LoadNewSong As Boolean 'False == chce se pouze pauznut a zmenit pozice
    ''' <summary>
    ''' Starts True so nothing is logged before the first song; __PlayPrepareSong clears it and the
    ''' watchdog logs after 12 seconds of play.
    ''' </summary>
    Private SongLogged As Boolean = True
    Private SongStartedPlayDate As DateTime
    Private SongStartStraight As Boolean = False
    Private PlayState As cPlayer.tPlayState
    Private PlayStateExpect As cPlayer.tPlayState
    Private PlayStateChangeTime As DateTime
    ''' <summary>
    ''' True means the stall check in WatchDog_Tick is disarmed; __PlayPrepareSong arms it by
    ''' setting False.
    ''' </summary>
    Private PlayStatePositiveCheck As Boolean = True
    Private CheckStreamSongName As Boolean = False
    Private CheckStreamSongNameTime As DateTime
    Private NowPlayingStation As Boolean = False
    Private LastPlayedStationID As String
    Private AnySongIsAlreadyLoaded As Boolean = False
    Private _waitForDWLsongID As String
    Private _waitForDWLsongID_plsID As Integer
    ''' <summary>
    ''' Metadata of the current song, filled by setSong; the playlist position element is refreshed
    ''' only when the song property is read.
    ''' </summary>
    Private ActualSong As XElement = <song>
                                         <playlist><position></position></playlist>
                                         <id></id>
                                         <name></name>
                                         <destination></destination>
                                         <rate></rate>
                                         <tags></tags>
                                         <duration></duration>
                                         <interpreter><id></id><name></name></interpreter>
                                         <album><id></id><name></name><cover></cover></album>
                                     </song>
    Private Enum fadingType
        normal
        fading
    End Enum
    Private Fading As fadingType
    Private WithEvents WatchDog As Windows.Forms.Timer
    Public Event VolumeChange(ByVal value As Byte)
    Public Event SongChange()
    Public Sub New()
        Me.Player1 = New cPlayer(Me)
        Me.Player2 = New cPlayer(Me)
        Me.ActualPlayer = Me.Player1
        Me.SecondPlayer = Me.Player2
        ' Starting in fading mode means that while the actual player stays at position 0 the tick
        ' keeps it in the fade-in branch at 0 percent.
        Me.Fading = fadingType.fading
        Me.LoadNewSong = True
        Me.PlayStateExpect = cPlayer.tPlayState.stopped
        Me.WatchDog = New Windows.Forms.Timer
        Me.WatchDog.Interval = 100
        Me.WatchDog.Enabled = True
        ' Calls _volume rather than the volume property so the stored option is read without being
        ' written back.
        Me._volume(Media.local.options("player-volume"))
    End Sub
    Private Sub WatchDog_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles WatchDog.Tick
        ' Counts 100 ms ticks so the progress broadcast below fires every fifth tick, about twice
        ' a second.
        Static tickCount As Integer = 0
        tickCount += 1
        Try
            Const startFadeOutTime As Byte = 2
            ' Auto-advance: while playing normally, a single-subsong track with between 0
            ' (exclusive) and 2 seconds left triggers _PlayNext. That swaps the players, so the
            ' ending track becomes SecondPlayer and fades out below.
            If Me.PlayStateExpect = cPlayer.tPlayState.playing AndAlso Me.ActualPlayer.position(cPlayer.positionType.toEnd) > 0 AndAlso Me.Fading = fadingType.normal AndAlso Me.ActualPlayer.position(cPlayer.positionType.toEnd) <= startFadeOutTime AndAlso Me.ActualPlayer.subSongsCount = 1 Then
                Me._PlayNext()
            End If
            If Me.ActualPlayer.position(cPlayer.positionType.fromStart) <= startFadeOutTime AndAlso Me.Fading = fadingType.fading Then
                ' Linear fade over the first 2 seconds; e.g. position 0.7 s gives Ceiling(50 *
                ' 0.7) = 35, so the new player plays at 35 and the old at 65.
                Dim percent As Integer = Math.Ceiling(100 / startFadeOutTime * Me.ActualPlayer.position(cPlayer.positionType.fromStart))
                Me.ActualPlayer.volume = percent
                Me.SecondPlayer.volume = 100 - percent
            Else
                ' First tick past the fade window: fix the volumes at 100/0, then stop or pause
                ' the old player according to LoadNewSong and leave fading mode.
                If Me.Fading = fadingType.fading Then
                    Me.ActualPlayer.volume = 100
                    Me.SecondPlayer.volume = 0
                    If osVersion.version = cOSVersion.osType.wVista Then
                        ' Runs _VistaFadeOutFix on a separate thread, so its 1.5 s sleep does not
                        ' block the UI timer.
                        Dim vistaThread As New Thread(AddressOf Me._VistaFadeOutFix)
                        vistaThread.Start()
                    End If
                    If Me.LoadNewSong Then
                        Me.SecondPlayer.StopPlaying()
                    Else
                        Me.SecondPlayer.Pause()
                    End If
                    Me.Fading = fadingType.normal
                End If

            End If
            If tickCount >= 5 Then
                Dim eventDataXml As XElement = <event name="onPlayerTick"><duration><%= Math.Round(Me.ActualPlayer.duration) %></duration><position><%= Math.Round(Me.ActualPlayer.position(cPlayer.positionType.fromStart)) %></position><playstate><%= Me.ActualPlayer.PlayState.ToString %></playstate></event> : Clients.broadcast(eventDataXml) : tickCount = 0
            End If
            ' PlayState mirrors the actual player and PlayStateChangeTime records when it last
            ' changed, which the stall check below measures from.
            If Me.ActualPlayer.PlayState <> Me.PlayState Then
                Me.PlayState = Me.ActualPlayer.PlayState
                Me.PlayStateChangeTime = Now
            End If
            ' The three branches are exclusive, so on the tick that logs a song, the stall and
            ' station checks wait until the next tick.
            If Me.SongLogged = False AndAlso (Now - Me.SongStartedPlayDate).TotalSeconds > 12 Then
                Me.SongLogged = True
                Dim LMan As cLocal = Media.local
                Dim LogThread As New Thread(AddressOf LMan.SongPlayed)
                ' The song id is logged on a worker thread after 12 seconds of playback, and only
                ' once per song because SongLogged is set first.
                LogThread.Start(Me.ActualSong.<id>.Value)
                Me.DetectionWindowsMediaRevocationAndRenewal()
            ElseIf Me.PlayStatePositiveCheck = False AndAlso Me.PlayStateExpect = cPlayer.tPlayState.playing AndAlso Me.ActualPlayer.PlayState <> cPlayer.tPlayState.playing AndAlso (Now - Me.PlayStateChangeTime).TotalSeconds > 10 Then
                Me.PlayStatePositiveCheck = True
                Me.PlayStateChangeTime = Now
                User.ServerLog(cUser.logType.playError, song.<id>.Value)
                Me._PlayNext()
                Log.Add("PlayerEngine.WatchDog_Tick", "Ilegal PlayState", cLog.msgType.critical)
                Me.DetectionWindowsMediaRevocationAndRenewal()
            ElseIf Me.CheckStreamSongName AndAlso (Now - Me.CheckStreamSongNameTime).TotalSeconds > 30 Then
                Me.CheckStreamSongNameTime = Now
                Dim stationThread As New Thread(AddressOf Me._getStationURLandLoadToMemory)
                stationThread.Start(Me.ActualSong.<id>.Value)
            End If
        Catch ex As Exception
            Log.Add("cPlayerEngine.WatchDog_Tick", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    Private Sub DetectionWindowsMediaRevocationAndRenewal()
        Dim drmErrorHelpUrl As String = "http://app.example/download.php?action=components&component=drmerror"
        ' FindWindow returns 0 when no top-level window has this exact title; any other handle
        ' stops playback and notifies clients.
        Dim hwnd As Integer = AppMessages.FindWindow(Nothing, "Windows Media Revocation and Renewal") 'Alebo "Windows Media Player"
        If hwnd <> 0 Then
            Me.StopPlaying()
            ' Broadcasts a client message-box event (warning type, delay 0) pointing the user to
            ' help for the protected-content playback problem.
            Clients.broadcast(
                <event name="onMsgbox">
                    <text><%= "Aplikace izyPlayer detekovala na vašem systému problém s přehráváním chráněného obsahu.<br /><br />Řešení toho problému je popsáno <a href='izyplayer:openurl?url=" & drmErrorHelpUrl & "'><strong>zde</strong></a>.<br />Klikněte prosím na <a href='izyplayer:openurl?url=" & drmErrorHelpUrl & "'><strong>uvedený odkaz</strong></a> a postupujte podle pokynů.<br /><br />" %></text>
                    <title>Problém s přehráváním chráněného obsahu</title>
                    <type>warning</type>
                    <delay>0</delay>
                </event>
            )
            User.ServerLog(cUser.logType.WMRRproblem, "")
        End If
    End Sub
    Private Sub Player1_VolumeChange(ByVal value As Byte) Handles Player1.VolumeChange
    End Sub
    Private Sub Player2_VolumeChange(ByVal value As Byte) Handles Player2.VolumeChange
    End Sub
    Private Sub _VistaFadeOutFix()
        ' Waits 1.5 s, then nudges the volume up and back down through the property, which
        ' re-applies it via _volume and rewrites the stored option.
        Threading.Thread.Sleep(1500)
        Me.volume += 1
        Me.volume -= 1
    End Sub
    Public Sub Pause()
        Me.ActualPlayer.Pause()
        Me.SecondPlayer.StopPlaying()
        Me.PlayStateExpect = cPlayer.tPlayState.paused
        ' Compared first because setting WaitForDWLsongID always broadcasts an onPlayerQueue
        ' event, even for an empty value.
        If Me.WaitForDWLsongID() <> "" Then Me.WaitForDWLsongID() = ""
    End Sub
    Public Sub StopPlaying()
        Me.ActualPlayer.StopPlaying()
        Me.SecondPlayer.StopPlaying()
        Me.PlayStateExpect = cPlayer.tPlayState.stopped
        If Me.WaitForDWLsongID() <> "" Then Me.WaitForDWLsongID() = ""
    End Sub
    ''' <summary>
    ''' Starts an online station: fetches its stream URL and metadata, then plays the URL with the
    ''' old player stopped.
    ''' </summary>
    Public Sub PlayStationID(ByVal radioID As String)
        Me.NowPlayingStation = True
        Me.LastPlayedStationID = radioID
        ' Keeps the watchdog from starting a periodic refetch until this load has decided whether
        ' the station has track info (set via the ByRef argument and applied in _PlayURL).
        Me.CheckStreamSongName = False 'Pojišt'ovací opatření
        Dim StartCheckStreamSongName As Boolean
        Dim URL As String = Me._getStationURLandLoadToMemory(radioID, False, StartCheckStreamSongName)
        Me.Fading = fadingType.fading
        Me.AnySongIsAlreadyLoaded = True
        Me._PlayURL(URL, True, StartCheckStreamSongName)
        ' Needed again because _PlayURL with SecondPlayerStop True makes __PlayPrepareSong reset
        ' NowPlayingStation to False.
        Me.NowPlayingStation = True
    End Sub
    ''' <summary>
    ''' Downloads station info XML, stores it as the current song and returns the stream URL. It
    ''' returns "" when parsing fails or the request throws. StartCheckStreamSongName is ByRef, so
    ''' callers passing the CheckStreamSongName field update it directly.
    ''' </summary>
    Private Function _getStationURLandLoadToMemory(ByVal radioID As String, Optional ByVal RaiseEventSongChangeIfItChanged As Boolean = True, Optional ByRef StartCheckStreamSongName As Boolean = False) As String
        Dim doSongChange As Boolean = False
        Try
            Dim StationInfoXml As XElement
            StationInfoXml = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<station>.Value, New String() {radioID, User.sessionHash}), 0, False, GlobalSettings.<catalogue>.<sylaza>.<timeout>.<station>.Value, Nothing, 2))
            Dim stationName As String
            If Not StationInfoXml Is Nothing Then
                ' Only status code "0" stores station metadata. Otherwise the error is logged, but
                ' the url element is still read and returned.
                If StationInfoXml.<status>.<code>.Value = "0" Then
                    If StationInfoXml.<station>.<hastrackinfo>.Value = "1" Then 'If there are information about song
                        StartCheckStreamSongName = True
                        Me.CheckStreamSongNameTime = Now
                        ' From the watchdog refetch (default True), SongChange is raised only if
                        ' the track name differs from the stored one, and it is raised on that
                        ' worker thread.
                        If RaiseEventSongChangeIfItChanged Then doSongChange = Me.ActualSong.<name>.Value <> StationInfoXml.<station>.<trackinfo>.Value
                        stationName = StationInfoXml.<station>.<trackinfo>.Value
                    Else
                        StartCheckStreamSongName = False 'Song name doesn't change.. You can set it to true, but it will did the same
                        stationName = StationInfoXml.<station>.<name>.Value
                    End If
                    Player.setSong(StationInfoXml.<station>.<id>.Value, stationName, "2", "", "", "Online rádio", "", StationInfoXml.<station>.<name>.Value, StationInfoXml.<station>.<cover>.Value)
                    If doSongChange Then RaiseEvent SongChange()
                Else
                    Log.Add("cPlayerEngine._getStationURLandLoadToMemory", "Rádio (" & radioID & ") nenalezeno", cLog.msgType.critical)
                End If
                Log.Add("cPlayerEngine._getStationURLandLoadToMemory", "Station data (" & radioID & ") loaded: " & Me.ActualSong.<name>.Value, cLog.msgType.information)
                Return StationInfoXml.<station>.<url>.Value
            End If
            Return ""
        Catch ex As Exception
            Log.Add("cPlayerEngine._getStationURLandLoadToMemory", ex.Message, cLog.msgType.critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Plays a local file. If Media.local.GetSong finds no entry for the full path, metadata is
    ''' read from the file and stored as the current song, optionally under a caller-given id.
    ''' </summary>
    Public Sub PlayFile(ByVal URL As String, Optional ByVal setSongID As String = "") 'Lize se ridit song("id") pro pozdejsi komunikaci s klientskym playerem
        Try
            Dim fInfo As New IO.FileInfo(URL)
            URL = fInfo.FullName
            If Media.local.GetSong(URL, True, True) = "" Then
                Dim fileMediainfo As XElement = Media.local.DWLdataInfo("|" & URL, Nothing)
                Player.setSong(fileMediainfo.<song>.<id>.Value, fileMediainfo.<song>.<name>.Value, "0", "", fileMediainfo.<interpreter>.<id>.Value, fileMediainfo.<interpreter>.<name>.Value, fileMediainfo.<album>.<id>.Value, fileMediainfo.<album>.<name>.Value, fileMediainfo.<album>.<cover>.Value, fileMediainfo.<song>.<duration>.Value)
                If setSongID <> "" Then Me.ActualSong.<id>.Value = setSongID
            End If
            Me.Fading = fadingType.fading
            ' SecondPlayerStop False: if a song was already loaded and the playlist is not empty,
            ' the previous player is only paused. PlayNext then resumes it.
            Me._PlayURL(URL, False)
        Catch ex As Exception
            Log.Add("cPlayerEngine.PlayFile", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    Public Overloads Sub Play()
        ' With no URL loaded but a playlist present, it starts at the playlist's current position;
        ' otherwise it resumes the actual player in place.
        If Me.ActualPlayer.URL = "" AndAlso Playlist.count > 0 Then
            Me._PlayPosition(Playlist.position)
        Else
            Me.ActualPlayer.Play()
            Me.PlayStateExpect = cPlayer.tPlayState.playing
        End If
    End Sub
    Public Overloads Sub Play(ByVal URL As String, Optional ByVal SecondPlayerStop As Boolean = False)
        Me.Fading = fadingType.fading
        ' Forces the 12-second play log even when LoadNewSong is False and no new song would
        ' otherwise be counted.
        Me.SongStartStraight = True
        Me._PlayURL(URL, SecondPlayerStop)
    End Sub
    Public Overloads Sub Play(ByVal PlaylistPosition As Integer)
        Me.Fading = fadingType.fading
        Me._PlayPosition(PlaylistPosition)
    End Sub
    Public Function PlayAtPositionWhereIsSongID(ByVal songID As String, Optional ByVal ifNotReadyDownloadItAndPlay As Boolean = False) As Boolean
        Dim playlistPositionOfSongID = Playlist.GetPositionOfSongID(songID)
        ' Position 0 is treated as "song not in playlist", and nothing is played.
        If playlistPositionOfSongID = 0 Then Return False
        Me.Fading = fadingType.fading
        Me._PlayPosition(playlistPositionOfSongID)
        Return True
    End Function
    Public Sub PlayNext()
        Me._PlayNext()
    End Sub
    Public Sub PlayPrevious()
        Me._PlayPrevious()
    End Sub

    Private Sub _LoadSongInfoToMemory()
        ' For a station, the track info is refetched and can re-arm CheckStreamSongName through
        ' the ByRef argument; otherwise the playlist reloads its own song info.
        If Me.NowPlayingStation Then
            Me._getStationURLandLoadToMemory(Me.LastPlayedStationID, False, Me.CheckStreamSongName)
        Else
            Playlist.LoadSongInfoToMemory()
        End If
    End Sub
    Private Sub _PlayNext()
        If Playlist.count = 0 Then Exit Sub
        Me.__PreparePlayers()
        ' When False, the swapped-in player is the paused previous track, so only its song info is
        ' reloaded and Play resumes it.
        If Me.LoadNewSong Then
            Me.ActualPlayer.URL = Playlist.NextSong
        Else
            Me._LoadSongInfoToMemory()
        End If
        ' The station flag survives only when resuming a paused station: LoadNewSong False and
        ' NowPlayingStation True give Not(True And True) = False, so it is not cleared.
        Me.__PlayPrepareSong(, Not (Not Me.LoadNewSong And Me.NowPlayingStation))
        ' Resuming is a one-shot; every later skip loads a fresh URL unless _PlayURL sets this
        ' False again.
        Me.LoadNewSong = True
    End Sub
    Private Sub _PlayPrevious()
        If Playlist.count = 0 Then Exit Sub
        Me.__PreparePlayers()
        If Me.LoadNewSong Then
            Me.ActualPlayer.URL = Playlist.PreviousSong
        Else
            Me._LoadSongInfoToMemory()
        End If
        Me.__PlayPrepareSong(, Not (Not Me.LoadNewSong And Me.NowPlayingStation))
        Me.LoadNewSong = True
    End Sub

    Private Sub _PlayPosition(ByVal position As Integer)
        If Playlist.count = 0 Then Exit Sub
        Me.__PreparePlayers()
        ' Always loads the URL from the playlist, so a paused previous track is dropped and
        ' NowPlayingStation is cleared.
        Me.ActualPlayer.URL = Playlist.GoToSong(position)
        Me.__PlayPrepareSong()
        Me.LoadNewSong = True
    End Sub
    Private Sub _PlayURL(ByVal URL As String, Optional ByVal SecondPlayerStop As Boolean = True, Optional ByVal StartCheckStreamSongName As Boolean = False)
        ' Without the swap, consecutive URL plays with LoadNewSong False reuse the same actual
        ' player, so the paused playlist track in SecondPlayer is kept.
        If Me.LoadNewSong Then Me.__PreparePlayers()
        Me.CheckStreamSongName = StartCheckStreamSongName
        Me.ActualPlayer.URL = URL
        ' NowPlayingStation is kept only for a station played without stopping the old player:
        ' Not(Not False And True) = False.
        Me.__PlayPrepareSong(True, Not (Not SecondPlayerStop And Me.NowPlayingStation))
        ' Resuming via PlayNext is enabled only when the old player was kept, a song was already
        ' loaded and the playlist is not empty; any one failing gives True.
        Me.LoadNewSong = SecondPlayerStop Or Not Me.AnySongIsAlreadyLoaded Or Playlist.count = 0
    End Sub
    Private Sub __PreparePlayers()
        Me.Fading = fadingType.fading
        ' Swaps the roles so the previous track becomes SecondPlayer and fades out while the new
        ' one fades in.
        Dim temp As cPlayer = Me.ActualPlayer
        Me.ActualPlayer = Me.SecondPlayer
        Me.SecondPlayer = temp
        Me.CheckStreamSongName = False
    End Sub
    Private Sub __PlayPrepareSong(Optional ByVal callByPlayURL As Boolean = False, Optional ByVal setNowPlayingStationToFalse As Boolean = True)
        Me.Fading = fadingType.fading
        Me.ActualPlayer.Play()
        ' A new play timestamp and an unlogged state are set only for new songs or forced starts,
        ' so resuming a paused track is not logged twice.
        If Me.LoadNewSong Or Me.SongStartStraight Then
            Me.SongLogged = False
            Me.SongStartedPlayDate = Now
            Me.SongStartStraight = False
        End If
        RaiseEvent SongChange()
        Me.PlayStateChangeTime = Now
        ' Arms the watchdog stall check, measured from now.
        Me.PlayStatePositiveCheck = False
        Log.Add("cPlayerEngine", "Start new song..", cLog.msgType.information)
        If setNowPlayingStationToFalse Then Me.NowPlayingStation = False
        ' URL-only plays do not mark a song as loaded, so a following _PlayURL keeps LoadNewSong
        ' True until a playlist or station play sets this.
        If Not callByPlayURL Then Me.AnySongIsAlreadyLoaded = True
        Me.PlayStateExpect = cPlayer.tPlayState.playing
    End Sub
    Public Sub ActualSongWasRemovedFromPlaylist()
        ' Makes the next PlayNext/PlayPrevious load a new URL instead of resuming the paused,
        ' removed track.
        Me.LoadNewSong = True
    End Sub
    Public Property position(Optional ByVal posType As cPlayer.positionType = cPlayer.positionType.fromStart) As Double
        Get
            If posType = cPlayer.positionType.fromStart Then Return Me.ActualPlayer.position(cPlayer.positionType.fromStart) Else Return Me.ActualPlayer.position(cPlayer.positionType.toEnd)
        End Get
        Set(ByVal value As Double)
            ' Seeks the actual player, measured from the start or from the end according to
            ' posType.
            If posType = cPlayer.positionType.fromStart Then Me.ActualPlayer.position(cPlayer.positionType.fromStart) = value Else Me.ActualPlayer.position(cPlayer.positionType.toEnd) = value
        End Set
    End Property
    Public Property volume() As Integer
        Get
            Return Me.VolumeValue
        End Get
        Set(ByVal value As Integer)
            ' Updates the stored value and raises VolumeChange, then persists it to the options.
            Me._volume(value)
            Media.local.options("player-volume") = value
        End Set
    End Property
    Private Sub _volume(ByVal value As Integer)
        Me.VolumeValue = value
        ' In normal mode the actual player's own volume is reset to 100. During a fade the
        ' watchdog controls it.
        If Me.Fading = fadingType.normal Then Me.ActualPlayer.volume = 100
        RaiseEvent VolumeChange(value)
    End Sub
    Public ReadOnly Property duration() As Double
        Get
            Return Me.ActualPlayer.duration
        End Get
    End Property
    Public Sub setSong(ByVal songID As String, ByVal songName As String, ByVal destination As String, ByVal rate As String, ByVal interpreterID As String, ByVal interpreterName As String, ByVal albumID As String, ByVal albumName As String, ByVal albumCover As String, Optional ByVal duration As String = "0", Optional ByVal playlistPosition As Integer = -1, Optional ByVal tags As String = "")
        Me.ActualSong.<id>.Value = songID
        Me.ActualSong.<name>.Value = songName
        Me.ActualSong.<destination>.Value = destination
        Me.ActualSong.<rate>.Value = rate
        Me.ActualSong.<tags>.Value = tags
        Me.ActualSong.<duration>.Value = duration
        Me.ActualSong.<interpreter>.<id>.Value = interpreterID
        Me.ActualSong.<interpreter>.<name>.Value = interpreterName
        Me.ActualSong.<album>.<id>.Value = albumID
        Me.ActualSong.<album>.<name>.Value = albumName
        Me.ActualSong.<album>.<cover>.Value = albumCover
    End Sub
    Public ReadOnly Property song() As XElement
        Get
            ' Filled in on every read, so the returned element always carries the playlist's
            ' current position.
            Me.ActualSong.<playlist>.<position>.Value = Playlist.position
            Return Me.ActualSong
        End Get
    End Property
    ''' <summary>
    ''' Id of a song waiting for download. Setting it records plsID (0 when omitted) and broadcasts
    ''' onPlayerQueue, also when the value is cleared.
    ''' </summary>
    Public Property WaitForDWLsongID(Optional ByVal plsID As Integer = 0) As String
        Get
            Return Me._waitForDWLsongID
        End Get
        Set(ByVal value As String)
            Me._waitForDWLsongID = value
            Me._waitForDWLsongID_plsID = plsID
            Clients.broadcast(
                    <event name="onPlayerQueue">
                        <id><%= value %></id>
                    </event>
            )
        End Set
    End Property
    Public Sub SongWasDownloaded(ByVal songID As String, ByVal dwlCorrect As Boolean)
        ' Copied before clearing because the setter below resets the stored plsID to 0.
        Dim WaitForDWLsongID As String = Me._waitForDWLsongID
        Dim WaitForDWLsongID_plsID As Integer = Me._waitForDWLsongID_plsID
        If songID = WaitForDWLsongID Then
            Me.WaitForDWLsongID() = ""
            If dwlCorrect Then
                ' plsID 0 means a standalone request, played by its local path. A matching
                ' playlist id plays it at its playlist position, and any other id is ignored.
                If WaitForDWLsongID_plsID = 0 Then
                    Me.Play(Media.local.GetSong(songID, True, False))
                ElseIf WaitForDWLsongID_plsID = Playlist.id Then
                    Me.PlayAtPositionWhereIsSongID(songID)
                End If
            Else
                Clients.broadcast(
                    <event name="onPlayerFailed">
                        <id><%= songID %></id>
                    </event>
                )
            End If
        End If
    End Sub
    Public ReadOnly Property playing() As Boolean
        Get
            ' Reflects the state last copied by WatchDog_Tick, so it can lag the player by up to
            ' one 100 ms tick.
            Return Me.PlayState = cPlayer.tPlayState.playing
        End Get
    End Property
    ''' <summary>
    ''' Builds the destination playlist from one or more paths in data and plays it from the first
    ''' entry. Folders contribute every mp3/wma beneath them.
    ''' </summary>
    Public Sub PlayDestination(ByVal data As String)
        Try
            Dim destinations As New List(Of String)
            Dim pendingSelects As String = ""
            Dim pendingRowCount As Integer = 0
            Dim sqlQuery_start As String = "INSERT INTO playlist_data (playlist_id,song_id,rank)"
            Dim playlistID As String = cLocal.playlistID.destination
            Dim songPath As String = data

            Media.local.GUIprocessAdd("play-destination", "Načítání skladeb")
            ' Paths are split from the end at each ":\". E.g. "C:\x|D:\y": index 6 gives "D:\y",
            ' then songPath becomes "C:\x" (the one separator character is dropped), then "C:\x",
            ' then "".
            While songPath.LastIndexOf(":\") > 0
                Dim ignoreDisknameLength As Integer = songPath.LastIndexOf(":\") - 1
                Dim actualPath As String = songPath.Substring(ignoreDisknameLength)
                If IO.Directory.Exists(actualPath) Then
                    For Each filePath As String In Media.local.GetFilesMultiSearch(actualPath, "*.mp3|*.wma", IO.SearchOption.AllDirectories)
                        destinations.Add(Me._PlayDestination_add(filePath))
                    Next
                Else
                    destinations.Add(Me._PlayDestination_add(actualPath))
                End If
                ' Cutting at ignoreDisknameLength - 1 drops exactly one separator character before
                ' the drive letter, and cutting at 0 ends the loop.
                songPath = songPath.Substring(0, IIf(ignoreDisknameLength > 0, ignoreDisknameLength - 1, 0))
            End While
            If destinations.Count > 0 Then
                Playlist.Switch_Playlist(cLocal.playlistID.destination, False, False)
                Dim SQLconnect As SQLite.SQLiteConnection = Nothing
                ' Old rows of the destination playlist are deleted before the new list is
                ' inserted.
                SQL.SQLexecute(SQLconnect, "DELETE FROM playlist_data WHERE playlist_id='" & playlistID & "'", True)
                For i = 1 To destinations.Count
                    ' Paths were collected last-first, so reading from the end gives rank 1 to the
                    ' first path in data. Single quotes are doubled for the SQL literal.
                    pendingSelects &= IIf(pendingSelects = "", "", " UNION ALL") & " SELECT '" & playlistID & "','" & destinations(destinations.Count - i).Replace("'", "''") & "','" & i & "'" 'Songs in SQL is from 1!!
                    ' The accumulated UNION ALL selects and the counter go to SQL.InsertDataToDB
                    ' on each row with 250, and once more after the loop with 0.
                    SQL.InsertDataToDB(sqlQuery_start, pendingSelects, pendingRowCount, 250)
                Next
                SQL.InsertDataToDB(sqlQuery_start, pendingSelects, pendingRowCount, 0)
                Playlist.Switch_Playlist(cLocal.playlistID.destination, False, True)
                ' Rank 1 is the first path from data.
                Me.Play(1)
            End If
        Catch ex As Exception
            Log.Add("cPlayerEngine.PlayDestination", ex.Message, cLog.msgType.critical)
        Finally
            Media.local.GUIprocessRemove("play-destination")
        End Try
    End Sub
    Private Function _PlayDestination_add(ByVal songID As String) As String
        ' Each path is stored as a song id with the "2-|" prefix, and that same id is written into
        ' playlist_data.
        songID = "2-|" & songID
        Media.local.AddSong(songID, Nothing, True, Nothing, Nothing)
        Return songID
    End Function
End Class
