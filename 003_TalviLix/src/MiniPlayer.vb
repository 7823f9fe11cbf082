' A borderless, skinned mini player window that shows play, pause, next and volume controls and
' sends each user action as an XML request through its parent client object. Load picks a skin
' folder, sizes the window to the background image, restores the saved position clamped to the
' current screen's working area, and then asks the parent for initial data. Shared mouse handlers
' on the form and its track labels drag the window using moveDo, moveX and moveY, and MouseUp
' saves the new position to the options store. A timer fades the window to opacityOff after the
' pointer leaves, and mouse movement over the window restores full opacity.
Partial Class MiniPlayer

    ' misc
    Private img_play, img_pause, img_next, img_volume, img_exit, img_app As Object, _
            img_hover_play, img_hover_pause, img_hover_next, img_hover_volume, img_hover_exit, img_hover_app As Object
    ''' <summary>
    ''' Also used as coverImage.ErrorImage, so a cover that fails to load shows this default
    ''' picture.
    ''' </summary>
    Public img_cover As Object

    ''' <summary>
    ''' Nothing in this class writes it; b_volume_Click copies it into the slider before showing it.
    ''' </summary>
    Public volumeValue As Integer

    ''' <summary>
    ''' Assigned in New through DirectCast, so the object passed there must really be a cMiniPlayer
    ''' or construction throws InvalidCastException.
    ''' </summary>
    Private _parent As cMiniPlayer
    Private skinPath As String

    ' moving stuff
    Private moveDo As Boolean
    ''' <summary>
    ''' The cursor's offset from the window's top-left corner at mouse-down, so the grab point stays
    ''' under the cursor while dragging.
    ''' </summary>
    Private moveX, moveY As Integer

    ' opacity
    Private opacityOff As Double = 0.5

    ' screen
    Private currentScreen As Screen = Screen.PrimaryScreen

    ' events2
    Private Sub move_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown, l_track_interpreter.MouseDown, l_track_name.MouseDown, l_track_position.MouseDown, l_volume.MouseDown

        ' Only the form and the track and volume labels start a drag; the buttons and the cover
        ' image do not.
        moveDo = True
        ' Example: Left is 100 and the cursor X is 130, so moveX is 30; when the cursor later
        ' reaches X 200, move_MouseMove sets Left to 170.
        moveX = Cursor.Position.X - Left
        moveY = Cursor.Position.Y - Top

    End Sub

    Private Sub b_volume_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_volume.Click

        c_volume.Value = volumeValue
        c_volume.Visible = True

    End Sub

    Private Sub move_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles l_track_name.MouseMove, l_track_position.MouseMove, coverImage.MouseMove, l_track_interpreter.MouseMove, l_volume.MouseMove, b_volume.MouseMove, b_play.MouseMove, b_pause.MouseMove, b_next.MouseMove, b_exit.MouseMove, b_app.MouseMove, c_volume.MouseMove, Me.MouseMove

        ' Stops the fade timer while the pointer is over the window; move_MouseLeave restarts it.
        If Opacity <> 1 Then Opacity = 1
        opacityWatchDog.Enabled = False

        If moveDo Then

            Dim y, x As Integer

            y = Cursor.Position.Y - moveY
            x = Cursor.Position.X - moveX

            ' Positions under 5 pixels, including negative ones, snap to the screen edge at 0.
            If y < 5 Then y = 0
            If x < 5 Then x = 0

            ' Example: with a working area height of 1040, a window height of 80 and y at 958, 958
            ' + 80 = 1038 exceeds 1035, so y becomes 960 and the window sits flush with the
            ' bottom.
            If y + Height > currentScreen.WorkingArea.Height - 5 Then y = currentScreen.WorkingArea.Height - Height
            If x + Width > currentScreen.WorkingArea.Width - 5 Then x = currentScreen.WorkingArea.Width - Width

            Top = y
            Left = x

        End If
    End Sub

    Private Sub move_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp, l_track_position.MouseUp, l_track_name.MouseUp, l_track_interpreter.MouseUp, l_volume.MouseUp

        ' The position is saved once, on release, rather than on every move.
        moveDo = False

        ' save postion
        Media.local.options("miniplayer-position-left") = Left
        Media.local.options("miniplayer-position-top") = Top

    End Sub

    Private Sub move_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles l_volume.MouseLeave, l_track_position.MouseLeave, l_track_interpreter.MouseLeave, l_track_name.MouseLeave, Me.MouseLeave, coverImage.MouseLeave, c_volume.MouseLeave

        ' After opacityWatchDog.Interval (1500 ms, set in Load) with no further movement, Tick
        ' fades the window. The volume slider closes at once.
        opacityWatchDog.Enabled = True
        c_volume.Visible = False

    End Sub

    Private Sub MiniPlayer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' skin path
        If IO.Directory.Exists(Application.StartupPath & "\..\skins") Then
            ' Uses a skins folder beside the startup folder if one exists; otherwise it falls back
            ' to fixed paths chosen by the executable's location.
            skinPath = IO.Path.Combine(Application.StartupPath, "..", "skins", "izy", "mini")
        Else
            If Application.ExecutablePath.IndexOf("Petr Novak") > -1 Or Application.ExecutablePath.IndexOf("C:\TalviLix") > -1 Then
                skinPath = GlobalModule.RootPath & "\..\izy\release\skins\izy\mini"
            Else
                skinPath = "C:\prog\webdevelopment\projects\izy\release\skins\izy\mini"
            End If
        End If

        ' Any failure here, such as a missing skin image, shows the message and exits the
        ' application.
        Try

            ' style
            Me.ControlBox = False
            ' Manual start position is needed so the Left and Top assignments below are kept.
            Me.StartPosition = FormStartPosition.Manual
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

            ' background image
            BackgroundImage = Image.FromFile(IO.Path.Combine(skinPath, "player.png"))

            ' window size by background image
            Width = BackgroundImage.Width
            Height = BackgroundImage.Height

            ' window postion
            Dim posTop, posLeft As Integer
            posTop = 0
            posLeft = 0

            ' If the options are missing or not numeric, the values stay at 0. If only the left
            ' value fails, the top value that already converted is kept.
            Try
                posTop = Convert.ToInt32(Media.local.options("miniplayer-position-top"))
                posLeft = Convert.ToInt32(Media.local.options("miniplayer-position-left"))
            Catch
            End Try

            ' on screen?
            If posTop < 0 Then posTop = 0
            If posLeft < 0 Then posLeft = 0
            If posTop + Height > currentScreen.WorkingArea.Height - 5 Then posTop = currentScreen.WorkingArea.Height - Height
            If posLeft + Width > currentScreen.WorkingArea.Width - 5 Then posLeft = currentScreen.WorkingArea.Width - Width

            Me.Left = posLeft
            Me.Top = posTop

            ' load images
            img_play = Image.FromFile(IO.Path.Combine(skinPath, "play.png"))
            img_pause = Image.FromFile(IO.Path.Combine(skinPath, "pause.png"))
            img_next = Image.FromFile(IO.Path.Combine(skinPath, "next.png"))
            img_volume = Image.FromFile(IO.Path.Combine(skinPath, "volume.png"))
            img_exit = Image.FromFile(IO.Path.Combine(skinPath, "exit.png"))
            img_app = Image.FromFile(IO.Path.Combine(skinPath, "app.png"))

            img_hover_play = Image.FromFile(IO.Path.Combine(skinPath, "play_hover.png"))
            img_hover_pause = Image.FromFile(IO.Path.Combine(skinPath, "pause_hover.png"))
            img_hover_next = Image.FromFile(IO.Path.Combine(skinPath, "next_hover.png"))
            img_hover_volume = Image.FromFile(IO.Path.Combine(skinPath, "volume_hover.png"))
            img_hover_exit = Image.FromFile(IO.Path.Combine(skinPath, "exit_hover.png"))
            img_hover_app = Image.FromFile(IO.Path.Combine(skinPath, "app_hover.png"))

            ' The path resolves to an images folder beside the mini folder, one level up from
            ' skinPath.
            img_cover = Image.FromFile(IO.Path.Combine(skinPath, "..", "images", "cover.jpg"))

            ' apply images
            b_play.Image = img_play
            b_pause.Image = img_pause
            b_next.Image = img_next
            b_volume.Image = img_volume
            b_exit.Image = img_exit
            b_app.Image = img_app

            ' The window starts in the paused look: play is visible and pause is hidden. The two
            ' buttons swap visibility on each click.
            b_pause.Visible = False
            l_track_name.Text = ""
            l_track_interpreter.Text = ""
            coverImage.SizeMode = PictureBoxSizeMode.StretchImage
            coverImage.ErrorImage = img_cover

            ' ask for data
            _parent.Send(<request action="clientinit" tag="auto"></request>)
            Opacity = 1

            ' opacity watchdog
            opacityWatchDog.Interval = 1500

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ExitApplication()

        End Try

    End Sub

#Region "init"

    ''' <summary>
    ''' Takes the base client type but keeps it as cMiniPlayer for Send and id.
    ''' </summary>
    Public Sub New(ByVal parent As cClientVirtual)

        _parent = DirectCast(parent, cMiniPlayer)

        InitializeComponent()

    End Sub

#End Region

#Region "buttons"

    ''' <summary>
    ''' Time of the last next-click that was accepted, used by the debounce below.
    ''' </summary>
    Dim lastNextClick As DateTime
    Private Sub b_next_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_next.Click

        ' avoid double calls
        Dim sp As TimeSpan
        ' Ignore clicks within 200 ms of the last accepted one. lastNextClick starts at
        ' DateTime.MinValue, so the first click always passes.
        sp = (DateTime.Now - lastNextClick)
        ' Example: a click at 0 ms is sent, one at 150 ms is ignored, and one at 250 ms is sent,
        ' because the gap is measured from the last accepted click.
        If sp.TotalMilliseconds <= 200 Then Exit Sub
        lastNextClick = DateTime.Now

        ' go forward
        _parent.Send(<request action="playerforward" tag="auto"></request>)

    End Sub

    Private Sub b_play_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_play.Click

        ' The buttons toggle at once, before any reply to the request.
        b_play.Visible = False
        b_pause.Visible = True

        ' play
        _parent.Send(<request action="playerplay" tag="auto"></request>)

    End Sub

    Private Sub b_pause_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_pause.Click

        b_play.Visible = True
        b_pause.Visible = False

        ' pause
        _parent.Send(<request action="playerpause" tag="auto"></request>)

    End Sub

    Private Sub b_app_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_app.Click

        _openApp()

    End Sub

    Private Sub _openApp()

        ' The mini player's client is disconnected and the form is disposed before the full
        ' interface appears. In memory-release mode a new GUI client is connected and activated;
        ' otherwise the existing MainWindow is shown if there is one.
        GlobalModule.Clients.disconnect(_parent.id)
        Me.Dispose()

        If GlobalModule.MinimizationMode = tMinimizationMode.miniPlayerReleaseMemory Then
            GlobalModule.Clients.connect(New cGUI(), "TalviLix GUI").Activate(True)
        Else
            If Not MainWindow Is Nothing Then
                MainWindow.Show()
            End If
        End If

    End Sub

    Private Sub b_exit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_exit.Click

        ' The window is hidden before the client is disconnected and the application exits.
        Hide()
        Clients.disconnect(_parent.id)

        ExitApplication()

    End Sub

#End Region

    ' events
#Region "events"
    Private Sub b_exit_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_exit.MouseMove
        ' The IsNot check avoids reassigning the hover image on every move event; MouseLeave puts
        ' the normal image back.
        If b_exit.Image IsNot img_hover_exit Then b_exit.Image = img_hover_exit
    End Sub

    Private Sub b_exit_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_exit.MouseLeave
        b_exit.Image = img_exit
    End Sub

    Private Sub b_play_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_play.MouseMove
        If b_play.Image IsNot img_hover_play Then b_play.Image = img_hover_play
    End Sub

    Private Sub b_play_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_play.MouseLeave
        b_play.Image = img_play
    End Sub

    Private Sub b_next_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_next.MouseMove
        If b_next.Image IsNot img_hover_next Then b_next.Image = img_hover_next
    End Sub

    Private Sub b_next_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_next.MouseLeave
        b_next.Image = img_next
    End Sub

    Private Sub b_volume_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_volume.MouseMove
        If b_volume.Image IsNot img_hover_volume Then b_volume.Image = img_hover_volume
    End Sub

    Private Sub b_volume_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_volume.MouseLeave
        b_volume.Image = img_volume
    End Sub

    Private Sub b_app_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_app.MouseMove
        If b_app.Image IsNot img_hover_app Then b_app.Image = img_hover_app
    End Sub

    Private Sub b_app_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_app.MouseLeave
        b_app.Image = img_app
    End Sub

    Private Sub b_pause_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_pause.MouseMove
        If b_pause.Image IsNot img_hover_pause Then b_pause.Image = img_hover_pause
    End Sub

    Private Sub b_pause_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_pause.MouseLeave
        b_pause.Image = img_pause
    End Sub

    ''' <summary>
    ''' Clicking the cover behaves like the app button.
    ''' </summary>
    Private Sub coverImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles coverImage.Click

        _openApp()

    End Sub

    ''' <summary>
    ''' Fires once per leave, because it disables itself before fading the window and hiding the
    ''' slider.
    ''' </summary>
    Private Sub opacityWatchDog_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles opacityWatchDog.Tick

        opacityWatchDog.Enabled = False
        If Opacity <> opacityOff Then Opacity = opacityOff
        c_volume.Visible = False

    End Sub

    ''' <summary>
    ''' Releasing the mouse on the slider closes it, so each opening allows one adjustment.
    ''' </summary>
    Private Sub c_volume_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_volume.MouseUp

        c_volume.Visible = False

    End Sub

    Private Sub c_volume_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_volume.ValueChanged

        ' Every value change sends its own playervolume request with the slider value as the
        ' percent, so dragging the slider sends a series of requests.
        _parent.Send(<request action="playervolume" tag="auto">
                         <percent><%= c_volume.Value %></percent>
                     </request>)

    End Sub

    Private Sub c_volume_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_volume.Scroll

    End Sub

#End Region

End Class
