' Stand-in for Windows Media Player's COM interop (WMPLib), which this machine does not have.
' Only the members that cPlayer, cLocal.DeviceSynch and cLocal.CDcheckAndLoad call. It plays no
' sound: it keeps the state the calls set and moves the position on with the clock while playing.

''' <summary>Values as the real interop numbers them.</summary>
Public Enum WMPPlayState
    wmppsUndefined = 0
    wmppsStopped = 1
    wmppsPaused = 2
    wmppsPlaying = 3
    wmppsScanForward = 4
    wmppsScanReverse = 5
    wmppsBuffering = 6
    wmppsWaiting = 7
    wmppsMediaEnded = 8
    wmppsTransitioning = 9
    wmppsReady = 10
    wmppsReconnecting = 11
    wmppsLast = 12
End Enum

Public Interface WindowsMediaPlayer
    ReadOnly Property versionInfo() As String
    Property URL() As String
    ReadOnly Property controls() As IWMPControls
    ReadOnly Property settings() As IWMPSettings
    ReadOnly Property currentMedia() As IWMPMedia
    ReadOnly Property playState() As WMPPlayState
    ReadOnly Property currentPlaylist() As IWMPPlaylist
    ReadOnly Property playlistCollection() As IWMPPlaylistCollection
    ReadOnly Property cdromCollection() As IWMPCdromCollection
    Function newMedia(ByVal bstrURL As String) As IWMPMedia
    Sub close()
End Interface

Public Interface IWMPControls
    Sub play()
    Sub pause()
    Sub [stop]()
    Property currentPosition() As Double
End Interface

Public Interface IWMPSettings
    Property volume() As Integer
End Interface

Public Interface IWMPMedia
    ReadOnly Property sourceURL() As String
    ReadOnly Property duration() As Double
End Interface

Public Interface IWMPPlaylist
    ReadOnly Property count() As Integer
    ReadOnly Property Item(ByVal lIndex As Integer) As IWMPMedia
    Sub clear()
    Sub appendItem(ByVal pIWMPMedia As IWMPMedia)
End Interface

Public Interface IWMPPlaylistArray
    ReadOnly Property count() As Integer
    Function Item(ByVal lIndex As Integer) As IWMPPlaylist
End Interface

Public Interface IWMPPlaylistCollection
    Function getByName(ByVal bstrName As String) As IWMPPlaylistArray
    Function newPlaylist(ByVal bstrName As String) As IWMPPlaylist
End Interface

Public Interface IWMPCdromCollection
    ReadOnly Property count() As Integer
    Function Item(ByVal lIndex As Integer) As IWMPCdrom
End Interface

Public Interface IWMPCdrom
    ReadOnly Property Playlist() As IWMPPlaylist
End Interface
