''' <summary>
''' Serves one online music catalogue to the player: search, catalogue and track-info requests
''' become HTTP fetches of XML from URLs in GlobalSettings, and the replies are rewritten into the
''' player's album, track and interpreter elements. Every remote id gets the prefix "1-", which
''' matches db = 1. The constructor resolves the download folder through a local setting and a
''' storage table row, and DWLdataInfo stamps that id and path into each track block. _songStatus
''' turns subscription flags, online mode and licence id into status codes. DataImport reads an
''' external SQLite library once on a worker thread and hands each row to the parent's AddSong.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cSylaza
    Inherits cMediaVirtual
    Private systemt As Byte()

    ''' <summary>
    ''' Built once in the constructor. GetAdjustRemoteURL and UnlockData delegate to it, and its
    ''' CheckRootLicense is published through SylazaCheckRootLicense.
    ''' </summary>
    Private license As cSylazaLicense

    ''' <summary>
    ''' Owning media object. Only the import uses it, to add each found song through its local
    ''' AddSong.
    ''' </summary>
    Private _parent As cMedia

    ''' <summary>
    ''' Download folder resolved in the constructor and copied into every DWLdataInfo result. It
    ''' ends in a backslash only when the default folder was chosen here.
    ''' </summary>
    Private _rootMusicPath As String
    ''' <summary>
    ''' Key of the storage row that holds _rootMusicPath. It is kept as text because it comes from
    ''' and goes back to the local setting "sylaza-storage-id".
    ''' </summary>
    Private _rootMusicStorageID As String

    ''' <summary>
    ''' Like cBandZone: the download folder is a storage row whose id is kept in local settings.
    ''' The licence gets systemt, which nothing fills, so shop file paths stay locked.
    ''' </summary>
    Sub New(ByVal parent As cMedia)
        _parent = parent

        ' The licence must exist before the next line binds its CheckRootLicense to the shared
        ' SylazaCheckRootLicense delegate.
        license = New cSylazaLicense(systemt)
        SylazaCheckRootLicense = AddressOf license.CheckRootLicense

        ' Any exception in the steps below is only logged as critical. Construction still
        ' completes, and _rootMusicPath and the id keep whatever value they had reached when the
        ' exception occurred.
        Try
            _rootMusicStorageID = Media.local("sylaza-storage-id", , True)
            ' "0" means no storage is assigned yet, so this source takes id 1.
            If _rootMusicStorageID = "0" Then
                ' The setting and the storage row are written together, so the next start finds id
                ' 1 already assigned.
                _rootMusicStorageID = "1"
                Media.local("sylaza-storage-id", , True) = _rootMusicStorageID
                ' The row is inserted with an empty path, so the default-folder branch below runs
                ' straight after on this first start.
                SQL.SQLexecute(Nothing, "INSERT INTO storage (id, path) VALUES (@id, '')", True, {New SQLite.SQLiteParameter("@id", _rootMusicStorageID)})
            End If

            ' Only the path column of the single matching row is used. An empty value sends the
            ' code into the default-folder branch.
            _rootMusicPath = SQL.SQLoneRow(Nothing, "SELECT path FROM storage WHERE id=@id", True, {New SQLite.SQLiteParameter("@id", _rootMusicStorageID)})("path")

            ' An empty path gets the default folder under the user's Music directory.
            If _rootMusicPath = "" Then
                _rootMusicPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic) & "\izyPlayer\"
                ' Errors from CreateDirectory are swallowed because the Exists test that follows
                ' decides whether the folder can be used.
                Try
                    System.IO.Directory.CreateDirectory(_rootMusicPath)
                Catch ex As Exception
                End Try
                If System.IO.Directory.Exists(_rootMusicPath) = False Then
                    ' The path is shown and End then stops the whole program, because no download
                    ' folder is available.
                    MsgBox(_rootMusicPath, MsgBoxStyle.Critical)
                    End
                End If
                ' The default path is stored, so later starts read it from the row instead of
                ' rebuilding it.
                SQL.SQLexecute(Nothing, "UPDATE storage SET path=@path WHERE id=@id", True, {New SQLite.SQLiteParameter("@path", _rootMusicPath), New SQLite.SQLiteParameter("@id", _rootMusicStorageID)})
            End If

            ' A saved folder that no longer exists is chosen again by the user.
            If System.IO.Directory.Exists(_rootMusicPath) = False Then
                ' A default folder created just above exists, so only a stored path that has
                ' disappeared reaches this branch. The old value is kept for the error message.
                Dim oldRoot As String = _rootMusicPath
                ' The chooser starts in the Music directory. An empty return means no folder was
                ' picked.
                _rootMusicPath = DialogSelectDirectory("Adresář pro ukládání stažené hudby byl pravděpodobně přesunut. Vyberte jeho nové umístění:", Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
                If _rootMusicPath = "" Then
                    ' If the user cancels, the program stops with End after showing the lost path.
                    MsgBox("Music storage error:" & vbCrLf & oldRoot, MsgBoxStyle.Critical)
                    End
                End If
                ' The chosen folder replaces the stored path, so the prompt does not come back on
                ' the next start.
                SQL.SQLexecute(Nothing, "UPDATE storage SET path=@path WHERE id=@id", True, {New SQLite.SQLiteParameter("@path", _rootMusicPath), New SQLite.SQLiteParameter("@id", _rootMusicStorageID)})
            End If
        Catch ex As Exception
            Log.Add("cSylaza.New", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each entry's key ("albums", "interpreters", "tracks") is the type name Search accepts in
    ''' what and reads from the remote reply. The item is the label shown to the user.
    ''' </summary>
    Public Overrides Function GetAvailableTypes() As Collection
        GetAvailableTypes = New Collection
        GetAvailableTypes.Add("I-legálně.cz alba", "albums", , )
        GetAvailableTypes.Add("I-legálně.cz interpreti", "interpreters", , )
        GetAvailableTypes.Add("I-legálně.cz skladby", "tracks", , )
    End Function

    ''' <summary>
    ''' Builds a &lt;search&gt; element with one child per requested type, each holding &lt;data
    ''' array="1"&gt; and &lt;total&gt;. It sends the element through request.Send and also returns
    ''' it. Catalogue types share one remote fetch, while stations and playlists each call
    ''' User.ServerAction.
    ''' </summary>
    Public Overrides Function Search(ByVal request As TalviLix.cRequest, ByVal query As String, ByVal what() As String, Optional ByVal offset As Integer = 0, Optional ByVal shortCount As Boolean = True) As System.Xml.Linq.XElement

        ' Page size is 7 for the short list and 11 otherwise. offset counts whole pages, so offset
        ' 2 with short lists asks the remote catalogue to start at item 14.
        Dim perPage As Integer = IIf(shortCount, 7, 11)

        Search = <search></search>

        Try

            Dim item As XElement
            Dim sylazahudba As XElement = Nothing

            ' A request for stations alone skips the HTTP search. Any other mix of types fetches
            ' it, so sylazahudba is Nothing only in that case.
            If what.Length = 1 AndAlso what(0) = "stations" Then
            Else
                Log.Add("cSylaza.Search", request.xml.<query>.Value & " - start", cLog.msgType.information)
                ' The cache and timeout values come from GlobalSettings as text converted with
                ' CInt. A network or parse failure here jumps to the outer Catch, so nothing is
                ' sent and only the empty <search> is returned.
                sylazahudba = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<search>.Value, query, perPage, offset * perPage), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<search>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<search>.Value), request, 2))
                Log.Add("cSylaza.Search", request.xml.<query>.Value & " - stop", cLog.msgType.information)
            End If

            ' Each type has its own Try, so a failing type keeps its element with empty data and
            ' the loop moves on to the next type.
            For Each w As String In what
                Search.Add(New XElement(w))
                Search.Element(w).Add(New XElement("data"))
                ' This is the same array marker that the catalogue helpers put on their <data>
                ' elements.
                Search.Element(w).<data>.@array = "1"
                Try
                    If w = "stations" Then
                        Log.Add("cSylaza.Search", "stations - start", cLog.msgType.information)
                        ' The server query uses the query text from the request's own XML, not the
                        ' query parameter, together with the page offset.
                        Dim izybornevysilani As XElement = User.ServerAction("stations", <data>
                                                                                                 <query><%= request.xml.<query>.Value %></query>
                                                                                                 <offset><%= offset %></offset>
                                                                                             </data>, 3, 0, 0, Nothing)
                        Search.Element(w).Element("data").Add(izybornevysilani.<data>.Elements)
                        Search.Element(w).Add(New XElement("total", izybornevysilani.<total>.Value))
                        Log.Add("cSylaza.Search", "stations - stop", cLog.msgType.information)
                    ElseIf w = "playlists" Then
                        Log.Add("cSylaza.Search", "playlists - start", cLog.msgType.information)
                        ' Playlists also send the list from Playlists.getSynchInPlsList with the
                        ' query and offset.
                        Dim izyplaylists As XElement = User.ServerAction("playlists", <data>
                                                                                              <query><%= request.xml.<query>.Value %></query>
                                                                                              <offset><%= offset %></offset>
                                                                                              <synchids><%= Playlists.getSynchInPlsList() %></synchids>
                                                                                          </data>, 3, 0, 0, Nothing)
                        Search.Element(w).Element("data").Add(izyplaylists.<data>.Elements)
                        Search.Element(w).Add(New XElement("total", izyplaylists.<total>.Value))
                        Log.Add("cSylaza.Search", "playlists - stop", cLog.msgType.information)
                    Else
                        ' The total is copied from the @total attribute of the same-named child in
                        ' the remote <search> element. If the reply lacks that child, this line
                        ' throws and the inner Catch logs it.
                        Search.Element(w).Add(New XElement("total", sylazahudba.Element("search").Element(w).@total))
                        For Each it As XElement In sylazahudba.Element("search").Element(w).Elements
                            ' item is reset to <null/> for each row. A type name not handled below
                            ' therefore adds a <null/> placeholder per remote row instead of
                            ' repeating the previous item.
                            item = <null/>
                            Select Case w
                                Case "interpreters"
                                    item = <interpreter>
                                                   <id>1-<%= it.@id %></id>
                                                   <name><%= it.Value %></name>
                                               </interpreter>
                                Case "albums"
                                    ' Search results give albums a duration and count of 0. Real
                                    ' values come only from _Album or _AlbumsByInterpreter.
                                    item = <album>
                                                   <id>1-<%= it.@id %></id>
                                                   <name><%= it.<name>.Value %></name>
                                                   <duration>0</duration>
                                                   <count>0</count>
                                                   <year><%= it.<year>.Value %></year>
                                                   <status><%= _songStatus(it.@subscription) %></status>
                                                   <interpreter>
                                                       <id>1-<%= it.<interpreter>.@id %></id>
                                                       <name><%= it.<interpreter>.Value %></name>
                                                   </interpreter>
                                                   <cover><%= it.<image>.Value %></cover>
                                               </album>
                                Case "tracks"
                                    ' The remote length text (minutes:seconds) is passed on
                                    ' unchanged here, while DWLdataInfo converts it to seconds.
                                    item = <track>
                                                   <id>1-<%= it.@id %></id>
                                                   <name><%= it.<name>.Value %></name>
                                                   <duration><%= it.<length>.Value %></duration>
                                                   <status><%= _songStatus(it.@subscription) %></status>
                                                   <album>
                                                       <id>1-<%= it.<album>.@id %></id>
                                                       <name><%= it.<album>.Value %></name>
                                                   </album>
                                                   <interpreter>
                                                       <id>1-<%= it.<interpreter>.@id %></id>
                                                       <name><%= it.<interpreter>.Value %></name>
                                                   </interpreter>
                                               </track>
                            End Select
                            Search.Element(w).Element("data").Add(item)
                        Next

                    End If
                Catch ex As Exception
                    Log.Add("Sylaza.Search.what", ex.Message, cLog.msgType.exception)
                End Try

            Next

            ' This is reached only when the remote fetch and the loop finished without an outer
            ' exception.
            request.Send(Search, True)
        Catch ex As Exception
            Log.Add("Sylaza.Search", ex.Message, cLog.msgType.exception)
        End Try
    End Function

    ''' <summary>
    ''' Builds a &lt;data&gt; block with song, interpreter and album details, including the storage
    ''' id and path, for one track. DataID is a bare remote id, optionally followed by "|" and a
    ''' local file path. Values come from a matching row in XMLdbData when there is one, otherwise
    ''' from two HTTP calls.
    ''' </summary>
    Public Overrides Function DWLdataInfo(ByVal DataID As String, Optional ByVal XMLdbData As XElement = Nothing) As System.Xml.Linq.XElement

        Dim localPath As String = ""
        Dim hasLocalFile As Boolean = False

        Dim xnsID As String
        Dim xnsName As String
        Dim xnsRank As String
        Dim xnsDuration As String
        Dim xnsRemotePath As String
        Dim xnsContentID As String
        Dim xnsInterpreterID As String
        Dim xnsInterpreterName As String
        Dim xnsAlbumID As String
        Dim xnsAlbumName As String
        Dim xnsImage As String
        Dim xnsYear As String
        Dim xnsTrackCount As String
        Dim xnsAlbumDuration As String
        Dim xnsArtistAlbumID As String
        Dim xnsArtistAlbumName As String

        Try
            ' Example: "123|C:\m\a.mp3" has the bar at index 3. Mid from position 5 (1-based)
            ' gives "C:\m\a.mp3", and Left of 3 characters gives "123".
            If DataID.IndexOf("|") > -1 Then
                localPath = Mid(DataID, DataID.IndexOf("|") + 2)
                DataID = Left(DataID, DataID.IndexOf("|"))
                ' A local path that no longer exists is dropped, so the result gets status 0 and
                ' an empty path.
                If Not System.IO.File.Exists(localPath) Then
                    hasLocalFile = False
                    localPath = ""
                Else
                    hasLocalFile = True
                End If
            End If

            Dim xns As XElement = Nothing
            If XMLdbData IsNot Nothing Then
                ' Rows in XMLdbData carry prefixed ids, so the bare DataID is matched as "1-" &
                ' DataID. Only the first match is used, and it is copied so the caller's tree is
                ' not touched.
                Dim itms = From track In XMLdbData.Elements Where track.<id>.Value = "1-" & DataID Select track
                If itms.Count > 0 Then xns = New XElement(itms.ElementAt(0))
            End If

            If xns Is Nothing Then
                Dim rank As String = ""
                Dim dataLength As Integer = 0

                Dim sUrl As String = UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<track>.Value, DataID)
                ' With no cached row, the track is fetched first, because the album request needs
                ' the album id taken from the track reply.
                Dim track As XElement = XElement.Parse(Http.GetContent(sUrl, CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<dwldatainfo>.Value), Nothing, 2))
                Dim album As XElement = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<album>.Value, track.<track>.<album>.@id), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<dwldatainfo>.Value), Nothing, 2))

                ' The rank is the rank attribute of the album entry whose id equals the track's.
                ' It stays empty when the track is not listed.
                For Each alt As XElement In album.<album>.<tracks>.Elements
                    If alt.<id>.Value = track.<track>.<id>.Value Then
                        rank = alt.@rank
                        Exit For
                    End If
                Next
                ' The album duration is the sum of each track's seconds, for example 3:20 and 4:05
                ' give 200 + 245 = 445. _DurationFromString already maps bad text to 0, so this
                ' Catch only guards the loop itself.
                Try
                    For Each alt As XElement In album.<album>.<tracks>.Elements
                        dataLength = dataLength + _DurationFromString(alt.<length>.Value)
                    Next
                Catch ex As Exception
                    Log.Add("cSylaza.DWLdataInfo", "Nepodařilo se spočítat celkovou délku alba", cLog.msgType.information)
                End Try


                xnsID = "1-" & track.<track>.<id>.Value
                xnsName = track.<track>.<name>.Value
                xnsRank = rank
                ' The track duration is stored as whole seconds, so "4:05" becomes "245".
                xnsDuration = CStr(_DurationFromString(track.<track>.<length>.Value))
                xnsRemotePath = track.<track>.<filePath>.Value
                xnsContentID = track.<track>.<contentID>.Value

                xnsInterpreterID = "1-" & track.<track>.<interpreter>.@id
                xnsInterpreterName = track.<track>.<interpreter>.Value

                ' The album id and artist come from the album reply, but the album name comes from
                ' the track reply.
                xnsAlbumID = "1-" & album.<album>.<id>.Value
                xnsAlbumName = track.<track>.<album>.Value
                xnsImage = album.<album>.<image>.Value
                xnsYear = album.<album>.<year>.Value
                xnsTrackCount = album.<album>.<track_count>.Value
                xnsAlbumDuration = CStr(dataLength)

                xnsArtistAlbumID = "1-" & album.<album>.<interpreter>.@id
                xnsArtistAlbumName = album.<album>.<interpreter>.Value

            Else
                ' On the cached path, remote path and content id are set empty. Only the HTTP
                ' branch fills them.
                xnsID = xns.<id>.Value
                xnsName = xns.<name>.Value
                xnsRank = xns.<rank>.Value
                xnsDuration = xns.<duration>.Value
                xnsRemotePath = ""
                xnsContentID = ""

                xnsInterpreterID = xns.<interpreter>.<id>.Value
                xnsInterpreterName = xns.<interpreter>.<name>.Value

                xnsAlbumID = xns.<album>.<id>.Value
                xnsAlbumName = xns.<album>.<name>.Value
                ' The cached row uses its own element names (cover, count, duration) inside
                ' <album>, which differ from the remote names image and track_count.
                xnsImage = xns.<album>.<cover>.Value
                xnsYear = xns.<album>.<year>.Value
                xnsTrackCount = xns.<album>.<count>.Value
                xnsAlbumDuration = xns.<album>.<duration>.Value

                xnsArtistAlbumID = xns.<album>.<interpreter>.<id>.Value
                xnsArtistAlbumName = xns.<album>.<interpreter>.<name>.Value

            End If


            ' Every part carries db 1. The song status is "1" only when a local file was found
            ' above.
            Dim xmlDwldDataInfo As XElement = <data>
                                                      <song>
                                                          <db>1</db>
                                                          <id><%= xnsID %></id>
                                                          <name><%= xnsName %></name>
                                                          <status><%= IIf(hasLocalFile, "1", "0") %></status>
                                                          <path><%= localPath %></path>
                                                          <track><%= xnsRank %></track>
                                                          <duration><%= xnsDuration %></duration>
                                                          <remotepath><%= xnsRemotePath %></remotepath>
                                                          <contentid><%= xnsContentID %></contentid>
                                                          <storage>
                                                              <id><%= _rootMusicStorageID %></id>
                                                              <path><%= _rootMusicPath %></path>
                                                          </storage>
                                                      </song>
                                                      <interpreter>
                                                          <db>1</db>
                                                          <id><%= xnsInterpreterID %></id>
                                                          <name><%= xnsInterpreterName %></name>
                                                      </interpreter>
                                                      <album>
                                                          <db>1</db>
                                                          <id><%= xnsAlbumID %></id>
                                                          <name><%= xnsAlbumName %></name>
                                                          <cover><%= xnsImage %></cover>
                                                          <year><%= xnsYear %></year>
                                                          <trackcount><%= xnsTrackCount %></trackcount>
                                                          <duration><%= xnsAlbumDuration %></duration>
                                                          <interpreter>
                                                              <db>1</db>
                                                              <id><%= xnsArtistAlbumID %></id>
                                                              <name><%= xnsArtistAlbumName %></name>
                                                          </interpreter>
                                                      </album>
                                                  </data>

            Return xmlDwldDataInfo
        Catch ex As Exception
            ' Any failure is rethrown as a new exception whose message holds the bare DataID and
            ' the original message. No inner exception is attached.
            Throw New Exception("cSylaza.DWLdataInfo( " & DataID & ", " & ex.Message & " )")
        End Try


    End Function

    ''' <summary>
    ''' Returns the text after the last "/" with its final eight characters removed. For example, a
    ''' tail of "12345abcdefgh" (13 characters) gives "12345". With no slash, a slash at index 0, or
    ''' a tail shorter than eight characters, the result is the empty string.
    ''' </summary>
    Private Function _GetIDfromURL(ByVal url As String) As String
        Try
            Dim pos As Integer = url.LastIndexOf("/")
            If pos > 0 Then
                Return url.Substring(pos + 1, url.Length - pos - 9)
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Source number 1, which matches the "1-" prefix put on every id this class builds.
    ''' </summary>
    Public Overrides ReadOnly Property db As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Set while an import runs. A call that finds it set returns False at once.
    ''' </summary>
    Private izyManImportIsBusy As Boolean

    ''' <summary>
    ''' Runs on the thread started by DataImport. If the library database exists and the user
    ''' answers Yes, each MediaFile row's Url and LocalPath are passed to the parent's AddSong and
    ''' the import setting is marked "1". It returns True only in that case.
    ''' </summary>
    Private Function _ImportIzyManData() As Boolean

        If izyManImportIsBusy Then Exit Function
        izyManImportIsBusy = True

        ' The GUI process entry is added before the file check and removed near the end of the
        ' method.
        Media.local.GUIprocessAdd("izyman-import", "Import skladeb z izyManažeru")

        '"%AppData%\Dvc\MediaLibrary.s3db"
        Dim dbPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Dvc\MediaLibrary.s3db"
        ' If the file is missing, the import is marked done and False is returned. If the user
        ' answers No, nothing is marked, so the question can be asked again on a later run.
        If System.IO.File.Exists(dbPath) Then
            Dim msgResult As MsgBoxResult = MsgBox("Byla nalezena data izyManažeru.." & vbCrLf & "Mají se skladby automaticky importovat?", MsgBoxStyle.YesNo, "IzyManažer import")
            If msgResult = MsgBoxResult.Yes Then
                Dim rowTemplate As XElement
                ' Row template for SQLtoXML. The %Url% and %LocalPath% markers name the selected
                ' columns, giving one <track> with url and path per row.
                rowTemplate = <track>
                            <url>%Url%</url>
                            <path>%LocalPath%</path>
                        </track>

                Dim sqLiteConn As System.Data.SQLite.SQLiteConnection = SQL.NewSQLconnection(dbPath)
                Dim xns As XElement = SQL.SQLtoXML(sqLiteConn, "SELECT Title, Artist, Album, LocalPath, Url, LastUpdated FROM MediaFile WHERE 1", rowTemplate.ToString, True, "tracks", Nothing)
                For Each xn As XElement In xns.Elements
                    ' Each song is passed in the "id|path" form that DWLdataInfo splits, with the
                    ' id cut from the URL and prefixed "1-".
                    _parent.local.AddSong("1-" & _GetIDfromURL(xn.<url>.Value) & "|" & xn.<path>.Value, Nothing, True, Nothing, Nothing)
                Next

                Media.local("izyman-import", Nothing, True) = "1"
                _ImportIzyManData = True
            End If
        Else
            Media.local("izyman-import", Nothing, True) = "1"
            _ImportIzyManData = False
        End If
        Media.local.GUIprocessRemove("izyman-import")

        izyManImportIsBusy = False
    End Function

    ''' <summary>
    ''' Converts "minutes:seconds" text to seconds, so "3:07" gives 3*60 + 7 = 187. Text with no
    ''' colon, non-numeric parts or Nothing gives 0, and parts after the second are ignored, so
    ''' "1:02:03" gives 62.
    ''' </summary>
    Private Function _DurationFromString(ByVal value As String) As Integer

        Try
            Dim vals() As String = value.Split(":"c)
            Return Convert.ToInt32(vals(0)) * 60 + Convert.ToInt32(vals(1))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Overrides Function GetAdjustRemoteURL(ByVal path As String) As String
        ' The remote file URL is a fixed host prefix followed by whatever path the licence derives
        ' from the given path.
        Return "http://subdown.sylaza.cz/music" + license.GetFilePath(path)
    End Function

    Public Overrides Function UnlockData(ByVal data As String) As Boolean
        ' The result is passed straight through from the licence's DRM check for the given content
        ' id.
        Return license.GetDRMforCID(data)
    End Function

    ''' <summary>
    ''' Fills a &lt;catalogue&gt; element for an album, interpreter or genre id and returns it
    ''' without sending it. The entries in what are handled in order, and the interpreter id is only
    ''' known from the start when type is "interpreter". With type "album", "album" must therefore
    ''' come before "albums" or "interpreter".
    ''' </summary>
    Public Overrides Function Catalogue(ByVal request As TalviLix.cRequest, ByVal type As String, ByVal id As String, ByVal what() As String) As System.Xml.Linq.XElement

        Catalogue = <catalogue></catalogue>

        Try
            ' Strips the "1-" prefix. An id shorter than two characters makes Substring throw, and
            ' the empty catalogue is returned after logging.
            If id.Substring(0, 2) = "1-" Then id = id.Substring(2)
            Dim interpreterID As String = IIf(type = "interpreter", id, "")

            Dim sqlConnection As System.Data.SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)

            For Each w As String In what
                If w = "albums" Then
                    ' Exit For ends the whole loop, so every later entry in what is skipped as
                    ' well, not just this one.
                    If interpreterID = "" Then
                        Exit For
                    End If
                    ' total is text passed to a ByRef Integer parameter. VB converts it on the way
                    ' in and back out, so the album count returns here as text.
                    Dim total As String = 0
                    ' With type "album", that album id is passed as firstAlbumID so it is moved to
                    ' the top of the list. The offset here is always 0.
                    Catalogue.Add(New XElement("albums", _AlbumsByInterpreter(interpreterID, total, request, IIf(type = "album", id, ""), 0)))
                    Catalogue.Element("albums").Add(New XElement("total", total))
                ElseIf w = "interpreter" Then
                    If interpreterID = "" Then
                        Exit For
                    End If
                    Catalogue.Add(_Interpreter(interpreterID, request))
                ElseIf type = "album" AndAlso w = "tracks" Then
                    Catalogue.Add(New XElement("tracks", _TracksByAlbum(id, request)))
                ElseIf type = "album" AndAlso w = "album" Then
                    Catalogue.Add(_Album(id, request))
                    ' The interpreter id is taken from the album just added, minus its "1-". If
                    ' _Album returned Nothing, this throws and the outer Catch ends the loop.
                    interpreterID = Catalogue.<album>.<interpreter>.<id>.Value.Substring(2)
                ElseIf type = "interpreter" AndAlso w = "interpreters" Then
                    Try
                        ' The similar-interpreters URL gets the prefixed id, the request's name
                        ' with diacritics removed, and the session hash. Only a reply with status
                        ' 200 is added.
                        Dim interpreterslike As XElement = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<interpreters>.Value, "1-" & interpreterID, Media.local.RemoveDiacritics(request.xml.<name>.Value), User.sessionHash), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<interpreters>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))
                        If interpreterslike.<status>.Value = "200" Then
                            Catalogue.Add(New XElement("interpreters", interpreterslike.Element("interpreters").Elements))
                        End If
                    Catch ex As Exception
                        Log.Add("cSylaza.Catalogue", ex.Message, cLog.msgType.critical)
                    End Try
                ElseIf type = "interpreter" AndAlso w = "toptracks" Then
                    Catalogue.Add(New XElement("toptracks", _InterpreterTopTracks(interpreterID, request)))
                ElseIf type = "genre" AndAlso w = "genre" Then
                    Catalogue.Add(New XElement("genre", _Genre_Albums(id, request)))
                End If
            Next

        Catch ex As Exception
            Log.Add("cSylaza.Catalogue", ex.Message, cLog.msgType.critical)
        End Try

    End Function
    ''' <summary>
    ''' Lists the albums in the genre reply's top_album group as &lt;album&gt; rows inside &lt;data
    ''' array="1"&gt;. On any failure it logs and returns Nothing.
    ''' </summary>
    Private Function _Genre_Albums(ByVal GenreID As String, ByVal request As cRequest) As XElement
        Dim xmlResult As XElement
        Dim xmlSylaza As XElement

        Try
            xmlSylaza = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<genre>.Value, GenreID), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))

            xmlResult = <data array="1"></data>
            ' The only group name is "top_album". Another child name of the genre element added
            ' here would have its albums appended after these.
            For Each album_type As String In New String() {
                    "top_album"
                    }
                For Each album As XElement In xmlSylaza.Element("genre").Element(album_type).Elements
                    Dim item As XElement = <album>
                                                   <id>1-<%= album.@id %></id>
                                                   <name><%= album.<name>.Value %></name>
                                                   <count>0</count>
                                                   <duration>0</duration>
                                                   <year><%= album.<year>.Value %></year>
                                                   <status><%= _songStatus(album.@subscription) %></status>
                                                   <interpreter>
                                                       <id>1-<%= album.<interpreter>.@id %></id>
                                                       <name><%= album.<interpreter>.Value %></name>
                                                   </interpreter>
                                                   <cover><%= album.<image>.Value %></cover>
                                               </album>

                    xmlResult.Add(New XElement(item))
                Next
            Next
            _Genre_Albums = xmlResult
        Catch ex As Exception
            Log.Add("cSylaza._Genre_TracksByAlbum", ex.Message, cLog.msgType.information)
            _Genre_Albums = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Pages through an interpreter's albums, maxOutput per page, and sets total to the full album
    ''' count. On page 0 with a firstAlbumID, that album is placed first, and the scan may run past
    ''' the page end until it is found.
    ''' </summary>
    Private Function _AlbumsByInterpreter(ByVal InterpreterID As String, ByRef total As Integer, ByVal request As TalviLix.cRequest, Optional ByVal firstAlbumID As String = "", Optional ByVal offset As Integer = 0) As System.Xml.Linq.XElement

        Dim maxOutput As Integer
        Dim xmlSylaza As XElement
        Dim xmlResult As XElement
        Dim poradi As Integer

        Try

            maxOutput = CInt(GlobalSettings.<catalogue>.<sylaza>.<limit>.<albums>.Value)

            xmlSylaza = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<interpreter>.Value, InterpreterID, "", firstAlbumID, maxOutput), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))

            xmlResult = <data array="1"></data>
            poradi = 0
            ' Pages after the first ignore firstAlbumID, so only page 0 can move an album to the
            ' top.
            If offset > 0 Then firstAlbumID = ""
            Dim firstInList As Boolean = firstAlbumID = ""
            total = xmlSylaza.<interpreter>.<albums>.Elements.Count
            ' An offset at or past the end gives empty data. For example, with total 20, maxOutput
            ' 10 and offset 2, the test passes but start and end are both 20.
            If total >= offset * maxOutput Then
                Dim offsetStart As Integer = offset * maxOutput
                ' The end index is the smaller of start + maxOutput and total. With maxOutput 10,
                ' total 25 and offset 2, the loop covers indices 20 to 24.
                Dim offsetEnd As Integer = IIf(total >= (offsetStart + maxOutput), (offsetStart + maxOutput), total)

                ' While the wanted album has not been found, the scan is allowed to reach the last
                ' album.
                If Not firstInList Then offsetEnd = total

                For offsetIndex As Integer = offsetStart To offsetEnd - 1

                    Dim itm As XElement = xmlSylaza.<interpreter>.<albums>.Elements.ElementAt(offsetIndex)

                    Dim albumSeconds As Integer
                    ' A non-numeric duration counts as 0 seconds before DurationString formats it.
                    Try
                        albumSeconds = Convert.ToInt32(itm.<duration>.Value)
                    Catch ex As Exception
                        albumSeconds = 0
                    End Try

                    ' Example with maxOutput 10 and the wanted album at index 17: indices 0 to 9
                    ' are added, 10 to 16 are skipped, and 17 goes to the top. The loop then
                    ' exits, returning 11 albums. If the wanted album is at index 3 instead, it
                    ' moves first and the page stays at 10.
                    If poradi < maxOutput Or (Not firstInList AndAlso firstAlbumID = itm.<id>.Value) Then
                        Dim item As XElement = <album>
                                                       <id>1-<%= itm.<id>.Value %></id>
                                                       <name><%= itm.<name>.Value %></name>
                                                       <count><%= itm.<count>.Value %></count>
                                                       <duration><%= Media.local.DurationString(albumSeconds) %></duration>
                                                       <year><%= itm.<year>.Value %></year>
                                                       <status><%= _songStatus(itm.@subscription) %></status>
                                                       <interpreter>
                                                           <id>1-<%= InterpreterID %></id>
                                                           <name><%= itm.<interpreter>.<name>.Value %></name>
                                                       </interpreter>
                                                       <cover><%= itm.<image>.Value %></cover>
                                                   </album>


                        If Not firstInList AndAlso firstAlbumID = itm.<id>.Value Then
                            xmlResult.AddFirst(New XElement(item))
                            firstInList = True
                        Else
                            xmlResult.Add(New XElement(item))
                        End If
                    End If

                    poradi = poradi + 1
                    ' The loop stops once a full page is counted and the wanted album is placed,
                    ' or when no album was wanted.
                    If poradi >= maxOutput AndAlso firstInList Then Exit For
                Next
            End If
            _AlbumsByInterpreter = xmlResult
        Catch ex As Exception
            Log.Add("cSylaza._AlbumsByInterpreter", ex.Message, cLog.msgType.information)
            _AlbumsByInterpreter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches the interpreter URL with empty extra arguments and returns only the prefixed id and
    ''' the name. It returns Nothing on failure.
    ''' </summary>
    Private Function _Interpreter(ByVal InterpreterID As String, ByVal request As TalviLix.cRequest) As System.Xml.Linq.XElement

        Try
            Dim xmlSylaza As XElement
            Dim item As XElement

            xmlSylaza = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<interpreter>.Value, InterpreterID, "", "", ""), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))

            item = <interpreter>
                           <id>1-<%= InterpreterID %></id>
                           <name><%= xmlSylaza.<interpreter>.<name>.Value %></name>
                       </interpreter>
            _Interpreter = item

        Catch ex As Exception
            Log.Add("cSylaza._Interpreter", ex.Message, cLog.msgType.information)
            Return Nothing
        End Try

    End Function

    Public Overrides Function TracksByAlbum(ByVal AlbumID As String, ByVal request As TalviLix.cRequest) As System.Xml.Linq.XElement
        ' There is no Try here, so an id shorter than two characters throws to the caller instead
        ' of returning Nothing.
        If AlbumID.Substring(0, 2) = "1-" Then AlbumID = AlbumID.Substring(2)
        Return _TracksByAlbum(AlbumID, request)
    End Function

    ''' <summary>
    ''' Each track's status combines its own subscription flag with the album's subscriptions active
    ''' attribute. The interpreter comes from the album, and the duration stays the remote length
    ''' text.
    ''' </summary>
    Private Function _TracksByAlbum(ByVal AlbumID As String, ByVal request As TalviLix.cRequest) As System.Xml.Linq.XElement

        Dim sylazahudba As XElement
        Dim xmlResult As XElement

        Try

            sylazahudba = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<album>.Value, AlbumID), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))
            xmlResult = <data array="1"></data>
            For Each tr As XElement In sylazahudba.<album>.<tracks>.Elements
                Dim item As XElement = <track>
                                               <id>1-<%= tr.<id>.Value %></id>
                                               <name><%= tr.<name>.Value %></name>
                                               <duration><%= tr.<length>.Value %></duration>
                                               <rank><%= tr.@rank %></rank>
                                               <status><%= _songStatus(tr.@subscription, sylazahudba.<album>.<subscriptions>.@active) %></status>
                                               <interpreter>
                                                   <id>1-<%= sylazahudba.<album>.<interpreter>.@id %></id>
                                                   <name><%= sylazahudba.<album>.<interpreter>.Value %></name>
                                               </interpreter>
                                           </track>

                xmlResult.Add(New XElement(item))
            Next

            _TracksByAlbum = xmlResult
        Catch ex As Exception
            Log.Add("cSylaza._TracksByAlbum", ex.Message, cLog.msgType.information)
            _TracksByAlbum = Nothing
        End Try
    End Function

    Private Function _InterpreterTopTracks(ByVal InterpreterID As String, ByVal request As TalviLix.cRequest) As System.Xml.Linq.XElement

        Dim sylazahudba As XElement
        Dim xmlResult As XElement

        Try

            ' Top tracks pass 0 and False where other fetches pass the cache setting and True, and
            ' they add the session hash. Ids from the reply are used as they are, without "1-". A
            ' non-numeric duration makes CInt throw, and the method returns Nothing.
            sylazahudba = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<toptracks>.Value, InterpreterID, User.sessionHash), 0, False, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))
            xmlResult = <data array="1"></data>
            For Each track As XElement In sylazahudba.<catalogue>.<toptracks>.<data>.Elements
                Dim item As XElement = <track>
                                               <id><%= track.<id>.Value %></id>
                                               <name><%= track.<name>.Value %></name>
                                               <duration><%= Media.local.DurationString(CInt(track.<duration>.Value)) %></duration>
                                               <rank><%= track.<rank>.Value %></rank>
                                               <status><%= _songStatus(track.<status>.Value, "false") %></status>
                                               <album>
                                                   <id><%= track.<album>.<id>.Value %></id>
                                                   <name><%= track.<album>.<name>.Value %></name>
                                               </album>
                                           </track>

                xmlResult.Add(New XElement(item))
            Next

            Media.local.xmlStatusesFillIn(xmlResult, False)

            _InterpreterTopTracks = xmlResult
        Catch ex As Exception
            Log.Add("cSylaza._TracksByAlbum", ex.Message, cLog.msgType.information)
            _InterpreterTopTracks = Nothing
        End Try

    End Function

    Private Function _Album(ByVal AlbumID As String, ByVal request As TalviLix.cRequest) As System.Xml.Linq.XElement

        Try

            ' The count is the number of track elements, and the duration is the sum of their
            ' minutes:seconds lengths, formatted by DurationString.
            Dim xmlSylaza As XElement = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<album>.Value, AlbumID), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))

            Dim albumLength As Integer
            For Each itm As XElement In xmlSylaza.<album>.<tracks>.Elements
                albumLength = albumLength + _DurationFromString(itm.<length>.Value)
            Next

            ' The status is "0" when subscriptions active is "true" in any case, else "403", with
            ' no online or licence check. A missing attribute makes ToLower throw, and Nothing is
            ' returned.
            Dim item As XElement = <album>
                                           <id>1-<%= xmlSylaza.<album>.<id>.Value %></id>
                                           <name><%= xmlSylaza.<album>.<name>.Value %></name>
                                           <count><%= xmlSylaza.<album>.<tracks>.Elements.Count %></count>
                                           <duration><%= Media.local.DurationString(albumLength) %></duration>
                                           <year><%= xmlSylaza.<album>.<year>.Value %></year>
                                           <status><%= IIf(xmlSylaza.<album>.<subscriptions>.@active.ToLower = "true", "0", "403") %></status>
                                           <interpreter>
                                               <id>1-<%= xmlSylaza.<album>.<interpreter>.@id %></id>
                                               <name><%= xmlSylaza.<album>.<interpreter>.Value %></name>
                                           </interpreter>
                                           <cover><%= xmlSylaza.<album>.<image>.Value %></cover>
                                       </album>

            _Album = item

        Catch ex As Exception
            Log.Add("cSylaza._Album", ex.Message, cLog.msgType.information)
            _Album = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up the track through DWLdataInfo with no cached data, so that call always goes to the
    ''' network. It then asks the sample URL for the same id and returns the first path ending in
    ''' .mp3 or .wma, ignoring case. Otherwise, or on any error, it returns an empty string.
    ''' </summary>
    Public Overrides Function SampleDataUrl(ByVal DataID As String, ByVal request As TalviLix.cRequest, Optional ByRef xml As XElement = Nothing) As String
        Try
            If DataID.Substring(0, 2) = "1-" Then DataID = DataID.Substring(2)

            Dim xnsData As XElement = DWLdataInfo(DataID, Nothing)
            ' The caller's xml is replaced by a copy of the track info only when the caller passed
            ' an element. If it passed Nothing, it stays Nothing.
            If xml IsNot Nothing Then
                xml = New XElement(xnsData)
            End If

            ' DWLdataInfo returns the id with "1-", so Substring(2) removes it again for the
            ' sample URL.
            Dim trk As XElement = XElement.Parse(Http.GetContent(UrlArgs(GlobalSettings.<catalogue>.<sylaza>.<url>.<sample>.Value, xnsData.<song>.<id>.Value.Substring(2)), CInt(GlobalSettings.<catalogue>.<sylaza>.<cache>.<catalogue>.Value), True, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<catalogue>.Value), request, 2))
            For Each path As XElement In trk.<track>.Elements
                ' A path shorter than four characters makes Substring throw. That ends the whole
                ' method with an empty string rather than moving on to the next path.
                If path.Name.ToString = "path" AndAlso (path.Value.Substring(path.Value.Length - 4).ToLower = ".mp3" Or path.Value.Substring(path.Value.Length - 4).ToLower = ".wma") Then
                    Return path.Value
                End If
            Next

            Return String.Empty

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns status codes as text. If either flag is "true" in any case and the user is online,
    ''' the result is "200" when User.licenseID is 0, otherwise "0". With neither flag and online,
    ''' it is "403", and offline is always "201". For example, subscription "True", online, licence
    ''' id 5 gives "0".
    ''' </summary>
    Private Function _songStatus(ByVal subscription As String, Optional ByVal albumSubscription As String = "false") As Object
        ' A Nothing subscription makes ToLower throw, and the calling method's Catch handles it.
        If subscription.ToLower() = "true" Or albumSubscription.ToLower = "true" Then
            If User.OnlineMode() Then
                If User.licenseID = 0 Then
                    Return "200"
                Else
                    Return "0"
                End If
            Else
                Return "201"
            End If
        Else
            If User.OnlineMode() Then
                Return "403"
            Else
                Return "201"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns at once. The import runs on a new lowest-priority thread, which by default is a
    ''' foreground thread, while the busy flag keeps overlapping runs out.
    ''' </summary>
    Public Overrides Sub DataImport()
        Dim th As New System.Threading.Thread(AddressOf _ImportIzyManData)
        th.Priority = Threading.ThreadPriority.Lowest
        th.Start()
    End Sub
End Class
