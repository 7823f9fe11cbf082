' Stand-in (stub) for the application server at http://203.0.113.10/: api.php?action=... and
' download.php. Sessions, sign-in of the users in catalogue.xml (subscription logins are always
' refused), what the player sends (played songs, ratings, playlists, unsorted lists, logs) kept in
' memory and sent back where asked, the catalogue answers and BandZone.
Module AppServer

    Private ReadOnly _lock As New Object
    Private _sessions As New Dictionary(Of String, Integer)
    Private _played As New List(Of XElement)
    Private _unsorted As New List(Of XElement)
    Private _logs As New List(Of XElement)
    Private _scores As New Dictionary(Of String, XElement)
    Private _playlists As New Dictionary(Of Integer, XElement)
    Private _nextPlaylist As Integer = 100

    Private Function Status(ByVal code As String, ByVal ParamArray content() As Object) As XElement
        Return New XElement("root", New XElement("status", New XElement("code", code)), content)
    End Function

#Region "Catalogue data"
    Public Function ShopInterpreter(ByVal id As String) As XElement
        Return Db.<shop>.<interpreter>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    Public Function ShopAlbum(ByVal id As String) As XElement
        Return Db.<shop>.<interpreter>.<album>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    Public Function ShopTrack(ByVal id As String) As XElement
        Return Db.<shop>.<interpreter>.<album>.<track>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    Public Function Band(ByVal id As String) As XElement
        Return Db.<bandzone>.<band>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    Public Function BzAlbum(ByVal id As String) As XElement
        Return Db.<bandzone>.<band>.<album>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    Public Function BzTrack(ByVal id As String) As XElement
        Return Db.<bandzone>.<band>.<album>.<track>.FirstOrDefault(Function(x) x.@id = id)
    End Function
    ''' <summary>
    ''' "true" when the track or its album is in the subscription.
    ''' </summary>
    Public Function Subscription(ByVal track As XElement) As String
        Return If(track.@subscription = "true" OrElse track.Parent.@subscription = "true", "true", "false")
    End Function
    Public Function AlbumLength(ByVal album As XElement) As Integer
        Return album.<track>.Sum(Function(t) Seconds(t.@length))
    End Function
    ''' <summary>
    ''' Interpreter (shop, "1-") or band (BandZone, "5-") of a prefixed id.
    ''' </summary>
    Private Function Artist(ByVal id As String) As XElement
        If id.StartsWith("1-") Then Return ShopInterpreter(id.Substring(2))
        If id.StartsWith("5-") Then Return Band(id.Substring(2))
        Return Nothing
    End Function
    Private Function Prefix(ByVal artistElement As XElement) As String
        Return If(artistElement.Name = "band", "5-", "1-")
    End Function
#End Region

    Public Function Api(ByVal q As Dictionary(Of String, String)) As XElement
        Dim data As XElement = If(Arg(q, "data") = "", New XElement("data"), XElement.Parse(Arg(q, "data")))
        Dim user As Integer = CInt(Val(Arg(q, "user")))
        Dim id As String = Arg(q, "id")

        SyncLock _lock
            Select Case Arg(q, "action")
                Case "init"
                    Dim hash As String = Guid.NewGuid.ToString("N")
                    _sessions(hash) = 0
                    Return Status("0", New XElement("hash", hash),
                                  <components><%= From c In Db.<components>.<component> Select <component><name><%= c.@name %></name><version><%= c.@version %></version></component> %></components>)

                Case "ping"
                    Return Status("0")

                Case "login"
                    If data.<type>.Value <> "user" Then Return Status("2", <message>Předplatné nelze aktivovat.</message>)
                    Dim u As XElement = Db.<users>.<user>.FirstOrDefault(Function(x) x.@name = data.<username>.Value AndAlso x.@password = data.<password>.Value)
                    If u Is Nothing Then Return Status("1", <message>Chybné jméno nebo heslo.</message>)
                    _sessions(Arg(q, "hash")) = CInt(u.@id)
                    Return Status("0", <user><id><%= u.@id %></id><name><%= u.@name %></name></user>)

                Case "logout"
                    If data.<type>.Value = "user" Then _sessions(Arg(q, "hash")) = 0
                    Return Status("0")

                Case "registration"
                    Dim name As String = data.<username>.Value
                    If name = "" Then Return Status("2", <message>Zadejte jméno.</message>)
                    If Db.<users>.<user>.Any(Function(x) Norm(x.@name) = Norm(name)) Then Return Status("1", <message>Jméno je obsazené.</message>)
                    Return Status("0", <message>Jméno je volné.</message>)

                Case "log"
                    _logs.Add(<log user=<%= user %>><type><%= data.<type>.Value %></type><value><%= data.<value>.Value %></value></log>)
                    Return Status("0")

                Case "played"
                    For Each entry As String In data.<played>.Value.Split("|"c)
                        If entry <> "" Then _played.Add(<played user=<%= user %>><%= entry %></played>)
                    Next
                    Return Status("0")

                Case "score"
                    Return Score(data, user)

                Case "unsorted"
                    For Each item As XElement In data.Elements
                        _unsorted.Add(New XElement(item))
                    Next
                    Return Status("0")

                Case "stations"
                    Dim list As List(Of XElement) = Db.<stations>.<station>.Where(Function(s) Matches(s.@name, data.<query>.Value)).ToList
                    Return Status("0", <data><%= From s In list.Skip(CInt(Val(data.<offset>.Value)) * 10).Take(10)
                                                 Select <station><id><%= s.@id %></id><name><%= s.@name %></name><cover><%= s.@cover %></cover></station> %></data>,
                                  <total><%= list.Count %></total>)

                Case "playlists"
                    Dim list As List(Of XElement) = _playlists.Values.Where(Function(p) p.@public <> "0" AndAlso Matches(p.@name, data.<query>.Value)).ToList
                    Return Status("0", <data><%= From p In list.Skip(CInt(Val(data.<offset>.Value)) * 10).Take(10)
                                                 Select <playlist>
                                                            <id><%= p.@id %></id>
                                                            <synchid><%= p.@id %></synchid>
                                                            <name><%= p.@name %></name>
                                                            <count><%= p.@count %></count>
                                                            <duration><%= p.@duration %></duration>
                                                            <username><%= UserName(p.@user) %></username>
                                                        </playlist> %></data>,
                                  <total><%= list.Count %></total>)

                Case "playlist"
                    Return Playlist(data, user)

                Case "izyplaylist"
                    Dim pls As String = Arg(q, "playlist")
                    Dim songs As String = Db.<playlists>.<special>.Where(Function(s) s.@id = pls).Select(Function(s) s.Value).FirstOrDefault
                    If pls.StartsWith("playlist") AndAlso _playlists.ContainsKey(CInt(Val(pls.Substring(8)))) Then songs = _playlists(CInt(Val(pls.Substring(8)))).@songs
                    Return Status(If(songs Is Nothing, "1", "0"), <playlist><%= songs %></playlist>)

                Case "similars"
                    Dim a As XElement = Artist(id)
                    If a Is Nothing Then Return <root><status>404</status></root>
                    Return <root><status>200</status><interpreters><%= From s In a.@similar.Split(","c) Let x = Artist(Prefix(a) & s) Where x IsNot Nothing
                                                                       Select <interpreter><id><%= Prefix(x) & x.@id %></id><name><%= x.@name %></name></interpreter> %></interpreters></root>

                Case "toptracks"
                    Dim a As XElement = ShopInterpreter(id)
                    If a Is Nothing Then Return Status("1")
                    Dim rank As Integer = 0
                    Return <root><catalogue><toptracks><data><%= From t In a.<album>.<track> Order By -_played.LongCount(Function(p) p.Value.StartsWith("1:" & t.@id & ":"))
                                                                  Select <track>
                                                                             <id>1-<%= t.@id %></id>
                                                                             <name><%= t.@name %></name>
                                                                             <duration><%= Seconds(t.@length) %></duration>
                                                                             <rank><%= t.ElementsBeforeSelf.Count + 1 %></rank>
                                                                             <status><%= Subscription(t) %></status>
                                                                             <album><id>1-<%= t.Parent.@id %></id><name><%= t.Parent.@name %></name></album>
                                                                         </track> %></data></toptracks></catalogue></root>

                Case "izyradio"
                    Dim similars As Boolean = id.StartsWith("s")
                    If similars Then id = id.Substring(1)
                    Dim artists As New List(Of XElement)
                    If id.StartsWith("2-") Then
                        artists.AddRange(Db.<shop>.<interpreter>.Concat(Db.<bandzone>.<band>).Where(Function(x) TxtID(x.@name) = id.Substring(2)))
                    ElseIf Artist(id) IsNot Nothing Then
                        artists.Add(Artist(id))
                    End If
                    If similars Then
                        For Each a As XElement In artists.ToList
                            artists.AddRange(a.@similar.Split(","c).Select(Function(s) Artist(Prefix(a) & s)).Where(Function(x) x IsNot Nothing))
                        Next
                    End If
                    Dim tracks As New List(Of String)
                    For Each a As XElement In artists
                        For Each t As XElement In a.<album>.<track>
                            If Prefix(a) = "1-" OrElse t.@download <> "0" Then tracks.Add(Prefix(a) & a.@id & ":" & Prefix(a) & t.Parent.@id & ":" & Prefix(a) & t.@id)
                        Next
                    Next
                    Return <root><izyradio>
                                     <name><%= If(artists.Count = 0, "", "Rádio " & artists(0).@name) %></name>
                                     <tracks><%= String.Join("|", tracks) %></tracks>
                                 </izyradio></root>

                Case "station"
                    Dim s As XElement = Db.<stations>.<station>.FirstOrDefault(Function(x) x.@id = id)
                    If s Is Nothing Then Return Status("1")
                    Return Status("0", <station>
                                           <id><%= s.@id %></id>
                                           <name><%= s.@name %></name>
                                           <hastrackinfo><%= If(s.@trackinfo = "", "0", "1") %></hastrackinfo>
                                           <trackinfo><%= s.@trackinfo %></trackinfo>
                                           <cover><%= s.@cover %></cover>
                                           <url><%= Db.@filehost %>/stream/<%= s.@id %>.mp3</url>
                                       </station>)

                Case "trackset"
                    Dim result As XElement = <root></root>
                    For Each tid As String In Arg(q, "trackset").Split("|"c)
                        Dim t As XElement = If(tid.StartsWith("1-"), ShopTrack(tid.Substring(2)), Nothing)
                        If t Is Nothing Then Continue For
                        Dim al As XElement = t.Parent, a As XElement = al.Parent
                        result.Add(<track>
                                       <id>1-<%= t.@id %></id>
                                       <name><%= t.@name %></name>
                                       <rank><%= t.ElementsBeforeSelf.Count + 1 %></rank>
                                       <duration><%= Seconds(t.@length) %></duration>
                                       <interpreter><id>1-<%= a.@id %></id><name><%= a.@name %></name></interpreter>
                                       <album>
                                           <id>1-<%= al.@id %></id>
                                           <name><%= al.@name %></name>
                                           <cover><%= al.@image %></cover>
                                           <year><%= al.@year %></year>
                                           <count><%= al.<track>.Count %></count>
                                           <duration><%= AlbumLength(al) %></duration>
                                           <interpreter><id>1-<%= a.@id %></id><name><%= a.@name %></name></interpreter>
                                       </album>
                                   </track>)
                    Next
                    Return result

                Case "catalogue"
                    Dim a As XElement = ShopInterpreter(id)
                    If a Is Nothing Then Return Status("1")
                    Return <root><interpreter>
                                     <id><%= a.@id %></id>
                                     <name><%= a.@name %></name>
                                     <albums><%= From al In a.<album> Select
                                                 <album subscription=<%= If(al.@subscription = "true", "true", "false") %>>
                                                     <id><%= al.@id %></id>
                                                     <name><%= al.@name %></name>
                                                     <count><%= al.<track>.Count %></count>
                                                     <duration><%= AlbumLength(al) %></duration>
                                                     <year><%= al.@year %></year>
                                                     <interpreter><name><%= a.@name %></name></interpreter>
                                                     <image><%= al.@image %></image>
                                                 </album> %></albums>
                                 </interpreter></root>

                Case "bandzone"
                    Return BandZone(Arg(q, "type"), id)

                Case "bandzonesearch"
                    Dim query As String = Arg(q, "query"), limit As Integer = CInt(Val(Arg(q, "limit"))), offset As Integer = CInt(Val(Arg(q, "offset")))
                    Dim albums As List(Of XElement) = Db.<bandzone>.<band>.<album>.Where(Function(al) Matches(al.@name, query) OrElse Matches(al.Parent.@name, query)).ToList
                    Dim tracks As List(Of XElement) = Db.<bandzone>.<band>.<album>.<track>.Where(Function(t) Matches(t.@name, query) OrElse Matches(t.Parent.Parent.@name, query)).ToList
                    Return <root><bandzonesearch>
                                     <albums total=<%= albums.Count %>><%= From al In albums.Skip(offset).Take(limit) Select
                                                                          <album>
                                                                              <id><%= al.@id %></id>
                                                                              <name><%= al.@name %></name>
                                                                              <download><%= If(al.@download = "0", "0", "1") %></download>
                                                                              <interpreter><id><%= al.Parent.@id %></id><name><%= al.Parent.@name %></name></interpreter>
                                                                              <image><%= al.@image %></image>
                                                                          </album> %></albums>
                                     <tracks total=<%= tracks.Count %>><%= From t In tracks.Skip(offset).Take(limit) Select
                                                                          <track>
                                                                              <id><%= t.@id %></id>
                                                                              <name><%= t.@name %></name>
                                                                              <length><%= t.@length %></length>
                                                                              <download><%= If(t.@download = "0", "0", "1") %></download>
                                                                              <album><id><%= t.Parent.@id %></id><name><%= t.Parent.@name %></name></album>
                                                                              <interpreter><id><%= t.Parent.Parent.@id %></id><name><%= t.Parent.Parent.@name %></name></interpreter>
                                                                          </track> %></tracks>
                                 </bandzonesearch></root>

                Case "state"
                    ' For tests: everything the player has sent so far.
                    Return Status("0", <sessions><%= From s In _sessions Select <session hash=<%= s.Key %> user=<%= s.Value %>/> %></sessions>,
                                  <played><%= _played %></played>, <unsorted><%= _unsorted %></unsorted>, <logs><%= _logs %></logs>,
                                  <scores><%= _scores.Values %></scores>, <playlists><%= _playlists.Values %></playlists>)

                Case Else
                    Return Status("1", <message>Neznámá akce</message>)
            End Select
        End SyncLock
    End Function

    Private Function UserName(ByVal id As String) As String
        Return Db.<users>.<user>.Where(Function(u) u.@id = id).Select(Function(u) u.@name).FirstOrDefault
    End Function

    ''' <summary>
    ''' Same text id as the player makes of an interpreter name for its own library ("2-" ids).
    ''' </summary>
    Private Function TxtID(ByVal name As String) As String
        Return Text.RegularExpressions.Regex.Replace(Norm(name).Trim, "[^0-9a-z]+", "-").Trim("-"c)
    End Function

    ''' <summary>
    ''' Keeps the ratings sent (song1:song2:minutes ago:rate:tags) and answers with this user's
    ''' other ratings changed in the last "updated" minutes (all for -1).
    ''' </summary>
    Private Function Score(ByVal data As XElement, ByVal user As Integer) As XElement
        Dim sent As New List(Of String)
        For Each entry As String In data.<score>.Value.Split("|"c)
            Dim p As String() = entry.Split(":"c)
            If p.Length < 5 Then Continue For
            Dim song As String = p(0) & "-" & p(1)
            sent.Add(song)
            _scores(user & "|" & song) = <score user=<%= user %> song=<%= song %> rate=<%= p(3) %> tags=<%= String.Join(":", p.Skip(4)) %>
                                             time=<%= Now.AddMinutes(-Val(p(2))).ToString("s") %>/>
        Next
        Dim updated As Double = Val(data.<updated>.Value)
        Dim back As IEnumerable(Of String) = From s In _scores.Values
                                             Where s.@user = user.ToString AndAlso Not sent.Contains(s.@song) AndAlso (updated < 0 OrElse (Now - Date.Parse(s.@time)).TotalMinutes <= updated)
                                             Select s.@song.Replace("-", ":") & ":" & CInt((Now - Date.Parse(s.@time)).TotalMinutes) & ":" & s.@rate & ":" & s.@tags
        Return Status("0", <score><%= String.Join("|", back) %></score>)
    End Function

    ''' <summary>
    ''' Shared playlists: synch out (playlist, playlistout), synch in (playlistin), playlistdelete
    ''' and playlistmirror. Song ids travel as "1:1000" from the player and go back as "1-1000".
    ''' </summary>
    Private Function Playlist(ByVal data As XElement, ByVal user As Integer) As XElement
        Dim responses As New XElement("responses")
        Dim items As IEnumerable(Of XElement) = If(data.Name = "data" OrElse data.Name = "root", data.Elements, {data})
        For Each e As XElement In items.ToList
            Dim gid As Integer = CInt(Val(e.<id>.Value))
            Dim p As XElement = If(_playlists.ContainsKey(gid), _playlists(gid), Nothing)
            Select Case e.Name.LocalName
                Case "playlist"
                    If p Is Nothing Then
                        gid = _nextPlaylist : _nextPlaylist += 1
                        p = <playlist id=<%= gid %> user=<%= user %> stamp="" songs=""/>
                        _playlists(gid) = p
                    End If
                    p.SetAttributeValue("name", e.<name>.Value)
                    p.SetAttributeValue("count", e.<count>.Value)
                    p.SetAttributeValue("duration", e.<duration>.Value)
                    p.SetAttributeValue("public", e.<public>.Value)
                    responses.Add(<response localid=<%= e.<localid>.Value %> stamp=<%= e.<stamp>.Value %>>
                                      <id><%= gid %></id>
                                      <synched><%= If(p.@stamp = e.<stamp>.Value, p.@stamp, "") %></synched>
                                  </response>)
                Case "playlistout"
                    If p Is Nothing Then
                        responses.Add(<response localid=<%= e.<localid>.Value %>><status><code>3</code></status></response>)
                    Else
                        p.SetAttributeValue("songs", e.<playlist>.Value.Replace(":", "-"))
                        p.SetAttributeValue("stamp", e.<stamp>.Value)
                        responses.Add(<response localid=<%= e.<localid>.Value %>><status><code>0</code></status></response>)
                    End If
                Case "playlistin"
                    If p Is Nothing Then
                        responses.Add(<response localid=<%= e.<localid>.Value %>><status><code>3</code></status></response>)
                    Else
                        responses.Add(<response localid=<%= e.<localid>.Value %>>
                                          <status><code>0</code></status>
                                          <changed><%= If(p.@stamp <> "" AndAlso p.@stamp <> e.<stamp>.Value, "1", "0") %></changed>
                                          <name><%= p.@name %></name>
                                          <count><%= p.@songs.Split("|"c).Count(Function(s) s <> "") %></count>
                                          <duration><%= p.@duration %></duration>
                                          <synched><%= p.@stamp %></synched>
                                          <playlist><%= p.@songs %></playlist>
                                      </response>)
                    End If
                Case "playlistdelete"
                    If p IsNot Nothing Then _playlists.Remove(gid)
                    responses.Add(<response localid=<%= e.<localid>.Value %>><status><code><%= If(p Is Nothing, "2", "0") %></code></status></response>)
                Case "playlistmirror"
                    If p IsNot Nothing Then p.SetAttributeValue("public", e.<public>.Value)
                    responses.Add(<response><status><code><%= If(p Is Nothing, "2", "0") %></code></status></response>)
            End Select
        Next
        Return Status("0", responses)
    End Function

    Private Function BandZone(ByVal type As String, ByVal id As String) As XElement
        Select Case type
            Case "band"
                Dim b As XElement = Band(id)
                If b Is Nothing Then Return Status("1")
                Return <root><band>
                                 <id><%= b.@id %></id>
                                 <name><%= b.@name %></name>
                                 <%= From al In b.<album> Select
                                     <albums>
                                         <id><%= al.@id %></id>
                                         <name><%= al.@name %></name>
                                         <count><%= al.<track>.Count %></count>
                                         <download><%= If(al.@download = "0", "0", "1") %></download>
                                         <image><%= al.@image %></image>
                                     </albums> %>
                             </band></root>
            Case "album"
                Dim al As XElement = BzAlbum(id)
                If al Is Nothing Then Return Status("1")
                Return <root><album>
                                 <id><%= al.@id %></id>
                                 <name><%= al.@name %></name>
                                 <image><%= al.@image %></image>
                                 <interpreter><id><%= al.Parent.@id %></id><name><%= al.Parent.@name %></name></interpreter>
                                 <%= From t In al.<track> Select
                                     <tracks>
                                         <id><%= t.@id %></id>
                                         <name><%= t.@name %></name>
                                         <order><%= t.@order %></order>
                                         <download><%= If(t.@download = "0", "0", "1") %></download>
                                     </tracks> %>
                             </album></root>
            Case "track"
                Dim t As XElement = BzTrack(id)
                If t Is Nothing Then Return Status("1")
                Return <root><track>
                                 <id><%= t.@id %></id>
                                 <name><%= t.@name %></name>
                                 <order><%= t.@order %></order>
                                 <interpreter><id><%= t.Parent.Parent.@id %></id><name><%= t.Parent.Parent.@name %></name></interpreter>
                                 <album><id><%= t.Parent.@id %></id><name><%= t.Parent.@name %></name><image><%= t.Parent.@image %></image></album>
                             </track></root>
        End Select
        Return Status("1")
    End Function

    ''' <summary>
    ''' download.php: BandZone tracks as MP3 and update components as zip files.
    ''' </summary>
    Public Function Download(ByVal q As Dictionary(Of String, String)) As Answer
        Select Case Arg(q, "action")
            Case "bandzone"
                Dim t As XElement = BzTrack(Arg(q, "id"))
                If t IsNot Nothing AndAlso t.@download <> "0" Then Return New Answer(Mp3(Seconds(t.@length), t.@name, t.Parent.Parent.@name, t.Parent.@name), "audio/mpeg")
            Case "components"
                Dim c As XElement = Db.<components>.<component>.FirstOrDefault(Function(x) x.@name = Arg(q, "component"))
                If c IsNot Nothing Then
                    Dim ms As New MemoryStream
                    Using zip As New Compression.ZipArchive(ms, Compression.ZipArchiveMode.Create, True)
                        For Each f As XElement In c.<file>
                            Using w As New StreamWriter(zip.CreateEntry(f.@name).Open())
                                w.Write(f.Value)
                            End Using
                        Next
                    End Using
                    Return New Answer(ms.ToArray, "application/zip")
                End If
                Return New Answer(Encoding.UTF8.GetBytes("<html><body><h1>" & SecurityElement(Arg(q, "component")) & "</h1><p>Stand-in page.</p></body></html>"), "text/html; charset=utf-8")
        End Select
        Dim notFound As New Answer("not found")
        notFound.Status = 404
        Return notFound
    End Function

End Module
