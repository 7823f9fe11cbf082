''' <summary>
''' Hidden debug window that also receives application messages. WndProc hands WM_USER messages to
''' AppMsg.ProcessString. Its checkboxes write global flags such as CacheEnabled and LogToFile. Its
''' buttons broadcast XML typed in TextBox1 to Clients, release memory, or connect a test cGUI
''' client. Closing the window ends the whole application.
''' </summary>
Class LogWindow

    Public Sub New()
        InitializeComponent()
        ' Out of the taskbar outside DevelopmentMode; set before the handle exists, as setting it
        ' later makes a new handle.
        If Not DevelopmentMode Then Me.ShowInTaskbar = False
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' WM_USER is consumed here and never reaches MyBase.WndProc; every other message gets
        ' default handling.
        Select Case m.Msg
            Case AppMessages.WM_USER
                AppMsg.ProcessString(m.LParam)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub RequestList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RequestList.SelectedIndexChanged
        ' When nothing is selected, SelectedItem is Nothing and the viewer is cleared.
        XmlViewer.Text = RequestList.SelectedItem
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' XElement.Parse throws on text that is not well-formed XML, and nothing here catches it.
        Clients.broadcast(XElement.Parse(Me.TextBox1.Text))
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        GC.ReleaseMemory()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim newclient As New cGUI()
        ' The client is registered under the name "Test GUI", and what connect returns is
        ' activated at once.
        Clients.connect(newclient, "Test GUI").Activate(True)
    End Sub

    Private Sub ChbCacheEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChbCacheEnabled.CheckedChanged
        ' Each checkbox copies its state one way into its global flag on every change.
        CacheEnabled = ChbCacheEnabled.Checked
    End Sub

    Private Sub ChbExperimentalMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChbExperimentalMode.CheckedChanged
        ExperimentalMode = ChbExperimentalMode.Checked
    End Sub

    Private Sub LogWindow_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' ExitApplication runs first; End then stops the process at once, so nothing after this
        ' runs.
        ExitApplication()
        End
    End Sub

    Private Sub ChbAutoReleaseMemory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChbAutoReleaseMemory.CheckedChanged
        AutoReleaseMemory = ChbAutoReleaseMemory.Checked
    End Sub

    Private Sub LogWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Outside DevelopmentMode the window is loaded but hidden, so it can still receive
        ' messages in WndProc. It is hidden once Load is over, as the form that Application.Run
        ' shows is made visible after its Load.
        If Not DevelopmentMode Then
            ' Zero opacity keeps the window from flashing during the moment it is shown before the
            ' queued Hide runs.
            Me.Opacity = 0
            Me.BeginInvoke(New MethodInvoker(AddressOf Hide))
        End If
    End Sub

    Private Sub ChbLogToFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChbLogToFile.CheckedChanged
        GlobalModule.LogToFile = ChbLogToFile.Checked
    End Sub

    Private Sub ListExceptions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListExceptions.SelectedIndexChanged

    End Sub
End Class
