''' <summary>
''' Streams a URL to a local file in 256-byte chunks and raises events for start, total size,
''' progress, completion, failure and abort. Abort only sets a flag, which Download checks before
''' each read. With SafeFileName, the data goes to Location &amp; ".tmp", which replaces Location
''' only after a full read. Every error is caught, the partial file is deleted, and the method
''' returns False.
''' </summary>
Public Class cDwl

    Public Event DownloadStart()
    Public Event DownloadFailed()
    Public Event DownloadProgressChanged(ByVal percent As Integer)
    Public Event DownloadStartGetFileSize(ByVal filesize As Long)
    Public Event DownloadComplete()
    Public Event DownloadAbort()

    ''' <summary>
    ''' Set by Abort from another thread; it is reset at the start of each Download.
    ''' </summary>
    Private _abort As Boolean

    Public Function Download(ByVal URL As String, ByVal Location As String, Optional ByVal SafeFileName As Boolean = True) As Boolean
        Dim DestFile As System.IO.FileStream = Nothing
        Dim objWebResp As System.Net.WebResponse = Nothing
        Dim DestFileName As String = Location

        Dim data() As Byte
        Dim numBytesRead As Integer = 0
        Dim totalBytesRead As Integer

        _abort = False

        Try
            ' ReDim data(256) gives 257 elements, but each Read fills at most 256.
            ReDim data(256)

            If SafeFileName Then
                DestFileName = Location & ".tmp"
            End If

            'AutoDir
            If IO.Directory.Exists(DestFileName.Substring(0, DestFileName.LastIndexOf("\"))) = False Then
                IO.Directory.CreateDirectory(DestFileName.Substring(0, DestFileName.LastIndexOf("\")))
            End If

            'events
            RaiseEvent DownloadStart()
            'Die Datei wird erstellt
            DestFile = New System.IO.FileStream(DestFileName, IO.FileMode.Create, System.IO.FileAccess.Write)

            Dim objWebReq As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            objWebResp = objWebReq.GetResponse()

            'events
            RaiseEvent DownloadStartGetFileSize(objWebResp.ContentLength)

            Dim strmResp As System.IO.Stream = objWebResp.GetResponseStream()

            ' Read the buffer size from the webresponse into the array 
            Dim iOldProgressValue As Integer = 0
            Dim iCurrentProgressValue As Integer = 0
            Do
                ' The abort is noticed only between chunks. Throwing sends control to the catch,
                ' which deletes the partial file and also raises DownloadFailed.
                If _abort Then
                    RaiseEvent DownloadAbort()
                    Throw New Exception("Download aborted")
                End If

                numBytesRead = strmResp.Read(data, 0, 256)

                'write the readed Bytes to the hddfile
                DestFile.Write(data, 0, numBytesRead)
                totalBytesRead += numBytesRead

                ' Caps the byte count at ContentLength so the percentage cannot exceed 100.
                If objWebResp.ContentLength < totalBytesRead Then
                    iCurrentProgressValue = CType(objWebResp.ContentLength, Integer)
                Else
                    iCurrentProgressValue = totalBytesRead
                End If

                'report progress
                ' An empty body (ContentLength 0) is complete at once: 100 / 0 would give NaN.
                Dim iNewProgressValue As Integer = If(objWebResp.ContentLength = 0, 100, Convert.ToInt32((100.0R / objWebResp.ContentLength) * iCurrentProgressValue))
                ' Progress is raised only when the whole-number percent changes. For example, with
                ' 1000 bytes expected and 250 read, it raises 25 once.
                If iOldProgressValue <> iNewProgressValue Then
                    RaiseEvent DownloadProgressChanged(iNewProgressValue)
                    iOldProgressValue = iNewProgressValue
                End If


            Loop While Not numBytesRead = 0

            ' close all files and streams
            strmResp.Close()
            DestFile.Close()


            ' Any existing file at Location is deleted first, so the rename does not fail on an
            ' existing target.
            If SafeFileName Then
                If IO.File.Exists(Location) Then
                    My.Computer.FileSystem.DeleteFile(Location)
                End If
                Rename(DestFileName, Location)
            End If

            RaiseEvent DownloadComplete()
            Return True
        Catch ex As Exception
            Try
                If Not DestFile Is Nothing Then
                    DestFile.Close()
                    DestFile = Nothing
                End If
                ' Closing the response also closes its stream and frees the connection.
                If Not objWebResp Is Nothing Then objWebResp.Close()
                ' With SafeFileName this deletes the .tmp file, leaving any earlier file at
                ' Location untouched.
                My.Computer.FileSystem.DeleteFile(DestFileName)
            Catch
            End Try

            RaiseEvent DownloadFailed()
            GlobalModule.Log.Add("cDwl.Download", ex.Message, cLog.msgType.critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Callable from another thread while Download runs; it takes effect before the next chunk is
    ''' read.
    ''' </summary>
    Public Sub Abort()
        _abort = True
    End Sub
End Class
