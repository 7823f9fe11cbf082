' Exposes a COM-visible object through which a GUI sends XML requests tagged with its client id,
' reads and writes GUI settings stored under a "local-gui-" key prefix, and reads the user's
' session hash.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
<ComVisible(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public Class GUIinput
    Private ClientID As Integer
    Public Sub Request(ByVal xmlString As String)
        ' Malformed XML throws on this first parse, so nothing is logged or forwarded.
        Log.CommunicationXml(cLog.xmlType.request, XElement.Parse(xmlString).ToString)
        Clients.Request(ClientID, Xml.Linq.XElement.Parse(xmlString))
    End Sub
    Default Public Property Setting(ByVal name As String) As Object
        Get
            Return Media.local("local-gui-" & name)
        End Get
        Set(ByVal value As Object)
            Media.local("local-gui-" & name) = value
        End Set
    End Property
    Public ReadOnly Property getSessionHash() As String
        Get
            Return User.sessionHash
        End Get
    End Property
    Public Sub New(ByVal id As Integer)
        ClientID = id
    End Sub
End Class
