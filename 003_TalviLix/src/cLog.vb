''' <summary>
''' Collects diagnostic messages and request/response traffic into a log window's list boxes, one
''' list per message category, and can also append each entry to a text file. The constructor must
''' run first: it sets up the window, the SynchObject used for marshalling and the ListBoxes map
''' that Add and _log depend on. Add and CommunicationServer check the DevelopmentMode flag and the
''' window's EnableLog box, then hand an anonymous object holding type and msg to CallFce. CallFce
''' runs the real writer on the window's thread. A separate small class classifies the Windows
''' version once, when it is constructed.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class cLog

#Region "Enums"
    ''' <summary>
    ''' Selects the direction label written with each entry, "&gt; Request" for request and
    ''' "Response" otherwise.
    ''' </summary>
    Enum xmlType
        request
        response
    End Enum

    ''' <summary>
    ''' The numeric values 0, 1 and 2 are used directly as indexes into ListBoxes, so critical = 2
    ''' keeps it mapped to the third slot.
    ''' </summary>
    Enum msgType
        exception
        information
        critical = 2
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Set to the log window in the constructor; CallFce uses it whenever no other target is
    ''' passed, so delegates run on the thread that owns the window.
    ''' </summary>
    Private SynchObject As System.ComponentModel.ISynchronizeInvoke
    Private _logWindow As LogWindow
    ''' <summary>
    ''' Declared with upper bound 2, giving three slots (0 to 2), one per msgType value.
    ''' </summary>
    Private ListBoxes(2) As ListBox
#End Region

#Region "Subs"
    ''' <summary>
    ''' Opens the file in append mode on every call, creating it if absent, writes one line and
    ''' closes it again.
    ''' </summary>
    Private Sub _logToFile(ByVal line As String)

        ' Pripojenie sa k LOG .txt suboru + vytvorenie
        Dim writer As New System.IO.StreamWriter("C:\TalviLix\log.txt", True)

        writer.WriteLine(line)
        writer.Close()

    End Sub

    ''' <summary>
    ''' The entry is formatted here as "time&lt;tab&gt;   from: &lt;tab&gt;   message" and passed to
    ''' _log through CallFce with Nothing, so the window's SynchObject is used.
    ''' </summary>
    Public Sub Add(ByVal from As String, ByVal message As String, Optional ByVal type As msgType = msgType.information)

        If Not DevelopmentMode Then Exit Sub

        ' Ak je Log okno nastevene na enable log, tak potom bude logovat
        If _logWindow.EnableLog.Checked Then

            ' CallFce sa vyuziva, ak existuje objekt v ktorom sa nachadzame.
            CallFce(AddressOf _log, New With {.type = type, .msg = Now.ToLongTimeString() & ControlChars.Tab & "   " & from & ": " & ControlChars.Tab & "   " & message}, Nothing)


        End If
    End Sub
    Public Sub CommunicationXml(ByVal type As xmlType, ByVal XmlString As String)



        If Not DevelopmentMode Then Exit Sub

        If _logWindow.EnableLog.Checked Then

            ' Pridanie
            _logWindow.RequestList.Items.Add((Now.ToLongTimeString() & ControlChars.Tab & "   " & IIf(type = xmlType.request, "> Request", "Response") & ControlChars.Tab & ControlChars.Tab & ControlChars.NewLine & ControlChars.NewLine & XmlString))

            ' Selecting the last item scrolls the list to the newest entry.
            _logWindow.RequestList.SelectedIndex = _logWindow.RequestList.Items.Count - 1

            ' Once the list reaches 1001 items it is emptied entirely, not trimmed.
            If _logWindow.RequestList.Items.Count > 1000 Then
                _logWindow.RequestList.Items.Clear()
            End If

            If logToFile Then

                ' The file entry adds a separator line and milliseconds, which the window entry
                ' omits.
                _logToFile(("-----------------------------------------------" & ControlChars.NewLine & Now.ToLongTimeString() & "." & Now.Millisecond) & ControlChars.Tab & "   " & IIf(type = xmlType.request, "> Request", "Response") & ControlChars.Tab & ControlChars.Tab & ControlChars.NewLine & ControlChars.NewLine & XmlString)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Same formatting as CommunicationXml, but the work goes through CallFce to
    ''' _CommunicationServer and entries are labelled with "(S)".
    ''' </summary>
    Public Sub CommunicationServer(ByVal type As xmlType, ByVal XmlString As String)
        If Not DevelopmentMode Then Exit Sub

        If _logWindow.EnableLog.Checked Then
            CallFce(AddressOf _CommunicationServer, New With {.type = type, .msg = XmlString}, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' data is read late-bound and must carry type and msg members, as built by
    ''' CommunicationServer.
    ''' </summary>
    Public Sub _CommunicationServer(ByVal data As Object)

        Dim type As xmlType = data.type
        Dim XmlString As String = data.msg

        If _logWindow.EnableLog.Checked Then

            ' Pridanie
            _logWindow.RequestList.Items.Add((Now.ToLongTimeString() & ControlChars.Tab & "   " & IIf(type = xmlType.request, "> (S) Request", "(S) Response") & ControlChars.Tab & ControlChars.Tab & ControlChars.NewLine & ControlChars.NewLine & XmlString))

            _logWindow.RequestList.SelectedIndex = _logWindow.RequestList.Items.Count - 1

            If _logWindow.RequestList.Items.Count > 1000 Then
                _logWindow.RequestList.Items.Clear()
            End If

            If logToFile Then

                _logToFile(("-----------------------------------------------" & ControlChars.NewLine & Now.ToLongTimeString() & "." & Now.Millisecond) & ControlChars.Tab & "   " & IIf(type = xmlType.request, "> (S) Request", "(S) Response") & ControlChars.Tab & ControlChars.Tab & ControlChars.NewLine & ControlChars.NewLine & XmlString)

            End If

        End If

    End Sub

#Region "Messages"
    ' Subruttina slúži ako SynchObject, ktorý dostane vybrané informácie a následne vypíše
    Private Sub _log(ByVal data As Object)
        Dim type As msgType = data.type
        Dim text As String = data.msg

        ' The type's numeric value picks the list box; for example msgType.critical (2) goes to
        ' ListBoxes(2), which is ListCriticals.
        ListBoxes(type).Items.Add(text)

        ListBoxes(type).SelectedIndex = ListBoxes(type).Items.Count - 1

        'Ochrana pred overfloodingom. Ak je viac ako 1000, tak sa vymaže

        If ListBoxes(type).Items.Count > 1000 Then
            ' More than 1000 items empties that category's list.
            ListBoxes(type).Items.Clear()
        End If

        If logToFile Then

            ' The file line starts with the type, then the time with milliseconds, then the
            ' already formatted text.
            _logToFile(type & ControlChars.Tab & Now.ToLongTimeString() & "." & Now.Millisecond & ControlChars.Tab & text)
        End If

    End Sub
#End Region

#End Region

#Region "Functions - CallFce"
    ''' <summary>
    ''' Wraps fce in a new delegate and runs it synchronously through Invoke on SynchObj, falling
    ''' back to SynchObject; any exception from marshalling or from fce is caught and discarded.
    ''' </summary>
    Public Sub CallFce(ByVal fce As Action(Of Object), Optional ByVal fceArg As Object = Nothing, Optional ByVal SynchObj As System.ComponentModel.ISynchronizeInvoke = Nothing)

        Try
            ' Pre thread safe tu support
            Dim mydel As New Action(Of Object)(AddressOf fce.Invoke)

            If SynchObj Is Nothing Then
                SynchObj = Me.SynchObject
            End If

            ' Ak ma nova instancia, tak pustime to
            SynchObj.Invoke(mydel, New Object() {fceArg})
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates and shows a new LogWindow when none is given, otherwise reuses the one passed in.
    ''' </summary>
    Sub New(Optional ByVal window As LogWindow = Nothing)

        If window Is Nothing Then
            _logWindow = New LogWindow

            _logWindow.Show()
        Else
            _logWindow = window
        End If

        ' Nastavením kontextu, v ktorom bola vytvorená instancia
        Me.SynchObject = _logWindow

        ' Ok, tak najprv si dáme názvy pre správy.

        _logWindow.TabInformations.Text = "Informations"
        _logWindow.TabExceptions.Text = "Exceptions"
        _logWindow.TabCriticals.Text = "Criticals"
        _logWindow.TabXmls.Text = "Xmls"

        ' The window's checkboxes are initialised from the current flag values.
        _logWindow.ChbExperimentalMode.Checked = ExperimentalMode
        _logWindow.ChbCacheEnabled.Checked = CacheEnabled
        _logWindow.ChbAutoReleaseMemory.Checked = AutoReleaseMemory


        ' Ku kazdemu msgType pridame usporiadane zodpovedajuci listbox, cize zodpovedajuci id
        ' Bude to direct mapping
        ListBoxes(msgType.exception) = _logWindow.ListExceptions
        ListBoxes(msgType.critical) = _logWindow.ListCriticals
        ListBoxes(msgType.information) = _logWindow.ListInformations

        _logWindow.Tabs.SelectedTab = _logWindow.TabInformations

        If logToFile Then

            ' Writes a start marker so separate runs can be told apart in the shared file.
            _logToFile("TALVILIX-START" & ControlChars.Tab & Now.ToLongTimeString)
        End If

    End Sub
#End Region

End Class

''' <summary>
''' Maps the first three characters of the OS version string to a type; for example "6.1.7601" gives
''' "6.1", which is w7. Both "5.1" and "5.2" map to wXP, and anything else maps to other.
''' </summary>
Public Class cOSVersion

    Public Enum osType
        wXP
        wVista
        w7
        other
    End Enum

    Private _version As osType
    ReadOnly Property version() As osType
        Get
            Return _version
        End Get
    End Property

    Public Sub New()
        ' Evaluated once per instance, so version never changes afterwards.
        Select Case My.Computer.Info.OSVersion.Substring(0, 3)

            Case "6.1" ' Win 7
                _version = osType.w7
            Case "6.0" ' Win vista
                _version = osType.wVista
            Case "5.1", "5.2" ' Win Xp
                _version = osType.wXP
            Case Else
                _version = osType.other

        End Select
    End Sub
End Class
