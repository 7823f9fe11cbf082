Imports TalviLix

''' <summary>
''' The player's start-up, through Main's steps as far as its windows.
''' </summary>
<Collection("Player")>
Public Class StartTests

    ''' <summary>
    ''' Kept from the constructor. These tests read the player's global state directly rather than
    ''' through the fixture.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub StartsWithItsSourcesPlayerPlaylistAndClients()
        ' Slots 1, 2, 4 and 5 of the source table are checked by type. Slot 3 is not checked here.
        Assert.IsType(Of cSylaza)(Media.db(1))
        Assert.IsType(Of cLocal)(Media.db(2))
        Assert.IsType(Of cUnsortedFiles)(Media.db(4))
        Assert.IsType(Of cBandZone)(Media.db(5))
        Assert.NotNull(Playlist)
        ' The check asks for at least two clients rather than an exact count.
        Assert.True(Clients.count >= 2)
        Assert.True(Player.volume >= 0)
        Assert.NotNull(DownloadManager)
    End Sub

    <Fact>
    Public Sub SolsatixSwitchTakesEffect()
        MakeInstalledDatabase()

        Dim boxes As List(Of String) = RunWithDialogs(Path.Combine(InstallRoot, "program", "TalviLix.exe"), "/solsatix about", "TalviLix", 90, NewTempDir(), "izyPlayer \(beta\)")

        ' Only the first collected dialog text is checked, so the about box must be the first one
        ' shown.
        Assert.Contains("SolsaTix.cz", boxes(0))
    End Sub

End Class
