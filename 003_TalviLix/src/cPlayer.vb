''' <summary>
''' One of the two players that cPlayerEngine swaps on every song, over Windows Media Player's
''' interop. Positions and the duration are in seconds, the volume is 0-100.
''' </summary>
Public Class cPlayer
    Private Engine As cPlayerEngine
    Private WMP As WMPLib.WindowsMediaPlayer
    Public Event VolumeChange(ByVal value As Byte)
    Public Enum tPlayState
        stopped
        paused
        playing
    End Enum
    Public Enum positionType
        fromStart
        toEnd
    End Enum
    Public Sub New(ByVal parent As cPlayerEngine)
        Me.Engine = parent
        Me.WMP = New WMPLib.WindowsMediaPlayerClass
    End Sub
    Public Property URL() As String
        Get
            Return Me.WMP.URL
        End Get
        Set(ByVal value As String)
            Me.WMP.URL = value
        End Set
    End Property
    Public Sub Play()
        Me.WMP.controls.play()
    End Sub
    Public Sub Pause()
        Me.WMP.controls.pause()
    End Sub
    Public Sub StopPlaying()
        Me.WMP.controls.stop()
    End Sub
    ''' <summary>
    ''' toEnd is the time remaining: duration minus the position.
    ''' </summary>
    Public Property position(ByVal posType As positionType) As Double
        Get
            If posType = positionType.fromStart Then Return Me.WMP.controls.currentPosition Else Return Me.duration - Me.WMP.controls.currentPosition
        End Get
        Set(ByVal value As Double)
            If posType = positionType.fromStart Then Me.WMP.controls.currentPosition = value Else Me.WMP.controls.currentPosition = Me.duration - value
        End Set
    End Property
    ''' <summary>
    ''' WMP keeps the volume within 0-100, so the event gets the value it really took.
    ''' </summary>
    Public Property volume() As Integer
        Get
            Return Me.WMP.settings.volume
        End Get
        Set(ByVal value As Integer)
            Me.WMP.settings.volume = value
            RaiseEvent VolumeChange(Me.WMP.settings.volume)
        End Set
    End Property
    ''' <summary>
    ''' 0 while no media is loaded, and for streams.
    ''' </summary>
    Public ReadOnly Property duration() As Double
        Get
            If Me.WMP.currentMedia Is Nothing Then Return 0
            Return Me.WMP.currentMedia.duration
        End Get
    End Property
    ''' <summary>
    ''' Scanning counts as playing. Every other WMP state (undefined, buffering, waiting, media
    ''' ended, transitioning, ready, reconnecting) counts as stopped.
    ''' </summary>
    Public ReadOnly Property PlayState() As tPlayState
        Get
            Select Case Me.WMP.playState
                Case WMPLib.WMPPlayState.wmppsPlaying, WMPLib.WMPPlayState.wmppsScanForward, WMPLib.WMPPlayState.wmppsScanReverse
                    Return tPlayState.playing
                Case WMPLib.WMPPlayState.wmppsPaused
                    Return tPlayState.paused
                Case Else
                    Return tPlayState.stopped
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Items in WMP's current playlist: 1 for a plain file, more for a playlist URL.
    ''' </summary>
    Public ReadOnly Property subSongsCount() As Integer
        Get
            Return Me.WMP.currentPlaylist.count
        End Get
    End Property
End Class
