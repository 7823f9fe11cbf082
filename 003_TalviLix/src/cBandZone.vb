' Exposes a remote music catalogue as virtual media source number 5. Every catalogue id it hands
' out is prefixed with "5-", and incoming ids have that prefix stripped before they go into the
' remote queries. The constructor settles a local storage folder and its row in the storage table,
' and DWLdataInfo later reports them for downloads. Catalogue sends each requested part to a
' private fetcher that downloads one remote XML document and reshapes it into the player's album,
' track and interpreter elements. Search does the same for search results and also sends them
' through the request.
Imports System.Data.SQLite

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cBandZone : Inherits cMediaVirtual
    Dim _parent As cMedia
    ''' <summary>
    ''' Folder where downloaded tracks are stored. It is reported in the storage block of every
    ''' DWLdataInfo result.
    ''' </summary>
    Dim _rootMusicPath As String
    ''' <summary>
    ''' Key of this source's row in the storage table. It is kept as a string because it is
    ''' concatenated straight into SQL text.
    ''' </summary>
    Dim _rootMusicStorageID As String
    ''' <summary>
    ''' Resolves the storage row and folder before any download can be described. A folder that
    ''' cannot be created, or a relocation prompt that yields an empty path, stops the whole process
    ''' through End. Any other exception is only logged, which can leave the fields partly set.
    ''' </summary>
    Sub New(ByVal parent As cMedia)
        _parent = parent

        Try
            ' The value "0" is treated as "no storage row yet". Storage id 3 is then claimed and
            ' saved in the local settings, so later runs skip the INSERT.
            _rootMusicStorageID = Media.local("bandzone-storage-id", , True)
            If _rootMusicStorageID = "0" Then
                _rootMusicStorageID = "3"
                Media.local("bandzone-storage-id", , True) = _rootMusicStorageID
                ' The new row starts with an empty path, which the empty-path branch below fills
                ' in on this same run.
                SQL.SQLexecute(Nothing, "INSERT INTO storage (id, path) VALUES (" & _rootMusicStorageID & ", '');", True)
            End If

            ' The result is indexed by the column name, so a missing row fails here and lands in
            ' the outer Catch.
            _rootMusicPath = SQL.SQLoneRow(SQL.NewSQLconnection, "SELECT path FROM storage WHERE id=" & _rootMusicStorageID, True)("path")

            ' First run: a default folder under the user's Music folder is created and saved.
            ' CreateDirectory errors are ignored because the Exists check right after decides the
            ' outcome.
            If _rootMusicPath = "" Then
                _rootMusicPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic) & "\izyPlayer\BandZone\"
                Try
                    System.IO.Directory.CreateDirectory(_rootMusicPath)
                Catch ex As Exception
                End Try
                If System.IO.Directory.Exists(_rootMusicPath) = True Then
                    ' Single quotes are doubled so that a path such as O'Brien stays inside the
                    ' SQL string literal.
                    SQL.SQLexecute(Nothing, "UPDATE storage SET path='" & Replace(_rootMusicPath, "'", "''") & "' WHERE id='" & _rootMusicStorageID & "'", True)
                Else
                    MsgBox(_rootMusicPath, MsgBoxStyle.Critical)
                    End
                End If
            End If

            ' A saved folder that no longer exists is treated as moved, and the user is asked to
            ' pick a new one.
            If System.IO.Directory.Exists(_rootMusicPath) = False Then
                Dim oldRoot As String = _rootMusicPath
                _rootMusicPath = DialogSelectDirectory("Adresář pro ukládání hudby stažené z Bandzone.cz byl pravděpodobně přesunut. Vyberte jeho nové umístění:", Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
                ' The chosen path is written before it is checked, so an empty result is stored in
                ' the table before the process ends.
                SQL.SQLexecute(Nothing, "UPDATE storage SET path='" & Replace(_rootMusicPath, "'", "''") & "' WHERE id='" & _rootMusicStorageID & "'", True)
                If _rootMusicPath = "" Then
                    MsgBox("Music storage error:" & vbCrLf & oldRoot, MsgBoxStyle.Critical)
                    End
                End If
            End If
        Catch ex As Exception
            Log.Add("cSylaza.New", ex.Message, cLog.msgType.critical)
        End Try

    End Sub

    Public Overrides Sub DataImport()
    End Sub

    Public Overrides ReadOnly Property db As Integer
        Get
            ' Source number 5. It matches the "5-" id prefix and the <db>5</db> values that
            ' DWLdataInfo emits.
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Builds one &lt;catalogue&gt; element from the parts listed in what. Because xml and
    ''' catalogueXml are the same element, each part is appended in the order what lists it. A
    ''' failure inside the loop is logged and still returns whatever was already added.
    ''' </summary>
    Public Overrides Function Catalogue(request As cRequest, type As String, id As String, what() As String) As XElement
        Dim xml As XElement
        Dim catalogueXml As XElement
        xml = <catalogue></catalogue>
        catalogueXml = xml
        Try
            ' Ids arrive prefixed. For example, "5-77" becomes "77" before it reaches the remote
            ' queries.
            If id.Substring(0, 2) = "5-" Then id = id.Substring(2)
            ' Only an interpreter request knows the band id up front. For album requests, xId
            ' stays empty until the "album" part fills it in.
            Dim xId As String = IIf(type = "interpreter", id, "")

            Dim connection As SQLiteConnection = SQL.NewSQLconnection

            ' Order in what matters. For type "album", what = {"album", "albums"} first fetches
            ' album 77 and takes its interpreter id, so "albums" can then list that band. With the
            ' reverse order, "albums" finds xId empty and returns early, dropping every later
            ' part.
            For Each w In what
                Select Case True
                    Case w = "albums"
                        If xId = "" Then Return xml
                        Dim albumTotal As String = 0
                        ' albumTotal receives the band's total album count by reference. For an
                        ' album request, the requested album is passed so that it heads the list.
                        catalogueXml.Add(New XElement("albums", _AlbumsByInterpreter(xId, albumTotal, request, IIf(type = "album", id, ""))))
                        xml.Element("albums").Add(New XElement("total", albumTotal))
                    Case w = "interpreter"
                        If xId = "" Then Return xml
                        catalogueXml.Add(_Interpreter(xId, request))
                    Case type = "album" And w = "tracks"
                        catalogueXml.Add(New XElement("tracks", _TracksByAlbum(id, request)))
                    Case type = "album" And w = "album"
                        catalogueXml.Add(_Album(id, request))
                        ' Reads the "5-…" interpreter id just added by _Album and drops the
                        ' two-character prefix for the following parts. If _Album returned
                        ' Nothing, this throws and the outer Catch ends the loop.
                        xId = catalogueXml.Elements("album").Elements("interpreter").Elements("id").Value.Substring(2)
                    Case type = "interpreter" And w = "interpreters"
                        Try
                            Dim urlParams As String()
                            Dim xmlData As XElement

                            Dim url As String = GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("url").Elements("interpreters").Value
                            ' Sends the prefixed band id, the request's name without diacritics
                            ' and the session hash as arguments for the configured interpreters
                            ' URL.
                            urlParams = {"5-" & xId, Media.local.RemoveDiacritics(request.xml.Elements("name").Value), User.sessionHash}
                            xmlData = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("interpreters").Value, _
                                                                       True, _
                                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("catalogue").Value, _
                                                                       request, 2))

                            ' Related interpreters are added only when the response reports status
                            ' 200. Other statuses leave the part out without logging.
                            If xmlData.Elements("status").Value = "200" Then
                                catalogueXml.Add(New XElement("interpreters", xmlData.Element("interpreters").Elements))
                            End If
                        Catch ex As Exception
                            Log.Add("BandZone.Catalogue", ex.Message, cLog.msgType.critical)
                        End Try
                End Select
            Next
        Catch ex As Exception
            Log.Add("BandZone.Catalogue", ex.Message, cLog.msgType.critical)
        End Try
        Return xml
    End Function

    ''' <summary>
    ''' Fetches one band record and reduces it to a prefixed id and a name. Any failure is logged
    ''' and returns Nothing, which the XElement.Add in Catalogue ignores.
    ''' </summary>
    Private Function _Interpreter(ByVal InterpreterID As String, request As cRequest) As XElement
        Try
            Dim urlParams As String()
            Dim xmlData As XElement

            Dim url As String = "http://203.0.113.10/api.php?action=bandzone&type=band&id={1}"
            urlParams = {InterpreterID}
            xmlData = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("catalogue").Value, _
                                                       True, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("catalogue").Value, _
                                                       request, 2))

            Dim interpreterXml As XElement
            ' The id is rebuilt from the argument rather than from the response, so it keeps the
            ' caller's value even if the remote id differs.
            interpreterXml = <interpreter>
                                 <id>5-<%= InterpreterID %></id>
                                 <name><%= xmlData.Elements("band").Elements("name").Value %></name>
                             </interpreter>
            Return interpreterXml
        Catch ex As Exception
            Log.Add("cSylaza._Interpreter", ex.Message, cLog.msgType.information)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one page of a band's albums plus, through total, the band's full album count. The
    ''' page size comes from the albums limit setting, and offset counts pages, not items. When
    ''' firstAlbumID is given on page 0, that album is moved to the front even if it lies beyond the
    ''' page.
    ''' </summary>
    Private Function _AlbumsByInterpreter(ByVal InterpreterID As String, ByRef total As Integer, request As cRequest, Optional ByVal firstAlbumID As String = "", Optional ByVal offset As Integer = 0) As XElement
        Try
            Dim urlParams As String()
            Dim xmlData As XElement

            Dim url As String = "http://203.0.113.10/api.php?action=bandzone&type=band&id={1}&albumid={2}"
            urlParams = {InterpreterID, firstAlbumID}
            xmlData = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("catalogue").Value, _
                                                       True, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("catalogue").Value, _
                                                       request, 2))

            Dim xmlAlbums As XElement = <data array="1"></data>

            Dim index As Integer = 0
            Dim limit As Integer = GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("limit").Elements("albums").Value
            ' A requested album can only be located while the list is walked from the start, so
            ' later pages ignore it.
            If offset > 0 Then firstAlbumID = ""  '--> prohledávání indexu je možné jen pokud je prohledán od začátku, pokud je zadané firstAlbumID chceme vždy od 0
            Dim firstAlbum As Boolean
            If firstAlbumID = "" Then firstAlbum = True '--> pokud není zadané firstAlbumID je ok jakýkoliv
            ' total counts every album of the band, not just those returned, and the caller uses
            ' it for paging.
            total = xmlData.Elements("band").Elements("albums").Count
            ' A page that starts beyond the last album yields an empty <data array="1"> element.
            ' For example, total 10, limit 4, offset 3 gives start 12 and no items.
            If total >= (offset * limit) Then
                Dim start As Integer = (offset * limit)
                ' Normal page end. With total 10 and limit 4, offset 0 covers 0..3 and offset 2
                ' covers 8..9.
                Dim stop_ As Integer = IIf(total >= (start + limit), (start + limit), total)
                ' While the requested album is still unfound, the scan may run to the last album
                ' so that album can be reached.
                If firstAlbum = False Then stop_ = total
                For i As Integer = start To stop_ - 1
                    Dim xmlAlbum As XElement = xmlData.Elements("band").Elements("albums").ElementAt(i)
                    Dim albumXml As XElement
                    ' An item is kept if the page still has room or if it is the requested album.
                    ' Example: limit 4 with the requested album at position 6 keeps positions
                    ' 0..3, skips 4 and 5, and then adds position 6.
                    If (index < limit) Or ((firstAlbum = False) AndAlso (firstAlbumID = xmlAlbum.Elements("id").Value)) Then
                        albumXml = <album>
                                   <id>5-<%= xmlAlbum.Elements("id").Value %></id>
                                   <name><%= xmlAlbum.Elements("name").Value %></name>
                                   <count><%= xmlAlbum.Elements("count").Value %></count>
                                   <duration></duration>
                                   <year></year>
                                   <status><%= IIf(xmlAlbum.Elements("download").Value = "0", "403", "0") %></status>
                                   <interpreter>
                                       <id>5-<%= InterpreterID %></id>
                                       <name><%= xmlData.Elements("band").Elements("name").Value %></name>
                                   </interpreter>
                                   <cover><%= xmlAlbum.Elements("image").Value %></cover>
                               </album>
                        ' The requested album is put first and marked found. Example: at position
                        ' 2 it lands ahead of 0 and 1, and position 3 still fills the fourth slot.
                        If (firstAlbum = False) AndAlso (firstAlbumID = xmlAlbum.Elements("id").Value) Then
                            ' The element is copied because albumXml is rebuilt for each item.
                            xmlAlbums.AddFirst(New XElement(albumXml))
                            firstAlbum = True
                        Else
                            xmlAlbums.Add(New XElement(albumXml))
                        End If

                    End If
                    index += 1
                    ' The loop stops once the page is full and the requested album, if any, has
                    ' been found. In the position-6 example it stops after index reaches 7, giving
                    ' five albums.
                    If (index >= limit) AndAlso (firstAlbum = True) Then Exit For

                Next
            End If
            Return xmlAlbums
        Catch ex As Exception
            Log.Add("BandZone._AlbumsByInterpreter", ex.Message, cLog.msgType.information)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs a remote search and returns, and also sends, a &lt;search&gt; element. It holds one
    ''' child per entry in what, each with a &lt;data array="1"&gt; list and a &lt;total&gt;.
    ''' </summary>
    Public Overrides Function Search(request As cRequest, query As String, what() As String, Optional offset As Integer = 0, Optional shortCount As Boolean = True) As XElement
        ' Items per page. offset counts pages, so shortCount with offset 2 asks the remote side
        ' for 3 items starting at item 6.
        Dim limit As Integer = IIf(shortCount, 3, 4)
        Dim searchXML As XElement
        searchXML = <search></search>
        Try

            Dim searchResult As XElement
            searchResult = Nothing
            Log.Add("BandZone.Search", request.xml.Elements("query").Value & " - start", cLog.msgType.information)
            Dim url As String = "http://203.0.113.10/api.php?action=bandzonesearch&query={1}&limit={2}&offset={3}"
            Dim urlParams As String() = {query, limit, (offset * limit)}
            searchResult = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                          GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("search").Value, _
                                                          True, _
                                                          GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("search").Value, _
                                                          request, 2))
            Log.Add("BandZone.Search", request.xml.Elements("query").Value & " - stop", cLog.msgType.information)
            Try
                ' The search result has no separate interpreter section. A copy of the album nodes
                ' is used as one, which is why the interpreters case reads each item's
                ' <interpreter> child. A failure here is silently ignored and only leaves
                ' interpreters without data.
                searchResult.Element("bandzonesearch").Add(New XElement("interpreters", searchResult.Element("bandzonesearch").Element("albums").Nodes))
                searchResult.Element("bandzonesearch").Element("interpreters").Add(New XAttribute("total", searchResult.Elements("bandzonesearch").Elements("albums").@total))
            Catch ex As Exception

            End Try
            ' Every requested name gets an element and an empty data list, including unsupported
            ' names, which then skip filling.
            For Each w In what
                searchXML.Add(New XElement(w))
                searchXML.Element(w).Add(New XElement("data", New XAttribute("array", "1")))
                Try
                    If Not (w = "albums" Or w = "tracks" Or w = "interpreters") Then Continue For
                    ' The total comes from the remote section's total attribute. If that section
                    ' is missing, the exception is logged, and this name keeps only its empty data
                    ' list while the other names are still processed.
                    searchXML.Element(w).Add(New XElement("total", searchResult.Element("bandzonesearch").Element(w).@total))
                    For Each xmlW In searchResult.Element("bandzonesearch").Element(w).Elements
                        Dim xmlItem As XElement = <null/>
                        Select Case True
                            ' Interpreter items come from album entries, so one band can appear
                            ' once per matching album.
                            Case w = "interpreters"
                                xmlItem = <interpreter>
                                              <id>5-<%= xmlW.Elements("interpreter").Elements("id").Value %></id>
                                              <name><%= xmlW.Elements("interpreter").Elements("name").Value %></name>
                                          </interpreter>

                            Case w = "albums"
                                ' Search results carry no duration, track count or year, so zeros
                                ' are filled in. A download flag of "0" maps to status "403", and
                                ' anything else maps to "0".
                                xmlItem = <album>
                                              <id>5-<%= xmlW.Elements("id").Value %></id>
                                              <name><%= xmlW.Elements("name").Value %></name>
                                              <duration>0</duration>
                                              <count>0</count>
                                              <year>0</year>
                                              <status><%= IIf(xmlW.Elements("download").Value = "0", "403", "0") %></status>
                                              <interpreter>
                                                  <id>5-<%= xmlW.Elements("interpreter").Elements("id").Value %></id>
                                                  <name><%= xmlW.Elements("interpreter").Elements("name").Value %></name>
                                              </interpreter>
                                              <cover><%= xmlW.Elements("image").Value %></cover>
                                          </album>

                            Case w = "tracks"
                                xmlItem = <track>
                                              <id>5-<%= xmlW.Elements("id").Value %></id>
                                              <name><%= xmlW.Elements("name").Value %></name>
                                              <duration><%= xmlW.Elements("length").Value %></duration>
                                              <status><%= IIf(xmlW.Elements("download").Value = "0", "403", "0") %></status>
                                              <album>
                                                  <id>5-<%= xmlW.Elements("album").Elements("id").Value %></id>
                                                  <name><%= xmlW.Elements("album").Elements("name").Value %></name>
                                              </album>
                                              <interpreter>
                                                  <id>5-<%= xmlW.Elements("interpreter").Elements("id").Value %></id>
                                                  <name><%= xmlW.Elements("interpreter").Elements("name").Value %></name>
                                              </interpreter>
                                          </track>
                        End Select
                        searchXML.Element(w).Element("data").Add(xmlItem)
                    Next
                Catch ex As Exception
                    Log.Add("BandZone.Search.what", ex.Message, cLog.msgType.exception)
                End Try

            Next
            ' Results are pushed to the requester here as well as returned, including when some
            ' sections failed.
            request.Send(searchXML, True)
        Catch ex As Exception
            Log.Add("BandZone.Search", ex.Message, cLog.msgType.exception)
        End Try
        Return searchXML
    End Function

    ''' <summary>
    ''' Lists an album's tracks. Each &lt;tracks&gt; element of the response is one track. Durations
    ''' are not known and are reported as 0:00, and every track takes the album's interpreter.
    ''' Failure returns Nothing.
    ''' </summary>
    Private Function _TracksByAlbum(ByVal AlbumID As String, request As cRequest) As XElement
        Try
            Dim urlParams As String()
            Dim xmlData As XElement

            Dim url As String = "http://203.0.113.10/api.php?action=bandzone&type=album&id={1}"
            urlParams = {AlbumID}
            xmlData = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("catalogue").Value, _
                                                       True, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("catalogue").Value, _
                                                       request, 2))

            Dim xml As XElement
            Dim xmlTracks As XElement = <data array="1"></data>

            For Each xmlTrack In xmlData.Elements("album").Elements("tracks")
                ' rank carries the remote order value, and status uses the same "0" to "403"
                ' download mapping as the other builders.
                xml = <track>
                          <id>5-<%= xmlTrack.Elements("id").Value %></id>
                          <name><%= xmlTrack.Elements("name").Value %></name>
                          <duration>0:00</duration>
                          <rank><%= xmlTrack.Elements("order").Value %></rank>
                          <status><%= IIf(xmlTrack.Elements("download").Value = "0", "403", "0") %></status>
                          <interpreter>
                              <id>5-<%= xmlData.Elements("album").Elements("interpreter").Elements("id").Value %></id>
                              <name><%= xmlData.Elements("album").Elements("interpreter").Elements("name").Value %></name>
                          </interpreter>
                      </track>
                xmlTracks.Add(New XElement(xml))
            Next

            Return xmlTracks
        Catch ex As Exception
            Log.Add("BandZone._TracksByAlbum", ex.Message, cLog.msgType.information)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Describes one album. Its count is the number of &lt;tracks&gt; elements in the response, and
    ''' its status is always "0" here, unlike the album lists. Failure returns Nothing.
    ''' </summary>
    Private Function _Album(ByVal AlbumID As String, request As cRequest) As XElement
        Try
            Dim urlParams As String()
            Dim xmlData As XElement

            Dim url As String = "http://203.0.113.10/api.php?action=bandzone&type=album&id={1}"
            urlParams = {AlbumID}
            xmlData = XElement.Parse(Http.GetContent(UrlArgs(url, urlParams), _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("catalogue").Value, _
                                                       True, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("catalogue").Value, _
                                                       request, 2))

            Dim xml As XElement = <album>
                                      <id>5-<%= xmlData.Elements("album").Elements("id").Value %></id>
                                      <name><%= xmlData.Elements("album").Elements("name").Value %></name>
                                      <count><%= xmlData.Elements("album").Elements("tracks").Count %></count>
                                      <duration><%= Media.local.DurationString(0) %></duration>
                                      <year></year>
                                      <status>0</status>
                                      <interpreter>
                                          <id>5-<%= xmlData.Elements("album").Elements("interpreter").Elements("id").Value %></id>
                                          <name><%= xmlData.Elements("album").Elements("interpreter").Elements("name").Value %></name>
                                      </interpreter>
                                      <cover><%= xmlData.Elements("album").Elements("image").Value %></cover>
                                  </album>
            Return xml
        Catch ex As Exception
            Log.Add("BandZone._Album", ex.Message, cLog.msgType.information)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the download description of one track: song, interpreter and album, plus this
    ''' source's storage row and folder. The id must already be unprefixed. Unlike the other
    ''' fetchers, any failure is rethrown with the id attached.
    ''' </summary>
    Public Overrides Function DWLdataInfo(DataID As String, Optional XMLdbData As XElement = Nothing) As XElement
        Dim urlParams As String()
        Dim xml As XElement
        Dim xmlData As XElement
        Try
            Dim path As String = ""
            Dim downloadsFolder As String = ""
            Dim remoteURL As String
            Dim errorStatus As Integer = 0

            ' DataID may carry a local file as "id|path". For "123|C:\a.mp3", IndexOf gives 3, so
            ' Mid from position 5 (1-based) yields "C:\a.mp3" and Left gives "123".
            If DataID.IndexOf("|") > -1 Then
                path = Mid(DataID, DataID.IndexOf("|") + 2)
                DataID = Left(DataID, DataID.IndexOf("|"))
                ' A path that does not exist is dropped, so status and path then describe a track
                ' that is not yet downloaded.
                If IO.File.Exists(path) = False Then path = ""
            End If
            Dim url As String = "http://203.0.113.10/api.php?action=bandzone&type=track&id={1}"
            urlParams = {DataID}
            remoteURL = UrlArgs(url, urlParams)
            ' No request is passed here, and the timeout uses the dwldatainfo setting instead of
            ' the catalogue one.
            xmlData = XElement.Parse(Http.GetContent(remoteURL, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("cache").Elements("catalogue").Value, _
                                                       True, _
                                                       GlobalSettings.Elements("catalogue").Elements("sylaza").Elements("timeout").Elements("dwldatainfo").Value, _
                                                       Nothing, 2))

            ' The remote path is built from the id returned by the response. status is "1" only
            ' when the local file exists.
            xml = <data>
                      <song>
                          <db>5</db>
                          <id>5-<%= xmlData.Elements("track").Elements("id").Value %></id>
                          <name><%= xmlData.Elements("track").Elements("name").Value %></name>
                          <status><%= IIf(IO.File.Exists(path), "1", "0") %></status>
                          <path><%= path %></path>
                          <track><%= xmlData.Elements("track").Elements("order").Value %></track>
                          <duration>0</duration>
                          <remotepath><%= "http://203.0.113.10/download.php?action=bandzone&id=" & xmlData.Elements("track").Elements("id").Value %></remotepath>
                          <contentid></contentid>
                          <storage>
                              <id><%= _rootMusicStorageID %></id>
                              <path><%= _rootMusicPath %></path>
                          </storage>
                      </song>
                      <interpreter>
                          <db>5</db>
                          <id>5-<%= xmlData.Elements("track").Elements("interpreter").Elements("id").Value %></id>
                          <name><%= xmlData.Elements("track").Elements("interpreter").Elements("name").Value %></name>
                      </interpreter>
                      <album>
                          <db>5</db>
                          <id>5-<%= xmlData.Elements("track").Elements("album").Elements("id").Value %></id>
                          <name><%= xmlData.Elements("track").Elements("album").Elements("name").Value %></name>
                          <cover><%= xmlData.Elements("track").Elements("album").Elements("image").Value %></cover>
                          <year>0</year>
                          <trackcount>0</trackcount>
                          <duration>0</duration>
                          <interpreter>
                              <db>5</db>
                              <id>5-<%= xmlData.Elements("track").Elements("interpreter").Elements("id").Value %></id>
                              <name><%= xmlData.Elements("track").Elements("interpreter").Elements("name").Value %></name>
                          </interpreter>
                      </album>
                  </data>
        Catch ex As Exception
            Throw New Exception("BandZone.DWLdataInfo( " & DataID & ", " & ex.Message & " )")
        End Try
        Return xml
    End Function
    ''' <summary>
    ''' Public entry that strips the "5-" prefix before delegating, so it returns Nothing on failure
    ''' just as the private fetcher does.
    ''' </summary>
    Public Overrides Function TracksByAlbum(AlbumID As String, request As cRequest) As XElement
        If AlbumID.Substring(0, 2) = "5-" Then AlbumID = AlbumID.Substring(2)
        Return _TracksByAlbum(AlbumID, request)
    End Function

    ''' <summary>
    ''' Offers two types, keyed "albums" and "tracks". Interpreters are searchable but not offered.
    ''' </summary>
    Public Overrides Function GetAvailableTypes() As Collection
        GetAvailableTypes = New Collection
        GetAvailableTypes.Add("BandZone.cz alba", "albums")
        GetAvailableTypes.Add("BandZone.cz skladby", "tracks")
    End Function
    ''' <summary>
    ''' Nothing needs unlocking for this source, so every item is reported unlocked.
    ''' </summary>
    Public Overrides Function UnlockData(data As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Download URLs are used as given.
    ''' </summary>
    Public Overrides Function GetAdjustRemoteURL(path As String) As String
        Return path
    End Function

    ''' <summary>
    ''' Returns the download URL for a track. It first fetches the track description, so an unknown
    ''' id or a failed fetch yields an empty string instead of a URL.
    ''' </summary>
    Public Overrides Function SampleDataUrl(DataID As String, request As TalviLix.cRequest, Optional ByRef xml As System.Xml.Linq.XElement = Nothing) As String
        Try
            If DataID.Substring(0, 2) = "5-" Then DataID = DataID.Substring(2)
            Dim dwldata As XElement = DWLdataInfo(DataID)
            ' The description is handed back only when the caller passed an element. A copy is
            ' made because xml is ByRef.
            If xml IsNot Nothing Then
                xml = New XElement(dwldata)
            End If
            ' The URL uses the unprefixed id, in the same form DWLdataInfo puts in remotepath.
            Return "http://203.0.113.10/download.php?action=bandzone&id=" & DataID
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
