''' <summary>
''' Wraps a GUI form as a connectable client and feeds it the XML responses it receives.
''' ProcessResponse calls page JavaScript functions through the form's browser, based on the root
''' element name and attributes, and logs traffic. "system" messages log users in or out, keeping
''' _userID in step with User.localUserID and, on login, adding the user to the SQLite user table.
''' Init, Activate and Unload cover the form's lifecycle, and synchObj exposes the form so callers
''' can run work on its UI thread.
''' </summary>
Class cGUI
    Inherits cClientVirtual


    Private window As GUI
    Public Sub New()
        ' Passing Me gives the form its owning client, whose id the form uses for scripting and
        ' disconnecting.
        window = New GUI(Me)
    End Sub

    ''' <summary>
    ''' The form implements ISynchronizeInvoke, so callers can use it to marshal response handling
    ''' onto the UI thread.
    ''' </summary>
    Public Overrides ReadOnly Property synchObj() As System.ComponentModel.ISynchronizeInvoke
        Get
            Return window
        End Get
    End Property

    ''' <summary>
    ''' Routing depends on the root element name: jsexecute, event, system, or anything else as a
    ''' plain response. Any exception is logged, and a malformed element or a missing page
    ''' function drops the message.
    ''' </summary>
    Public Overrides Sub ProcessResponse(ByVal xml As System.Xml.Linq.XElement)
        Try

            If xml.Name.ToString = "jsexecute" Then

                ' The function attribute picks which page function receives which child element
                ' values.
                Select Case xml.@<function>
                    Case "jrequestend"
                        window.GEngine.Document.InvokeScript("jRequestEnd", {xml.<tracker>.Value})
                    Case "jgrid"
                        window.GEngine.Document.InvokeScript("jGrid", {xml.<html>.Value})
                    Case "jinsertprocess"
                        window.GEngine.Document.InvokeScript("jInsertProcess", {xml.<tag>.Value, xml.<text>.Value})
                    Case "jremoveprocess"
                        window.GEngine.Document.InvokeScript("jRemoveProcess", {xml.<tag>.Value})
                End Select

            ElseIf xml.Name.ToString = "event" Then

                ' Events go to jEvent with the event name and the whole element converted to JSON.
                window.GEngine.Document.InvokeScript("jEvent", {xml.@name, GlobalModule.Xml2JSON(xml)})
                ' Frequent tick events are skipped in the communication log to keep it readable.
                If xml.@name <> "onPlayerTick" And xml.@name <> "onDownloadTick" Then Log.CommunicationXml(cLog.xmlType.response, "EVENT: " & xml.@name & vbNewLine & vbNewLine & xml.ToString)

            ElseIf xml.Name.ToString = "system" Then

                Select Case xml.@name
                    Case "userlogin"
                        _loginUser(xml.<id>.Value, xml.<user>.Value)

                    Case "userlogout"
                        ' A logout takes effect only when its id matches the user currently logged
                        ' in.
                        If xml.<id>.Value = _userID Then _logoutUser()

                End Select

            Else
                ' Times how long the page's jResponse call takes, reported in seconds rounded to
                ' three decimals.
                Dim executionTime As New Stopwatch()
                executionTime.Start()

                ' send XML
                window.GEngine.Document.InvokeScript("jResponse", {Xml2JSON(xml)})

                'LOG XML response
                Log.CommunicationXml(cLog.xmlType.response, xml.ToString)

                ' množná informace
                Dim info As String = String.Empty
                Try
                    ' Joins the child element names of the second child's first child with ", ",
                    ' for example "a, b". Any missing element throws and leaves info empty.
                    For Each variableNode In xml.Elements.ElementAt(1).Elements.ElementAt(0).Elements
                        info &= IIf(info = "", "", ", ") & variableNode.Name.ToString
                    Next
                Catch

                End Try

                'write execution time
                Log.Add("cRequest.send", "JS EXECUTE TIME: " & xml.Elements.ElementAt(1).Elements.ElementAt(0).Name.ToString & " [ " & info & " ]: " & Math.Round(executionTime.ElapsedMilliseconds / 1000, 3) & " s", cLog.msgType.information)
            End If


        Catch ex As Exception
            Log.Add("cGUI.ProcessResponse", ex.Message, cLog.msgType.critical)
        End Try
    End Sub


    Private Sub _loginUser(ByVal id As Integer, ByVal username As String)
        'create user if is not inserted in database
        Dim SQLcon As SQLite.SQLiteConnection = SQL.NewSQLconnection(Nothing)
        ' The user is inserted only when the lookup's id column comes back as "0".
        If SQL.SQLoneRow(SQLcon, "SELECT id FROM user WHERE id='" & id & "'", True)("id") = "0" Then
            SQLcon = SQL.NewSQLconnection(Nothing)
            ' Doubling single quotes keeps the user name inside the SQL string literal; INSERT OR
            ' REPLACE overwrites any existing row with the same id.
            SQL.SQLexecute(SQLcon, "INSERT OR REPLACE INTO user (id,user) VALUES ('" & id & "','" & Replace(username, "'", "''") & "')", True)
        End If

        'set user id
        _userID = id
        ' The shared User state is updated together with this client, so later Init calls pick up
        ' the same user.
        User.localUserID = id

        'Media check
        Media.local.SongScore(id, Nothing, -99, Nothing, True, False, True)
    End Sub

    Private Sub _logoutUser()
        _userID = 0
        User.localUserID = 0
    End Sub


    ''' <summary>
    ''' Stores the client id; the current user comes from User.localUserID, falling back to 0 if
    ''' reading it throws.
    ''' </summary>
    Public Overrides Sub Init(ByVal id As Integer)
        _id = id
        Try
            _userID = User.localUserID
        Catch
            _userID = 0
        End Try
    End Sub


    ''' <summary>
    ''' The form is shown only when asked, but is always returned to the caller.
    ''' </summary>
    Public Overrides Function Activate(Optional ByVal ifClientHasGUIopenIt As Boolean = True) As Object
        If ifClientHasGUIopenIt Then window.Show()
        Return window
    End Function


    ''' <summary>
    ''' After this the field is Nothing, so synchObj returns Nothing.
    ''' </summary>
    Public Overrides Sub Unload()
        window.Dispose()
        window.Close()
        window = Nothing
    End Sub


End Class
