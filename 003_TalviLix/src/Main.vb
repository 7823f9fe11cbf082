#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Threading

#End Region

Imports System.Environment

''' <summary>
''' Startup sequencing class: waits on the updater, enforces a single instance, reads command-line
''' switches, builds the shared services in dependency order, and then runs the message loop on the
''' log window.
''' </summary>
Friend Class Main

    ''' <summary>
    ''' Windows Forms and the COM objects used later need a single-threaded apartment on the main
    ''' thread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Dim startDestination As String = ""
        Dim updateMutexCreated As Boolean
        ' Opening the named update mutex and immediately waiting on it and releasing it blocks
        ' until any process holding it lets go. If the mutex already existed, another process owns
        ' that name, so the user is told to wait and startup stops.
        Dim updateMutex As System.Threading.Mutex = New System.Threading.Mutex(False, "izyPlayer-update", updateMutexCreated)
        updateMutex.WaitOne()
        updateMutex.ReleaseMutex()
        If Not updateMutexCreated Then MsgBox("Vyčkejte prosím na dokončení aktualizačního procesu!", MsgBoxStyle.Exclamation, "Nahrávání aktualizace")
        If Not updateMutexCreated Then Exit Sub

        Dim isFirstInstance As Boolean

        ' The core mutex is kept in AppMutex so it lives as long as the process. isFirstInstance
        ' is False when another running instance already created it.
        AppMutex = New Mutex(False, "izyPlayer-core", isFirstInstance)

        If Not isFirstInstance Then
            ' A second instance hands its command line, with quotes stripped, to the running
            ' player as a "URL=" message and then exits without starting anything.
            If Command() <> "" Then AppMsg.SendMessage("TalviLix-player", "URL=" & Command().Replace("""", ""))
            Exit Sub
        End If

        If Command() <> "" Then
            If Command.StartsWith("/solsatix") Then
                ' Substring(5) keeps the tail of "/solsatix" as the first token. For example,
                ' "/solsatix arm:1 about" yields "atix", "arm:1" and "about", so only the tokens
                ' after the first can match a case. "arm" expects a "name:value" form.
                For Each prm As String In Command.Substring(5).Split(" ")
                    Dim prmParts() As String = prm.Split(":")
                    Select Case prmParts(0)
                        Case "arm"
                            AutoReleaseMemory = prmParts(1) = "1"
                        Case "about"
                            MsgBox("SolsaTix.cz")
                        Case "dev-mode-disable"
                            DevelopmentMode = False
                    End Select
                Next
            Else
                ' Any other argument is treated as a destination, which is played once the player
                ' exists and takes precedence over autoplay.
                startDestination = Command.Replace("""", "")
            End If
        End If

        ' A startup path that looks like a build output or the development folder switches
        ' RootPath to a fixed development location.
        If Application.StartupPath.IndexOf("bin\Debug") > -1 Or Application.StartupPath.IndexOf("\Release") > -1 Or Application.StartupPath.IndexOf("C:\TalviLix") > -1 Then
            RootPath = "C:\Documents and Settings\Developer\Dokumenty\My Dropbox\Work - izy\bin"
        Else
            RootPath = Application.StartupPath
        End If

        ' The shared application-data database is preferred, with the development copy as a
        ' fallback. If neither exists, End terminates the whole process.
        DatabasePath = GetFolderPath(SpecialFolder.CommonApplicationData) & "\SolsaTix\izyPlayer\resources\solsatix.sqlite"
        CacheDirectory = GetFolderPath(SpecialFolder.CommonApplicationData) & "\SolsaTix\izyPlayer\cache"
        If Not IO.File.Exists(DatabasePath) Then DatabasePath = "C:\TalviLix\resources\solsatix.sqlite"
        If Not IO.File.Exists(DatabasePath) Then
            MsgBox("Database file error", MsgBoxStyle.Critical)
            End
        End If
        ' The log window must exist before cLog, which writes to it. It is also the form
        ' Application.Run shows, so the process ends when it closes.
        WindowForLog = New LogWindow

        Log = New cLog(WindowForLog)

        ' Sources are registered under keys. Media.local, used below for settings, has to be
        ' registered before any setting is read.
        Media = New cMedia
        Media.Add(New cLocal(Media), "local")
        Media.Add(New cSylaza(Media), "sylaza")
        Media.Add(New cUnsortedFiles(Media), "unsorted")
        Media.Add(New cBandZone(Media), "bandzone")

        User = New cUser
        Player = New cPlayerEngine
        Playlist = New cPlaylist
        Playlists = New cPlaylists
        DownloadManager = New cDownloader

        Dim firstStart As Boolean = True
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\izyPlayer")
            ' A missing "flag" value reads as Nothing, which VB compares equal to "", so
            ' firstStart is True. Rewriting the flag makes the next start read False. If the
            ' registry fails, firstStart stays True.
            firstStart = regKey.GetValue("flag") = ""
            regKey.SetValue("flag", Date.Now.ToString)
            regKey.Close()
        Catch ex As Exception
        End Try

        User.ServerInit(firstStart)
        Clients = New cClientManager
        Dim Client As cClientVirtual = Clients.connect(New cGUI, "TalviLix GUI")
        Client.Activate(True)
        WatchDog = New System.Windows.Forms.Timer
        WatchDog.Interval = 5000
        WatchDog.Enabled = True

        ' Autoplay runs only when the setting is exactly "1" and no destination was given.
        If startDestination <> "" Then
            Player.PlayDestination(startDestination)
        Else
            If Media.local("player-autoplay") = "1" Then Player.Play()
        End If

        Try
            ' A non-numeric setting makes Convert.ToInt32 throw, which falls back to the
            ' mini-player mode.
            MinimizationMode = Convert.ToInt32(Media.local("local-miniplayer-openmode"))
        Catch
            MinimizationMode = tMinimizationMode.miniPlayer
        End Try

        ' The rest of initialisation runs on a separate thread, so the message loop starts without
        ' waiting for it.
        Dim initThread As Thread = New Thread(AddressOf GlobalModule.AdditionalInit)
        initThread.Start()

        ' Application.Run blocks until the log window closes.
        Application.Run(WindowForLog)
    End Sub

End Class
