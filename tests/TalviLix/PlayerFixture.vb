Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Threading
Imports System.Windows.Forms
Imports TalviLix

''' <summary>
''' Starts the player inside the test process as Main does, step by step up to its windows: the
''' database made from the shipped schema (in a temporary folder, with its storages there too),
''' the log, Media with its four sources, user, player, playlists, downloader, the GUI client, and
''' a TestClient in the page's place. The UI thread then runs the log window's message loop, as
''' Application.Run does in Main.
''' </summary>
Public Class PlayerFixture
    Implements IDisposable

    Friend Client As TestClient
    Friend Gui As cClientVirtual
    Public ReadOnly Folder As String = NewTempDir()
    Private ReadOnly ready As New ManualResetEvent(False)
    Private startError As Exception

    Public Sub New()
        DatabasePath = Path.Combine(Folder, "solsatix.sqlite")
        CacheDirectory = Path.Combine(Folder, "cache")
        Directory.CreateDirectory(CacheDirectory)
        Using con As New SQLiteConnection("Data Source=" & DatabasePath)
            con.Open()
            Using cmd As SQLiteCommand = con.CreateCommand()
                cmd.CommandText = File.ReadAllText(Path.Combine(InstallRoot, "resources", "solsatix.sql"))
                cmd.ExecuteNonQuery()
                For Each storage As String In {"1", "2", "3"}
                    Directory.CreateDirectory(Path.Combine(Folder, "storage" & storage))
                    cmd.CommandText = "UPDATE storage SET path='" & Path.Combine(Folder, "storage" & storage) & "/' WHERE id=" & storage
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Using

        Dim ui As New Thread(AddressOf Start)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.WaitOne(60000)
        If startError IsNot Nothing Then Throw New Exception("start failed", startError)
    End Sub

    Private Sub Start()
        Try
            RootPath = Path.Combine(InstallRoot, "program")
            WindowForLog = New LogWindow
            Log = New cLog(WindowForLog)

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

            User.ServerInit(False)
            Clients = New cClientManager
            Gui = Clients.connect(New cGUI, "TalviLix GUI")
            Gui.Activate(True)
            Client = Clients.connect(New TestClient, "Test")
        Catch ex As Exception
            startError = ex
        End Try
        ready.Set()
        If startError Is Nothing Then Application.Run(WindowForLog)
    End Sub

    ''' <summary>Sends one request as the page does through window.external.Request.</summary>
    Public Sub Request(ByVal action As String, Optional ByVal body As XElement = Nothing, Optional ByVal tag As String = "auto")
        Dim req As XElement = <request action=<%= action %> tag=<%= tag %>></request>
        If body IsNot Nothing Then req.Add(body.Elements)
        Dim page As New GUIinput(Client.id)
        page.Request(<goq><requests><%= req %></requests></goq>.ToString)
    End Sub

    ''' <summary>Runs code on the UI thread, as the windows' handlers run.</summary>
    Public Sub OnUI(ByVal code As Action)
        WindowForLog.Invoke(code)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' The client in the page's place: it keeps every response and event the program sends.
''' </summary>
Friend Class TestClient
    Inherits cClientVirtual

    Private ReadOnly received As New List(Of XElement)

    Public Overrides ReadOnly Property synchObj As ISynchronizeInvoke
        Get
            Return WindowForLog
        End Get
    End Property

    Public Overrides Sub ProcessResponse(ByVal xml As XElement)
        SyncLock received
            received.Add(xml)
        End SyncLock
    End Sub

    Public Overrides Sub Init(ByVal id As Integer)
        _id = id
    End Sub

    Public Overrides Sub Unload()
    End Sub

    Public Overrides Function Activate(Optional ByVal ifClientHasGUIopenIt As Boolean = True) As Object
        Return Nothing
    End Function

    Public Sub Clear()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    ''' <summary>Waits for the first message that matches, and returns it (Nothing after the timeout).</summary>
    Public Function WaitFor(ByVal match As Func(Of XElement, Boolean), Optional ByVal timeoutSeconds As Integer = 30) As XElement
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            SyncLock received
                For Each xml As XElement In received
                    If match(xml) Then Return xml
                Next
            End SyncLock
            If watch.Elapsed.TotalSeconds > timeoutSeconds Then Return Nothing
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>The first response to a request of this action, found by its echoed request.</summary>
    Public Function Response(ByVal action As String, Optional ByVal timeoutSeconds As Integer = 30) As XElement
        Dim found As XElement = WaitFor(Function(x) x.Name = "goq" AndAlso x.<request>.@action = action, timeoutSeconds)
        If found Is Nothing Then Return Nothing
        Return found.<responses>.Elements.First()
    End Function

    Public Function EventNamed(ByVal name As String, Optional ByVal timeoutSeconds As Integer = 30) As XElement
        Return WaitFor(Function(x) x.Name = "event" AndAlso x.@name = name, timeoutSeconds)
    End Function
End Class

<CollectionDefinition("Player")>
Public Class PlayerCollection
    Implements ICollectionFixture(Of PlayerFixture)
End Class
