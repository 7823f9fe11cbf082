Imports System.Runtime.InteropServices

''' <summary>
''' Vybere playlist v běžícím okně Windows Media Player (okno za průhledným otvorem Form1)
''' </summary>
Public Class wmpSelectPlaylist

    <DllImport("user32.dll")> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Aktivuje okno WMP a vyhledá v jeho knihovně playlist daného jména
    ''' </summary>
    ''' <param name="name">jméno playlistu</param>
    Public Sub openWMPandSelectPlaylist(ByVal name As String)
        Dim wmpWindow As IntPtr = Application.OpenForms.OfType(Of Form1)().First().wmpMainWindowHandle
        If wmpWindow = IntPtr.Zero Then Exit Sub

        SetForegroundWindow(wmpWindow)
        ' Ctrl+E = hledání v knihovně WMP, jméno playlistu, Enter jej vybere
        SendKeys.SendWait("^e")
        SendKeys.SendWait(name)
        SendKeys.SendWait("{ENTER}")
    End Sub

End Class
