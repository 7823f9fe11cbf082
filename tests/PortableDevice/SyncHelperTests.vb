''' <summary>
''' The sync helper, run as the player starts it: izyPlayerPortableDevice.exe version playlist.
''' Each run gets its own HOME, so Mono's registry (~/.mono/registry) starts as the test lays it.
''' </summary>
Public Class SyncHelperTests

    Private Const Title As String = "izyPlayerPortableDevice"
    Private Const SyncWindow As String = "izyPlayer: Synchronizace.*"
    Private ReadOnly home As String = NewTempDir()

    Private ReadOnly Property Helper As String
        Get
            Return Path.Combine(InstallRoot, "program", "izyPlayerPortableDevice.exe")
        End Get
    End Property

    Private ReadOnly Property PreferencesFile As String
        Get
            Return Path.Combine(home, ".mono", "registry", "CurrentUser", "software", "microsoft", "mediaplayer", "preferences", "values.xml")
        End Get
    End Property

    Private Function Preference(ByVal name As String) As String
        Return XElement.Load(PreferencesFile).Elements("value").First(Function(v) v.@name = name).Value
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("abc IZYPLAYER")>
    <InlineData("12")>
    Public Sub BadArgumentsEndWithoutWindow(ByVal args As String)
        Assert.Empty(RunWithDialogs(Helper, args, Title, 30, home))
    End Sub

    <Fact>
    Public Sub BelowVersion11ShowsItsTwoMessagesThenOpensSync()
        Dim boxes As List(Of String) = RunWithDialogs(Helper, "10 IZYPLAYER", Title, 60, home)

        Assert.Equal(3, boxes.Count)
        Assert.Contains("verze 11 nebo vyšší", boxes(0))
        Assert.Contains("Seznam stop se jménem 'IZYPLAYER'", boxes(1))
        ' no Windows Media Player on this machine
        Assert.Contains("Nepodařilo se najít Windows Media Player.", boxes(2))
        Assert.False(File.Exists(PreferencesFile))
    End Sub

    <Fact>
    Public Sub Version11SetsPlayerPreferencesBeforeLookingForPlayer()
        Directory.CreateDirectory(Path.GetDirectoryName(PreferencesFile))
        File.WriteAllText(PreferencesFile, "<values><value name=""FirstRun"" type=""int"">1</value><value name=""FirstMediaGuideRun"" type=""int"">1</value></values>")

        Dim boxes As List(Of String) = RunWithDialogs(Helper, "12 IZYPLAYER", Title, 60, home)

        Assert.Single(boxes)
        Assert.Contains("Nepodařilo se najít Windows Media Player.", boxes(0))
        Assert.Equal("0", Preference("FirstRun"))
        Assert.Equal("0", Preference("FirstMediaGuideRun"))
        Assert.Equal("1", Preference("ShowAppTitlebarVTen"))
    End Sub

    <Fact>
    Public Sub ClosingRestoresPlayerPreferencesOncePlayerHasEnded()
        Directory.CreateDirectory(Path.GetDirectoryName(PreferencesFile))
        File.WriteAllText(PreferencesFile, "<values><value name=""FirstRun"" type=""int"">1</value><value name=""FirstMediaGuideRun"" type=""int"">1</value></values>")
        ' A stand-in player where the helper starts it: Mono looks for "C:\Program Files\...\wmplayer.exe"
        ' by that literal name and runs C:/Program Files/.../wmplayer.exe under the working folder.
        ' Under Mono the close request ends it at once, well inside the helper's two seconds.
        Dim work As String = NewTempDir()
        Dim player As String = Path.Combine(work, "C:", "Program Files", "Windows Media Player", "wmplayer.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(player))
        File.WriteAllText(player, "#!/bin/sh" & vbLf & "exec sleep 120" & vbLf)
        Tool("chmod", "+x """ & player & """")
        Tool("ln", "-s """ & player & """ """ & Path.Combine(work, "C:\Program Files\Windows Media Player\wmplayer.exe") & """")
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & Helper & """ 12 IZYPLAYER") With {.UseShellExecute = False, .WorkingDirectory = work}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = home
        Dim already As String() = Windows(SyncWindow)
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            Try
                ' the helper waits about 10 s for the player's window before it shows its own
                Assert.True(WaitUntil(Function() CloseWindow(SyncWindow, already), 60), "sync window")
                Assert.True(p.WaitForExit(30000), "helper still running")
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using

        Assert.Equal("1", Preference("FirstRun"))
        Assert.Equal("1", Preference("FirstMediaGuideRun"))
        Assert.Equal("0", Preference("ShowAppTitlebarVTen"))
    End Sub

    <Fact>
    Public Sub Version11WithoutPreferencesKeyShowsInitError()
        Dim boxes As List(Of String) = RunWithDialogs(Helper, "12 IZYPLAYER", Title, 60, home)

        Assert.Single(boxes)
        Assert.Contains("Nastala chyba při inicializaci aplikace..", boxes(0))
    End Sub

End Class
