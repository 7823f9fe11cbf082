' Holds the program-wide objects and settings that the rest of the program reaches through this
' module, plus a built-in settings tree of URL templates, timeouts, cache times and limits.
' Player, playlist and connection-state changes are turned into small XML events and sent to every
' client through Clients.broadcast; GetPlaylistInit is the shared snapshot used both by the
' initial client data and by each playlist change event. A timer tick starts a background thread
' that keeps its own schedule in static locals. Small helpers convert XML to JSON, merge XML
' trees, fill URL templates and format sizes, numbers and dates, and ExitApplication runs the
' ordered shutdown.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module GlobalModule
    Public AppVersion As String = "17"
    Public Media As cMedia
    Public Log As cLog
    ''' <summary>
    ''' Declared WithEvents so the ClientDisconnect handler below is wired to whichever manager is
    ''' assigned here.
    ''' </summary>
    Public WithEvents Clients As cClientManager
    Public Requests As cRequests
    Public WithEvents Playlist As cPlaylist
    ''' <summary>
    ''' The SongChange and VolumeChange handlers below are attached through this WithEvents field,
    ''' so they follow the object currently assigned to it.
    ''' </summary>
    Public WithEvents Player As cPlayerEngine
    Public DownloadManager As cDownloader
    Public Playlists As cPlaylists
    Public User As cUser
    Public WindowForLog As LogWindow
    Public osVersion As New cOSVersion
    Public AppMutex As Threading.Mutex
    Public SylazaCheckRootLicense As Action(Of String, String) ' application rootPath, server rootPath
    ''' <summary>
    ''' Each Tick only starts a new worker thread, so the timer interval sets how often the schedule
    ''' in _WatchDog_Tick is checked, not how long the work takes.
    ''' </summary>
    Public WithEvents WatchDog As Timer
    Public WithEvents AppMsg As New AppMessages
    'nastavení programu
    Public DevelopmentMode As Boolean = False
    Public RootPath As String
    Public CacheEnabled As Boolean = True
    Public ExperimentalMode As Boolean = False
    Public LogToFile As Boolean = False
    Public AutoReleaseMemory As Boolean = True
    Public MinimizationMode As tMinimizationMode = tMinimizationMode.miniPlayer
    Public MainWindow As GUI = Nothing ' ukazatel na okno hlavniho okna pro predavani mezi okny pri prepinani layoutu
    ''' <summary>
    ''' The numeric values are fixed, so they can be stored and read back as integers.
    ''' </summary>
    Public Enum tMinimizationMode As Integer
        miniPlayer = 0
        toolbar = 1
        miniPlayerReleaseMemory = 2
        tray = 3
    End Enum
#Region "Global vars"
    Public DatabasePath As String
    Public CacheDirectory As String
    ''' <summary>
    ''' Read by ExitApplication: when True, shutdown copies the update files and launches the
    ''' updater before the process ends.
    ''' </summary>
    Public Updated As Boolean = False
#End Region

#Region "Global date"
    ''' <summary>
    ''' URL templates use numbered placeholders {1}, {2} and so on, which UrlArgs fills in order
    ''' from its arguments. Every leaf is stored as text, so timeouts, cache times and limits must
    ''' be converted by the code that reads them.
    ''' </summary>
    Public GlobalSettings As XElement = _
        <settings>
            <server>
                <url>http://203.0.113.10/</url>
            </server>

            <catalogue>
                <sylaza>
                    <url>
                        <search>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/vyhledavani/index.xml?query={1}&amp;type=vse&amp;count={2}&amp;offset={3}</search>
                        <interpreter>http://203.0.113.10/api.php?action=catalogue&amp;catalogue=interpreter&amp;id={1}&amp;limit={2}&amp;albumid={3}&amp;limit={4}</interpreter>
                        <album>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/album/{1}.xml</album>
                        <track>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/track/{1}.xml</track>
                        <genre>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/zanr/{1}.xml</genre>
                        <sample>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/ukazky/index.catalog?id={1}</sample>

                        <interpreters>http://203.0.113.10/api.php?action=similars&amp;id={1}&amp;query={2}&amp;hash={3}</interpreters>
                        <toptracks>http://203.0.113.10/api.php?action=toptracks&amp;id={1}&amp;hash={2}</toptracks>
                        <izyradio>http://203.0.113.10/api.php?action=izyradio&amp;id={1}&amp;hash={2}</izyradio>
                        <buytrack>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/track/{1}.html</buytrack>

                        <station>http://203.0.113.10/api.php?action=station&amp;id={1}&amp;hash={2}</station>
                        <trackset>http://203.0.113.10/api.php?action=trackset&amp;hash={1}&amp;trackset={2}</trackset>

                        <old>
                            <old2interpreter>https://www.musicshop.example/jnp/cz/xml_katalog2/obchod/interpret/{1}.xml</old2interpreter>
                            <search>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/vyhledavani/index.catalog?query={%1%}&amp;type=vse&amp;count=10&amp;offset=0</search>
                            <interpreter>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/interpret/{%1%}.catalog</interpreter>
                            <album>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/album/{%1%}.catalog</album>
                            <track>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/track/{%1%}.catalog</track>
                            <genre>https://www.musicshop.example/jnp/cz/xml_katalog/obchod/zanr/{%1%}.catalog</genre>
                        </old>
                    </url>

                    <timeout>
                        <dwldatainfo>30</dwldatainfo>
                        <catalogue>30</catalogue>
                        <getlicense>30</getlicense>
                        <serveraction>15</serveraction>
                        <serverapi>15</serverapi>
                        <search>15</search>
                        <station>10</station>
                    </timeout>

                    <cache>
                        <search>180</search>
                        <catalogue>180</catalogue>
                        <interpreters>1440</interpreters>
                    </cache>

                    <limit>
                        <albums>50</albums>
                        <search>10</search>
                    </limit>
                </sylaza>
                <local>
                    <limit>
                        <albums>35</albums>
                        <search>10</search>
                    </limit>

                </local>

            </catalogue>
            <login>
                <delay>60000</delay>
            </login>
        </settings>
#End Region

    ''' <summary>
    ''' Runs fce with the same argument count times and returns the total elapsed milliseconds for
    ''' all runs, not the average. A count of 0 or less skips the loop and returns about 0.
    ''' </summary>
    Public Function Benchmark(count As Integer, fce As Action(Of String), arg As String) As Integer
        Dim st As New Stopwatch
        st.Start()
        For i As Integer = 1 To count
            fce.Invoke(arg)
        Next
        Return CInt(st.ElapsedMilliseconds)
    End Function

#Region "Event handlers"
    Private Sub Player_SongChange() Handles Player.SongChange
        Dim eventXml As XElement = _
            <event name="onTrackChange">
                <queueid><%= Player.WaitForDWLsongID(0) %></queueid>
            </event>

        ' The track's child elements are copied in beside queueid, so clients see the song fields
        ' directly under the event element.
        eventXml.Add(Player.song.Elements)
        'komunikace s klientem
        Try ' odeslání inicializačních dat (hlavně pro GUI)
            ' A failed broadcast is logged as critical and is not raised, so the player's
            ' SongChange event never fails because of a client.
            Clients.broadcast(eventXml)
        Catch ex As Exception
            Log.Add("Player_SongChange", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the full first response for a client in one goq envelope: connection mode, server
    ''' state, player volume and track, the licence user, the requesting user's id, radio status, CD
    ''' availability, the current playlist and the home screen tracks. The username under user is
    ''' always sent empty.
    ''' </summary>
    Public Function GetInitData(request As cRequest) As XElement
        Dim initXml As XElement = <goq>
                                      <request>
                                          <playlist>current</playlist>
                                      </request>

                                      <responses>
                                          <clientinit>
                                              <mode><%= IIf(User.OnlineMode, "online", "offline") %></mode>
                                              <server><%= IIf(User.appServerInitialized, "1", "0") %></server>
                                              <player>
                                                  <volume><%= Player.volume %></volume>
                                                  <queueid><%= Player.WaitForDWLsongID(0) %></queueid>
                                                  <track><%= Player.song.Elements %></track>
                                              </player>
                                              <izyuser>
                                                  <username><%= User.izyUser %></username>
                                                  <licencedate><%= User.izyLicenseDate %></licencedate>
                                              </izyuser>
                                              <user>
                                                  <id><%= request.userID %></id>
                                                  <username></username>
                                              </user>
                                              <myradio><%= Playlist.myRadioStatus.Elements %></myradio>
                                              <musiccd><%= IIf(Media.local.CDavailable, "1", "0") %></musiccd>
                                          </clientinit>

                                          <playlistinit><%= GetPlaylistInit.Elements %></playlistinit>
                                          <hometracks><%= Media.local.HomeScreenData("all", False).Elements %></hometracks>
                                      </responses>
                                  </goq>
        Return initXml
    End Function
    ''' <summary>
    ''' Shared by GetInitData and Playlist_OnPlaylistChange, so a field added here reaches both the
    ''' first load and every later change event.
    ''' </summary>
    Public Function GetPlaylistInit() As XElement
        Dim pl As XElement
        pl = <playlistinit>
                 <id><%= Playlist.id %></id>
                 <name><%= Playlist.name %></name>
                 <count><%= Playlist.count %></count>
                 <total><%= Playlist.duration %></total>
                 <position><%= Playlist.position %></position>
                 <save><%= Playlist.saveRequired %></save>
                 <public><%= Playlist.publicSetting %></public>
                 <synchin><%= Playlist.synchInId %></synchin>
                 <user><%= Playlist.userID %></user>
             </playlistinit>
        Return pl
    End Function

#End Region

    Public Sub InitEvent()
        Media(4).DataImport()
    End Sub

    ''' <summary>
    ''' A leaf made only of digits, without a leading zero, is written as a bare number. Any other
    ''' leaf, including "-5", "05", "1.5" and an empty element, is written as a quoted string. An
    ''' element with array="1" becomes a JSON array, and its child names are dropped. Otherwise each
    ''' child name becomes a key, so repeated names give repeated keys. Any exception makes the
    ''' result "".
    ''' </summary>
    Public Function Xml2JSON(xml As XElement) As String
        Try
            ' A leaf element is written as a value. An element with children is written as an
            ' array or an object below, and each child is converted by a recursive call.
            If xml.Elements.Count = 0 Then
                If Regex.IsMatch(xml.Value.ToString, "^(0|[1-9][0-9]*)$") = True Then
                    Return xml.Value
                End If
                ' Backslash, slash, double quote and control characters are escaped here.
                Return """" & Regex.Replace( _
                    xml.Value.Replace("\", "\\") _
                        .Replace("/", "\/") _
                        .Replace("""", "\"""), "[\x00-\x1F]", Function(m) "\u" & AscW(m.Value).ToString("x4")) & """"
            End If
            Dim res As String = String.Empty

            ' An element missing the array attribute compares equal to "" here, so it falls
            ' through to the object branch.
            If xml.@array = "1" Then
                For Each e1 As XElement In xml.Elements
                    res &= IIf(res = "", "", ",") & Xml2JSON(e1)
                Next
                Return "[" & res & "]"
            End If

            For Each e1 As XElement In xml.Elements
                res &= IIf(res = "", "", ",") & """" & e1.Name.ToString & """:" & Xml2JSON(e1)
            Next
            Return "{" & res & "}"
        Catch ex As Exception
        End Try


        ' Reached only after an exception and gives two double-quote characters, which is an empty
        ' JSON string.
        Return """"""
    End Function

    ''' <summary>
    ''' Merges xmlB into xmlA in place and returns xmlA. A leaf of xmlB overwrites the value of the
    ''' same-named child of xmlA. If the leaf has a notempty attribute, it writes only when xmlA's
    ''' value is empty. Example: with A as x=1 and B as x=2, x becomes 2, but if B's x carries
    ''' notempty="1", x stays 1.
    ''' </summary>
    Public Function XMLreplace(xmlA As XElement, xmlB As XElement) As XElement
        ' A name in xmlB with no matching child in xmlA raises an error that this skips past.
        ' Nothing is ever added to xmlA, so only elements that already exist there change.
        On Error Resume Next
        For Each elB As XElement In xmlB.Elements
            If elB.Elements.Count = 0 Then
                ' Or is not short-circuited, so xmlA's child is read even when the attribute alone
                ' would decide.
                If elB.@notempty = "" Or xmlA.Element(elB.Name).Value = "" Then
                    xmlA.Element(elB.Name).Value = elB.Value
                End If
            Else
                ' A branch in xmlB is merged into the same-named branch of xmlA, one level at a
                ' time.
                XMLreplace(xmlA.Element(elB.Name), elB)
            End If
        Next
        Return xmlA
    End Function

    ''' <summary>
    ''' Vlozeni hodnoty xml hodnoty do xml reprezentace
    ''' </summary>
    Public Function xmlValue(xmlElement As XElement, elementName As String, elementValue As String)
        Try
            ' SetElementValue updates the first child with this name or creates it. Add is only
            ' tried if this throws.
            xmlElement.SetElementValue(elementName, elementValue)
            Return True
        Catch
            Try
                xmlElement.Add(New XElement(elementName, elementValue))
                Return True
            Catch
                Return False
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Returns "" if the dialog is cancelled or the chosen folder does not exist. Otherwise it
    ''' returns the path with exactly one trailing backslash, so callers can append a file name
    ''' directly.
    ''' </summary>
    Public Function DialogSelectDirectory(text As String, defaultPath As String) As String
        Dim dir As New FolderBrowserDialog With {.SelectedPath = defaultPath, .Description = text, .ShowNewFolderButton = True}
        If Not dir.ShowDialog() = DialogResult.OK Then
            DialogSelectDirectory = ""
        Else
            DialogSelectDirectory = dir.SelectedPath
            ' Substring at Length - 1 throws on an empty path; the catch leaves the path as it is,
            ' and the Exists check then decides the result.
            Try
                If DialogSelectDirectory.Substring(DialogSelectDirectory.Length - 1, 1) <> "\" Then
                    DialogSelectDirectory &= "\"
                End If
            Catch ex As Exception
            End Try
            If System.IO.Directory.Exists(DialogSelectDirectory) Then Return DialogSelectDirectory
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Vraci velikost souboru v KB
    ''' </summary>
    ''' <returns>Velikost souboru v KB</returns>
    Public Function GetFileSize(path As String) As Long
        Try
            Dim fi As New IO.FileInfo(path)
            ' Rounds up, so any partial kilobyte counts as a whole one: 1 byte gives 1, 1024 gives
            ' 1, 1025 gives 2. An empty file gives 0, and a missing or unreadable file also gives
            ' 0.
            Return Math.Ceiling(fi.Length / 1024)
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Takes a size in bytes. Example: 5242880 / 1024 = 5120, which is not below 1000 but is below
    ''' 1000000, so the result is 5242880 / 1048576 = 5 formatted with "N", such as "5.00 MiB". The
    ''' thresholds are 1000-based while the divisors are 1024-based.
    ''' </summary>
    Public Function FileSize2String(size As Long) As String
        Try
            Dim i1024 As Integer = 1024
            Dim i1024b As Integer = i1024 * i1024
            ' Below 1024 the count is shown as a whole number of bytes, with no decimals.
            If size < 1024 Then Return size.ToString("D") & " bytes"
            Select Case (size / i1024)
                Case Is < 1000 : Return (size / i1024).ToString("N") & " KiB"
                Case Is < 1000000 : Return (size / i1024b).ToString("N") & " MiB"
                Case Is < 10000000 : Return (size / i1024b / i1024).ToString("N") & " GiB"
                Case Else : Return size.ToString
            End Select
        Catch ex As Exception
        End Try
        Return size.ToString
    End Function

    ''' <summary>
    ''' Pads a one-digit number with a leading zero for time and date display. An empty string or
    ''' anything that fails conversion returns "00".
    ''' </summary>
    Public Function TwoPlaceNum(num As String) As String
        Try
            Dim numInt As Integer = IIf(num = "", 0, Convert.ToInt32(num))
            Return IIf(num < 10, "0" & num.ToString, num.ToString)
        Catch ex As Exception
        End Try
        Return "00"
    End Function

    Private Sub Player_VolumeChange(value As Byte) Handles Player.VolumeChange
        Dim eventXml As XElement
        eventXml = <event name="onVolumeChange">
                       <percent><%= value %></percent>
                   </event>
        Try ' odeslání nového stavu hlasitosti
            ' Unlike the other relays, failures here are dropped without logging.
            Clients.broadcast(eventXml)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces {1} with the first argument, {2} with the second, and so on. A placeholder with no
    ''' matching argument stays in the result, and extra arguments are ignored. Example: an album
    ''' template with "42" turns {1}.xml into 42.xml.
    ''' </summary>
    Public Function UrlArgs(URL As String, ParamArray arg() As String) As String
        'Nahrazuje ve stringu parametry createURL pro vytvoreni kompletni URL
        UrlArgs = URL
        Try
            For i As Integer = 1 To arg.Count
                UrlArgs = UrlArgs.Replace("{" & i & "}", arg(i - 1))
            Next
        Catch e As Exception
            Log.Add("UrlArgs", e.Message, cLog.msgType.critical)
        End Try
    End Function


    ''' <summary>
    ''' dateStr is converted to a date using the current culture. The result is written as
    ''' year-month-day with month and day padded to two digits, for example month 3 becomes "03";
    ''' the year is not padded.
    ''' </summary>
    Public Function myDateAdd(dateStr As String, days As Double) As String
        Dim target As DateTime = dateStr
        target = target.AddDays(days)
        Return target.Year & "-" & IIf(target.Month < 10, "0", "") & _
            target.Month & "-" & IIf(target.Day < 10, "0", "") & target.Day
    End Function

    ''' <summary>
    ''' Every tick starts a fresh thread. If a run outlasts the interval, runs can overlap, and the
    ''' static locals in _WatchDog_Tick are shared by all of them.
    ''' </summary>
    Private Sub WatchDog_Tick(sender As Object, e As System.EventArgs) Handles WatchDog.Tick 'Každou minutu zkontroluje stav připojení k serveru
        Dim watchDogThread As New Threading.Thread(AddressOf _WatchDog_Tick)
        watchDogThread.Start()
    End Sub
    Private Sub _WatchDog_Tick()
        ' Holds the online state seen on the previous run. It starts as True, so a program that
        ' starts offline reports the change on the first tick.
        Static onlineMode As Boolean = True
        Static HourLastTime As DateTime = Date.Now
        Static HalfHourLastTime As DateTime = Date.Now
        Static MinuteLastTime As DateTime = Date.Now
        Static sylazaCRlock As Boolean = False
        Dim watchDogEvent As String = Nothing
        ' Going offline resets the session hash. Going online logs the change and pings the
        ' server. Either way, clients get an onOnlineMode or onOfflineMode event.
        If onlineMode <> User.OnlineMode Then
            If onlineMode = True Then
                User.resetSessionHash()
            Else
                Log.Add("GlobalModule", "Přechod do Online stavu", cLog.msgType.information)
                User.ServerAction("ping", <data></data>, 3, 0, 0, Nothing)
            End If
            onlineMode = User.OnlineMode
            Clients.broadcast(
                <event name=<%= IIf(onlineMode, "onOnlineMode", "onOfflineMode") %>>
                    <%= "" %>
                </event>)
        End If


        ' Only one branch runs per tick, in this order of priority. A later branch runs only on a
        ' tick when none of the earlier ones is due, so the half-hour and hour work can slip.
        ' sylazaCRlock keeps the midnight licence check to one run and is cleared only by the
        ' hourly branch.
        If Not sylazaCRlock AndAlso Now.Hour = 0 AndAlso Now.Minute = 0 Then
            sylazaCRlock = True
            User.ChechRootLicenseComplete()
        ElseIf (Date.Now - MinuteLastTime).TotalSeconds > 60 Then
            MinuteLastTime = Date.Now
            watchDogEvent = "minute"
            ' Retries server initialisation on every minute run until it succeeds, then only saves
            ' the options.
            If User.appServerInitialized = False Then User.ServerInit(True)
            Media.local.optionsSave()
        ElseIf (Date.Now - HalfHourLastTime).TotalMinutes > 30 Then
            HalfHourLastTime = Date.Now
            watchDogEvent = "halfhour"
            Http.CacheCheck()
            Media.local.AutoReleaseDatabase()
            Media.local.SendUnsortedSongs()
        ElseIf (Date.Now - HourLastTime).TotalMinutes > 60 Then
            HourLastTime = Date.Now
            watchDogEvent = "hour"
            Playlists.SynchIn(False, 0)
            sylazaCRlock = False
        End If

        ' The midnight branch leaves watchDogEvent as Nothing, so no onWatchDogTick event is sent
        ' for it.
        If watchDogEvent IsNot Nothing Then
            Clients.broadcast(
                <event name="onWatchDogTick">
                    <type><%= watchDogEvent %></type>
                </event>)

        End If

        If AutoReleaseMemory Then GC.ReleaseMemory()
    End Sub

    ''' <summary>
    ''' Sleeps for 8 seconds on the calling thread before any work. It then checks the cache, loads
    ''' a CD if one is present, starts the download process and lets the local database be released.
    ''' </summary>
    Public Sub AdditionalInit()
        Threading.Thread.Sleep(8000)

        Http.CacheCheck()

        Media.local.CDcheckAndLoad()

        DownloadManager.StartProcess()
        Media.local.AutoReleaseDatabase()
    End Sub


    ''' <summary>
    ''' Messages are parts separated by "|", each either key=value or a bare key. The text is split
    ''' at the first "=", so "URL=a=b" gives key URL and value "a=b". Only the URL key is acted on;
    ''' other keys are ignored.
    ''' </summary>
    Private Sub AppMsg_IncomingMessage(Message As String) Handles AppMsg.IncomingMessage
        Dim key As String
        Dim value As String
        Try
            Dim parts As String() = Message.Split(New Char() {"|"c})
            For Each part As String In parts
                Dim index As Integer = part.IndexOf("=")

                If index > -1 Then
                    key = part.Substring(0, index)
                    value = part.Substring(index + 1)
                Else
                    key = part
                    value = ""
                End If

                Select Case key
                    Case "URL"
                        ' Playback of the given destination starts on its own thread, so the
                        ' message handler returns at once.
                        Dim playThread As New Threading.Thread(AddressOf Player.PlayDestination)
                        playThread.Start(value)
                End Select
            Next
        Catch ex As Exception
            ' Errors are logged at information level, with the raw message appended for context.
            Log.Add("AppMsg_IncomingMessage", ex.Message & " ( " & Message & " )", cLog.msgType.information)
        End Try

    End Sub

    Private Sub Playlist_OnPlaylistChange(ChangeAtPosition As Integer, highlight As Integer) Handles Playlist.OnPlaylistChange
        ' Playlist fields come from GetPlaylistInit, with the changed position and the highlight
        ' value appended.
        Dim eventXml As XElement = _
            <event name="onPlaylistChange">
                <%= GetPlaylistInit.Elements %>
                <rank><%= ChangeAtPosition %></rank>
                <highlight><%= highlight %></highlight>
            </event>
        Try
            Clients.broadcast(eventXml)
        Catch ex As Exception
            Log.Add("Playlist_OnPlaylistChange", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    Private Sub Clients_ClientDisconnect(clientID As Integer, userID As Integer) Handles Clients.ClientDisconnect
    End Sub

    ''' <summary>
    ''' Saves the options, removes downloader rows whose attempt count is 0 or less, and hides the
    ''' tray icon. When Updated is set, it starts the updater. It then deletes the flag value from
    ''' the registry and ends the process with End, so nothing after this call runs.
    ''' </summary>
    Public Sub ExitApplication()

        Media.local.optionsSave()

        Dim key As Microsoft.Win32.RegistryKey
        Dim con As SQLiteConnection = Nothing

        SQL.SQLexecute(con, "DELETE FROM downloader WHERE attempt<=0", True)


        If Not MainWindow Is Nothing AndAlso Not MainWindow.izyTray Is Nothing Then
            ' Hiding the NotifyIcon before End stops a stale icon from staying in the notification
            ' area after the process exits.
            MainWindow.izyTray.Visible = False
            MainWindow.izyTray = Nothing
        End If

        If Updated Then
            Try
                If Not System.IO.Directory.Exists(Application.StartupPath & "\..\update_tmp") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\..\update_tmp")
                End If

                ' Files are copied into update_tmp, overwriting older copies. The updater is then
                ' started from that copy without waiting, so it runs after this process ends.
                For Each file As String In System.IO.Directory.GetFiles(Application.StartupPath & "\..\update", "*.*")
                    System.IO.File.Copy(file, Application.StartupPath & "\..\update_tmp\" & System.IO.Path.GetFileName(file), True)
                Next

                Shell(System.IO.Path.Combine(Application.StartupPath, "..", "update_tmp", "AutoUpdate.exe") & " izyupdate", AppWinStyle.MinimizedFocus, False)
            Catch
            End Try
        End If

        Try
            'Smažu po sobě program z registru
            key = Registry.CurrentUser.CreateSubKey("Software\izyPlayer")
            key.DeleteValue("flag")
            key.Close()
        Catch
        End Try
        End

    End Sub
End Module
