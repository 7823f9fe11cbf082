' Connects the mini player window to the client framework by routing incoming XML messages to the
' window's update handlers and wrapping outgoing requests. The constructor creates the window
' first and then the handler object bound to that same window. ProcessResponse sends event
' messages to handlers chosen by their name attribute, and treats other messages as response
' lists. synchObj exposes the window so that callers can marshal work onto its thread. Send needs
' the id stored by Init.
Imports System.Xml.Linq

Class cMiniPlayer
    Inherits cClientVirtual

    Private window As MiniPlayer
    Private MiniPlayerFunctions As cMiniPlayerFunctions

    ''' <summary>
    ''' The window is returned even when it is not shown, so the caller can still get the form.
    ''' </summary>
    Public Overrides Function Activate(Optional ifClientHasGUIopenIt As Boolean = True) As Object
        If ifClientHasGUIopenIt Then
            window.Show()
        End If

        Return window
    End Function
    Public Overrides Sub Init(id As Integer)
        _id = id
    End Sub
    Public Overrides Sub ProcessResponse(xml As System.Xml.Linq.XElement)
        Dim ns As XNamespace = ""

        Try
            ' The element name marks an event, and its name attribute picks the handler; unknown
            ' event names are ignored.
            If xml.Name.ToString = "event" Then

                Select Case xml.@name
                    Case "onPlayerTick"
                        MiniPlayerFunctions.onPlayerTick(xml)

                    Case "onTrackChange"
                        MiniPlayerFunctions.onTrackChange(xml)

                    Case "onVolumeChange"
                        MiniPlayerFunctions.onVolumeChange(xml)
                End Select

            Else
                ' Each child of responses is matched by element name; only clientinit changes the
                ' window.
                For Each e As XElement In xml.Elements(ns + "responses").Elements()
                    Select Case e.Name
                        Case ns + "clientinit"
                            MiniPlayerFunctions.ClientInit(e)

                        Case ns + "player.setvolume"
                        Case ns + "player.next"
                        Case ns + "player.prev"

                    End Select
                Next
            End If
        Catch ex As Exception
            ' Handler failures, such as a non-numeric percent in onVolumeChange, end here as a
            ' message box instead of reaching the caller.
            MsgBox("GUI.Process error: " & vbCrLf & ex.Message)
        End Try
    End Sub

    Public Overrides ReadOnly Property synchObj As System.ComponentModel.ISynchronizeInvoke
        Get
            Return Me.window
        End Get
    End Property

    Public Sub New()
        ' The window must exist before the handler object, which keeps a reference to it.
        window = New MiniPlayer(Me)

        MiniPlayerFunctions = New cMiniPlayerFunctions(window)
    End Sub

    Public Sub Send(ByVal xml As XElement)
        Dim ns As XNamespace = ""
        ' The result has the shape <solsatix><requests>xml</requests></solsatix>.
        Dim r As New XElement(ns + "solsatix")
        Dim requests, body As XElement


        requests = New XElement(ns + "requests")
        requests.Add(xml)

        r.Add(requests)

        body = r
        ' The id passed is the one stored by Init.
        GlobalModule.Clients.Request(Me._id, body)
    End Sub

    Public Overrides Sub Unload()
    End Sub
End Class
