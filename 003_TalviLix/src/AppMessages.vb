''' <summary>
''' Zprávy mezi spuštěnými instancemi přehrávače (okenní zprávy Windows). Text jde přes globální
''' atom: odesílatel ho založí a pošle jeho číslo v LParam zprávy WM_USER, příjemce (LogWindow.WndProc)
''' ho přečte v ProcessString a smaže. Atom nese nejvýše 255 znaků.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class AppMessages
    Friend Const WM_USER As Integer = &H400

    Public Event IncomingMessage(ByVal Message As String)

    Public Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Auto Function WinSendMessage Lib "user32" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Auto Function GlobalAddAtom Lib "kernel32" (ByVal lpString As String) As UShort
    Private Declare Auto Function GlobalGetAtomName Lib "kernel32" (ByVal nAtom As UShort, ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer) As Integer
    Private Declare Function GlobalDeleteAtom Lib "kernel32" (ByVal nAtom As UShort) As UShort

    ''' <summary>
    ''' Pošle text oknu s titulkem windowTitle. Bez takového okna se nic neposílá.
    ''' </summary>
    Public Sub SendMessage(ByVal windowTitle As String, ByVal message As String)
        Dim hwnd As Integer = FindWindow(Nothing, windowTitle)
        If hwnd = 0 Then Exit Sub
        Dim atom As UShort = GlobalAddAtom(message)
        If atom = 0 Then Exit Sub
        ' SendMessage čeká, až příjemce zprávu zpracuje, atom pak maže příjemce
        WinSendMessage(New IntPtr(hwnd), WM_USER, IntPtr.Zero, New IntPtr(atom))
    End Sub

    ''' <summary>
    ''' Přečte text atomu z LParam, atom smaže a vyvolá IncomingMessage.
    ''' </summary>
    Public Sub ProcessString(ByVal lParam As IntPtr)
        Try
            Dim atom As UShort = CUShort(lParam.ToInt64 And &HFFFF)
            Dim buffer As New System.Text.StringBuilder(256)
            Dim length As Integer = GlobalGetAtomName(atom, buffer, buffer.Capacity)
            GlobalDeleteAtom(atom)
            If length > 0 Then RaiseEvent IncomingMessage(buffer.ToString(0, length))
        Catch ex As Exception
            Log.Add("AppMessages.ProcessString", ex.Message, cLog.msgType.exception)
        End Try
    End Sub
End Class
