''' <summary>
''' Holds the state of one running request built from an XML element: the parent collection, the
''' element's tag and a stopwatch started at construction. The request's work runs on threads
''' started through ThreadAdd. When Dispose is called, callbacks registered with
''' ActionBeforeAbortAdd run first, and then every other live thread of the request is aborted.
''' WillBeDisposed clears the active flag, after which Send stops forwarding output to the client.
''' Otherwise Send either wraps the output in a goq element together with the request XML or passes
''' it through unchanged.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Friend Class cRequest
    Private _parent As cRequests
    Private _id As Integer
    Private _tag As String, _xml As XElement

    Private _start As Date
    Private _stopwatch As Stopwatch
    Private _threads As List(Of Threading.Thread)
    Private _callsBeforeAbort As List(Of Action)
    ''' <summary>
    ''' Starts true and is only ever set false, by WillBeDisposed, so once a request is marked it
    ''' sends nothing more.
    ''' </summary>
    Private _isActive As Boolean = True

    Public Sub New(ByVal parent As cRequests, ByVal xml As XElement)
        Dim rand As New Random()
        _id = rand.Next

        _parent = parent
        _tag = xml.@tag
        _xml = xml
        _start = Now
        _stopwatch = New Stopwatch
        _stopwatch.Start()
        _threads = New List(Of Threading.Thread)
        _callsBeforeAbort = New List(Of Action)
    End Sub

    Public Function ThreadAdd(ByVal fce As Action(Of Object), Optional ByVal arg As Object = Nothing) As Threading.Thread
        Try
            ' The thread runs the delegate's Invoke with the object later given to Start, so arg
            ' reaches fce as its single parameter.
            Dim req As New Threading.Thread(AddressOf fce.Invoke)
            SyncLock _threads
                _threads.Add(req)
            End SyncLock
            ' The thread is listed before it starts, so Dispose can find it even if it ends at
            ' once.
            req.Start(arg)
            Return req
        Catch ex As Exception
            ' On failure the caller gets Nothing instead of an exception.
            Log.Add("oRequest.ThreadAdd", ex.Message, cLog.msgType.exception)
            Return Nothing
        End Try
    End Function

    Public Sub ActionBeforeAbortAdd(ByVal fce As Action)
        Try
            SyncLock _callsBeforeAbort
                _callsBeforeAbort.Add(fce)
            End SyncLock
        Catch ex As Exception
            Log.Add("oRequest.ActionBeforeAbortAdd", ex.Message, cLog.msgType.exception)
        End Try
    End Sub

    Public Sub Dispose()
        Try
            ' Callbacks run in the order they were added, before any thread is aborted. One Try
            ' covers both loops, so if a callback throws, the error is logged and no thread is
            ' aborted.
            SyncLock _callsBeforeAbort
                For Each fce As Action In _callsBeforeAbort
                    fce.Invoke()
                Next
            End SyncLock

            SyncLock _threads
                For Each thr As Threading.Thread In _threads
                    ' Dispose can run on one of this request's own threads, so that thread is
                    ' skipped rather than aborted and finishes on its own.
                    If thr IsNot System.Threading.Thread.CurrentThread AndAlso thr.IsAlive Then thr.Abort()
                Next
            End SyncLock
        Catch ex As Exception
            Log.Add("oRequest.Disapose", ex.Message, cLog.msgType.exception)
        End Try
    End Sub
    Public Sub WillBeDisposed()
        _isActive = False
    End Sub

    Public Sub Send(ByVal xml As XElement, Optional ByVal withHeader As Boolean = True)
        If _isActive Then
            If withHeader Then
                Dim respons As New XElement("goq")

                ' The reply is shaped as goq holding the request element followed by a responses
                ' element that contains xml, so the reply carries the request, and its tag, that
                ' it answers.
                respons.Add(_xml)
                respons.Add(New XElement("responses", xml))

                _parent.myParent.sendResponse(respons)
            Else
                _parent.myParent.sendResponse(xml)
            End If
        End If
    End Sub

    Public ReadOnly Property xml As XElement
        Get
            Return _xml
        End Get
    End Property
    Public ReadOnly Property tag As String
        Get
            Return _tag
        End Get
    End Property
    Public ReadOnly Property userID As String
        Get
            Return CStr(_parent.myParent.userID)
        End Get
    End Property
    Public ReadOnly Property stopwatchTime As Single
        Get
            ' Milliseconds are divided by 1000 and rounded to three places, so 1234 ms gives
            ' 1.234.
            Return CSng(Math.Round(_stopwatch.ElapsedMilliseconds / 1000, 3))
        End Get
    End Property
End Class
