' Stand-in (stub) for the music shop's catalogue (https://www.musicshop.example: search, album,
' track, genre, interpreter, sample, the buytrack page), its file host (music files, samples,
' station streams, all silent MP3s made here) and the licence server
' (https://license.vendor.example, SOAP IssueLeafLicenses / IssueRootLicense), which always refuses.
Module Shop

    ''' <summary>
    ''' /jnp/cz/xml_katalog2/obchod/{kind}/{id}.xml and /jnp/cz/xml_katalog/obchod/ukazky/index.catalog?id=
    ''' </summary>
    Public Function Catalogue(ByVal path As String, ByVal q As Dictionary(Of String, String)) As Answer
        Dim segs As String() = path.Split("/"c)
        Dim kind As String = segs(segs.Length - 2)
        Dim file As String = segs(segs.Length - 1)
        Dim id As String = file.Split("."c)(0)
        Dim xml As XElement = Nothing

        Select Case kind
            Case "vyhledavani"
                Dim query As String = Arg(q, "query"), count As Integer = CInt(Val(Arg(q, "count"))), offset As Integer = CInt(Val(Arg(q, "offset")))
                Dim interpreters As List(Of XElement) = Db.<shop>.<interpreter>.Where(Function(a) Matches(a.@name, query)).ToList
                Dim albums As List(Of XElement) = Db.<shop>.<interpreter>.<album>.Where(Function(al) Matches(al.@name, query) OrElse Matches(al.Parent.@name, query)).ToList
                Dim tracks As List(Of XElement) = Db.<shop>.<interpreter>.<album>.<track>.Where(Function(t) Matches(t.@name, query) OrElse Matches(t.Parent.Parent.@name, query)).ToList
                xml = <root><search>
                                <interpreters total=<%= interpreters.Count %>><%= From a In interpreters.Skip(offset).Take(count) Select <interpreter id=<%= a.@id %>><%= a.@name %></interpreter> %></interpreters>
                                <albums total=<%= albums.Count %>><%= From al In albums.Skip(offset).Take(count) Select
                                                                      <album id=<%= al.@id %> subscription=<%= If(al.@subscription = "true", "true", "false") %>>
                                                                          <name><%= al.@name %></name>
                                                                          <year><%= al.@year %></year>
                                                                          <interpreter id=<%= al.Parent.@id %>><%= al.Parent.@name %></interpreter>
                                                                          <image><%= al.@image %></image>
                                                                      </album> %></albums>
                                <tracks total=<%= tracks.Count %>><%= From t In tracks.Skip(offset).Take(count) Select
                                                                      <track id=<%= t.@id %> subscription=<%= Subscription(t) %>>
                                                                          <name><%= t.@name %></name>
                                                                          <length><%= t.@length %></length>
                                                                          <album id=<%= t.Parent.@id %>><%= t.Parent.@name %></album>
                                                                          <interpreter id=<%= t.Parent.Parent.@id %>><%= t.Parent.Parent.@name %></interpreter>
                                                                      </track> %></tracks>
                            </search></root>

            Case "album"
                Dim al As XElement = ShopAlbum(id)
                If al IsNot Nothing Then
                    xml = <root><album>
                                    <id><%= al.@id %></id>
                                    <name><%= al.@name %></name>
                                    <year><%= al.@year %></year>
                                    <image><%= al.@image %></image>
                                    <track_count><%= al.<track>.Count %></track_count>
                                    <interpreter id=<%= al.Parent.@id %>><%= al.Parent.@name %></interpreter>
                                    <subscriptions active=<%= If(al.@subscription = "true", "true", "false") %>/>
                                    <tracks><%= From t In al.<track> Select
                                                <track rank=<%= t.ElementsBeforeSelf.Count + 1 %> subscription=<%= Subscription(t) %>>
                                                    <id><%= t.@id %></id>
                                                    <name><%= t.@name %></name>
                                                    <length><%= t.@length %></length>
                                                </track> %></tracks>
                                </album></root>
                End If

            Case "track"
                Dim t As XElement = ShopTrack(id)
                If t IsNot Nothing AndAlso file.EndsWith(".html") Then
                    Return New Answer(Encoding.UTF8.GetBytes("<html><body><h1>" & SecurityElement(t.@name) & "</h1><p>" & SecurityElement(t.Parent.Parent.@name) & " - " & SecurityElement(t.Parent.@name) & "</p><p>Stand-in shop page.</p></body></html>"), "text/html; charset=utf-8")
                End If
                If t IsNot Nothing Then
                    xml = <root><track>
                                    <id><%= t.@id %></id>
                                    <name><%= t.@name %></name>
                                    <length><%= t.@length %></length>
                                    <filePath>/<%= t.@id %>.wma</filePath>
                                    <contentID><%= New Guid(CInt(t.@id), 0, 0, New Byte() {0, 0, 0, 0, 0, 0, 0, 1}).ToString %></contentID>
                                    <interpreter id=<%= t.Parent.Parent.@id %>><%= t.Parent.Parent.@name %></interpreter>
                                    <album id=<%= t.Parent.@id %>><%= t.Parent.@name %></album>
                                </track></root>
                End If

            Case "zanr"
                Dim g As XElement = Db.<genres>.<genre>.FirstOrDefault(Function(x) x.@id = id)
                If g IsNot Nothing Then
                    xml = <root><genre>
                                    <name><%= g.@name %></name>
                                    <top_album><%= From al In Db.<shop>.<interpreter>.<album> Where al.Parent.@genre = id Select
                                                   <album id=<%= al.@id %> subscription=<%= If(al.@subscription = "true", "true", "false") %>>
                                                       <name><%= al.@name %></name>
                                                       <year><%= al.@year %></year>
                                                       <interpreter id=<%= al.Parent.@id %>><%= al.Parent.@name %></interpreter>
                                                       <image><%= al.@image %></image>
                                                   </album> %></top_album>
                                </genre></root>
                End If

            Case "interpret"
                Dim a As XElement = ShopInterpreter(id)
                If a IsNot Nothing Then xml = <root><interpreter><id><%= a.@id %></id><name><%= a.@name %></name></interpreter></root>

            Case "ukazky"
                Dim t As XElement = ShopTrack(Arg(q, "id"))
                If t IsNot Nothing Then xml = <root><track><id><%= t.@id %></id><path><%= Db.@filehost %>/ukazky/<%= t.@id %>.mp3</path></track></root>
        End Select

        If xml Is Nothing Then
            Dim notFound As New Answer("<root><error>not found</error></root>")
            notFound.Status = 404
            Return notFound
        End If
        Return New Answer(xml.ToString)
    End Function

    ''' <summary>
    ''' /music... (shop files), /ukazky/{track}.mp3 (samples, at most 30 s), /stream/{station}.mp3.
    ''' </summary>
    Public Function FileHost(ByVal path As String) As Answer
        Dim id As String = IO.Path.GetFileNameWithoutExtension(path)
        If path.StartsWith("/ukazky/") AndAlso ShopTrack(id) IsNot Nothing Then
            Dim t As XElement = ShopTrack(id)
            Return New Answer(Mp3(Math.Min(30, Seconds(t.@length)), t.@name, t.Parent.Parent.@name, t.Parent.@name), "audio/mpeg")
        End If
        If path.StartsWith("/stream/") Then
            Dim s As XElement = Db.<stations>.<station>.FirstOrDefault(Function(x) x.@id = id)
            ' A station gets a finite 30-second silent file tagged with the station name. It is
            ' not a continuous live stream, so a player reaches its end after 30 seconds.
            If s IsNot Nothing Then Return New Answer(Mp3(30, s.@name, s.@name, ""), "audio/mpeg")
        End If
        ' Any path under /music gets the same 5-second silent file with empty tags. The file name
        ' is never looked up in the catalogue, so a missing or unknown track still gets a 200
        ' answer. A real file host would serve the requested file.
        If path.StartsWith("/music") Then Return New Answer(Mp3(5, "", "", ""), "audio/mpeg")
        Dim notFound As New Answer("not found")
        notFound.Status = 404
        Return notFound
    End Function

    ''' <summary>
    ''' The licence server refuses every request: a SOAP fault, no licence.
    ''' </summary>
    Public Function Licence(ByVal body As String) As Answer
        Dim method As String = If(body.Contains("IssueRootLicense"), "IssueRootLicense", "IssueLeafLicenses")
        Dim fault As New Answer("<?xml version=""1.0"" encoding=""utf-8""?>" & _
                                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault>" & _
                                "<faultcode>soap:Server</faultcode><faultstring>" & method & ": licence refused</faultstring>" & _
                                "</soap:Fault></soap:Body></soap:Envelope>")
        fault.Status = 500
        Return fault
    End Function

End Module
