<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptionsWindow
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
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tabStorage = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.l_storage_totalsize = New System.Windows.Forms.Label
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.l_storage_size = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.storage_limit_size = New System.Windows.Forms.NumericUpDown
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Button5 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.listStorageSylaza = New System.Windows.Forms.ComboBox
        Me.tabIndividual = New System.Windows.Forms.TabPage
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.Button4 = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.r_miniPlayer2 = New System.Windows.Forms.RadioButton
        Me.Label5 = New System.Windows.Forms.Label
        Me.r_miniPlayer1 = New System.Windows.Forms.RadioButton
        Me.tabCache = New System.Windows.Forms.TabPage
        Me.LabelVersion = New System.Windows.Forms.Label
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.Button6 = New System.Windows.Forms.Button
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.TabControl1.SuspendLayout()
        Me.tabStorage.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.storage_limit_size, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.tabIndividual.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.tabCache.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabStorage)
        Me.TabControl1.Controls.Add(Me.tabIndividual)
        Me.TabControl1.Controls.Add(Me.tabCache)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(386, 340)
        Me.TabControl1.TabIndex = 0
        '
        'tabStorage
        '
        Me.tabStorage.Controls.Add(Me.GroupBox2)
        Me.tabStorage.Controls.Add(Me.GroupBox1)
        Me.tabStorage.Location = New System.Drawing.Point(4, 22)
        Me.tabStorage.Name = "tabStorage"
        Me.tabStorage.Padding = New System.Windows.Forms.Padding(3)
        Me.tabStorage.Size = New System.Drawing.Size(378, 314)
        Me.tabStorage.TabIndex = 0
        Me.tabStorage.Text = "Uložiště"
        Me.tabStorage.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Button2)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.l_storage_totalsize)
        Me.GroupBox2.Controls.Add(Me.ListBox1)
        Me.GroupBox2.Controls.Add(Me.l_storage_size)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.storage_limit_size)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 117)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(365, 191)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Automatická správa velikosti databáze"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(227, 141)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(132, 23)
        Me.Button2.TabIndex = 8
        Me.Button2.Text = "Zkontrolovat"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(307, 26)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Nastavení se týká pouze skladeb z i-legálně.cz a Bandzone.cz." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "K odmazávání" & _
            " dochází průběžně po částech."
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 171)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Label3"
        '
        'l_storage_totalsize
        '
        Me.l_storage_totalsize.AutoSize = True
        Me.l_storage_totalsize.Location = New System.Drawing.Point(6, 91)
        Me.l_storage_totalsize.Name = "l_storage_totalsize"
        Me.l_storage_totalsize.Size = New System.Drawing.Size(89, 13)
        Me.l_storage_totalsize.TabIndex = 5
        Me.l_storage_totalsize.Text = "Aktuální velikost:"
        '
        'ListBox1
        '
        Me.ListBox1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(6, 108)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.ListBox1.Size = New System.Drawing.Size(211, 56)
        Me.ListBox1.TabIndex = 4
        '
        'l_storage_size
        '
        Me.l_storage_size.AutoSize = True
        Me.l_storage_size.Location = New System.Drawing.Point(223, 27)
        Me.l_storage_size.Name = "l_storage_size"
        Me.l_storage_size.Size = New System.Drawing.Size(25, 13)
        Me.l_storage_size.TabIndex = 3
        Me.l_storage_size.Text = "MiB"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(144, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Maximální velikost databáze:"
        '
        'storage_limit_size
        '
        Me.storage_limit_size.Increment = New Decimal(New Integer() {1024, 0, 0, 0})
        Me.storage_limit_size.Location = New System.Drawing.Point(156, 25)
        Me.storage_limit_size.Maximum = New Decimal(New Integer() {1022976, 0, 0, 0})
        Me.storage_limit_size.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.storage_limit_size.Name = "storage_limit_size"
        Me.storage_limit_size.Size = New System.Drawing.Size(61, 20)
        Me.storage_limit_size.TabIndex = 1
        Me.storage_limit_size.Value = New Decimal(New Integer() {5120, 0, 0, 0})
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button5)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.listStorageSylaza)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(365, 105)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Databáze i-legálně.cz"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(85, 69)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(132, 23)
        Me.Button5.TabIndex = 3
        Me.Button5.Text = "Otevřít adresář"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(265, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Adresář, do kterého se ukládájí nově stažené skladby:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(227, 69)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(132, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Přidat adresář"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'listStorageSylaza
        '
        Me.listStorageSylaza.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.listStorageSylaza.FormattingEnabled = True
        Me.listStorageSylaza.Location = New System.Drawing.Point(6, 42)
        Me.listStorageSylaza.Name = "listStorageSylaza"
        Me.listStorageSylaza.Size = New System.Drawing.Size(353, 21)
        Me.listStorageSylaza.TabIndex = 0
        '
        'tabIndividual
        '
        Me.tabIndividual.Controls.Add(Me.GroupBox7)
        Me.tabIndividual.Controls.Add(Me.GroupBox5)
        Me.tabIndividual.Controls.Add(Me.GroupBox3)
        Me.tabIndividual.Location = New System.Drawing.Point(4, 22)
        Me.tabIndividual.Name = "tabIndividual"
        Me.tabIndividual.Padding = New System.Windows.Forms.Padding(3)
        Me.tabIndividual.Size = New System.Drawing.Size(378, 314)
        Me.tabIndividual.TabIndex = 2
        Me.tabIndividual.Text = "Přizpůsobit"
        Me.tabIndividual.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.ComboBox1)
        Me.GroupBox5.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(366, 52)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Možnosti minimalizace"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(283, 34)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(77, 27)
        Me.Button4.TabIndex = 0
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.r_miniPlayer2)
        Me.GroupBox3.Controls.Add(Me.Button4)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.r_miniPlayer1)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 218)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(366, 90)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Zavření hlavního okna"
        Me.GroupBox3.Visible = False
        '
        'r_miniPlayer2
        '
        Me.r_miniPlayer2.AutoSize = True
        Me.r_miniPlayer2.Location = New System.Drawing.Point(18, 62)
        Me.r_miniPlayer2.Name = "r_miniPlayer2"
        Me.r_miniPlayer2.Size = New System.Drawing.Size(268, 17)
        Me.r_miniPlayer2.TabIndex = 2
        Me.r_miniPlayer2.TabStop = True
        Me.r_miniPlayer2.Text = "ukončit aplikaci (miniPlayer otevírat po minimalizaci)"
        Me.r_miniPlayer2.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(252, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Po zavření hlavního okna provést následující akci:"
        '
        'r_miniPlayer1
        '
        Me.r_miniPlayer1.AutoSize = True
        Me.r_miniPlayer1.Location = New System.Drawing.Point(18, 39)
        Me.r_miniPlayer1.Name = "r_miniPlayer1"
        Me.r_miniPlayer1.Size = New System.Drawing.Size(107, 17)
        Me.r_miniPlayer1.TabIndex = 0
        Me.r_miniPlayer1.TabStop = True
        Me.r_miniPlayer1.Text = "otevřít miniPlayer"
        Me.r_miniPlayer1.UseVisualStyleBackColor = True
        '
        'tabCache
        '
        Me.tabCache.Controls.Add(Me.LabelVersion)
        Me.tabCache.Controls.Add(Me.GroupBox6)
        Me.tabCache.Controls.Add(Me.GroupBox4)
        Me.tabCache.Location = New System.Drawing.Point(4, 22)
        Me.tabCache.Name = "tabCache"
        Me.tabCache.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCache.Size = New System.Drawing.Size(378, 314)
        Me.tabCache.TabIndex = 1
        Me.tabCache.Text = "Ostatní"
        Me.tabCache.UseVisualStyleBackColor = True
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Enabled = False
        Me.LabelVersion.Location = New System.Drawing.Point(3, 298)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(25, 13)
        Me.LabelVersion.TabIndex = 2
        Me.LabelVersion.Text = "v13"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Button6)
        Me.GroupBox6.Location = New System.Drawing.Point(6, 87)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(366, 52)
        Me.GroupBox6.TabIndex = 1
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Testovací skladba"
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(6, 19)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(354, 23)
        Me.Button6.TabIndex = 0
        Me.Button6.Text = "Spustit nástroj pro kontrolu DRM komponent"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.CheckBox1)
        Me.GroupBox4.Controls.Add(Me.Button3)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(366, 75)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Dočasné soubory"
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(6, 19)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(216, 17)
        Me.CheckBox1.TabIndex = 1
        Me.CheckBox1.Text = "Automatická správa dočasných souborů"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(6, 42)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(132, 23)
        Me.Button3.TabIndex = 0
        Me.Button3.Text = "Odstranit vše"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Items.AddRange(New Object() {"minimalizace do miniPlayeru", "minimalizace do lišty", "minimalizace do miniPlayeru + uvolnění paměti", "minimalizace do tray"})
        Me.ComboBox1.Location = New System.Drawing.Point(6, 19)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(354, 21)
        Me.ComboBox1.TabIndex = 3
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.CheckBox2)
        Me.GroupBox7.Location = New System.Drawing.Point(6, 64)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(366, 46)
        Me.GroupBox7.TabIndex = 2
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Přehrávání"
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(9, 19)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(268, 17)
        Me.CheckBox2.TabIndex = 0
        Me.CheckBox2.Text = "Automaticky zapnout přehrávání po startu aplikace"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'OptionsWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(410, 364)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "OptionsWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "izyPlayer - Nastavení"
        Me.TabControl1.ResumeLayout(False)
        Me.tabStorage.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.storage_limit_size, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tabIndividual.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.tabCache.ResumeLayout(False)
        Me.tabCache.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabStorage As System.Windows.Forms.TabPage
    Friend WithEvents tabCache As System.Windows.Forms.TabPage
    Friend WithEvents listStorageSylaza As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents storage_limit_size As System.Windows.Forms.NumericUpDown
    Friend WithEvents l_storage_totalsize As System.Windows.Forms.Label
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents l_storage_size As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents tabIndividual As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents r_miniPlayer1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents r_miniPlayer2 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
End Class
