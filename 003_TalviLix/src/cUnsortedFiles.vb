Imports System.Data.SQLite

''' <summary>
''' Nesetříděné skladby: hudební soubory ve složce úložiště "unsortedfiles-storage-id", které katalog
''' ještě nemá. Jejich seznam drží tabulka tmp_unsortedfiles (cesta vůči složce úložiště), id souboru
''' je "4-" a rowid řádku.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cUnsortedFiles
    Inherits cMediaVirtual

    Private _parent As cMedia

    ''' <summary>
    ''' Like cBandZone: a stored id of "0" means no storage is assigned yet, so this source takes id 2
    ''' with an empty path, which the folder dialog of ScanDirectory fills in.
    ''' </summary>
    Sub New(ByVal parent As cMedia)
        _parent = parent
        Try
            If Media.local("unsortedfiles-storage-id", , True) = "0" Then
                Media.local("unsortedfiles-storage-id", , True) = "2"
                SQL.SQLexecute(Nothing, "INSERT INTO storage (id, path) VALUES (2, '')", True)
            End If
        Catch ex As Exception
            Log.Add("cUnsortedFiles.New", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    Public Overrides ReadOnly Property db As Integer
        Get
            Return 4
        End Get
    End Property

    ''' <summary>
    ''' Path of the unsorted-files folder, ending in a backslash, or "" when none was chosen.
    ''' </summary>
    Private Function _StoragePath(Optional ByRef storageID As String = Nothing) As String
        storageID = Media.local("unsortedfiles-storage-id", Nothing, True)
        Return SQL.SQLoneRow(Nothing, "SELECT path FROM storage WHERE id=@id", True, {New SQLiteParameter("@id", storageID)})("path")
    End Function

    ''' <summary>
    ''' Lists again the .mp3 and .wma files of the folder and its subfolders that are not in the
    ''' library yet (compared by full path, case-insensitively).
    ''' </summary>
    Public Overrides Sub DataImport()
        Media.local.GUIprocessAdd("unsorted-import", "Vyhledávání nesetříděných skladeb")
        Try
            Dim cesta As String = _StoragePath()
            SQL.SQLexecute(Nothing, "DELETE FROM tmp_unsortedfiles", True)

            Dim files() As String = Nothing
            If cesta <> "" Then files = Media.local.GetFilesMultiSearch(cesta, "*.mp3|*.wma", IO.SearchOption.AllDirectories)
            If files IsNot Nothing Then
                Dim known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each song As XElement In SQL.SQLtoXML(Nothing, "SELECT storage.path || song.path AS fullpath FROM song LEFT JOIN storage ON storage.id=song.storage_id", "<path>%fullpath%</path>", True, "data", Nothing).Elements
                    known.Add(song.Value)
                Next

                ' Rows go in by 100 in one INSERT, each path as its own parameter.
                Dim values As String = ""
                Dim parameters As New List(Of SQLiteParameter)
                For i As Integer = 0 To files.Length
                    If i < files.Length AndAlso files(i).StartsWith(cesta) AndAlso Not known.Contains(files(i)) Then
                        values &= IIf(values = "", "", ",") & "(@p" & parameters.Count & ")"
                        parameters.Add(New SQLiteParameter("@p" & parameters.Count, files(i).Substring(cesta.Length)))
                    End If
                    If parameters.Count > 0 AndAlso (parameters.Count = 100 Or i = files.Length) Then
                        SQL.SQLexecute(Nothing, "INSERT INTO tmp_unsortedfiles (path) VALUES " & values, True, parameters.ToArray)
                        values = ""
                        parameters.Clear()
                    End If
                Next
            End If
        Catch ex As Exception
            Log.Add("cUnsortedFiles.DataImport", ex.Message, cLog.msgType.critical)
        End Try
        Media.local.GUIprocessRemove("unsorted-import")
    End Sub

    ''' <summary>
    ''' Only "tracks" is answered; other kinds get an empty data array. The query is matched
    ''' anywhere in the file's path, and an empty query lists every file.
    ''' </summary>
    Public Overrides Function Search(ByVal request As cRequest, ByVal text As String, ByVal what() As String, Optional ByVal offset As Integer = 0, Optional ByVal shortCount As Boolean = True) As XElement
        Dim count As Integer = IIf(shortCount, 7, 11)
        Dim XMLresult As XElement = <search></search>

        Try
            For Each w As String In what
                XMLresult.Add(New XElement(w, New XElement("total", "0"), New XElement("data", New XAttribute("array", "1"))))
                If w <> "tracks" Then Continue For

                XMLresult.Element(w).Element("total").Value = SQL.SQLoneRow(Nothing, "SELECT COUNT(*) AS total FROM tmp_unsortedfiles WHERE path LIKE @query", True, {New SQLiteParameter("@query", "%" & text & "%")})("total")

                Dim rows As XElement = SQL.SQLtoXML(Nothing, "SELECT rowid AS id, path FROM tmp_unsortedfiles WHERE path LIKE @query ORDER BY path LIMIT @offset, @count", _
                                                    <file>
                                                        <id>%id%</id>
                                                        <path>%path%</path>
                                                    </file>.ToString, True, "data", Nothing, _
                                                    {New SQLiteParameter("@query", "%" & text & "%"), New SQLiteParameter("@offset", offset * count), New SQLiteParameter("@count", count)})
                For Each row As XElement In rows.Elements
                    ' The name is the file name without its extension.
                    Dim name As String = row.<path>.Value.Substring(row.<path>.Value.LastIndexOfAny({"\"c, "/"c}) + 1)
                    If name.LastIndexOf(".") > 0 Then name = name.Substring(0, name.LastIndexOf("."))
                    XMLresult.Element(w).Element("data").Add( _
                        <track>
                            <id>4-<%= row.<id>.Value %></id>
                            <name><%= name %></name>
                            <duration>0:00</duration>
                            <status>1</status>
                            <path><%= row.<path>.Value %></path>
                            <album>
                                <id></id>
                                <name></name>
                            </album>
                            <interpreter>
                                <id></id>
                                <name></name>
                            </interpreter>
                        </track>)
                Next
            Next

            request.Send(XMLresult, True)
        Catch ex As Exception
            Log.Add("cUnsortedFiles.Search", ex.Message, cLog.msgType.exception)
        End Try

        Return XMLresult
    End Function

    ''' <summary>
    ''' DataID is the rowid, optionally followed by "|" (the callers pass "id|%load"). The song
    ''' path is relative to the storage path, which ends in a backslash, so they join into the
    ''' file's path. The data are those of a local file (db 2). An unknown id throws; a file whose
    ''' tags can't be read gets the default record.
    ''' </summary>
    Public Overrides Function DWLdataInfo(ByVal DataID As String, Optional ByVal XMLdbData As XElement = Nothing) As XElement
        If DataID.IndexOf("|") > -1 Then DataID = DataID.Substring(0, DataID.IndexOf("|"))

        Dim storageID As String = Nothing
        Dim storagePath As String = _StoragePath(storageID)
        Dim songPath As String = SQL.SQLoneRow(Nothing, "SELECT path FROM tmp_unsortedfiles WHERE rowid=@id", True, {New SQLiteParameter("@id", DataID)})("path")

        Try
            Dim ID3 As New SolsaTix.ID3tag.load(storagePath & songPath)

            Return <data>
                       <song>
                           <db>2</db>
                           <id></id>
                           <status><%= IIf(IO.File.Exists(storagePath & songPath), "1", "0") %></status>
                           <path><%= songPath %></path>
                           <name><%= ID3.title %></name>
                           <genre><%= ID3.genre %></genre>
                           <track><%= ID3.track %></track>
                           <duration>0</duration>
                           <description><%= ID3.description %></description>
                           <storage>
                               <id><%= storageID %></id>
                               <path><%= storagePath %></path>
                           </storage>
                       </song>
                       <interpreter>
                           <db>2</db>
                           <id></id>
                           <name><%= ID3.artist %></name>
                       </interpreter>
                       <album>
                           <db>2</db>
                           <id></id>
                           <name><%= ID3.album %></name>
                           <year><%= ID3.year %></year>
                           <trackcount>0</trackcount>
                           <duration>0</duration>
                           <cover></cover>
                           <interpreter>
                               <db>2</db>
                               <id></id>
                               <name><%= ID3.artist %></name>
                           </interpreter>
                       </album>
                   </data>
        Catch ex As Exception
            Log.Add("cUnsortedFiles.DWLdataInfo", ex.Message, cLog.msgType.exception)
            Return DefaultDWLdataInfo(storagePath & songPath, "2")
        End Try
    End Function

    Public Overrides Function GetAvailableTypes() As Collection
        GetAvailableTypes = New Collection
        GetAvailableTypes.Add("Nesetříděné skladby", "tracks")
    End Function

    ' No remote side: nothing to adjust, unlock, list by catalogue or sample.
    Public Overrides Function GetAdjustRemoteURL(ByVal path As String) As String
        Return path
    End Function

    Public Overrides Function UnlockData(ByVal data As String) As Boolean
        Return True
    End Function

    Public Overrides Function Catalogue(ByVal request As cRequest, ByVal type As String, ByVal id As String, ByVal what() As String) As XElement
        Return <catalogue></catalogue>
    End Function

    Public Overrides Function TracksByAlbum(ByVal AlbumID As String, ByVal request As cRequest) As XElement
        Return Nothing
    End Function

    Public Overrides Function SampleDataUrl(ByVal DataID As String, ByVal request As cRequest, Optional ByRef xml As XElement = Nothing) As String
        Return String.Empty
    End Function
End Class
