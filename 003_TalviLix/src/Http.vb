' Fetches web pages over HTTP through an on-disk cache and posts form data, retrying each network
' call. GetContent and SendData return an empty string when the user is offline, then call their
' private worker up to the given number of attempts and log each failure. Cached pages are files
' named by an MD5-derived ID, kept in subfolders of CacheDirectory picked by the ID's first
' character. The SQLite cache table holds each ID's lifetime in minutes and its download time.
' CacheCheck runs _CacheCheck on a background thread to remove expired entries, and CacheDelete
' empties the whole cache.
#Region " Imports "

Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports System.Threading
Imports System.Data.SQLite

#End Region

Module Http

#Region " Cache check "

    ''' <summary>
    ''' Deletes every file under the cache directory, then removes the database rows of all files
    ''' that were really deleted, so rows and files stay in step.
    ''' </summary>
    Public Sub CacheDelete()
        Dim keptIds As String = ""

        For Each filePath As String In Directory.GetFiles(CacheDirectory, _
                                                    "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(filePath)
            Catch
            End Try

            ' A file that could not be deleted keeps its row; its name is the cache ID, so the
            ' name is quoted (with apostrophes doubled by CheckInput) into a comma list such as
            ' 'a','b'.
            If File.Exists(filePath) Then
                'problem soubor nelze smazat
                Dim filename = New FileInfo(filePath).Name
                keptIds &= IIf(keptIds = "", "", ",") & "'" & CheckInput(filename) & "'"
            End If
        Next

        ' With no kept files the condition is "1" and every row goes; otherwise NOT id IN (...)
        ' spares the listed rows.
        SQLexecute(Nothing, "DELETE FROM cache WHERE " & _
                            IIf(keptIds = "", "1", "NOT id IN (" & keptIds & ")"))
    End Sub

    Public Sub CacheCheck()
        'kontrola cache v samostatnem threadu
        Dim t As New Thread(AddressOf _CacheCheck)

        ' The thread is started and not joined, so the check runs while the caller continues.
        t.Start()
    End Sub

    Private Sub _CacheCheck()
        Dim hits As Integer
        Dim cacheDir As String

        Dim SWspeed As New Stopwatch     'konrola rychlosti nacitani ze zdroje
        SWspeed.Start()
        hits = 0

        Try
            Dim sqlc As SQLiteConnection = _
            NewSQLconnection()

            ' Minutes since download are the julianday difference times 1440, compared with
            ' lifetime in minutes; a row downloaded 120 minutes ago with lifetime 60 is expired.
            ' At most 25 rows are handled per run.
            Dim expiredIds As XElement = SQLtoXML(sqlc, _
                "SELECT id FROM cache WHERE ((julianday('now')-julianday(downloaded))*1440) > lifetime LIMIT 25", _
                "<id>%id%</id>", False, "root")

            For Each xel As XElement In expiredIds.Elements
                ' Must build the same subfolder path as _GetContent: the ID's first character
                ' lowercased plus "tmp", so an ID starting "Q" lives in "qtmp".
                cacheDir = CacheDirectory & "\" & Left(xel.Value, 1).ToLower & "tmp"

                If File.Exists(cacheDir & "\" & xel.Value) Then
                    File.Delete(cacheDir & "\" & xel.Value)

                    ' If the file survived deletion the row is left in place so a later check
                    ' retries it; only rows whose file is gone are removed and counted.
                    If File.Exists(cacheDir & "\" & xel.Value) Then Continue For
                End If

                SQLexecute(sqlc, "DELETE FROM cache WHERE id='" & xel.Value & "'", False)
                hits += 1
            Next

        Catch ex As Exception
            Log.Add("Http._CacheCheck", ex.Message, cLog.msgType.critical)
        End Try

        ' Logged even after an exception, so hits shows how many rows were removed before the
        ' failure.
        Log.Add("Http._CacheCheck", "Cache-check [ " & hits & " hits, duration: " & _
                Math.Round(SWspeed.ElapsedMilliseconds / 1000, 3) & " s ]", cLog.msgType.information)
    End Sub

#End Region

#Region " Content downloader "

    'zjisti zda stranka existuje a pokud ano stahne ji jako string
    Public Function GetContent(ByVal URL As String, _
    Optional ByVal cacheTimeout As Integer = 0, _
    Optional ByVal cacheEnable As Boolean = True, _
    Optional ByVal timeout As Integer = 0, _
    Optional ByVal request As cRequest = Nothing, _
    Optional ByVal attempts As Byte = 2) As String

        If Not User.OnlineMode() Then Return ""
        ' The global CacheEnabled setting overrides the caller, turning off both cache reads and
        ' cache writes.
        If Not CacheEnabled Then cacheEnable = False

        ' Zero is raised to one so the loop always makes at least one try.
        If attempts < 1 Then attempts = 1

        ' Each attempt repeats the cache lookup as well as the download; the first attempt that
        ' does not throw returns, and "" is returned only after all attempts fail.
        For i As Byte = 1 To attempts
            Try
                Return _GetContent(URL, cacheTimeout, _
                                       cacheEnable, timeout, request)
            Catch ex As Exception
                Log.Add("Http.GetContent", "attempt#" & i & ": " & ex.Message, cLog.msgType.exception)
            End Try
        Next

        Return ""
    End Function

    Private Function _GetContent(ByVal URL As String, _
    Optional ByVal cacheTimeout As Integer = 0, _
    Optional ByVal cacheEnable As Boolean = True, _
    Optional ByVal timeout As Integer = 0, _
    Optional ByVal request As cRequest = Nothing) As String

        'vraci stranku jako string
        Dim vyslStr As String = String.Empty

#Region " cacheRead "

        'cacheID, jedineczny identifikator pro ulozeni stranky do cache
        Dim cacheID As String = String.Empty
        Dim cacheSubTmp As String = String.Empty

        If cacheEnable Then

            Try
                Dim SWspeed As New Stopwatch     'konrola rychlosti nacitani ze zdroje
                SWspeed.Start()

                ' The same URL always yields the same ID, so a later call finds the file written
                ' by this one.
                cacheID = _GenerateCacheID(URL)
                cacheSubTmp = CacheDirectory & "\" & Left(cacheID, 1).ToLower & _
                                "tmp"

                'ziskani cache ze souboru
                If File.Exists(cacheSubTmp & "\" & cacheID) Then
                    ' A file hit is returned without checking its age; expiry is enforced only
                    ' when _CacheCheck deletes the file. A read error is logged and falls through
                    ' to the network.
                    Dim SR As New StreamReader(cacheSubTmp & "\" & cacheID)
                    Dim text As String = SR.ReadToEnd
                    SR.Close()

                    'ukonceni funkce v okamziku vraceni hodnoty
                    Log.Add("Http._GetContent", "READ from cache: " & _
                            Math.Round(SWspeed.ElapsedMilliseconds / 1000, 3) & " s", cLog.msgType.information)
                    Return text
                End If

            Catch e As Exception
                Log.Add("Http._GetContent", e.Message, cLog.msgType.exception)
            End Try

        End If

#End Region

        Try
            Dim wRequest As HttpWebRequest = _
            WebRequest.Create(URL)

            Dim respResult As HttpWebResponse

            ' Registering Abort with the cRequest lets that object cancel this download.
            If Not request Is Nothing Then request.ActionBeforeAbortAdd(New Action(AddressOf wRequest.Abort))

            ' Timeout is given in seconds and HttpWebRequest wants milliseconds: 30 becomes 30000.
            ' Zero or less keeps the library default.
            If timeout > 0 Then wRequest.Timeout = timeout * 1000

            respResult = _
            wRequest.GetResponse()

            Using sr As New StreamReader(respResult.GetResponseStream)
                vyslStr = sr.ReadToEnd()
            End Using

            'otevreni vysledkoveho response streamu
            respResult.Close()

#Region " cacheSave "

            ' Pages are stored only when cacheTimeout is positive; the value becomes the row's
            ' lifetime in minutes.
            If cacheEnable Then
                Try
                    'Ulozit zmenenou stranku do cache
                    Dim SWspeed As New Stopwatch
                    SWspeed.Start()

                    'kontrola na data, ktera se maji cachovat
                    If cacheTimeout > 0 AndAlso Not vyslStr Is "" Then
                        'Kod stranky ulozen do cache z puvodniho
                        'ulozeni do databaze
                        Dim sqlc As SQLiteConnection = NewSQLconnection()

                        ' INSERT OR REPLACE restarts the download time and lifetime of an ID that
                        ' already has a row, so a refetched page gets a fresh expiry. The row is
                        ' written before the file.
                        SQLexecute(sqlc, _
                            "INSERT OR REPLACE INTO cache (id, lifetime, downloaded) VALUES ('" & _
                                        cacheID & "', " & cacheTimeout & ", datetime('now'))")

                        '#ulozeni do souboru
                        If Not Directory.Exists(cacheSubTmp) Then _
                        Directory.CreateDirectory(cacheSubTmp)

                        Dim cacheFile As FileInfo = New FileInfo(cacheSubTmp & "\" & cacheID)
                        Dim TextFile As StreamWriter = cacheFile.CreateText()

                        TextFile.Write(vyslStr)
                        TextFile.Close()
                    End If

                    Log.Add("Http._GetContent", "SAVE to cache: " & _
                                Math.Round(SWspeed.ElapsedMilliseconds / 1000, 3) & " s", cLog.msgType.information)
                Catch e As Exception
                    ' A failed save is only logged; the downloaded page is still returned.
                    Log.Add("Http._GetContent", e.Message, cLog.msgType.information)
                    'pokud se ulozeni cache nezdari, pokracuj
                End Try
            End If

#End Region

        Catch e As Exception
            ' Network failures are rethrown with the method name prefixed, which makes GetContent
            ' log the attempt and retry.
            Throw New Exception("Http._GetContent( " & e.Message & " )")
        End Try

        'vraceni nove prectene stranky
        Return vyslStr
    End Function

#End Region

#Region " Message sender "

    'odesila data na danou URL
    Public Function SendData(ByVal URL As String, _
                            ByVal data As String, _
                            Optional ByVal timeout As Integer = 0, _
                            Optional ByVal header As WebHeaderCollection = Nothing, _
                            Optional ByVal request As _
                                    cRequest = Nothing, _
                            Optional ByVal attempts As Byte = 2, _
                            Optional ByVal dataValidate As Boolean = False) As String
        If Not User.OnlineMode() Then Return ""
        If attempts < 1 Then attempts = 1

        ' Escaping & as %26 keeps an ampersand inside a value from splitting the form-encoded body
        ' into extra fields.
        If dataValidate Then data = data.Replace("&", "%26")

        For i As Byte = 1 To attempts
            Try
                Return _SendData(URL, data, timeout, header, request)
            Catch ex As Exception
                Log.Add("Http.SendData", "attempt#" & i & ": " & ex.Message, cLog.msgType.exception)
            End Try
        Next

        Return ""
    End Function

    'odesila data na danou URL
    Private Function _SendData(ByVal URL As String, _
                        ByVal data As String, _
                        Optional ByVal timeout As Integer = 0, _
                        Optional ByVal header As WebHeaderCollection = Nothing, _
                        Optional ByVal request As _
                                cRequest = Nothing) As String

        Dim vyslStr As String = String.Empty

        Try
            Dim wRequest As HttpWebRequest = _
            WebRequest.Create(URL)

            If Not request Is Nothing Then request.ActionBeforeAbortAdd(New Action(AddressOf wRequest.Abort))

            Dim btData As Byte() = Encoding.UTF8.GetBytes(data)

            wRequest.Method = "POST"

            ' The caller's collection replaces the request's headers entirely rather than being
            ' merged into them.
            If Not header Is Nothing Then wRequest.Headers = header

            'kontroly
            If wRequest.Headers("ContentType") = "" Then
                ' The content type is read from a header literally named "ContentType"; without it
                ' the body is sent as form-urlencoded.
                wRequest.ContentType = "application/x-www-form-urlencoded"
            Else
                wRequest.ContentType = wRequest.Headers("ContentType")
            End If

            If timeout > 0 Then wRequest.Timeout = timeout * 1000

            ' ContentLength is the UTF-8 byte count, not the character count ("č" is two bytes),
            ' and has to be set before GetRequestStream is opened.
            wRequest.ContentLength = btData.Length

            Dim _
                sendStream As System.IO.Stream

            sendStream = wRequest.GetRequestStream()
            sendStream.Write(btData, 0, btData.Length)
            sendStream.Close()

            Dim _
                respResult As HttpWebResponse

            respResult = wRequest.GetResponse()

            Using sr As New StreamReader(respResult.GetResponseStream)
                vyslStr = sr.ReadToEnd()
            End Using

            'otevreni vysledkoveho response streamu
            respResult.Close()

        Catch e As Exception
            Throw New Exception("Http._SendData( " & e.Message & " )")
        End Try

        'vraceni nove prectene stranky
        Return vyslStr
    End Function

#End Region

#Region " Generování id pro cache "

    'modifikacni funkce
    Private Function _ByteAdd(ByVal num As Byte, _
                            ByVal add As Integer) As Byte
        ' Wraps around past 255: 250 plus 10 gives 260 Mod 256 = 4.
        Return (num + add) Mod 256
    End Function

    Private Function _ByteSub(ByVal num As Byte, _
                            ByVal subNum As Integer) As Byte

        ' Mod binds tighter than minus, so num=10 and subNum=3 gives 256 - (10 - 3) = 249. The
        ' result has to fit a Byte, which needs num - (subNum Mod 256) between 1 and 256.
        Return 256 - (num - subNum Mod 256)
    End Function

    Private Function _GenerateCacheID(ByVal SourceText As String) As String

        Dim Byty As Byte() = System.Text.Encoding.Unicode.GetBytes(SourceText)
        Dim MsCrypto As New Security.Cryptography.MD5CryptoServiceProvider
        ' MD5 of the URL's UTF-16 bytes is 16 bytes, so the Base64 text is 24 characters ending in
        ' "=="; "/" becomes "-" so the ID can be used as a file name.
        Return Replace(Convert.ToBase64String(MsCrypto.ComputeHash(Byty)), "/", "-")

    End Function

#End Region

End Module
