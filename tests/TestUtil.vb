Imports System.Diagnostics
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built programs as their users run them (mono, MONO_IOMAP=all, on the Xvfb display of
''' tests/run.sh) and answers their message boxes: each box's text is copied with Ctrl+C, read back
''' with xclip and the box is closed with Enter.
''' </summary>
Public Module TestUtil

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure XClientMessageEvent
        Public type As Integer
        Public serial As IntPtr
        Public send_event As Integer
        Public display As IntPtr
        Public window As IntPtr
        Public message_type As IntPtr
        Public format As Integer
        Public data0 As IntPtr
        Public data1 As IntPtr
        Public data2 As IntPtr
        Public data3 As IntPtr
        Public data4 As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=12)>
        Public pad As IntPtr()
    End Structure
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Ansi Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
    Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByRef ev As XClientMessageEvent) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer

    ''' <summary>The X windows (ids) whose name is title, a regular expression.</summary>
    Public Function Windows(ByVal title As String) As String()
        Return Tool("xdotool", "search --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Closes the first window of that title that is not among those already there, as a window
    ''' manager's close button does (WM_DELETE_WINDOW); returns False when there is none.
    ''' </summary>
    Public Function CloseWindow(ByVal title As String, ByVal already As String()) As Boolean
        Dim win As String = Windows(title).FirstOrDefault(Function(w) Not already.Contains(w))
        If win Is Nothing Then Return False
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim ev As New XClientMessageEvent With {.type = 33, .window = New IntPtr(CLng(win)), .format = 32, .pad = New IntPtr(11) {}}
        ev.message_type = XInternAtom(display, "WM_PROTOCOLS", False)
        ev.data0 = XInternAtom(display, "WM_DELETE_WINDOW", False)
        XSendEvent(display, ev.window, False, IntPtr.Zero, ev)
        XCloseDisplay(display)
        Return True
    End Function

    Public ReadOnly Property InstallRoot As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TestUtil).Assembly.Location), ".."))
        End Get
    End Property

    ''' <summary>
    ''' The database where the installed player looks for it, made from the schema as the start
    ''' command makes it when it is missing.
    ''' </summary>
    Public Sub MakeInstalledDatabase()
        Dim database As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SolsaTix", "izyPlayer", "resources", "solsatix.sqlite")
        If Not File.Exists(database) Then
            Directory.CreateDirectory(Path.GetDirectoryName(database))
            Tool("sh", "-c ""sqlite3 '" & database & "' < '" & Path.Combine(InstallRoot, "resources", "solsatix.sql") & "'""")
        End If
    End Sub

    Public Function NewTempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "izytest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Function Tool(ByVal file As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Runs exe under mono with args, answers every message box titled boxTitle, and returns the
    ''' boxes' texts in order; once a box was answered, closeAfterBoxes names a window to close.
    ''' Fails when the program is still running after timeoutSeconds.
    ''' </summary>
    Public Function RunWithDialogs(ByVal exe As String, ByVal args As String, ByVal boxTitle As String, Optional ByVal timeoutSeconds As Integer = 60, Optional ByVal home As String = Nothing, Optional ByVal closeAfterBoxes As String = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        If home IsNot Nothing Then psi.EnvironmentVariables("HOME") = home
        Dim answered As New HashSet(Of String)(Windows(boxTitle))
        Dim already As String() = If(closeAfterBoxes Is Nothing, Nothing, Windows(closeAfterBoxes))
        Using p As Process = Process.Start(psi)
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            Dim watch As Stopwatch = Stopwatch.StartNew()
            While Not p.HasExited
                If watch.Elapsed.TotalSeconds > timeoutSeconds Then
                    p.Kill()
                    Throw New TimeoutException(exe & " " & args & " still running; boxes: " & String.Join(" | ", texts))
                End If
                For Each win As String In Windows(boxTitle)
                    If answered.Contains(win) Then Continue For
                    Thread.Sleep(300)
                    Tool("xdotool", "key --window " & win & " ctrl+c")
                    Thread.Sleep(300)
                    Dim text As String = Tool("timeout", "3 xclip -o -selection clipboard")
                    texts.Add(text)
                    answered.Add(win)
                    Tool("xdotool", "key --window " & win & " Return")
                Next
                If closeAfterBoxes IsNot Nothing AndAlso texts.Count > 0 Then CloseWindow(closeAfterBoxes, already)
                Thread.Sleep(200)
            End While
        End Using
        Return texts
    End Function

    ''' <summary>Whether the condition comes true within that many seconds.</summary>
    Public Function WaitUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(250)
        End While
        Return True
    End Function

End Module
