<Global.System.Runtime.InteropServices.ComVisible(False)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MiniPlayer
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

    'Required by Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.l_track_name = New System.Windows.Forms.Label
        Me.l_track_position = New System.Windows.Forms.Label
        Me.coverImage = New System.Windows.Forms.PictureBox
        Me.l_track_interpreter = New System.Windows.Forms.Label
        Me.b_play = New System.Windows.Forms.PictureBox
        Me.b_next = New System.Windows.Forms.PictureBox
        Me.b_volume = New System.Windows.Forms.PictureBox
        Me.b_exit = New System.Windows.Forms.PictureBox
        Me.b_app = New System.Windows.Forms.PictureBox
        Me.l_volume = New System.Windows.Forms.Label
        Me.b_pause = New System.Windows.Forms.PictureBox
        Me.i_playing = New System.Windows.Forms.PictureBox
        Me.opacityWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.c_volume = New System.Windows.Forms.TrackBar
        CType(Me.coverImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_play, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_next, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_volume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_exit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_app, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.b_pause, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.i_playing, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.c_volume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'l_track_name
        '
        Me.l_track_name.BackColor = System.Drawing.Color.Transparent
        Me.l_track_name.ForeColor = System.Drawing.Color.Silver
        Me.l_track_name.Location = New System.Drawing.Point(99, 5)
        Me.l_track_name.Name = "l_track_name"
        Me.l_track_name.Size = New System.Drawing.Size(115, 13)
        Me.l_track_name.TabIndex = 3
        Me.l_track_name.Text = "Název songu"
        '
        'l_track_position
        '
        Me.l_track_position.AutoSize = True
        Me.l_track_position.BackColor = System.Drawing.Color.Transparent
        Me.l_track_position.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.l_track_position.ForeColor = System.Drawing.Color.Gray
        Me.l_track_position.Location = New System.Drawing.Point(37, 19)
        Me.l_track_position.Name = "l_track_position"
        Me.l_track_position.Size = New System.Drawing.Size(23, 12)
        Me.l_track_position.TabIndex = 4
        Me.l_track_position.Text = "0:23"
        '
        'coverImage
        '
        Me.coverImage.Location = New System.Drawing.Point(3, 3)
        Me.coverImage.Name = "coverImage"
        Me.coverImage.Size = New System.Drawing.Size(30, 30)
        Me.coverImage.TabIndex = 6
        Me.coverImage.TabStop = False
        '
        'l_track_interpreter
        '
        Me.l_track_interpreter.BackColor = System.Drawing.Color.Transparent
        Me.l_track_interpreter.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.l_track_interpreter.ForeColor = System.Drawing.Color.Gray
        Me.l_track_interpreter.Location = New System.Drawing.Point(100, 18)
        Me.l_track_interpreter.Name = "l_track_interpreter"
        Me.l_track_interpreter.Size = New System.Drawing.Size(113, 13)
        Me.l_track_interpreter.TabIndex = 7
        Me.l_track_interpreter.Text = "Název interpreta"
        '
        'b_play
        '
        Me.b_play.BackColor = System.Drawing.Color.Transparent
        Me.b_play.Location = New System.Drawing.Point(38, 6)
        Me.b_play.Name = "b_play"
        Me.b_play.Size = New System.Drawing.Size(12, 12)
        Me.b_play.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_play.TabIndex = 8
        Me.b_play.TabStop = False
        '
        'b_next
        '
        Me.b_next.BackColor = System.Drawing.Color.Transparent
        Me.b_next.Location = New System.Drawing.Point(54, 6)
        Me.b_next.Name = "b_next"
        Me.b_next.Size = New System.Drawing.Size(18, 12)
        Me.b_next.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_next.TabIndex = 9
        Me.b_next.TabStop = False
        '
        'b_volume
        '
        Me.b_volume.BackColor = System.Drawing.Color.Transparent
        Me.b_volume.Location = New System.Drawing.Point(78, 7)
        Me.b_volume.Name = "b_volume"
        Me.b_volume.Size = New System.Drawing.Size(12, 11)
        Me.b_volume.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_volume.TabIndex = 10
        Me.b_volume.TabStop = False
        '
        'b_exit
        '
        Me.b_exit.BackColor = System.Drawing.Color.Transparent
        Me.b_exit.Location = New System.Drawing.Point(222, 4)
        Me.b_exit.Name = "b_exit"
        Me.b_exit.Size = New System.Drawing.Size(13, 13)
        Me.b_exit.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_exit.TabIndex = 11
        Me.b_exit.TabStop = False
        '
        'b_app
        '
        Me.b_app.BackColor = System.Drawing.Color.Transparent
        Me.b_app.Location = New System.Drawing.Point(220, 17)
        Me.b_app.Name = "b_app"
        Me.b_app.Size = New System.Drawing.Size(16, 13)
        Me.b_app.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_app.TabIndex = 12
        Me.b_app.TabStop = False
        '
        'l_volume
        '
        Me.l_volume.BackColor = System.Drawing.Color.Transparent
        Me.l_volume.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.l_volume.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.l_volume.Location = New System.Drawing.Point(64, 19)
        Me.l_volume.Name = "l_volume"
        Me.l_volume.Size = New System.Drawing.Size(29, 14)
        Me.l_volume.TabIndex = 13
        Me.l_volume.Text = "100%"
        Me.l_volume.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'b_pause
        '
        Me.b_pause.BackColor = System.Drawing.Color.Transparent
        Me.b_pause.Location = New System.Drawing.Point(38, 6)
        Me.b_pause.Name = "b_pause"
        Me.b_pause.Size = New System.Drawing.Size(12, 12)
        Me.b_pause.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.b_pause.TabIndex = 14
        Me.b_pause.TabStop = False
        '
        'i_playing
        '
        Me.i_playing.BackColor = System.Drawing.Color.Transparent
        Me.i_playing.Location = New System.Drawing.Point(78, 19)
        Me.i_playing.Name = "i_playing"
        Me.i_playing.Size = New System.Drawing.Size(11, 11)
        Me.i_playing.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.i_playing.TabIndex = 15
        Me.i_playing.TabStop = False
        Me.i_playing.Visible = False
        '
        'opacityWatchDog
        '
        '
        'c_volume
        '
        Me.c_volume.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.c_volume.Location = New System.Drawing.Point(-1, 0)
        Me.c_volume.Maximum = 100
        Me.c_volume.Name = "c_volume"
        Me.c_volume.Size = New System.Drawing.Size(97, 45)
        Me.c_volume.TabIndex = 16
        Me.c_volume.Visible = False
        '
        'MiniPlayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(317, 51)
        Me.Controls.Add(Me.c_volume)
        Me.Controls.Add(Me.i_playing)
        Me.Controls.Add(Me.b_pause)
        Me.Controls.Add(Me.l_volume)
        Me.Controls.Add(Me.b_app)
        Me.Controls.Add(Me.b_exit)
        Me.Controls.Add(Me.b_volume)
        Me.Controls.Add(Me.b_next)
        Me.Controls.Add(Me.b_play)
        Me.Controls.Add(Me.l_track_interpreter)
        Me.Controls.Add(Me.coverImage)
        Me.Controls.Add(Me.l_track_position)
        Me.Controls.Add(Me.l_track_name)
        Me.Name = "MiniPlayer"
        Me.Opacity = 0
        Me.ShowInTaskbar = False
        Me.Text = "izyPlayer - Mini"
        Me.TopMost = True
        CType(Me.coverImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_play, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_next, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_volume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_exit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_app, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.b_pause, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.i_playing, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.c_volume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents l_track_name As System.Windows.Forms.Label
    Friend WithEvents l_track_position As System.Windows.Forms.Label
    Friend WithEvents coverImage As System.Windows.Forms.PictureBox
    Friend WithEvents l_track_interpreter As System.Windows.Forms.Label
    Friend WithEvents b_play As System.Windows.Forms.PictureBox
    Friend WithEvents b_next As System.Windows.Forms.PictureBox
    Friend WithEvents b_volume As System.Windows.Forms.PictureBox
    Friend WithEvents b_exit As System.Windows.Forms.PictureBox
    Friend WithEvents b_app As System.Windows.Forms.PictureBox
    Friend WithEvents l_volume As System.Windows.Forms.Label
    Friend WithEvents b_pause As System.Windows.Forms.PictureBox
    Friend WithEvents i_playing As System.Windows.Forms.PictureBox
    Friend WithEvents opacityWatchDog As System.Windows.Forms.Timer
    Friend WithEvents c_volume As System.Windows.Forms.TrackBar
End Class
