''' <summary>
''' Uživatel přehrávače a klient aplikačního serveru (GlobalSettings server/url, api.php). Kdo je
''' přihlášen (místní uživatel, předplatné) a zda server odpovídá (online/offline).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class cUser

    Public Enum loginType As Integer
        license = 0
        user = 1
    End Enum

    Public Enum logType As Integer
        playError = 0
        WMRRproblem = 1
        licenseFailed = 2
        downloadFailed = 3
        durationCorrection = 4
    End Enum

    Private _onlineMode As Boolean = False
    Private _appServerInitialized As Boolean = False
    ''' <summary>
    ''' Set only on the thread of ServerInit, so its own request can reach the server while the
    ''' rest of the program still sees the offline state.
    ''' </summary>
    <ThreadStatic()> Private Shared _serverTest As Boolean
    Private _sessionHash As String = ""
    Private _localUserID As Integer = 0
    Private _licenseID As Integer = 0
    Private _izyUser As String = ""
    Private _izyPass As String = ""
    Private _izySubscriptionName As String = ""
    Private _izyLicenseDate As String = ""

    Public ReadOnly Property OnlineMode() As Boolean
        Get
            Return _onlineMode OrElse _serverTest
        End Get
    End Property
    Public ReadOnly Property appServerInitialized() As Boolean
        Get
            Return _appServerInitialized
        End Get
    End Property
    Public ReadOnly Property sessionHash() As String
        Get
            Return _sessionHash
        End Get
    End Property
    Public Property localUserID() As Integer
        Get
            Return _localUserID
        End Get
        Set(ByVal value As Integer)
            _localUserID = value
        End Set
    End Property
    ''' <summary>
    ''' 0 means no subscription. Only the server's answer to a licence login sets it.
    ''' </summary>
    Public ReadOnly Property licenseID() As Integer
        Get
            Return _licenseID
        End Get
    End Property
    Public ReadOnly Property izyUser() As String
        Get
            Return _izyUser
        End Get
    End Property
    Public ReadOnly Property izyPass() As String
        Get
            Return _izyPass
        End Get
    End Property
    Public ReadOnly Property izySubscriptionName() As String
        Get
            Return _izySubscriptionName
        End Get
    End Property
    Public ReadOnly Property izyLicenseDate() As String
        Get
            Return _izyLicenseDate
        End Get
    End Property

    Public Sub resetSessionHash()
        _sessionHash = ""
    End Sub

    ''' <summary>
    ''' Asks the server for a session. On success the stored subscription is signed in again and
    ''' components newer than AppVersion are downloaded to data\tmp for the updater. When the
    ''' server does not answer the player stays offline and the watchdog calls this again.
    ''' </summary>
    Public Sub ServerInit(ByVal firstStart As Boolean)
        Dim answer As XElement
        Try
            _serverTest = True
            answer = ServerAction("init", <data>
                                              <firststart><%= IIf(firstStart, "1", "0") %></firststart>
                                              <version><%= AppVersion %></version>
                                          </data>, 2, 0, 0, Nothing)
        Finally
            _serverTest = False
        End Try

        Try
            If answer Is Nothing OrElse answer.<status>.<code>.Value <> "0" Then Exit Sub
            _sessionHash = answer.<hash>.Value
            _appServerInitialized = True
            _onlineMode = True
            Log.Add("cUser.ServerInit", "Aplikační server inicializován", cLog.msgType.information)

            'přehrání uložená v režimu offline
            Media.local.SongPlayed_SendCachedData()

            'předplatné z minula - licenci přizná jen odpověď serveru
            Dim stored As Dictionary(Of String, String) = SQL.SQLoneRow(Nothing, "SELECT username, password FROM license WHERE password<>'' ORDER BY id DESC LIMIT 1", True)
            If stored("username") <> "0" Then LogIn(loginType.license, stored("username"), stored("password"), Nothing)

            'komponenty pro AutoUpdate
            For Each component As XElement In answer.<components>.Elements
                If Val(component.<version>.Value) > Val(AppVersion) Then
                    Dim dwl As New cDwl
                    If dwl.Download(GlobalSettings.<server>.<url>.Value & "download.php?action=components&component=" & component.<name>.Value, RootPath & "\..\data\tmp\" & component.<name>.Value & ".tmp", True) Then
                        Updated = True
                        Log.Add("cUser.ServerInit", "Komponenta " & component.<name>.Value & " (" & component.<version>.Value & ") stažena", cLog.msgType.information)
                    End If
                End If
            Next
        Catch ex As Exception
            Log.Add("cUser.ServerInit", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends data to api.php?action=... and returns the server's XML, or Nothing when the server
    ''' does not answer (the player then goes offline) or the answer is not XML. cache is the
    ''' lifetime of the answer in the Http cache in minutes, 0 means no cache.
    ''' </summary>
    Public Function ServerAction(ByVal action As String, ByVal data As XElement, Optional ByVal attempts As Byte = 3, Optional ByVal cache As Integer = 0, Optional ByVal userID As Integer = 0, Optional ByVal request As cRequest = Nothing) As XElement
        Try
            If userID = 0 Then userID = _localUserID
            Dim url As String = GlobalSettings.<server>.<url>.Value & "api.php?action=" & Uri.EscapeDataString(action) & _
                                "&hash=" & _sessionHash & "&user=" & userID & _
                                "&data=" & Uri.EscapeDataString(If(data Is Nothing, "", data.ToString(SaveOptions.DisableFormatting)))
            Dim answer As String = Http.GetContent(url, cache, cache > 0, CInt(GlobalSettings.<catalogue>.<sylaza>.<timeout>.<serveraction>.Value), request, attempts)

            If answer = "" Then
                'server neodpovida - offline, watchdog zkusi ServerInit
                If _onlineMode Then Log.Add("cUser.ServerAction", "Přechod do Offline stavu (" & action & ")", cLog.msgType.information)
                _onlineMode = False
                _appServerInitialized = False
                Return Nothing
            End If

            Return XElement.Parse(answer)
        Catch ex As Exception
            Log.Add("cUser.ServerAction", action & ": " & ex.Message, cLog.msgType.exception)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the server's answer (status/code "0" is a success) or Nothing when offline. A user
    ''' login is handed to the request's client, which stores the user and sets localUserID.
    ''' </summary>
    Public Function LogIn(ByVal type As loginType, ByVal user As String, ByVal password As String, ByVal request As cRequest) As XElement
        Try
            Dim answer As XElement = ServerAction("login", <data>
                                                               <type><%= type.ToString %></type>
                                                               <username><%= user %></username>
                                                               <password><%= password %></password>
                                                           </data>, 2, 0, 0, request)
            If answer Is Nothing OrElse answer.<status>.<code>.Value <> "0" Then Return answer

            If type = loginType.license Then
                _licenseID = Convert.ToInt32(answer.<license>.<id>.Value)
                _izyUser = user
                _izyPass = password
                _izySubscriptionName = answer.<license>.<sid>.Value
                _izyLicenseDate = answer.<license>.<notafter>.Value
                SQL.SQLexecute(Nothing, "INSERT OR REPLACE INTO license (id, kid, notafter, username, password, subscription) VALUES (@id, @kid, @notafter, @username, @password, @subscription)", True, _
                               {New SQLite.SQLiteParameter("@id", _licenseID), New SQLite.SQLiteParameter("@kid", answer.<license>.<kid>.Value), _
                                New SQLite.SQLiteParameter("@notafter", _izyLicenseDate), New SQLite.SQLiteParameter("@username", user), _
                                New SQLite.SQLiteParameter("@password", password), New SQLite.SQLiteParameter("@subscription", _izySubscriptionName)})
            ElseIf request Is Nothing Then
                _localUserID = Convert.ToInt32(answer.<user>.<id>.Value)
            Else
                request.Send(<system name="userlogin">
                                 <id><%= answer.<user>.<id>.Value %></id>
                                 <user><%= answer.<user>.<name>.Value %></user>
                             </system>, False)
            End If

            Return answer
        Catch ex As Exception
            Log.Add("cUser.LogIn", ex.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function

    Public Sub LogOut(ByVal type As loginType, ByVal request As cRequest)
        Try
            ServerAction("logout", <data>
                                       <type><%= type.ToString %></type>
                                   </data>, 2, 0, 0, request)

            If type = loginType.license Then
                SQL.SQLexecute(Nothing, "UPDATE license SET password='' WHERE id=@id", True, {New SQLite.SQLiteParameter("@id", _licenseID)})
                _licenseID = 0
                _izyUser = ""
                _izyPass = ""
                _izySubscriptionName = ""
                _izyLicenseDate = ""
            ElseIf request Is Nothing Then
                _localUserID = 0
            Else
                request.Send(<system name="userlogout">
                                 <id><%= request.userID %></id>
                             </system>, False)
            End If
        Catch ex As Exception
            Log.Add("cUser.LogOut", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the registration form to the server and returns its answer.
    ''' </summary>
    Public Function izyRegistration(ByVal request As cRequest) As XElement
        Dim answer As XElement = ServerAction("registration", request.xml, 2, 0, 0, request)
        If answer Is Nothing Then answer = <registration><status><code>-1</code></status></registration>
        Return answer
    End Function

    ''' <summary>
    ''' Sent on its own thread, so a server that does not answer never holds up the caller.
    ''' </summary>
    Public Sub ServerLog(ByVal type As logType, ByVal data As String)
        Dim th As New Threading.Thread(AddressOf _ServerLog)
        th.Start(<data>
                     <type><%= type.ToString %></type>
                     <value><%= data %></value>
                 </data>)
    End Sub

    Private Sub _ServerLog(ByVal data As Object)
        ServerAction("log", data, 2, 0, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Midnight check of the root licences stored for the signed-in subscription.
    ''' </summary>
    Public Sub ChechRootLicenseComplete()
        Try
            If _licenseID = 0 OrElse SylazaCheckRootLicense Is Nothing Then Exit Sub
            Dim template As XElement = <license>
                                           <kid>%kid%</kid>
                                           <notafter>%notafter%</notafter>
                                       </license>
            Dim licenses As XElement = SQL.SQLtoXML(Nothing, "SELECT kid, notafter FROM license WHERE username=@username", template.ToString, True, "licenses", Nothing, {New SQLite.SQLiteParameter("@username", _izyUser)})
            For Each lic As XElement In licenses.Elements
                SylazaCheckRootLicense(lic.<notafter>.Value, lic.<kid>.Value)
            Next
        Catch ex As Exception
            Log.Add("cUser.ChechRootLicenseComplete", ex.Message, cLog.msgType.critical)
        End Try
    End Sub

End Class
