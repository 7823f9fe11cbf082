' Stand-in for Windows Media Player's COM object (WMPLib.WindowsMediaPlayerClass). No sound: the
' position runs on with the clock while playing and the media ends at its duration, which is read
' from the file by TagLibSharp. Playlists are kept in memory, shared by the whole process. There
' are no CD drives.

Public Class WindowsMediaPlayerClass
    Implements WindowsMediaPlayer, IWMPControls, IWMPSettings, IWMPPlaylistCollection, IWMPCdromCollection

    Private Shared Playlists As New List(Of Playlist)

    Private _media As Media
    Private _current As New Playlist("")
    Private _state As WMPPlayState = WMPPlayState.wmppsUndefined
    Private _position As Double
    Private _since As DateTime
    Private _volume As Integer = 100

    ''' <summary>
    ''' Moves the position on by the time played since the last call. At the media's end the
    ''' state becomes mediaEnded and the position goes back to 0.
    ''' </summary>
    Private Sub _Move()
        If _state <> WMPPlayState.wmppsPlaying Then Exit Sub
        Dim timeNow As DateTime = DateTime.UtcNow
        _position += (timeNow - _since).TotalSeconds
        _since = timeNow
        If _media.duration > 0 AndAlso _position >= _media.duration Then
            _state = WMPPlayState.wmppsMediaEnded
            _position = 0
        End If
    End Sub

    Public ReadOnly Property versionInfo() As String Implements WindowsMediaPlayer.versionInfo
        Get
            ' Returns a fixed version string, while the real property reports the version of the
            ' player that is installed.
            Return "12.0.0.0"
        End Get
    End Property

    ''' <summary>Like the real player with settings.autoStart on (its default), a new URL starts playing.</summary>
    Public Property URL() As String Implements WindowsMediaPlayer.URL
        Get
            If _media Is Nothing Then Return ""
            Return _media.sourceURL
        End Get
        Set(ByVal value As String)
            _current = New Playlist("")
            _position = 0
            If value = "" Then
                _media = Nothing
                _state = WMPPlayState.wmppsUndefined
            Else
                _media = New Media(value)
                _current.appendItem(_media)
                _state = WMPPlayState.wmppsStopped
                play()
            End If
        End Set
    End Property

    Public ReadOnly Property controls() As IWMPControls Implements WindowsMediaPlayer.controls
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property settings() As IWMPSettings Implements WindowsMediaPlayer.settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property currentMedia() As IWMPMedia Implements WindowsMediaPlayer.currentMedia
        Get
            Return _media
        End Get
    End Property

    Public ReadOnly Property playState() As WMPPlayState Implements WindowsMediaPlayer.playState
        Get
            _Move()
            Return _state
        End Get
    End Property

    Public ReadOnly Property currentPlaylist() As IWMPPlaylist Implements WindowsMediaPlayer.currentPlaylist
        Get
            Return _current
        End Get
    End Property

    Public ReadOnly Property playlistCollection() As IWMPPlaylistCollection Implements WindowsMediaPlayer.playlistCollection
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property cdromCollection() As IWMPCdromCollection Implements WindowsMediaPlayer.cdromCollection
        Get
            Return Me
        End Get
    End Property

    Public Function newMedia(ByVal bstrURL As String) As IWMPMedia Implements WindowsMediaPlayer.newMedia
        Return New Media(bstrURL)
    End Function

    Public Sub close() Implements WindowsMediaPlayer.close
        URL = ""
    End Sub

#Region "controls"
    Public Sub play() Implements IWMPControls.play
        _Move()
        If _media Is Nothing OrElse _state = WMPPlayState.wmppsPlaying Then Exit Sub
        _since = DateTime.UtcNow
        _state = WMPPlayState.wmppsPlaying
    End Sub

    Public Sub pause() Implements IWMPControls.pause
        _Move()
        If _state = WMPPlayState.wmppsPlaying Then _state = WMPPlayState.wmppsPaused
    End Sub

    Public Sub [stop]() Implements IWMPControls.stop
        _Move()
        If _media Is Nothing Then Exit Sub
        _state = WMPPlayState.wmppsStopped
        _position = 0
    End Sub

    Public Property currentPosition() As Double Implements IWMPControls.currentPosition
        Get
            _Move()
            Return _position
        End Get
        Set(ByVal value As Double)
            _Move()
            If _media Is Nothing Then Exit Property
            _position = Math.Max(value, 0)
            _Move()
        End Set
    End Property
#End Region

#Region "settings"
    Public Property volume() As Integer Implements IWMPSettings.volume
        Get
            Return _volume
        End Get
        Set(ByVal value As Integer)
            _volume = Math.Min(Math.Max(value, 0), 100)
        End Set
    End Property
#End Region

#Region "playlistCollection"
    Public Function getByName(ByVal bstrName As String) As IWMPPlaylistArray Implements IWMPPlaylistCollection.getByName
        SyncLock Playlists
            Return New PlaylistArray(Playlists.FindAll(Function(p) p.name = bstrName))
        End SyncLock
    End Function

    Public Function newPlaylist(ByVal bstrName As String) As IWMPPlaylist Implements IWMPPlaylistCollection.newPlaylist
        Dim pls As New Playlist(bstrName)
        SyncLock Playlists
            Playlists.Add(pls)
        End SyncLock
        Return pls
    End Function
#End Region

#Region "cdromCollection"
    Private ReadOnly Property cdromCount() As Integer Implements IWMPCdromCollection.count
        Get
            Return 0
        End Get
    End Property

    Private Function cdromItem(ByVal lIndex As Integer) As IWMPCdrom Implements IWMPCdromCollection.Item
        Throw New ArgumentOutOfRangeException("lIndex", "No CD drives.")
    End Function
#End Region

End Class

Friend Class Media
    Implements IWMPMedia

    Private _url As String
    Private _duration As Double

    ''' <summary>The duration is 0 when the file can't be read (a stream, a missing file).</summary>
    Public Sub New(ByVal url As String)
        _url = url
        Try
            Using f As TagLib.File = TagLib.File.Create(url)
                _duration = f.Properties.Duration.TotalSeconds
            End Using
        Catch ex As Exception
            _duration = 0
        End Try
    End Sub

    Public ReadOnly Property sourceURL() As String Implements IWMPMedia.sourceURL
        Get
            Return _url
        End Get
    End Property

    Public ReadOnly Property duration() As Double Implements IWMPMedia.duration
        Get
            Return _duration
        End Get
    End Property
End Class

Friend Class Playlist
    Implements IWMPPlaylist

    Public name As String
    Private items As New List(Of IWMPMedia)

    Public Sub New(ByVal name As String)
        Me.name = name
    End Sub

    Public ReadOnly Property count() As Integer Implements IWMPPlaylist.count
        Get
            Return items.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal lIndex As Integer) As IWMPMedia Implements IWMPPlaylist.Item
        Get
            Return items(lIndex)
        End Get
    End Property

    Public Sub clear() Implements IWMPPlaylist.clear
        items.Clear()
    End Sub

    Public Sub appendItem(ByVal pIWMPMedia As IWMPMedia) Implements IWMPPlaylist.appendItem
        items.Add(pIWMPMedia)
    End Sub
End Class

Friend Class PlaylistArray
    Implements IWMPPlaylistArray

    Private items As List(Of Playlist)

    Public Sub New(ByVal items As List(Of Playlist))
        Me.items = items
    End Sub

    Public ReadOnly Property count() As Integer Implements IWMPPlaylistArray.count
        Get
            Return items.Count
        End Get
    End Property

    Public Function Item(ByVal lIndex As Integer) As IWMPPlaylist Implements IWMPPlaylistArray.Item
        Return items(lIndex)
    End Function
End Class
