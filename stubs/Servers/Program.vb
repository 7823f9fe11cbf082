' Stand-in (stub) for the outside servers of the player: the application server (api.php,
' download.php), the music shop catalogue, its file host and the licence server. It listens on
' 127.0.0.1:3128 as an HTTP proxy (http_proxy): plain requests come as "GET http://host/path",
' https comes as CONNECT and is answered over TLS with the certificate made by setup.sh.
' Usage: mono Servers.exe [folder with catalogue.xml and certs/] [data file] [port, 3128]
'        mono Servers.exe --audio <dir> [data file]   (writes the catalogue's tracks as MP3 files)
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Module Program

    Public Db As XElement
    Private _cert As X509Certificate2

    Public Class Answer
        Public Status As Integer = 200
        Public ContentType As String = "text/xml; charset=utf-8"
        Public Body As Byte()
        Public Sub New(ByVal text As String)
            Body = Encoding.UTF8.GetBytes(text)
        End Sub
        Public Sub New(ByVal bytes As Byte(), ByVal type As String)
            Body = bytes
            ContentType = type
        End Sub
    End Class

    Sub Main(ByVal args As String())
        If args.Length > 0 AndAlso args(0) = "--audio" Then
            ' setup: the catalogue's tracks as tagged MP3 files, e.g. for a local library
            Db = XElement.Load(If(args.Length > 2, args(2), "catalogue.xml"))
            Directory.CreateDirectory(args(1))
            For Each t As XElement In Db.<shop>.<interpreter>.<album>.<track>.Concat(Db.<bandzone>.<band>.<album>.<track>)
                File.WriteAllBytes(Path.Combine(args(1), If(t.Parent.Parent.Name = "band", "5-", "1-") & t.@id & ".mp3"), Mp3(Seconds(t.@length), t.@name, t.Parent.Parent.@name, t.Parent.@name))
            Next
            Exit Sub
        End If
        Dim folder As String = If(args.Length > 0, args(0), Directory.GetCurrentDirectory())
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(folder, "catalogue.xml"))
        Db = XElement.Load(dataFile)
        Dim pfx As String = Path.Combine(folder, "certs", "server.pfx")
        If File.Exists(pfx) Then _cert = New X509Certificate2(pfx, "") Else Console.WriteLine("no " & pfx & ": https is not served (run setup.sh)")

        Dim port As Integer = If(args.Length > 2, CInt(args(2)), 3128)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("stand-in servers on 127.0.0.1:" & port & ", data " & dataFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim th As New Threading.Thread(AddressOf Handle)
            th.IsBackground = True
            th.Start(client)
        Loop
    End Sub

    Private Sub Handle(ByVal state As Object)
        Dim client As TcpClient = CType(state, TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head As List(Of String) = ReadHead(stream)
                If head.Count = 0 Then Exit Sub
                Dim parts As String() = head(0).Split(" "c)
                Dim method As String = parts(0), target As String = parts(1)
                Dim host As String, pathQuery As String

                If method = "CONNECT" Then
                    host = target.Split(":"c)(0)
                    Dim ok As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(ok, 0, ok.Length)
                    ' Without a certificate the CONNECT is acknowledged and the connection is then
                    ' closed with nothing sent, so an https host gets no answer at all. A real
                    ' HTTP proxy would instead relay the tunnel to that host.
                    If _cert Is Nothing Then Exit Sub
                    Dim ssl As New SslStream(stream, False)
                    ssl.AuthenticateAsServer(_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                    stream = ssl
                    head = ReadHead(stream)
                    If head.Count = 0 Then Exit Sub
                    parts = head(0).Split(" "c)
                    method = parts(0)
                    pathQuery = parts(1)
                Else
                    Dim uri As New Uri(target)
                    host = uri.Host
                    pathQuery = uri.PathAndQuery
                End If

                Dim body As String = ""
                Dim length As Integer = CInt(Val(Header(head, "Content-Length")))
                If length > 0 Then
                    If Header(head, "Expect").ToLower = "100-continue" Then
                        Dim cont As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        stream.Write(cont, 0, cont.Length)
                    End If
                    Dim buf(length - 1) As Byte, read As Integer = 0
                    Do While read < length
                        Dim n As Integer = stream.Read(buf, read, length - read)
                        If n = 0 Then Exit Do
                        read += n
                    Loop
                    body = Encoding.UTF8.GetString(buf, 0, read)
                End If

                Dim answer As Answer
                Try
                    answer = Dispatch(host, pathQuery, body)
                Catch ex As Exception
                    answer = New Answer("<root><status><code>1</code></status><error>" & SecurityElement(ex.Message) & "</error></root>")
                    answer.Status = 500
                End Try
                Console.WriteLine(method & " " & host & pathQuery.Substring(0, Math.Min(pathQuery.Length, 160)) & " -> " & answer.Status)

                Dim reply As String = "HTTP/1.1 " & answer.Status & " " & If(answer.Status = 200, "OK", "Error") & vbCrLf & _
                                      "Content-Type: " & answer.ContentType & vbCrLf & _
                                      "Content-Length: " & answer.Body.Length & vbCrLf & _
                                      "Connection: close" & vbCrLf & vbCrLf
                Dim replyHead As Byte() = Encoding.ASCII.GetBytes(reply)
                stream.Write(replyHead, 0, replyHead.Length)
                stream.Write(answer.Body, 0, answer.Body.Length)
                stream.Flush()
                If TypeOf stream Is SslStream Then stream.Close() : Exit Sub
                ' closing with unread bytes would reset the connection before the client reads the answer
                client.Client.Shutdown(SocketShutdown.Send)
                client.Client.ReceiveTimeout = 2000
                Dim drain(1023) As Byte
                Do While client.Client.Receive(drain) > 0
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("connection: " & ex.Message)
        End Try
    End Sub

    Private Function Dispatch(ByVal host As String, ByVal pathQuery As String, ByVal body As String) As Answer
        Dim path As String = pathQuery.Split("?"c)(0)
        Dim query As Dictionary(Of String, String) = ParseQuery(If(pathQuery.Contains("?"), pathQuery.Substring(pathQuery.IndexOf("?") + 1), ""))
        Dim lower As String = path.ToLower

        If lower.EndsWith("/api.php") Then Return New Answer(AppServer.Api(query).ToString)
        If lower.EndsWith("/download.php") Then Return AppServer.Download(query)
        If lower.Contains("/obchod/") Then Return Shop.Catalogue(path, query)
        If lower.StartsWith("/dvc/las/") Then Return Shop.Licence(body)
        If lower.StartsWith("/music") Or lower.StartsWith("/ukazky/") Or lower.StartsWith("/stream/") Then Return Shop.FileHost(path)

        Dim notFound As New Answer("not found")
        notFound.Status = 404
        Return notFound
    End Function

    Private Function ReadHead(ByVal stream As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Dim line As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Return lines
            If b = 10 Then
                Dim text As String = Encoding.UTF8.GetString(line.ToArray).TrimEnd(ChrW(13))
                If text = "" Then Return lines
                lines.Add(text)
                line.Clear()
            Else
                line.Add(CByte(b))
            End If
        Loop
    End Function

    Private Function Header(ByVal head As List(Of String), ByVal name As String) As String
        For Each line As String In head.Skip(1)
            If line.ToLower.StartsWith(name.ToLower & ":") Then Return line.Substring(name.Length + 1).Trim
        Next
        Return ""
    End Function

    Public Function ParseQuery(ByVal query As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair As String In query.Split("&"c)
            If pair = "" Then Continue For
            Dim i As Integer = pair.IndexOf("=")
            Dim key As String = If(i < 0, pair, pair.Substring(0, i))
            Dim value As String = If(i < 0, "", pair.Substring(i + 1))
            result(Uri.UnescapeDataString(key)) = Uri.UnescapeDataString(value.Replace("+", " "))
        Next
        Return result
    End Function

    Public Function Arg(ByVal query As Dictionary(Of String, String), ByVal key As String) As String
        Return If(query.ContainsKey(key), query(key), "")
    End Function

    Public Function SecurityElement(ByVal text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function

    ''' <summary>
    ''' Lower case without diacritics, for search.
    ''' </summary>
    Public Function Norm(ByVal text As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In text.ToLower.Normalize(NormalizationForm.FormD)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    Public Function Matches(ByVal name As String, ByVal query As String) As Boolean
        Return Norm(name).Contains(Norm(query.Trim))
    End Function

    ''' <summary>
    ''' Seconds from "m:ss".
    ''' </summary>
    Public Function Seconds(ByVal length As String) As Integer
        Dim p As String() = length.Split(":"c)
        Return CInt(Val(p(0))) * 60 + CInt(Val(If(p.Length > 1, p(1), "0")))
    End Function

    ''' <summary>
    ''' A silent MP3 (MPEG-1 layer III, 128 kbit/s, 44.1 kHz, empty frames) of the given length with
    ''' an ID3v2.3 tag holding title, artist and album.
    ''' </summary>
    Public Function Mp3(ByVal length As Integer, ByVal title As String, ByVal artist As String, ByVal album As String) As Byte()
        Dim ms As New MemoryStream
        Dim frames As New MemoryStream
        For Each frame As String() In {New String() {"TIT2", title}, New String() {"TPE1", artist}, New String() {"TALB", album}}
            Dim text As Byte() = Encoding.Unicode.GetBytes(frame(1))
            Dim size As Integer = 3 + text.Length
            frames.Write(Encoding.ASCII.GetBytes(frame(0)), 0, 4)
            frames.Write({CByte((size >> 24) And 255), CByte((size >> 16) And 255), CByte((size >> 8) And 255), CByte(size And 255), 0, 0, 1, &HFF, &HFE}, 0, 9)
            frames.Write(text, 0, text.Length)
        Next
        Dim tagSize As Integer = CInt(frames.Length)
        ms.Write({&H49, &H44, &H33, 3, 0, 0, CByte((tagSize >> 21) And 127), CByte((tagSize >> 14) And 127), CByte((tagSize >> 7) And 127), CByte(tagSize And 127)}, 0, 10)
        frames.WriteTo(ms)
        Dim frame417(416) As Byte
        frame417(0) = &HFF : frame417(1) = &HFB : frame417(2) = &H90 : frame417(3) = &H44
        For i As Integer = 1 To Math.Max(1, CInt(length * 44100 / 1152))
            ms.Write(frame417, 0, frame417.Length)
        Next
        Return ms.ToArray
    End Function

End Module
