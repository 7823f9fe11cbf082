Imports System.Data.SQLite
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TalviLix

''' <summary>
''' The player's own windows, driven through their handlers on the threads that own them: the main
''' window's minimise, the mini player, the tray icon, the options window and the log window.
''' </summary>
<Collection("Player")>
Public Class WindowTests

    ''' <summary>
    ''' Supplies OnUI, Request, Client and Folder, which every test below uses.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>Calls a window's event handler by its name on the UI thread, as the window's events do.</summary>
    Private Shared Sub Handler(ByVal window As Form, ByVal name As String, Optional ByVal e As EventArgs = Nothing, Optional ByVal wait As Boolean = True)
        ' Searches public and non-public instance methods. A misspelt name leaves m as Nothing,
        ' and that fails only when the action runs.
        Dim m As MethodInfo = window.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        ' Handlers take a sender and an event argument. The window is passed as sender, and
        ' EventArgs.Empty stands in for a missing e.
        Dim code As Action = Sub() m.Invoke(window, {window, If(e, EventArgs.Empty)})
        ' Marshals through WindowForLog, whose handle stays created, so the call reaches the UI
        ' thread whichever form is targeted. With wait False, BeginInvoke returns at once, which
        ' lets a handler that opens a modal dialog run while the test answers that dialog.
        If wait Then WindowForLog.Invoke(code) Else WindowForLog.BeginInvoke(code)
    End Sub

    ''' <summary>
    ''' Runs value on the UI thread through fixture.OnUI. The closure stores the result, which is
    ''' then returned to the test thread.
    ''' </summary>
    Private Function Read(Of T)(ByVal value As Func(Of T)) As T
        Dim result As T
        fixture.OnUI(Sub() result = value())
        Return result
    End Function

    ''' <summary>
    ''' Polls every 100 ms and throws a TimeoutException carrying what, instead of returning false.
    ''' The default 10 s allows about 100 polls.
    ''' </summary>
    Private Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutSeconds As Double = 10, Optional ByVal what As String = "")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed.TotalSeconds > timeoutSeconds Then Throw New TimeoutException(what)
            Thread.Sleep(100)
        End While
    End Sub

    Private Shared Function OpenForm(Of T As Form)() As T
        ' Waits until a form of type T is open, then returns the first one found.
        WaitUntil(Function() Application.OpenForms.OfType(Of T)().Any(), 10, GetType(T).Name)
        Return Application.OpenForms.OfType(Of T)().First()
    End Function

    ''' <summary>The minimise button of the main window: WM_SYSCOMMAND with SC_MINIMIZE to its WndProc.</summary>
    Private Sub Minimise()
        Dim window As GUI = MainWindow
        fixture.OnUI(Sub()
                         ' The message is addressed to the window's own handle, as a real minimise
                         ' click would be.
                         Dim m As Message = Message.Create(window.Handle, &H112, New IntPtr(&HF020), IntPtr.Zero)
                         ' WndProc is protected, so it is reached through reflection and run on
                         ' the UI thread through fixture.OnUI.
                         GetType(GUI).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {m})
                     End Sub)
    End Sub

    ''' <summary>A new MP3 in the library, added as the import adds local files.</summary>
    Private Function LibrarySong(ByVal title As String) As String
        Dim dir As String = Path.Combine(fixture.Folder, "windows")
        Directory.CreateDirectory(dir)
        ' Makes a 30-second file with the given title and a fixed artist and album. The
        ' mini-player test checks that artist later.
        Mp3.Make(Path.Combine(dir, title & ".mp3"), 30, title, "Window Artist", "Window Album")
        ' The ID is the "2-|" prefix plus the file's path joined with a backslash, even on this
        ' host.
        Dim songID As String = "2-|" & dir & "\" & title & ".mp3"
        ' AddSong must report success. The returned ID is then used for the playlist and for
        ' comparisons.
        Assert.True(Media.local.AddSong(songID, Nothing, True, Nothing, Nothing))
        Return songID
    End Function

    ''' <summary>Answers the dialog of that title with Enter and waits until it is gone.</summary>
    Private Shared Sub AnswerBox(ByVal title As String)
        Dim win As String = Nothing
        WaitUntil(Function()
                      ' Searches for the exact title, anchored with ^ and $, and takes the first
                      ' window ID from the tool's newline-separated output. Nothing is returned
                      ' while no such window exists.
                      win = Tool("xdotool", "search --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                      Return win IsNot Nothing
                  End Function, 10, title)
        ' Gives the dialog a moment to accept keys before Enter is sent.
        Thread.Sleep(300)
        Tool("xdotool", "key --window " & win & " Return")
        ' Done once that window ID is no longer listed under the title.
        WaitUntil(Function() Not Tool("xdotool", "search --name ""^" & title & "$""").Contains(win), 10, title & " closed")
    End Sub

    ''' <summary>Outside development mode the log window is out of sight and the taskbar, and keeps its handle for AppMessages.</summary>
    <Fact>
    Public Sub LogWindowStaysHiddenWithItsHandleOutsideDevelopmentMode()
        Dim window As LogWindow = WindowForLog
        ' All three flags are read in one UI call, so they describe the same moment.
        Assert.Equal({False, False, True}, Read(Function() {window.Visible, window.ShowInTaskbar, window.IsHandleCreated}))
        ' Empty output means no visible window carries that exact title.
        Assert.Equal("", Tool("xdotool", "search --onlyvisible --name ""^TalviLix-player$"""))
    End Sub

    <Fact>
    Public Sub MinimisingOpensTheMiniPlayerThatShowsAndDrivesThePlayer()
        Dim a As String = LibrarySong("Mini One"), b As String = LibrarySong("Mini Two")
        ' Stopping and emptying first means rank 1 is Mini One and the next song is Mini Two.
        Player.StopPlaying()
        Playlist.Empty()
        Playlist.AddSong(a)
        Playlist.AddSong(b)
        fixture.Request("playerplay", <r><rank>1</rank></r>)
        WaitUntil(Function() Player.playing AndAlso Player.song.<id>.Value = a)
        ' The saved position 120,90 is where the mini player must open. The assertion below
        ' compares against it.
        Media.local.options("miniplayer-position-left") = "120"
        Media.local.options("miniplayer-position-top") = "90"
        MinimizationMode = tMinimizationMode.miniPlayer
        Dim main As GUI = MainWindow
        Minimise()
        Dim mini As MiniPlayer = OpenForm(Of MiniPlayer)()
        Try
            Assert.False(Read(Function() main.Visible))
            Assert.Equal(New Drawing.Point(120, 90), Read(Function() mini.Location))
            ' clientinit, then the player's tick and volume events
            WaitUntil(Function() Read(Function() mini.l_track_name.Text) = "Mini One", 10, "track")
            Assert.Equal("Window Artist", Read(Function() mini.l_track_interpreter.Text))
            Assert.Equal(Player.volume & "%", Read(Function() mini.l_volume.Text))
            ' A position of "0:02" shows the player's tick events are reaching the mini player.
            WaitUntil(Function() Read(Function() mini.l_track_position.Text) = "0:02", 10, "position")
            ' The volume is changed from the test thread. The label must follow through the
            ' player's volume event.
            Player.volume = 40
            WaitUntil(Function() Read(Function() mini.l_volume.Text) = "40%", 10, "volume")

            Handler(mini, "b_pause_Click")
            WaitUntil(Function() Not Player.playing, 10, "pause")
            Handler(mini, "b_play_Click")
            WaitUntil(Function() Player.playing, 10, "play")
            Handler(mini, "b_next_Click")
            WaitUntil(Function() Read(Function() mini.l_track_name.Text) = "Mini Two", 10, "next")
            Assert.Equal(b, Player.song.<id>.Value)
            ' Opening the volume control must show the slider at the current volume of 40. Moving
            ' the slider to 70 then drives Player.volume.
            Handler(mini, "b_volume_Click")
            Assert.Equal(40, Read(Function() mini.c_volume.Value))
            fixture.OnUI(Sub() mini.c_volume.Value = 70)
            WaitUntil(Function() Player.volume = 70, 10, "volume slider")

            ' fades when the mouse leaves, and back at once when it comes over
            Handler(mini, "move_MouseLeave")
            ' Opacity drops to 0.5 within 5 s of the mouse leaving. A single move brings it back
            ' to 1.0 with no wait.
            WaitUntil(Function() Read(Function() mini.Opacity) = 0.5, 5, "fade")
            Handler(mini, "move_MouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0))
            Assert.Equal(1.0, Read(Function() mini.Opacity))

            ' its place is kept for the next time
            fixture.OnUI(Sub() mini.Location = New Drawing.Point(200, 150))
            ' Releasing the left button after a move stores the new location as strings: "200" for
            ' left and "150" for top.
            Handler(mini, "move_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.Equal("200", Media.local.options("miniplayer-position-left"))
            Assert.Equal("150", Media.local.options("miniplayer-position-top"))

            Handler(mini, "b_app_Click")
            ' The app button disposes the mini player and shows the main window again.
            Assert.True(mini.IsDisposed)
            Assert.True(Read(Function() main.Visible))
        Finally
            Player.StopPlaying()
            ' The mini player is disposed here only if the app button did not already dispose it.
            If Not mini.IsDisposed Then fixture.OnUI(Sub() mini.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub MinimisingInTrayModeShowsTheTrayIconWhoseClickShowsAndHidesTheWindow()
        MinimizationMode = tMinimizationMode.tray
        Dim main As GUI = MainWindow
        Try
            Minimise()
            Assert.False(Read(Function() main.Visible))
            Assert.False(Application.OpenForms.OfType(Of MiniPlayer)().Any())
            Assert.True(Read(Function() main.izyTray.Visible))
            ' Each click toggles the main window: the first shows it, the second hides it.
            Handler(main, "izyTray_Click")
            Assert.True(Read(Function() main.Visible))
            Handler(main, "izyTray_Click")
            Assert.False(Read(Function() main.Visible))
        Finally
            ' Restores mini-player mode, hides the tray icon and shows the main window, so later
            ' tests start from the usual state.
            MinimizationMode = tMinimizationMode.miniPlayer
            fixture.OnUI(Sub()
                             main.izyTray.Visible = False
                             main.Show()
                         End Sub)
        End Try
    End Sub

    ''' <summary>In release-memory mode the main window and its client go, and the mini player's app button makes new ones.</summary>
    <Fact>
    Public Sub MinimisingInReleaseMemoryModeDropsTheMainWindowUntilTheAppButton()
        MinimizationMode = tMinimizationMode.miniPlayerReleaseMemory
        Dim main As GUI = MainWindow
        ' The client count must match both after the main window is dropped and after it is
        ' rebuilt, so the old client goes and a new one replaces it.
        Dim clients As Integer = GlobalModule.Clients.count
        Try
            Minimise()
            Dim mini As MiniPlayer = OpenForm(Of MiniPlayer)()
            Assert.True(main.IsDisposed)
            Assert.Null(MainWindow)
            Assert.Equal(clients, GlobalModule.Clients.count)
            Handler(mini, "b_app_Click")
            Assert.True(mini.IsDisposed)
            Assert.NotNull(MainWindow)
            ' The app button builds a new GUI instead of reviving the disposed one.
            Assert.NotSame(main, MainWindow)
            Assert.True(Read(Function() MainWindow.Visible))
            Assert.Equal(clients, GlobalModule.Clients.count)
        Finally
            MinimizationMode = tMinimizationMode.miniPlayer
        End Try
    End Sub

    <Fact>
    Public Sub OptionsWindowShowsAndSetsTheOptions()
        Dim store As String = Path.Combine(fixture.Folder, "storage1")
        ' A 100-byte file of zeros in the first storage stands for a downloaded song, which
        ' releasing must delete.
        File.WriteAllBytes(Path.Combine(store, "released.mp3"), New Byte(99) {})
        Dim cached As String = Path.Combine(CacheDirectory, "qtmp", "Qwindows")
        Directory.CreateDirectory(Path.GetDirectoryName(cached))
        File.WriteAllText(cached, "cached")
        Using con As New SQLiteConnection("Data Source=" & DatabasePath)
            con.Open()
            ' The song row sits in storage 1 with status 1, size 300000 and a download two days
            ' old. The cache row is fresh with lifetime 60. INSERT OR REPLACE lets the test run
            ' again over old rows.
            Using cmd As New SQLiteCommand("INSERT OR REPLACE INTO song (id, name, storage_id, path, status, fsize, lastdownload) VALUES ('1-99001', 'Released', 1, 'released.mp3', 1, 300000, datetime('now', '-2 days')); INSERT OR REPLACE INTO cache (id, lifetime, downloaded) VALUES ('Qwindows', 60, datetime('now'))", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim newStorage As String = Path.Combine(fixture.Folder, "storage-new")
        Directory.CreateDirectory(newStorage)
        ' Pointing the music folder at newStorage makes the folder dialog open there. Pressing
        ' Enter therefore adds that folder.
        Environment.SetEnvironmentVariable("XDG_MUSIC_DIR", newStorage)
        Dim drm As String = Path.Combine(Application.StartupPath, "DRMupgrade.exe")
        Dim started As String = Path.Combine(fixture.Folder, "drm-started")
        ' A shell script under the expected name, next to the executable, only touches
        ' drm-started. chmod makes it runnable, so the last button's effect can be seen.
        File.WriteAllText(drm, "#!/bin/sh" & vbLf & "touch '" & started & "'" & vbLf)
        Tool("chmod", "+x """ & drm & """")
        ' The limit is saved here so Finally can restore it.
        Dim limit As String = Media.local("storage-limit")
        Dim window As OptionsWindow = Nothing
        fixture.OnUI(Sub()
                         window = New OptionsWindow
                         window.Show()
                     End Sub)
        Try
            Assert.Equal({"v" & AppVersion, limit, "0"}, Read(Function() {window.LabelVersion.Text, window.storage_limit_size.Value.ToString, window.ComboBox1.SelectedIndex.ToString}))
            Assert.Equal(3, Read(Function() window.listStorageSylaza.Items.Count))
            ' Listed storages end with a forward slash, while the storage added below ends with a
            ' backslash.
            Assert.Equal(Path.Combine(fixture.Folder, "storage1") & "/", Read(Function() window.listStorageSylaza.SelectedItem.ToString))
            Assert.Contains(Read(Function() window.ListBox1.Items.Cast(Of String).ToList), Function(item) item.StartsWith("i-legálně.cz" & vbTab))

            ' adding a storage: the folder dialog opens at My Music, answered with Enter
            Handler(window, "Button1_Click", wait:=False)
            AnswerBox("Browse For Folder")
            WaitUntil(Function() Read(Function() window.listStorageSylaza.Items.Count) = 4, 10, "storage added")
            Assert.Equal(newStorage & "\", Read(Function() window.listStorageSylaza.Items(3).ToString))

            ' the size limit, then releasing the database down to it
            fixture.OnUI(Sub() window.storage_limit_size.Value = 100)
            Assert.Equal("100", Media.local("storage-limit"))
            Assert.Equal("MiB = 0.1 GiB", Read(Function() window.l_storage_size.Text))
            ' Releasing down to the limit must delete the stored file and set the song's status
            ' from 1 to 0.
            Handler(window, "Button2_Click")
            Assert.False(File.Exists(Path.Combine(store, "released.mp3")))
            Assert.Equal("0", SQL.SQLoneRow(Nothing, "SELECT status FROM song WHERE id='1-99001'", True)("status"))

            ' Clearing the cache removes both the cached file and its row.
            Handler(window, "Button3_Click")
            Assert.False(File.Exists(cached))
            Assert.Equal("0", SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS n FROM cache WHERE id='Qwindows'", True)("n"))

            fixture.OnUI(Sub()
                             ' Index 3 selects tray mode and is stored as "3". The checkbox stores
                             ' autoplay as "1".
                             window.ComboBox1.SelectedIndex = 3
                             window.CheckBox2.Checked = True
                         End Sub)
            Assert.Equal(tMinimizationMode.tray, MinimizationMode)
            Assert.Equal({"3", "1"}, {Media.local("local-miniplayer-openmode"), Media.local("player-autoplay")})

            ' .mp3 association; the shell's notification after it is Windows' own (shell32)
            Try
                ' The registry keys are written before the shell notification, so a
                ' DllNotFoundException from that notification is ignored and the keys are still
                ' checked.
                Handler(window, "Button4_Click")
            Catch ex As Exception When TypeOf ex.GetBaseException() Is DllNotFoundException
            End Try
            Assert.Equal("izyPlayer", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(".mp3").GetValue(""))
            ' The open command is the executable path followed by a quoted "%1".
            Assert.Equal(Application.ExecutablePath & " ""%1""", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("izyPlayer\Shell\Open\Command").GetValue(""))

            Handler(window, "Button6_Click")
            WaitUntil(Function() File.Exists(started), 10, "DRMupgrade.exe")
        Finally
            ' Undoes the test's changes. Deleting storage rows above id 3 removes the storage this
            ' test added.
            File.Delete(drm)
            fixture.OnUI(Sub()
                             window.ComboBox1.SelectedIndex = 0
                             window.CheckBox2.Checked = False
                             window.Dispose()
                         End Sub)
            Media.local("storage-limit") = limit
            Using con As New SQLiteConnection("Data Source=" & DatabasePath)
                con.Open()
                Using cmd As New SQLiteCommand("DELETE FROM storage WHERE id > 3", con)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Try
    End Sub

    ''' <summary>With the stored storage not among those listed nothing is selected, and the open-folder button does nothing.</summary>
    <Fact>
    Public Sub OptionsWindowOpenFolderWithNoStorageSelected()
        Dim stored As String = Media.local("sylaza-storage-id")
        ' An ID that matches none of the listed storages leaves nothing selected. Button5 must
        ' then return without throwing.
        Media.local("sylaza-storage-id") = "99"
        Dim window As OptionsWindow = Nothing
        fixture.OnUI(Sub()
                         window = New OptionsWindow
                         window.Show()
                     End Sub)
        Try
            Assert.Equal(-1, Read(Function() window.listStorageSylaza.SelectedIndex))
            Handler(window, "Button5_Click")
        Finally
            fixture.OnUI(Sub() window.Dispose())
            Media.local("sylaza-storage-id") = stored
        End Try
    End Sub

    <Fact>
    Public Sub LogWindowInDevelopmentModeFillsItsListsSendsAndSetsItsOptions()
        Dim window As LogWindow = WindowForLog
        Dim lists As ListBox() = {window.ListInformations, window.ListCriticals, window.ListExceptions, window.RequestList}
        Dim main As GUI = MainWindow
        ' The private client dictionary is read through reflection, so clients added during the
        ' test can be told apart and removed afterwards.
        Dim clients As Dictionary(Of Integer, cClientVirtual) = GetType(cClientManager).GetField("_clientsList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(GlobalModule.Clients)
        Dim before As List(Of Integer) = clients.Keys.ToList
        ' In development mode the requests below, with their non-numeric values, must put an entry
        ' into each of the four lists.
        DevelopmentMode = True
        Try
            fixture.OnUI(Sub() Array.ForEach(lists, Sub(list) list.Items.Clear()))
            fixture.Request("playervolume", <r><percent>loud</percent></r>)
            fixture.Request("playlistscroll", <r><pointer>x</pointer><count>y</count></r>)
            WaitUntil(Function() Read(Function() lists.All(Function(list) list.Items.Count > 0)), 10, "lists")

            ' The client's events are cleared first, so EventNamed finds only the event sent from
            ' the text box.
            fixture.Client.Clear()
            fixture.OnUI(Sub() window.TextBox1.Text = "<event name=""onLogWindow""><x>1</x></event>")
            Handler(window, "Button1_Click")
            Assert.Equal("1", fixture.Client.EventNamed("onLogWindow", 5).<x>.Value)

            Handler(window, "Button2_Click")
            ' The ListCriticals items are checked for any that mention ReleaseMemory.
            Assert.DoesNotContain(Read(Function() window.ListCriticals.Items.Cast(Of String).ToList), Function(item) item.Contains("ReleaseMemory"))

            Handler(window, "Button3_Click")
            ' This button connects one more client and opens a new, visible main window.
            Assert.Equal(before.Count + 1, clients.Count)
            Assert.True(Read(Function() MainWindow IsNot main AndAlso MainWindow.Visible))

            fixture.OnUI(Sub()
                             window.ChbCacheEnabled.Checked = False
                             window.ChbExperimentalMode.Checked = True
                             window.ChbAutoReleaseMemory.Checked = False
                             window.ChbLogToFile.Checked = True
                         End Sub)
            ' Each checkbox sets its global flag directly.
            Assert.Equal({False, True, False, True}, {CacheEnabled, ExperimentalMode, AutoReleaseMemory, LogToFile})
        Finally
            fixture.OnUI(Sub()
                             window.ChbLogToFile.Checked = False
                             window.ChbCacheEnabled.Checked = True
                             window.ChbExperimentalMode.Checked = False
                             window.ChbAutoReleaseMemory.Checked = True
                             ' Clients added during the test are disconnected on the UI thread.
                             ' MainWindow is then set back to the original window.
                             For Each id As Integer In clients.Keys.Except(before).ToList
                                 GlobalModule.Clients.disconnect(id)
                             Next
                         End Sub)
            MainWindow = main
            DevelopmentMode = False
        End Try
    End Sub

End Class
