<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Class LogWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListExceptions = New System.Windows.Forms.ListBox
        Me.XmlViewer = New System.Windows.Forms.TextBox
        Me.RequestList = New System.Windows.Forms.ListBox
        Me.Tabs = New System.Windows.Forms.TabControl
        Me.TabExceptions = New System.Windows.Forms.TabPage
        Me.TabInformations = New System.Windows.Forms.TabPage
        Me.ListInformations = New System.Windows.Forms.ListBox
        Me.TabCriticals = New System.Windows.Forms.TabPage
        Me.ListCriticals = New System.Windows.Forms.ListBox
        Me.TabXmls = New System.Windows.Forms.TabPage
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Options = New System.Windows.Forms.TabPage
        Me.ChbLogToFile = New System.Windows.Forms.CheckBox
        Me.ChbAutoReleaseMemory = New System.Windows.Forms.CheckBox
        Me.ChbExperimentalMode = New System.Windows.Forms.CheckBox
        Me.ChbCacheEnabled = New System.Windows.Forms.CheckBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.EnableLog = New System.Windows.Forms.CheckBox
        Me.Tabs.SuspendLayout()
        Me.TabExceptions.SuspendLayout()
        Me.TabInformations.SuspendLayout()
        Me.TabCriticals.SuspendLayout()
        Me.TabXmls.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.Options.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListExceptions
        '
        Me.ListExceptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListExceptions.FormattingEnabled = True
        Me.ListExceptions.Location = New System.Drawing.Point(3, 3)
        Me.ListExceptions.Name = "ListExceptions"
        Me.ListExceptions.Size = New System.Drawing.Size(697, 277)
        Me.ListExceptions.TabIndex = 0
        Me.ListExceptions.Tag = ""
        '
        'XmlViewer
        '
        Me.XmlViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XmlViewer.Location = New System.Drawing.Point(0, 0)
        Me.XmlViewer.Multiline = True
        Me.XmlViewer.Name = "XmlViewer"
        Me.XmlViewer.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.XmlViewer.Size = New System.Drawing.Size(560, 278)
        Me.XmlViewer.TabIndex = 1
        Me.XmlViewer.WordWrap = False
        '
        'RequestList
        '
        Me.RequestList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RequestList.FormattingEnabled = True
        Me.RequestList.Location = New System.Drawing.Point(0, 0)
        Me.RequestList.Name = "RequestList"
        Me.RequestList.Size = New System.Drawing.Size(133, 277)
        Me.RequestList.TabIndex = 2
        '
        'Tabs
        '
        Me.Tabs.Controls.Add(Me.TabExceptions)
        Me.Tabs.Controls.Add(Me.TabInformations)
        Me.Tabs.Controls.Add(Me.TabCriticals)
        Me.Tabs.Controls.Add(Me.TabXmls)
        Me.Tabs.Controls.Add(Me.TabPage1)
        Me.Tabs.Controls.Add(Me.Options)
        Me.Tabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tabs.Location = New System.Drawing.Point(0, 0)
        Me.Tabs.Name = "Tabs"
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Size = New System.Drawing.Size(711, 310)
        Me.Tabs.TabIndex = 3
        Me.Tabs.Tag = ""
        '
        'TabExceptions
        '
        Me.TabExceptions.Controls.Add(Me.ListExceptions)
        Me.TabExceptions.Location = New System.Drawing.Point(4, 22)
        Me.TabExceptions.Name = "TabExceptions"
        Me.TabExceptions.Padding = New System.Windows.Forms.Padding(3)
        Me.TabExceptions.Size = New System.Drawing.Size(703, 284)
        Me.TabExceptions.TabIndex = 0
        Me.TabExceptions.Text = "TabExceptions"
        Me.TabExceptions.UseVisualStyleBackColor = True
        '
        'TabInformations
        '
        Me.TabInformations.Controls.Add(Me.ListInformations)
        Me.TabInformations.Location = New System.Drawing.Point(4, 22)
        Me.TabInformations.Name = "TabInformations"
        Me.TabInformations.Padding = New System.Windows.Forms.Padding(3)
        Me.TabInformations.Size = New System.Drawing.Size(703, 284)
        Me.TabInformations.TabIndex = 2
        Me.TabInformations.Text = "TabInformations"
        Me.TabInformations.UseVisualStyleBackColor = True
        '
        'ListInformations
        '
        Me.ListInformations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListInformations.FormattingEnabled = True
        Me.ListInformations.Location = New System.Drawing.Point(3, 3)
        Me.ListInformations.Name = "ListInformations"
        Me.ListInformations.Size = New System.Drawing.Size(697, 277)
        Me.ListInformations.TabIndex = 0
        Me.ListInformations.Tag = ""
        '
        'TabCriticals
        '
        Me.TabCriticals.Controls.Add(Me.ListCriticals)
        Me.TabCriticals.Location = New System.Drawing.Point(4, 22)
        Me.TabCriticals.Name = "TabCriticals"
        Me.TabCriticals.Padding = New System.Windows.Forms.Padding(3)
        Me.TabCriticals.Size = New System.Drawing.Size(703, 284)
        Me.TabCriticals.TabIndex = 3
        Me.TabCriticals.Text = "TabCriticals"
        Me.TabCriticals.UseVisualStyleBackColor = True
        '
        'ListCriticals
        '
        Me.ListCriticals.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListCriticals.FormattingEnabled = True
        Me.ListCriticals.Location = New System.Drawing.Point(3, 3)
        Me.ListCriticals.Name = "ListCriticals"
        Me.ListCriticals.Size = New System.Drawing.Size(697, 277)
        Me.ListCriticals.TabIndex = 0
        Me.ListCriticals.Tag = ""
        '
        'TabXmls
        '
        Me.TabXmls.Controls.Add(Me.SplitContainer1)
        Me.TabXmls.Location = New System.Drawing.Point(4, 22)
        Me.TabXmls.Name = "TabXmls"
        Me.TabXmls.Padding = New System.Windows.Forms.Padding(3)
        Me.TabXmls.Size = New System.Drawing.Size(703, 284)
        Me.TabXmls.TabIndex = 1
        Me.TabXmls.Text = "TabXmls"
        Me.TabXmls.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.XmlViewer)
        Me.SplitContainer1.Panel1MinSize = 50
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.RequestList)
        Me.SplitContainer1.Size = New System.Drawing.Size(697, 278)
        Me.SplitContainer1.SplitterDistance = 560
        Me.SplitContainer1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.SplitContainer2)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(703, 284)
        Me.TabPage1.TabIndex = 5
        Me.TabPage1.Text = "Send Response"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.TextBox1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.Button1)
        Me.SplitContainer2.Size = New System.Drawing.Size(697, 278)
        Me.SplitContainer2.SplitterDistance = 238
        Me.SplitContainer2.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox1.Location = New System.Drawing.Point(0, 0)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(697, 238)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.Text = "<goq>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & "<request>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & "</request>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & "<responses>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & vbTab & "<action>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & vbTab & "</acti" & _
            "on>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & vbTab & "</responses>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "</goq>"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(3, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(129, 29)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Send response"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Options
        '
        Me.Options.Controls.Add(Me.ChbLogToFile)
        Me.Options.Controls.Add(Me.ChbAutoReleaseMemory)
        Me.Options.Controls.Add(Me.ChbExperimentalMode)
        Me.Options.Controls.Add(Me.ChbCacheEnabled)
        Me.Options.Controls.Add(Me.Button3)
        Me.Options.Controls.Add(Me.Button2)
        Me.Options.Controls.Add(Me.EnableLog)
        Me.Options.Location = New System.Drawing.Point(4, 22)
        Me.Options.Name = "Options"
        Me.Options.Padding = New System.Windows.Forms.Padding(3)
        Me.Options.Size = New System.Drawing.Size(703, 284)
        Me.Options.TabIndex = 4
        Me.Options.Text = "Options"
        Me.Options.UseVisualStyleBackColor = True
        '
        'ChbLogToFile
        '
        Me.ChbLogToFile.AutoSize = True
        Me.ChbLogToFile.Location = New System.Drawing.Point(8, 107)
        Me.ChbLogToFile.Name = "ChbLogToFile"
        Me.ChbLogToFile.Size = New System.Drawing.Size(108, 17)
        Me.ChbLogToFile.TabIndex = 6
        Me.ChbLogToFile.Text = "Zápis do souboru"
        Me.ChbLogToFile.UseVisualStyleBackColor = True
        '
        'ChbAutoReleaseMemory
        '
        Me.ChbAutoReleaseMemory.AutoSize = True
        Me.ChbAutoReleaseMemory.Location = New System.Drawing.Point(8, 84)
        Me.ChbAutoReleaseMemory.Name = "ChbAutoReleaseMemory"
        Me.ChbAutoReleaseMemory.Size = New System.Drawing.Size(124, 17)
        Me.ChbAutoReleaseMemory.TabIndex = 5
        Me.ChbAutoReleaseMemory.Text = "AutoReleaseMemory"
        Me.ChbAutoReleaseMemory.UseVisualStyleBackColor = True
        '
        'ChbExperimentalMode
        '
        Me.ChbExperimentalMode.AutoSize = True
        Me.ChbExperimentalMode.Location = New System.Drawing.Point(8, 61)
        Me.ChbExperimentalMode.Name = "ChbExperimentalMode"
        Me.ChbExperimentalMode.Size = New System.Drawing.Size(113, 17)
        Me.ChbExperimentalMode.TabIndex = 4
        Me.ChbExperimentalMode.Text = "ExperimentalMode"
        Me.ChbExperimentalMode.UseVisualStyleBackColor = True
        '
        'ChbCacheEnabled
        '
        Me.ChbCacheEnabled.AutoSize = True
        Me.ChbCacheEnabled.Location = New System.Drawing.Point(8, 38)
        Me.ChbCacheEnabled.Name = "ChbCacheEnabled"
        Me.ChbCacheEnabled.Size = New System.Drawing.Size(91, 17)
        Me.ChbCacheEnabled.TabIndex = 3
        Me.ChbCacheEnabled.Text = "Povolit cache"
        Me.ChbCacheEnabled.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(6, 177)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(111, 24)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "Create new GUI"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(6, 147)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(111, 24)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "ReleaseMemory"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'EnableLog
        '
        Me.EnableLog.AutoSize = True
        Me.EnableLog.Checked = True
        Me.EnableLog.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnableLog.Location = New System.Drawing.Point(8, 15)
        Me.EnableLog.Name = "EnableLog"
        Me.EnableLog.Size = New System.Drawing.Size(103, 17)
        Me.EnableLog.TabIndex = 0
        Me.EnableLog.Text = "Povolit logování"
        Me.EnableLog.UseVisualStyleBackColor = True
        '
        'LogWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(711, 310)
        Me.Controls.Add(Me.Tabs)
        Me.Name = "LogWindow"
        Me.Text = "TalviLix-player"
        Me.Tabs.ResumeLayout(False)
        Me.TabExceptions.ResumeLayout(False)
        Me.TabInformations.ResumeLayout(False)
        Me.TabCriticals.ResumeLayout(False)
        Me.TabXmls.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.Options.ResumeLayout(False)
        Me.Options.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListExceptions As System.Windows.Forms.ListBox
    Friend WithEvents XmlViewer As System.Windows.Forms.TextBox
    Friend WithEvents RequestList As System.Windows.Forms.ListBox
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents TabExceptions As System.Windows.Forms.TabPage
    Friend WithEvents TabXmls As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TabInformations As System.Windows.Forms.TabPage
    Friend WithEvents TabCriticals As System.Windows.Forms.TabPage
    Friend WithEvents ListInformations As System.Windows.Forms.ListBox
    Friend WithEvents ListCriticals As System.Windows.Forms.ListBox
    Friend WithEvents Options As System.Windows.Forms.TabPage
    Friend WithEvents EnableLog As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents ChbCacheEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents ChbExperimentalMode As System.Windows.Forms.CheckBox
    Friend WithEvents ChbAutoReleaseMemory As System.Windows.Forms.CheckBox
    Friend WithEvents ChbLogToFile As System.Windows.Forms.CheckBox
End Class
