''' <summary>
''' Dispatches each child of an incoming requests element to a handler chosen by its action
''' attribute, and tracks running requests by tag. A request whose tag matches a running one
''' replaces it: the old request is removed and marked inactive so it stops sending, then disposed
''' on a thread of its own while the new one starts. Each handler runs on its own thread through
''' ExecuteFce. Afterwards ExecuteFce drops the request from the list, tells the client when a
''' tracker was given, logs the elapsed time and disposes the request.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Friend Class cRequests
    Private RequestList As New Dictionary(Of String, cRequest)

    Private _parent As cClientVirtual

    Public Function Request(ByVal xml As XElement) As Boolean
        For Each s As XElement In xml.<requests>.Elements.ToList
            Process(s)
        Next
    End Function
    Private Sub Process(ByVal xml As XElement)
        Dim handler As Action(Of Object) = Controls.Process(xml.@action)
        If handler IsNot Nothing Then
            Dim oldREQUEST As cRequest = Nothing

            SyncLock RequestList
                ' The tag "auto" is rewritten into one built from the list count, the current
                ' millisecond and the time, instead of matching an earlier auto request by the
                ' literal tag.
                If xml.@tag = "auto" Then xml.@tag = "auto-" & RequestList.Count & "-" & Now.Millisecond & "-" & Now.ToString
                If RequestList.ContainsKey(xml.@tag) Then
                    oldREQUEST = RequestList(xml.@tag)
                    RequestList.Remove(xml.@tag)
                    oldREQUEST.WillBeDisposed()
                End If
            End SyncLock

            Dim newREQUEST As New cRequest(Me, xml)
            SyncLock RequestList
                RequestList.Add(xml.@tag, newREQUEST)
            End SyncLock

            newREQUEST.ThreadAdd(AddressOf ExecuteFce, New With {.fce = handler, .request = newREQUEST})

            ' The old request is disposed on a thread that is listed in that request itself, so
            ' its Dispose skips that thread when aborting the others.
            If oldREQUEST IsNot Nothing Then oldREQUEST.ThreadAdd(Sub() oldREQUEST.Dispose())
        End If
    End Sub
    Private Sub ExecuteFce(ByVal data As Object)
        Dim fce As Action(Of Object) = data.fce
        Dim request As cRequest = data.request

        Try
            fce.Invoke(request)
        Catch ex As Exception
            Log.Add("cRequests.ExecuteFce", ex.Message, cLog.msgType.exception)
        End Try
        SyncLock RequestList
            ' A newer request with the same tag may have replaced this one; its entry stays.
            If RequestList.ContainsKey(request.tag) AndAlso RequestList(request.tag) Is request Then RequestList.Remove(request.tag)
        End SyncLock

        If request.xml.<tracker>.Value <> "" Then
            request.Send(New XElement("jsexecute", New XAttribute("function", "jrequestend"), New XElement("tracker", request.xml.<tracker>.Value)), False)
        End If
        Log.Add("cRequests.ExecuteFce", "THREAD TIME: " & request.xml.@action & " = " & request.stopwatchTime & " s", cLog.msgType.information)

        request.Dispose()
        request = Nothing
    End Sub

    'construct....
    Public Sub New(ByVal parent As cClientVirtual)
        _parent = parent
    End Sub

    Public ReadOnly Property myParent As cClientVirtual
        Get
            Return _parent
        End Get
    End Property
End Class
