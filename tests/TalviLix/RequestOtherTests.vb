Imports System.Data.SQLite
Imports System.Windows.Forms
Imports TalviLix

''' <summary>
''' The page's forms, logouts, unsorted files, imports, statistics, device sync, options window and
''' the server and api pass-through, each sent as the page sends it (GUIinput.Request). Dialogs are
''' answered on the Xvfb display.
''' </summary>
<Collection("Player")>
Public Class RequestOtherTests

    ''' <summary>
    ''' Each test in the "Player" collection gets the same PlayerFixture instance, so every test
    ''' here drives one running player, one database and one set of storage folders. Logins,
    ''' playlists, imported songs and stored settings left by one test are still there in the next.
    ''' </summary>
    Private ReadOnly fixture As PlayerFixture

    ''' <summary>
    ''' xUnit passes in the collection fixture, which it creates once for all the classes marked
    ''' Collection("Player").
    ''' </summary>
    Public Sub New(ByVal fixture As PlayerFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub LogoutUserTellsThePage()
        ' The login must answer status 0 before the logout, so the logout acts on a signed-in
        ' user.
        Assert.Equal("0", Reply(fixture, Ask(fixture, "formsubmit", <r><name>userlogin</name><username>alice</username><password>alice123</password></r>)).<status>.Value)
        ' Clearing the kept messages means the WaitFor below can only match a userlogout sent
        ' after this point, not one from an earlier test.
        fixture.Client.Clear()
        Finished(fixture, Ask(fixture, "logoutuser"))
        Assert.NotNull(fixture.Client.WaitFor(Function(x) x.Name = "system" AndAlso x.@name = "userlogout"))
    End Sub

    <Fact>
    Public Sub LogoutLicenseLeavesTheUserSignedIn()
        Assert.Equal("0", Reply(fixture, Ask(fixture, "formsubmit", <r><name>userlogin</name><username>alice</username><password>alice123</password></r>)).<status>.Value)
        fixture.Client.Clear()
        Finished(fixture, Ask(fixture, "logoutlicense"))
        ' With a 2-second timeout, Nothing means no userlogout message came in that time.
        Assert.Null(fixture.Client.WaitFor(Function(x) x.@name = "userlogout", 2))
        Assert.Equal(0, User.licenseID)
    End Sub

    <Fact>
    Public Sub RegistrationTestTellsATakenNameFromAFreeOne()
        ' This name differs only in case from the account the login tests sign in with, so
        ' expecting code 1 here also requires the name check to ignore case.
        Dim taken As XElement = Reply(fixture, Ask(fixture, "formsubmit", <r><name>izyusertest</name><username>Alice</username></r>))
        Assert.Equal("1", taken.<status>.<code>.Value)
        Dim free As XElement = Reply(fixture, Ask(fixture, "formsubmit", <r><name>izyusertest</name><username>carol</username></r>))
        Assert.Equal("0", free.<status>.<code>.Value)
    End Sub

    <Fact>
    Public Sub NewPlaylistFormGivesItsIdAndListsIt()
        ' The playlistadd form is sent with synchid 0 and an empty id element.
        Dim tag As String = Ask(fixture, "formsubmit", <r><name>playlistadd</name><playlistname>Formularovy</playlistname><synchid>0</synchid><public>0</public><id/></r>)
        ' Several replies come back under the one tag, so collecting them stops only once a
        ' formsubmit reply is among them.
        Dim got As List(Of XElement) = Replies(fixture, tag, Function(all) all.Any(Function(r) r.Name = "formsubmit"))
        Dim id As String = got.First(Function(r) r.Name = "formsubmit").<id>.Value
        Assert.True(CInt(id) > 4)
        ' The descendant axis (...) gathers id elements at any depth inside the lastplaylists
        ' reply, so the new id only has to appear somewhere in the list.
        Assert.Contains(id, got.First(Function(r) r.Name = "lastplaylists")...<id>.Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub UnsortedScanWithItsDialogThenAddAndImportAll()
        ' storage2 is the folder the fixture set as storage 2. The file is made there before the
        ' scan so the scan can find it.
        Dim storage As String = Path.Combine(fixture.Folder, "storage2")
        Mp3.Make(Path.Combine(storage, "Nezarazena.mp3"), 2, "Nezarazena", "Nezname", "Bez alba")
        ' The folder dialog opens on the stored folder; OK keeps it.
        Dim dialog As Task(Of String) = AnswerWindow()
        ' The dialog task is started before the request so it is already waiting when the folder
        ' dialog opens. Reading dialog.Result afterwards blocks until that answer is done.
        Finished(fixture, Ask(fixture, "unsortedscan"))
        Assert.NotNull(dialog.Result)
        ' Replies are collected until one carries end=1, and index (1) takes the second reply in
        ' that list.
        Dim search As XElement = Replies(fixture, Ask(fixture, "search", <r><query>Nezarazena</query><media>unsorted</media><what>tracks</what></r>), Function(all) all.Any(Function(r) r.<end>.Value = "1"))(1)
        ' Single requires exactly one matching track, so an earlier file with the same title in
        ' the unsorted storage would fail the test here.
        Dim file As String = search...<track>.<id>.Single.Value
        Dim added As XElement = Reply(fixture, Ask(fixture, "unsortedadd", <r><id><%= file %></id></r>))
        Assert.Equal(file, added.<id>.Value)
        Assert.Equal("Nezarazena", added.<data>.<song>.<name>.Value)
        Assert.Equal("1", added.<data>.<song>.<status>.Value)
        ' This second scan, with kamikadze set, answers with a tracks count. The expected 1 is the
        ' file added just above.
        Dim final As XElement = Reply(fixture, Ask(fixture, "unsortedscan", <r><kamikadze>1</kamikadze></r>))
        Assert.Equal("1", final.<tracks>.Value)
        ' The title is looked up through the local source's autocomplete, which shows the song now
        ' sits in the local library.
        Assert.Equal("Nezarazena", Media.local.GetSongInfo(Media.local.AutoCompleteTracks("Nezarazena", 0, 1)...<id>.First.Value).<name>.Value)
    End Sub

    <Fact>
    Public Sub ImportTakesTheChosenMusicFolder()
        ' The files go into a music/band/album folder tree. The two files made here are the 2
        ' tracks the import must report.
        Dim album As String = Path.Combine(fixture.Folder, "music", "Importni_Kapela", "Prvni_Album")
        Directory.CreateDirectory(album)
        Mp3.Make(Path.Combine(album, "a.mp3"), 2, "Importovana Jedna", "Importni Kapela", "Prvni Album")
        Mp3.Make(Path.Combine(album, "b.mp3"), 3, "Importovana Dva", "Importni Kapela", "Prvni Album")
        ' The dialog opens on My Music, which Mono takes from XDG_MUSIC_DIR; OK keeps it.
        Environment.SetEnvironmentVariable("XDG_MUSIC_DIR", album)
        Dim dialog As Task(Of String) = AnswerWindow()
        Dim final As XElement = Reply(fixture, Ask(fixture, "import"))
        Assert.NotNull(dialog.Result)
        Assert.Equal("2", final.<tracks>.Value)
    End Sub

    <Fact>
    Public Sub ImportOfAMissingFolderFindsNothing()
        ' The path is joined with backslashes, as the program builds its paths, and no folder is
        ' ever created there.
        Dim missing As String = fixture.Folder & "\music\Chybejici_Kapela\Chybejici_Album"
        Assert.Equal(0, Media.local.ImportDirectory(missing, "Chybejici Kapela", "Chybejici Album"))
        Assert.Empty(Media.local.ImportGetAlbumStructure(missing).<albums>.<album>)
        ' Value on a sequence reads its first element and gives Nothing when there is none.
        ' Expecting "0" therefore means this slash-joined missing path still yields one album
        ' entry, with a tracks count of 0.
        Assert.Equal("0", Media.local.ImportGetAlbumStructure(Path.Combine(fixture.Folder, "chybejici")).<albums>.<album>.<tracks>.Value)
    End Sub

    <Fact>
    Public Sub AlbumCoverIsCopiedFromTheChosenFile()
        Dim id As String = LocalSong(fixture, "Obalova", "Cover Band", "Cover Album")
        Dim album As String = Media.local.GetSongInfo(id).<album>.<id>.Value
        ' A short name: under Mono a name that scrolls the dialog's box hangs it (its thread waits
        ' for an X event that the main thread reads).
        Dim picture As String = "/tmp/o.jpg"
        ' The four bytes are the JPEG start-of-image and end-of-image markers. That is enough for
        ' a byte-for-byte copy check without a real picture.
        File.WriteAllBytes(picture, {&HFF, &HD8, &HFF, &HD9})
        Try
            Dim dialog As Task(Of String) = AnswerWindow(, picture)
            Finished(fixture, Ask(fixture, "albumcover", <r><id><%= album %></id></r>))
            ' The dialog task's result is compared with the file dialog's title. This shows the
            ' album cover's dialog was the window that got answered.
            Assert.Equal("Vyberte obrázek pro album..", dialog.Result)
        Finally
            ' Finally removes the picture from /tmp even when the request or the assertion throws.
            File.Delete(picture)
        End Try
        Dim update As XElement = fixture.Client.WaitFor(Function(x) x.@name = "onCoverUpdate" AndAlso x.<id>.Value = album)
        ' The reported cover path is built with backslashes, so they are turned into slashes
        ' before the file is read. Equal bytes show the chosen file was copied.
        Assert.Equal({&HFF, &HD8, &HFF, &HD9}, File.ReadAllBytes(update.<coverpath>.Value.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub StatisticsGoToThePagesGrid()
        Dim id As String = LocalSong(fixture, "Hrana", "Statisticka Kapela", "Stat Album")
        ' A play count of 7 gives the song a place in the statistics. The id goes in as a
        ' parameter rather than in the SQL text.
        SQL.SQLexecute(Nothing, "UPDATE song SET pcount=7 WHERE id=@id", True, {New SQLiteParameter("@id", id)})
        fixture.Client.Clear()
        Finished(fixture, Ask(fixture, "cmd"))
        ' The statistics reach the page as a jsexecute message calling jgrid, with the grid's
        ' markup in its html element.
        Dim grid As XElement = fixture.Client.WaitFor(Function(x) x.Name = "jsexecute" AndAlso x.@function = "jgrid")
        Assert.Contains("Statisticka Kapela", grid.<html>.Value)
    End Sub

    <Fact>
    Public Sub DeviceSyncExportsThePlaylistAndStartsTheHelper()
        Dim id As String = LocalSong(fixture, "Do Prehravace", "Sync Band", "Sync Album")
        ' Invoke blocks until the playlist has been emptied and refilled on the UI thread, so the
        ' device sync below sees exactly this one song.
        fixture.OnUI(Sub()
                         Playlist.Empty()
                         Playlist.AddSong(id)
                     End Sub)
        Dim box As Task(Of String) = AnswerWindow(, , "Return", 30, True)
        Finished(fixture, Ask(fixture, "devicesync"))
        ' Through the Windows Media Player COM library, the first playlist named IZYPLAYER must
        ' hold the one exported song. Its source URL must end in the song's name.
        Dim exported As WMPLib.IWMPPlaylist = New WMPLib.WindowsMediaPlayerClass().playlistCollection.getByName("IZYPLAYER").Item(0)
        Assert.Equal(1, exported.count)
        Assert.Equal(Media.local.GetSongInfo(id).<name>.Value, "Do Prehravace")
        Assert.EndsWith("Do Prehravace.mp3", exported.Item(0).sourceURL)
        ' The helper is up when its own box (here: no Windows Media Player) shows, not the player's.
        Assert.StartsWith("izyPlayerPortableDevice" & vbLf, box.Result)
    End Sub

    <Fact>
    Public Sub OptionsWindowOpensOnTheRequest()
        Dim window As Task(Of String) = AnswerWindow(, , Nothing)
        ' The request's end is awaited only at the close of the test, after the options window has
        ' been closed.
        Dim tag As String = Ask(fixture, "appoptions")
        Assert.Equal("izyPlayer - Nastavení", window.Result)
        Dim options As OptionsWindow = Application.OpenForms.OfType(Of OptionsWindow).Single
        ' The three entries match the three storage rows the fixture pointed at its temporary
        ' folders.
        Assert.Equal(3, options.listStorageSylaza.Items.Count)
        ' The form is closed through Invoke because Windows Forms controls must be touched on the
        ' thread that created them.
        options.Invoke(Sub() options.Close())
        Finished(fixture, tag)
    End Sub

    ''' <summary>A request's handler run to its end as on its own thread (cRequests.ExecuteFce).</summary>
    Private Sub RunToItsEnd(ByVal handler As Action(Of Object), ByVal request As cRequest)
        ' Reflection reaches the non-public instance method ExecuteFce. Its single argument is an
        ' anonymous object carrying the handler as fce and the request as request.
        Dim execute As Reflection.MethodInfo = GetType(cRequests).GetMethod("ExecuteFce", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        execute.Invoke(fixture.Client.Requests, {New With {.fce = handler, .request = request}})
    End Sub

    Private Function Listed() As Dictionary(Of String, cRequest)
        ' The private RequestList field is read by reflection. It gives back the dictionary object
        ' itself, keyed by tag, so the tests can lock it, add to it and check it.
        Return GetType(cRequests).GetField("RequestList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fixture.Client.Requests)
    End Function

    <Fact>
    Public Sub AFailingHandlerStillEndsItsRequest()
        ' The request is put into the list under its tag by hand, as if it had arrived from the
        ' page.
        Dim failing As New cRequest(fixture.Client.Requests, <request action="track" tag="failing"><tracker>failing</tracker></request>)
        SyncLock Listed()
            Listed()("failing") = failing
        End SyncLock
        ' Reflection wraps a thrown exception in TargetInvocationException. For this call to
        ' return normally, the handler's exception must not leave ExecuteFce.
        RunToItsEnd(Sub(r) Throw New InvalidOperationException("handler failed"), failing)
        Assert.False(Listed().ContainsKey("failing"))
        ' A 5-second wait for the end of the "failing" request shows the client was still told it
        ' ended.
        Finished(fixture, "failing", 5)
    End Sub

    <Fact>
    Public Sub AReplacedRequestEndingLateLeavesTheNewerOneListed()
        ' The two requests share one tag, and only the newer one is listed. Ending the older one
        ' must not remove the newer one's entry.
        Dim older As New cRequest(fixture.Client.Requests, <request action="track" tag="replaced"/>)
        Dim newer As New cRequest(fixture.Client.Requests, <request action="track" tag="replaced"/>)
        SyncLock Listed()
            Listed()("replaced") = newer
        End SyncLock
        RunToItsEnd(Sub(r)
                    End Sub, older)
        Assert.Same(newer, Listed()("replaced"))
        ' The entry is removed by hand so that later tests never find a leftover "replaced"
        ' request.
        SyncLock Listed()
            Listed().Remove("replaced")
        End SyncLock
    End Sub

    <Fact>
    Public Sub ServerAndApiPassTheAnswersOn()
        Dim server As XElement = Reply(fixture, Ask(fixture, "server", <r><action>ping</action></r>))
        ' The server answer is compared as unformatted text, so any extra element or attribute
        ' fails the test.
        Assert.Equal("<status><code>0</code></status>", server.ToString(SaveOptions.DisableFormatting))
        ' The data element holds escaped XML as text, so the inner document is passed on as a
        ' string value.
        Dim api As XElement = Reply(fixture, Ask(fixture, "api", <r><action>registration</action><data>&lt;data&gt;&lt;username&gt;bob&lt;/username&gt;&lt;/data&gt;</data></r>))
        Assert.Equal("1", api.<code>.Value)
    End Sub

End Class
