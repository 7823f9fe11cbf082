' Updates the mini player window's labels, buttons, volume and cover from XML messages. Each
' handler reads child element values by path and writes them straight into controls on the window
' it was given. Cover images are downloaded on separate threads. The coverURL field is shared
' between the caller and those threads: it records the latest requested URL, and a thread sets its
' image only if its URL still matches.
Imports System.Xml.Linq

Class cMiniPlayerFunctions

    Private window As MiniPlayer
    Private coverURL As String

    Public Sub New(MiniPlayerWindow As MiniPlayer)
        Me.window = MiniPlayerWindow
    End Sub

    Public Sub onPlayerTick(ByVal xml As XElement)
        Dim ns As XNamespace = ""

        ' Value on an element sequence gives the first match's text, or Nothing when the element
        ' is absent.
        window.l_track_position.Text = Media.local.DurationString(xml.Elements(ns + "position").Value)

        ' Any playstate other than "playing", including a missing one, shows the play button.
        If xml.Elements(ns + "playstate").Value = "playing" Then
            window.b_play.Visible = False
            window.b_pause.Visible = True
        Else
            window.b_play.Visible = True
            window.b_pause.Visible = False
        End If
    End Sub

    Public Sub onTrackChange(ByVal xml As XElement)
        Dim ns As XNamespace = ""

        window.l_track_name.Text = xml.Elements(ns + "name").Value
        ' This is the interpreter's nested name element, not the track name.
        window.l_track_interpreter.Text = xml.Elements(ns + "interpreter").Elements(ns + "name").Value
        _loadCoverImage(xml.Elements(ns + "album").Elements(ns + "cover").Value)
    End Sub

    Public Sub ClientInit(ByVal xml As XElement)
        Dim ns As XNamespace = ""

        window.l_volume.Text = xml.Elements(ns + "player").Elements(ns + "volume").Value & "%"
        window.l_track_name.Text = xml.Elements(ns + "player").Elements(ns + "track").Elements(ns + "name").Value
        window.l_track_interpreter.Text = xml.Elements(ns + "player").Elements(ns + "track").Elements(ns + "interpreter").Elements(ns + "name").Value
        _loadCoverImage(xml.Elements(ns + "player").Elements(ns + "track").Elements(ns + "album").Elements(ns + "cover").Value)
        ' A non-numeric volume is ignored here, so the label keeps the raw text and volumeValue
        ' stays unchanged.
        Try
            window.volumeValue = Convert.ToInt32(xml.Elements(ns + "player").Elements(ns + "volume").Value)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub onVolumeChange(ByVal xml As XElement)
        Dim ns As XNamespace = ""

        window.l_volume.Text = xml.Elements(ns + "percent").Value & "%"
        ' With percent "42", the label becomes "42%" and volumeValue becomes 42. Non-numeric text
        ' throws after the label is set.
        window.volumeValue = Convert.ToInt32(xml.Elements(ns + "percent").Value)
    End Sub

    Private Sub _loadCoverImage(ByVal URL As String)
        ' Each call starts a new thread, so a slow download does not block the caller. Only the
        ' cover asked for last is shown.
        coverURL = URL
        Dim thread As New System.Threading.Thread(AddressOf _loadCoverImage_thread)
        thread.Start(URL)
    End Sub

    ''' <summary>
    ''' If covers A and then B are requested and A finishes last, coverURL already holds B, so A's
    ''' image is discarded.
    ''' </summary>
    Private Sub _loadCoverImage_thread(ByVal URL As String)
        Dim cover As Object
        Try
            ' The whole file is downloaded into memory before it is decoded.
            cover = Image.FromStream(New IO.MemoryStream(New Net.WebClient().DownloadData(URL)))
        Catch ex As Exception
            ' On a failed download or decode, the window's img_cover is used instead and the error
            ' is logged as critical.
            cover = window.img_cover
            Log.Add("MiniPlayerFunctions._loadCoverImage", ex.Message, cLog.msgType.critical)
        End Try
        ' The picture is set on the window's thread; a closed window drops it.
        Log.CallFce(Sub(o) If URL = coverURL Then window.coverImage.Image = cover, Nothing, window)
    End Sub
End Class
