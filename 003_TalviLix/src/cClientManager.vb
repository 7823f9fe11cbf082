Imports System.Xml.Linq

Friend Class cClientManager

    Dim _clientsList As New Dictionary(Of Integer, cClientVirtual)

    Public Event ClientDisconnect(ByVal clientID As Integer, ByVal userID As Integer)

    Public Function connect(ByVal client As cClientVirtual, Optional ByVal title As String = "") As cClientVirtual

        Dim cID As Integer

        SyncLock _clientsList

            ' The new ID starts at the current count and climbs past taken keys; with IDs 0, 1 and
            ' 3 in use the count is 3, 3 is taken, so 4 is chosen.
            cID = _clientsList.Count

            Do While _clientsList.ContainsKey(cID)
                cID += 1
            Loop

            _clientsList.Add(cID, client)

            ' Init runs under the lock, so broadcast and Request, which also take the lock, cannot
            ' reach the client before it has its ID.
            client.Init(cID)

        End SyncLock

        ' Logged outside the lock: the log waits for the UI thread, which may be waiting for the lock.
        log.Add("cClientManager.connect", "Client ID: " & cID, cLog.msgType.information)

        Return client

    End Function

    Public Sub disconnect(ByVal clientID As Integer)

        Try

            SyncLock _clientsList
                ' The event fires before removal so handlers still get the user ID; an unknown ID
                ' throws here, and the catch logs it and skips unload and removal.
                RaiseEvent ClientDisconnect(clientID, _clientsList(clientID).userID)

                ' vymazanie z jednotlivych zoznamov

                _clientsList(clientID).Unload()

                _clientsList.Remove(clientID)

            End SyncLock

            ' spustenie collectora
            GC.ReleaseMemory()
            log.Add("cClientManager.disconnect", "Client ID: " & clientID, cLog.msgType.information)

        Catch ex As Exception
            log.Add("cClientManager.disconnect", ex.Message, cLog.msgType.information)
        End Try

    End Sub

    Public Sub broadcast(ByVal xml As XElement)

        Try

            ' Copied under the lock, so a connect or disconnect meanwhile does not break the loop.
            Dim clients As KeyValuePair(Of Integer, cClientVirtual)()
            SyncLock _clientsList
                clients = _clientsList.ToArray
            End SyncLock
            For Each client In clients
                ' One failing send reaches the outer catch and stops the rest of the broadcast.
                client.Value.sendResponse(xml)
            Next

        Catch ex As Exception
            log.Add("cClientManager.broadcast", ex.Message, cLog.msgType.information)
        End Try

    End Sub

    Public Sub Request(ByVal client As Integer, ByVal xml As XElement)

        Dim target As cClientVirtual
        SyncLock _clientsList
            ' An unknown ID throws and is not caught here; the request itself runs outside the
            ' lock.
            target = _clientsList(client)
        End SyncLock
        target.Requests.request(xml)

    End Sub

    Public ReadOnly Property count
        Get
            ' Read without the lock, so it may be stale while clients connect or disconnect.
            Return _clientsList.Count
        End Get
    End Property

    Public Function clientsUserID() As Integer()

        Try

            Dim userIDs() As Integer

            SyncLock _clientsList

                ' With no clients the bound is -1, which yields an empty array.
                ReDim userIDs(_clientsList.Count - 1)

                Dim clientIndex As Integer = 0
                For Each client In _clientsList.Values
                    userIDs(clientIndex) = client.userID
                    clientIndex += 1
                Next

                Return userIDs

            End SyncLock

        Catch ex As Exception
            log.Add("cClientManager.clientsID", ex.Message, cLog.msgType.critical)
            ' Callers get Nothing rather than an array when this fails.
            Return Nothing
        End Try

    End Function

    Public Sub CheckClients(ByVal clients As XElement)

    End Sub

End Class
