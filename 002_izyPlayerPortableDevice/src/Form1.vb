' Hosts the media player's portable-device sync view inside this form. On load it reads a version
' and playlist name from the command line and makes sure no player process is running. It then
' changes three player preferences in the current user's registry, starts the player with the
' PortableDevice task and sizes its main window to this form. Move, Resize and a timer keep the
' player aligned and focused. FormClosing ends the player and writes the saved preferences back.
Imports Microsoft.Win32
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class Form1

    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Hide the current window 
            Me.Hide()

            ' later if it's needed for to kill the previous application 
            Try
                ' Asks the player to close and gives it two seconds before forcing it; if the
                ' process has already exited, GetProcessById throws and the catch treats that as
                ' done.
                Process.GetProcessById(wmpProcessId).CloseMainWindow()
                Threading.Thread.Sleep(2000)
                Process.GetProcessById(wmpProcessId).Kill()
            Catch ex As Exception
                ' The player has already ended
            End Try

            ' After close WMP application - restore old parameters in Registry
            Dim WMPregistryOptions As Microsoft.Win32.RegistryKey
            ' The three fields hold what Form1_Load read before overriding them; the outer catch
            ' absorbs any failure here, so closing proceeds regardless.
            WMPregistryOptions = Registry.CurrentUser.OpenSubKey("Software\Microsoft\MediaPlayer\Preferences", True)

            WMPregistryOptions.SetValue("FirstRun", WMPregistryOptions_FirstRun)
            WMPregistryOptions.SetValue("FirstMediaGuideRun", WMPregistryOptions_FirstMediaGuideRun)
            WMPregistryOptions.SetValue("ShowAppTitlebarVTen", WMPregistryOptions_ShowAppTitlebarVTen)
            WMPregistryOptions.Close()
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cleared between ResizeBegin and ResizeEnd so Timer1 stops pushing focus to the player while
    ''' the user drags the form edge.
    ''' </summary>
    Dim autoActivate As Boolean = True
    ''' <summary>
    ''' The process ID returned by Shell.
    ''' </summary>
    Dim wmpProcessId As Integer
    Public wmpMainWindowHandle As IntPtr
    ''' <summary>
    ''' Untyped holders for the player's original preference values, filled in Form1_Load before the
    ''' registry is changed and written back in FormClosing.
    ''' </summary>
    Dim WMPregistryOptions_FirstRun
    Dim WMPregistryOptions_FirstMediaGuideRun
    Dim WMPregistryOptions_ShowAppTitlebarVTen

    ''' <summary>
    ''' Offsets and allowances used by AlignWmpWindow to size TextBox1 relative to the form; set per
    ''' OS version in Form1_Load.
    ''' </summary>
    Dim WmpVisual_top As Integer
    Dim WmpVisual_left As Integer
    Dim WmpVisual_width As Integer
    Dim WmpVisual_height As Integer

    Dim plsName As String



    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Pixels painted purple become see-through, so TextBox1's area shows whatever lies
            ' behind the form, where AlignWmpWindow places the player window.
            Me.TransparencyKey = Color.Purple
            TextBox1.BackColor = Color.Purple
            Me.BackColor = Color.FromArgb(57, 82, 102)
            Label1.ForeColor = Color.FromArgb(224, 224, 224)
            Label2.ForeColor = Color.FromArgb(224, 224, 224)
            Label3.ForeColor = Color.FromArgb(224, 224, 224)


            ' Vyexportuje playlist vybrany v uzivatelskem rozhrani a rovnou spusti nejnovejsi mozny prehravac
            Dim wmpVersion As Integer
            Dim wmpCommand As String()
            If Command() <> "" Then
                Try
                    ' Expects version then playlist name, e.g. "11 Sync" gives wmpVersion 11 and
                    ' plsName "Sync". A missing or non-numeric token throws and the app ends.
                    ' Because the split is on single spaces, a name containing a space is cut at
                    ' the first space.
                    wmpCommand = Command().Split(" "c)
                    wmpVersion = Convert.ToInt32(wmpCommand(0))
                    plsName = wmpCommand(1)
                    Label2.Text = "2. Obsah složky '" + plsName + "' přetáhněte do Seznamu pro synchronizaci v pravém okně"
                    If plsName = "" Then
                        End
                    End If

                Catch ex As Exception
                    End
                End Try
                ' Below version 11 the app only shows guidance, launches the player's sync task
                ' without keeping its process id, and quits, so no registry change or window
                ' alignment happens.
                If wmpVersion < 11 Then
                    MsgBox("Pro optimální používání synchronizace si prosím nainstalujte Windows Media Player verze 11 nebo vyšší.")
                    MsgBox("Bude otevřeno synchronizační okno." + vbNewLine + vbNewLine + _
                    "Váš playlist byl vygenerován jako Seznam stop se jménem '" + plsName + "'." + vbNewLine + _
                    "Klikněte na položku '" + plsName + "' a přeneste ji do svého zařízení (pravý sloupec).", MsgBoxStyle.Information)
                    Try
                        Shell("""C:\Program Files\Windows Media Player\wmplayer.exe"" /Task:PortableDevice", vbNormalFocus)
                    Catch ex As Exception
                        MsgBox("Nepodařilo se najít Windows Media Player." + vbNewLine + _
                               "Zkontrolujte prosím jeho umístění: C:\Program Files\Windows Media Player\wmplayer.exe")
                        End
                    End Try
                    End
                End If
            Else
                End
            End If

            ' doplneni '/Task:PortableDevice', toho ze je treba najit a rozmisteni toho okna WMP tak, aby bylo videt i 'SetSyncWnd'
            If System.Environment.OSVersion.VersionString Like "*NT 5.1*" Then
                ' Chosen when the OS version string contains NT 5.1; the two sets differ only in
                ' the left offset and width allowance.
                WmpVisual_top = 56
                WmpVisual_left = 7
                WmpVisual_width = 22
                WmpVisual_height = 158
            Else
                WmpVisual_top = 56
                WmpVisual_left = 0
                WmpVisual_width = 16
                WmpVisual_height = 158
            End If

            ' pokud je spusteno nejake prehravac, tak se ho ukonci
            While Process.GetProcessesByName("wmplayer").Count > 0
                ' Repeats until no wmplayer process is left. Yes closes the first one's main
                ' window and waits a second before rechecking; No ends the app. A player that
                ' ignores CloseMainWindow makes the prompt come back.
                If MsgBox("Před spuštěním synchronizace musíte vypnout Windows Media Player." & vbNewLine & _
                          "Má se Windows Media Player vypnout?", MsgBoxStyle.YesNo, "") = MsgBoxResult.Yes _
                Then
                    Process.GetProcessesByName("wmplayer").ElementAt(0).CloseMainWindow()
                    System.Threading.Thread.Sleep(1000)
                Else
                    ' Nic neudelam, vypnu aplikaci
                    MsgBox("Synchronizace nebude spuštěna..")
                    End
                End If
            End While

            ' Set Registry parameters for WMP - do not show any windows - restore them after close
            Dim WMPregistryOptions As Microsoft.Win32.RegistryKey
            WMPregistryOptions = Registry.CurrentUser.OpenSubKey("Software\Microsoft\MediaPlayer\Preferences", True)
            ' Originals must be read before the overrides below, since FormClosing restores from
            ' these fields; an absent value is saved as 0. If the Preferences key does not exist,
            ' OpenSubKey returns Nothing and the outer catch ends the app.
            WMPregistryOptions_FirstRun = WMPregistryOptions.GetValue("FirstRun", 0)
            WMPregistryOptions_FirstMediaGuideRun = WMPregistryOptions.GetValue("FirstMediaGuideRun", 0)
            WMPregistryOptions_ShowAppTitlebarVTen = WMPregistryOptions.GetValue("ShowAppTitlebarVTen", 0)

            WMPregistryOptions.SetValue("FirstRun", 0)
            WMPregistryOptions.SetValue("FirstMediaGuideRun", 0)
            WMPregistryOptions.SetValue("ShowAppTitlebarVTen", 1)
            WMPregistryOptions.Close()

            ' Spusteni Windows Media Player a presunuti ho do praveho bottom sloupce
            Try
                ' Shell returns the started process id, which is used later to find the window,
                ' give it focus and kill it.
                wmpProcessId = Shell("""C:\Program Files\Windows Media Player\wmplayer.exe"" /Task:PortableDevice", vbNormalFocus)
            Catch ex As Exception
                MsgBox("Nepodařilo se najít Windows Media Player." + vbNewLine + _
                       "Zkontrolujte prosím jeho umístění: C:\Program Files\Windows Media Player\wmplayer.exe")
                End
            End Try

            ' Time for Window Handle to be updated (CloseWMP action)
            For i = 0 To 50
                ' Polls up to 51 times with 200 ms pauses, about ten seconds, until the process
                ' exposes a main window; lookup failures leave the handle at zero and the loop
                ' keeps waiting.
                Try
                    wmpMainWindowHandle = Process.GetProcessById(wmpProcessId).MainWindowHandle
                Catch ex As Exception
                    ' Nic neudelam
                End Try

                If wmpMainWindowHandle <> IntPtr.Zero Then
                    Exit For
                Else
                    Threading.Thread.Sleep(200)
                End If
            Next

            ' Aligned once before the playlist selection and again after it.
            AlignWmpWindow()

            ' SelectTabInWMP a updatne rozmery obrazovky
            Dim wmpplaylist As New wmpSelectPlaylist()
            For i = 1 To 2
                ' Called twice, with a 100 ms pause after each call.
                wmpplaylist.openWMPandSelectPlaylist(plsName)
                Threading.Thread.Sleep(100)
            Next

            AlignWmpWindow()

        Catch ex As Exception
            MsgBox("Nastala chyba při inicializaci aplikace..")
            End
        End Try

    End Sub

    Private Sub AlignWmpWindow()
        ' Example with the non-NT 5.1 values and an 800 by 600 form: TextBox1 gets left 0, top 56,
        ' width 784 and height 442.
        TextBox1.Left = WmpVisual_left
        TextBox1.Width = Me.Width - WmpVisual_width
        TextBox1.Top = WmpVisual_top
        TextBox1.Height = Me.Height - WmpVisual_height
        ' Width and Height convert to True when nonzero, so the player is only moved once its
        ' handle is known and the form has a size; MoveWindow then gives it the form's own bounds.
        If wmpMainWindowHandle <> IntPtr.Zero AndAlso Me.Width AndAlso Me.Height Then
            MoveWindow(wmpMainWindowHandle, Me.Left, Me.Top, Me.Width, Me.Height, True)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, _
      ByVal lpWindowName As String) As IntPtr
    <DllImport("user32.dll", EntryPoint:="MoveWindow")> _
    Public Shared Function MoveWindow(ByVal hWnd As IntPtr, _
    ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, _
    ByVal nHeight As Integer, ByVal bRepaint As Boolean) As Boolean
    End Function


    Private Sub Form1_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Move
        AlignWmpWindow()
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        AlignWmpWindow()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' pokud jsme aktivni, dame aktivni okno okna wmp a ikdy grafice
        If autoActivate Then
            ' Focus goes to the player's process only while this form is the active one;
            ' wmpProcessId stays 0 until Shell succeeds, and AppActivate errors are ignored.
            If Form.ActiveForm Is Me Then
                Try
                    If wmpProcessId <> 0 Then
                        AppActivate(wmpProcessId)    ' to je nutne... jinak blbne... tento zpusob se nezda spolehlivym..
                    End If
                Catch ex As Exception
                    ' do nothing
                End Try
            End If
        End If
    End Sub

    Private Sub Form1_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeBegin
        autoActivate = False
    End Sub

    Private Sub Form1_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
        autoActivate = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim wmpplaylist As New wmpSelectPlaylist()
        ' Selects the fixed name IZYPLAYER rather than plsName from the command line.
        wmpplaylist.openWMPandSelectPlaylist("IZYPLAYER")
    End Sub
End Class
