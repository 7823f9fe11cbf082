''' <summary>
''' Stand-in for the browser engine that runs the skin page (skins/izy/layout.html): Mono's
''' WebBrowser has none here. It starts the player through TalviLix's own Main and then does the
''' page's part: each line of standard input, the XML that the page's request() builds, goes to
''' GUIinput.Request as window.external.Request hands it on ("wait N" waits N seconds), and each
''' message that the player sends to the page is printed on a line of its own, as jResponse,
''' jEvent, jGrid, jRequestEnd, jInsertProcess or jRemoveProcess would receive it (onPlayerTick and
''' onDownloadTick are counted). At the end of the input it waits until nothing has come for two
''' seconds and ends through the player's own exit.
''' </summary>
Module Program

    Private lastMessage As DateTime = DateTime.Now
    Private playerTicks, downloadTicks As Integer

    Sub Main()
        Dim player As New Thread(AddressOf Global.TalviLix.Main.Main)
        player.SetApartmentState(ApartmentState.STA)
        player.Start()

        ' The main window is up once the log window, whose loop runs after it is shown, has a handle.
        While WindowForLog Is Nothing OrElse Not WindowForLog.IsHandleCreated OrElse MainWindow Is Nothing
            If Not player.IsAlive Then Exit Sub
            Thread.Sleep(100)
        End While

        Dim page As cClientVirtual = Clients.connect(New PageClient, "Page")
        Dim input As New GUIinput(page.id)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            If line.StartsWith("wait ") Then
                Thread.Sleep(CInt(Val(line.Substring(5)) * 1000))
            ElseIf line.Trim <> "" Then
                Dim request As String = line
                Try
                    WindowForLog.Invoke(Sub() input.Request(request))
                Catch ex As Exception
                    Console.WriteLine("script error: " & ex.GetBaseException.Message)
                End Try
            End If
            line = Console.ReadLine()
        End While

        lastMessage = DateTime.Now
        While (DateTime.Now - lastMessage).TotalSeconds < 2
            Thread.Sleep(100)
        End While
        Console.WriteLine("onPlayerTick x " & playerTicks & ", onDownloadTick x " & downloadTicks)
        WindowForLog.Invoke(Sub() ExitApplication())
    End Sub

    Private Sub Print(ByVal [function] As String, ByVal ParamArray args As String())
        lastMessage = DateTime.Now
        Console.WriteLine([function] & "(" & String.Join(", ", args).Replace(vbCr, "").Replace(vbLf, " ") & ")")
    End Sub

    ''' <summary>What reaches the page, routed as cGUI routes it to the page's functions.</summary>
    Friend Sub Received(ByVal xml As XElement)
        Select Case xml.Name.ToString
            Case "jsexecute"
                Select Case xml.@<function>
                    Case "jrequestend"
                        Print("jRequestEnd", xml.<tracker>.Value)
                    Case "jgrid"
                        Print("jGrid", xml.<html>.Value)
                    Case "jinsertprocess"
                        Print("jInsertProcess", xml.<tag>.Value, xml.<text>.Value)
                    Case "jremoveprocess"
                        Print("jRemoveProcess", xml.<tag>.Value)
                End Select
            Case "event"
                If xml.@name = "onPlayerTick" Then
                    playerTicks += 1
                ElseIf xml.@name = "onDownloadTick" Then
                    downloadTicks += 1
                Else
                    Print("jEvent", xml.@name, Xml2JSON(xml))
                End If
            Case "system"
                ' for the GUI client, not for its page
            Case Else
                Print("jResponse", Xml2JSON(xml))
        End Select
    End Sub

End Module

''' <summary>The page's client beside the GUI, as the mini player's; its messages come on the UI thread.</summary>
Friend Class PageClient
    Inherits cClientVirtual

    Public Overrides ReadOnly Property synchObj As ISynchronizeInvoke
        Get
            Return WindowForLog
        End Get
    End Property

    Public Overrides Sub ProcessResponse(ByVal xml As XElement)
        Received(xml)
    End Sub

    Public Overrides Sub Init(ByVal id As Integer)
        _id = id
    End Sub

    Public Overrides Sub Unload()
    End Sub

    Public Overrides Function Activate(Optional ByVal ifClientHasGUIopenIt As Boolean = True) As Object
        Return Nothing
    End Function
End Class
