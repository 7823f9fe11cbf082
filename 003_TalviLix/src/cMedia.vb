' Keeps media sources in two lookups, one by name and one by db number, and sends search and
' catalogue requests to them. Add fills both lookups. Search passes a query to the named sources.
' Catalogue answers from the local source and then from the source whose number prefixes the item
' id, which GetDBid reads.
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Friend Class cMedia
    Private SubMediaList As New Dictionary(Of String, cMediaVirtual)
    Private SubMediaListIntDB As New Dictionary(Of Integer, cMediaVirtual)

    ''' <summary>
    ''' A repeated name returns False and changes nothing. A repeated db number throws from the
    ''' second Add after the name is already stored.
    ''' </summary>
    Public Function Add(ByRef mediaObj As cMediaVirtual, ByVal name As String) As Boolean
        If Not SubMediaList.ContainsKey(name) Then
            SubMediaList.Add(name, mediaObj)
            SubMediaListIntDB.Add(mediaObj.db, mediaObj)
            Return True
        End If
        Return False
    End Function

    Public Sub Search(ByVal request As cRequest, ByVal query As String, ByVal what() As String, ByVal media() As String, Optional ByVal offset As Integer = 0)
        ' Short pages unless exactly one kind is requested.
        Dim shortCount As Boolean = what.Count <> 1
        Log.Add("cMedia.Search", request.stopwatchTime, cLog.msgType.information)
        Dim mediac As String
        For Each mediac In media
            ' Unknown names are skipped. With an empty query only local and unsorted run, so media
            ' {"local","web"} searches just local.
            If SubMediaList.ContainsKey(mediac) AndAlso _
                (query <> "" Or mediac = "local" Or mediac = "unsorted") Then
                Log.Add("cMedia.Search (before " & mediac & ")", request.stopwatchTime, cLog.msgType.information)
                ' Every source gets the same offset and page flag.
                SubMediaList(mediac).Search(request, query, what, offset, shortCount)
                Log.Add("cMedia.Search (after " & mediac & ")", request.stopwatchTime, cLog.msgType.information)
            End If
        Next
        Log.Add("cMedia.Search (end)", request.stopwatchTime, cLog.msgType.information)
    End Sub

    Public Sub Catalogue(ByVal request As cRequest, ByVal type As String, ByVal id As String, ByVal what() As String)
        Dim x As XNamespace = ""
        Dim typeName As XName = x.GetName("type")
        Dim idName As XName = x.GetName("id")

        Try
            ' Type and id come from child elements with no namespace.
            request.Send(Media.local.Catalogue(request, request.xml.Elements(typeName).Value, request.xml.Elements(idName).Value, what), True)

            Dim dbid As Integer = Media.GetDBid(request.xml.Elements(idName).Value)
            ' The local library always answers first, and every other registered source is then asked
            ' too. Any exception is logged as critical and stops the rest.
            If dbid <> 2 AndAlso Media.db(dbid) IsNot Nothing Then
                request.Send(Media.db(dbid).Catalogue(request, request.xml.Elements(typeName).Value, request.xml.Elements(idName).Value, what), True)
            End If
        Catch ex As Exception
            Log.Add("Media.Catalogue", ex.Message, cLog.msgType.critical)
        End Try
    End Sub
    Public Function GetDBid(ByVal songID As String, Optional ByRef OnlySongID As String = Nothing) As Integer
        Try
            If Not OnlySongID Is Nothing Then
                ' For "5-123" IndexOf gives 1, so this takes from position 3, giving "123". It is
                ' filled only when the caller passes a non-Nothing string.
                OnlySongID = Mid(songID, songID.IndexOf("-") + 2)
            End If
            ' For "5-123" this yields 5. If there is no dash or the prefix is not a number, the
            ' call throws and 0 is returned.
            Return Convert.ToInt32(Mid(songID, 1, songID.IndexOf("-")))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public ReadOnly Property local() As cLocal
        Get
            Return SubMediaList("local")
        End Get
    End Property
    Default Public ReadOnly Property db(ByVal id As Integer) As cMediaVirtual
        Get
            ' An unknown id gives Nothing, whereas local throws.
            If SubMediaListIntDB.ContainsKey(id) Then
                Return SubMediaListIntDB(id)
            End If
            Return Nothing
        End Get
    End Property
End Class
