' Abstract base for a client that receives XML responses and hands each one to the derived
' ProcessResponse on the thread that owns synchObj. sendResponse either marshals straight through
' CallFce, or in ExperimentalMode does so from a new thread so the caller does not wait. The
' constructor ties a cRequests object to the instance.
Imports System.Data.SQLite
Imports System.ComponentModel

Friend MustInherit Class cClientVirtual
       Public _id As Integer
       Public _userID As Integer

       Public MustOverride ReadOnly Property synchObj() As ISynchronizeInvoke
       Public MustOverride Sub ProcessResponse(ByVal xml As System.Xml.Linq.XElement)
       Public MustOverride Sub Init(ByVal id As Integer)
	Public ReadOnly Property id()
		Get
			Return _id
		End Get
	End Property
	Public ReadOnly Property userID()
		Get
			Return _userID
		End Get
	End Property

	Public Sub New()
		' Runs before any derived constructor body, so Requests already exists while subclasses
		' initialise.
		Requests = New cRequests(Me)
	End Sub

	Public Sub sendResponse(ByVal xml As Xml.Linq.XElement)
		If ExperimentalMode Then
               ' Each response gets its own thread, so responses started close together may reach
               ' synchObj in any order.
               Dim responseThread As New Threading.Thread(AddressOf _sendResponse)
               responseThread.Start(xml)
           Else
               CallFce(AddressOf Me.ProcessResponse, xml)
           End If
	End Sub

       Private Sub _sendResponse(ByVal xml As Xml.Linq.XElement)
           CallFce(AddressOf Me.ProcessResponse, xml)
       End Sub

       Private Sub CallFce(ByVal fce As Action(Of Object), Optional ByVal fceArg As Object = Nothing)
           Try
               Dim ff As Action(Of Object) = AddressOf fce.Invoke
               ' A one-element array is used because Invoke takes the delegate's arguments as an
               ' object array.
               Dim params(0) As Object
               params(0) = fceArg
               ' Invoke blocks until ProcessResponse has run on the thread that owns synchObj.
               ' Exceptions from it are logged here and never reach sendResponse's caller.
               synchObj.Invoke(ff, params)
           Catch ex As Exception
               Log.Add("cClientVirtual.CallFce", ex.Message, cLog.msgType.critical)
           End Try
       End Sub

       Public MustOverride Sub Unload()
       Public Requests As cRequests
       Public MustOverride Function Activate(Optional ByVal ifClientHasGUIopenIt As Boolean = True)
   End Class
