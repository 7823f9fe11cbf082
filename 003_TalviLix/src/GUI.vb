' Hosts the HTML skin in a WebBrowser control and bridges it to the .NET side. Load first picks a
' skin folder. It then connects the page's scripting object to a GUIinput for the owning client's
' id and opens layout.html. Navigating filters every later URL: custom-scheme commands go to
' izyPlayerApi, mp3/wma links go to the player, and other local pages are cancelled. Key presses
' become shortcut names passed to the page's jShortcuts function. WndProc intercepts minimizing
' and, depending on MinimizationMode, hides the window to a tray icon or opens the mini player,
' sometimes disposing the browser and the form.
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Class GUI

    ''' <summary>
    ''' Owning client; its id is used both for the scripting object and for disconnecting when
    ''' memory is released.
    ''' </summary>
    Private _parent As cClientVirtual
    Private SkinRootPath As String
    Private SkinName As String
    ''' <summary>
    ''' Tracks the F11 borderless state so the next F11 knows which way to switch.
    ''' </summary>
    Private FullScreen As Boolean = False
    ''' <summary>
    ''' Only the instance referenced by MainWindow gets its tray icon created, shown and clicked,
    ''' even when another GUI is the one minimizing.
    ''' </summary>
    Public WithEvents izyTray As NotifyIcon = Nothing


    Const WM_SYSCOMMAND As Integer = &H112
    Const SC_MINIMIZE As Integer = &HF020
    Const SC_RESTORE As Integer = &HF120


    Public Sub New(ByVal parent As cClientVirtual)
        _parent = parent
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Every window message passes through here, so minimize requests can be replaced by the app's
    ''' own hiding logic.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If m.Msg = WM_SYSCOMMAND Then
            ' Intercept minimize action.
            If m.WParam.ToInt32 = SC_MINIMIZE AndAlso Not MinimizationMode = tMinimizationMode.toolbar Then
                ' Returning without calling the base handler swallows the minimize, so the window
                ' never reaches the minimized state; it is hidden instead.
                GUIcloseAndOpenMiniPlayer()
                Exit Sub
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub GUIcloseAndOpenMiniPlayer()
        ' Hiding comes first so the user sees the window go before any slower disposal or mini
        ' player startup happens.
        Me.Visible = False
        Me.Hide()

        ' delete webbrowser, if required
        If MinimizationMode = tMinimizationMode.miniPlayerReleaseMemory Then
            If MainWindow Is Me Then MainWindow = Nothing
            ' The browser is disposed before it is removed from Controls and the field is cleared,
            ' so nothing can touch the freed control afterwards.
            GEngine.Dispose()
            Me.Controls.Remove(GEngine)
            GEngine = Nothing
            ' Unregisters this client by its id, so it no longer appears among the connected
            ' clients.
            Clients.disconnect(_parent.id)
        End If

        If MinimizationMode = tMinimizationMode.tray Then
            ' The tray icon is created lazily on first use and reused later, so repeated minimizes
            ' never stack extra icons.
            If MainWindow.izyTray Is Nothing Then MainWindow.izyTray = New NotifyIcon
            MainWindow.izyTray.Icon = Me.Icon
            MainWindow.izyTray.Visible = True
            MainWindow.izyTray.Text = "izyPlayer"

        Else
            ' run miniplayer                
            Clients.connect(New cMiniPlayer, "TalviLix MiniPlayer").Activate(True)

        End If

        ' dispose of graphics instance if required
        If MinimizationMode = tMinimizationMode.miniPlayerReleaseMemory Then Me.Dispose()
    End Sub

    ''' <summary>
    ''' Closing this window ends the whole application; MainWindow is cleared afterwards only if it
    ''' still points here.
    ''' </summary>
    Private Sub GUI_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ExitApplication()
        If MainWindow Is Me Then MainWindow = Nothing
    End Sub

    Private Sub GUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        'set this window as main
        MainWindow = Me

        'set webbrowser
        GEngine.IsWebBrowserContextMenuEnabled = False
        GEngine.WebBrowserShortcutsEnabled = False
        GEngine.ScrollBarsEnabled = False
        ' Script error dialogs show only in development mode; otherwise they are suppressed.
        GEngine.ScriptErrorsSuppressed = (Not DevelopmentMode)
        GEngine.AllowWebBrowserDrop = False

        ' Page script calls to window.external are routed to this GUIinput, tagged with the owning
        ' client's id.
        GEngine.ObjectForScripting = New GUIinput(_parent.id)    ' propojení .net funkce s javascriptem
        ' The major version of the embedded browser engine is stored as a local media setting, so
        ' other code can read it.
        Media.local("local-ie-version", Nothing, True) = GEngine.Version.Major.ToString


        'load template
        SkinName = "izy"

        ' A skins folder one level above the executable wins; the other two paths apply only when
        ' that folder is missing.
        If System.IO.Directory.Exists(Application.StartupPath & "\..\skins") Then
            SkinRootPath = Application.StartupPath & "\..\skins\"
        Else
            If Application.ExecutablePath.IndexOf("Sample Developer") > -1 Or Application.ExecutablePath.IndexOf("C:\TalviLix") > -1 Then
                SkinRootPath = RootPath & "\..\izy\release\skins\"
            Else
                SkinRootPath = "C:\prog\webdevelopment\projects\izy\release\skins\"
            End If
        End If

        ' The window is maximized only after the layout exists and navigation starts; a missing
        ' layout shows an error, and End then terminates the whole process.
        If System.IO.File.Exists(SkinRootPath & SkinName & "\layout.html") Then
            GEngine.Navigate(SkinRootPath & SkinName & "\layout.html")
            Me.WindowState = FormWindowState.Maximized
        Else
            MsgBox("Skin load error", vbCritical)
            End
        End If

    End Sub

    ''' <summary>
    ''' Every navigation, including the initial layout load, passes through this filter; any
    ''' exception here, for example from a URL too short for the Substring calls, is logged instead
    ''' of escaping.
    ''' </summary>
    Private Sub GEngine_Navigating(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles GEngine.Navigating

        Try
            Dim suffix As String
            ' Mid is 1-based, so starting at Length-2 returns the last three characters; for
            ' "song.mp3" (length 8) Mid starts at 6 and yields "mp3".
            suffix = Mid(e.Url.OriginalString, e.Url.OriginalString.Length - 2).ToLower

            'php skripty
            If e.Url.OriginalString.ToLower.Substring(0, 4) = "http" Then
                ' Web URLs are left alone and load normally in the browser.
                Exit Sub

                'else lokální soubory
            Else
                ' detekce - musí být použit File protokol
                If e.Url.OriginalString.ToLower.Substring(0, 10) = "izyplayer:" Then
                    ' Everything after "izyplayer:" keeps its case; izyPlayerApi lowercases the command.
                    izyPlayerApi(e.Url.OriginalString.Substring(10))
                    ' The custom-scheme URL is cancelled because it is a command, not a real page
                    ' to load.
                    e.Cancel = True

                ElseIf DevelopmentMode AndAlso e.Url.OriginalString.ToLower.Substring(0, 11) = "javascript:" Then
                    ' Only in development mode is javascript: navigation allowed through; the F6
                    ' console depends on this.
                    Exit Sub

                    ' detekce layoutu
                ElseIf Not e.Url.OriginalString.ToLower.Substring(e.Url.OriginalString.Length - 11) = "layout.html" Then

                    ' audio a video soubory
                    If suffix = "mp3" Or suffix = "wma" Then
                        ' The second argument to PlayFile is passed as an empty string.
                        Player.PlayFile(e.Url.OriginalString, "")
                    End If

                    e.Cancel = True
                End If


            End If

        Catch ex As Exception
            Log.Add("GUI.GEngine_Navigating", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a key/value map from a query string, splitting each pair at its first "=".
    ''' "id=a&amp;file=b=c" gives id→"a" and file→"b=c". Pairs without "=" make Substring throw and
    ''' are skipped. A repeated key makes Add throw, so the first value wins.
    ''' </summary>
    Private Function GetVariables(ByVal UrlVariables As String) As Dictionary(Of String, String)
        GetVariables = New Dictionary(Of String, String)

        For Each variable In UrlVariables.Split("&")
            Try
                GetVariables.Add(variable.Substring(0, variable.IndexOf("=")), variable.Substring(variable.IndexOf("=") + 1))
            Catch

            End Try
        Next
    End Function

    ''' <summary>
    ''' Handles a command in the form name?params; the name is lowercased and the rest is kept
    ''' exactly as given. Input with no "?" makes Substring(0, -1) throw, and the exception is
    ''' logged.
    ''' </summary>
    Private Sub izyPlayerApi(ByVal apiData As String)
        Dim parameters As String
        Dim paramPosition As Integer
        Dim command As String
        Dim variables As Dictionary(Of String, String)

        Try

            ' url parsing
            paramPosition = apiData.IndexOf("?")
            command = apiData.Substring(0, paramPosition).ToLower ' function name and parameters
            parameters = apiData.Substring(paramPosition + 1) ' take rest of string



            ' detekce příkazu
            Select Case command
                Case "openurl"
                    ' The first four characters of the parameters are dropped and the rest is
                    ' treated as the address.
                    Dim adress As String = parameters.Substring(4)

                    If adress.Substring(0, 8) = "https://" Then
                        adress = "https://" & adress.Substring(8)
                    Else
                        adress = "http://" & adress.Substring(7)
                    End If

                    ' Process.Start hands the URL to the shell, which opens it in the system's
                    ' default handler rather than in the embedded browser.
                    System.Diagnostics.Process.Start(adress)
                    Exit Sub

                Case "gui"


                Case "snippet"
                    variables = GetVariables(parameters)

                    Try
                        ' Dots are stripped from the file name before ".html" is appended, so
                        ' "a.b" reads snippets\ab.html. A missing id or file key, a missing
                        ' element or a missing file is swallowed silently.
                        GEngine.Document.GetElementById(variables("id")).InnerHtml = My.Computer.FileSystem.ReadAllText(SkinRootPath & SkinName & "\snippets\" & variables("file").Replace(".", "") & ".html")
                    Catch

                    End Try

            End Select

        Catch ex As Exception
            Log.Add("GUI.izyPlayerApi", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    ' keyEvents - manual cast to javascript
    Private Sub GEngine_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles GEngine.PreviewKeyDown
        ' Handles keys before the browser acts on them: F5, F6 and F11 run here, and editing keys
        ' are forwarded to the page as named shortcuts.
        Dim t As Threading.Thread
        Dim input As String

        Select Case e.KeyCode
            Case Keys.F5
                If DevelopmentMode Then
                    GEngine.Refresh(WebBrowserRefreshOption.Completely)
                    ' After a full refresh, a background thread navigates back to the layout a
                    ' second later, so the skin page reloads from disk.
                    t = New Threading.Thread(AddressOf DelayNavigate)
                    t.Start()
                End If
            Case Keys.F11
                If FullScreen Then
                    ' Leaving fullscreen only restores the border; the window stays maximized.
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                Else
                    ' Dropping to Normal before removing the border and maximizing again makes the
                    ' maximize recompute the window bounds without a frame.
                    Me.WindowState = Windows.Forms.FormWindowState.Normal
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    Me.WindowState = Windows.Forms.FormWindowState.Maximized
                End If
                FullScreen = Not FullScreen

            Case Keys.F6
                If DevelopmentMode Then
                    input = InputBox("JS console input", "TalviLix JS console", "alert(window.document.title)")
                    ' The typed script runs as a javascript: URL, which the Navigating handler
                    ' lets through only in development mode.
                    GEngine.Navigate("javascript:" & input)
                End If

        End Select

        ' shortcuts
        Dim shortcut As String = ""
        ' CTRL+letter
        If e.Control AndAlso e.Alt = False Then
            ' Only the listed Ctrl combinations without Alt produce a shortcut name; the other
            ' letters fall into an empty case and send nothing.
            Select Case e.KeyCode
                ' common
                Case Keys.C : shortcut = "ctrl+c"
                Case Keys.V : shortcut = "ctrl+v"
                Case Keys.X : shortcut = "ctrl+x"
                Case Keys.A : shortcut = "ctrl+a"
                Case Keys.Y : shortcut = "ctrl+y"
                Case Keys.Z : shortcut = "ctrl+z"
                Case Keys.F : shortcut = "ctrl+f"

                    ' ctrl+letters for handeling in javascript
                Case Keys.B, Keys.D, Keys.E, Keys.G, Keys.H, Keys.I, Keys.J, Keys.K, Keys.L, Keys.M, Keys.N, Keys.O, Keys.P, Keys.Q, Keys.R, Keys.S, Keys.T, Keys.U, Keys.W

            End Select

            ' normal key
        ElseIf e.KeyCode = Keys.Delete Then
            shortcut = "delete"

        ElseIf e.KeyCode = Keys.Enter Then
            shortcut = "enter"
        End If


        ' sent key event to page
        Try
            ' jShortcuts is invoked only when a shortcut name was set; errors, for example when no
            ' document is loaded yet, are ignored.
            If Not shortcut = "" Then GEngine.Document.InvokeScript("jShortcuts", {shortcut})
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so the navigation is marshalled back to the UI thread through
    ''' Invoke.
    ''' </summary>
    Private Sub DelayNavigate()
        Threading.Thread.Sleep(1000)

        Try
            Me.Invoke(New MethodInvoker(Sub() GEngine.Navigate(SkinRootPath & SkinName & "\layout.html")))
        Catch ex As Exception
            Log.Add("GUI.DelayNavigate", ex.Message, cLog.msgType.critical)
        End Try

    End Sub


    Private Sub GEngine_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles GEngine.DocumentCompleted
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Playlist.Shuffle()
    End Sub


    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
    End Sub



    Private Sub GUI_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    ''' <summary>
    ''' Clicking the tray icon toggles the main window between shown and hidden.
    ''' </summary>
    Private Sub izyTray_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles izyTray.Click
        If Not MainWindow.Visible Then
            MainWindow.Show()
        Else
            MainWindow.Hide()
        End If
    End Sub

    Public Sub SongChange()
    End Sub

End Class
