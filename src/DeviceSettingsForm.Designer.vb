<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeviceSettingsForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblAudioOutput = New System.Windows.Forms.Label()
        Me.lblMidiInput = New System.Windows.Forms.Label()
        Me.lblMidiOutput = New System.Windows.Forms.Label()
        Me.cmbAudioOutput = New System.Windows.Forms.ComboBox()
        Me.cmbMidiInput = New System.Windows.Forms.ComboBox()
        Me.cmbMidiOutput = New System.Windows.Forms.ComboBox()
        Me.chkLyricsAutoPlay = New System.Windows.Forms.CheckBox()
        Me.lblMidiCenter = New System.Windows.Forms.Label()
        Me.lblMtcFps = New System.Windows.Forms.Label()
        Me.cmbMidiCenter = New System.Windows.Forms.ComboBox()
        Me.cmbMtcFps = New System.Windows.Forms.ComboBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAudioOutput
        '
        Me.lblAudioOutput.AutoSize = True
        Me.lblAudioOutput.Location = New System.Drawing.Point(49, 29)
        Me.lblAudioOutput.Name = "lblAudioOutput"
        Me.lblAudioOutput.Size = New System.Drawing.Size(80, 17)
        Me.lblAudioOutput.TabIndex = 0
        Me.lblAudioOutput.Text = "声卡输出设备"
        '
        'lblMidiInput
        '
        Me.lblMidiInput.AutoSize = True
        Me.lblMidiInput.Location = New System.Drawing.Point(40, 69)
        Me.lblMidiInput.Name = "lblMidiInput"
        Me.lblMidiInput.Size = New System.Drawing.Size(89, 17)
        Me.lblMidiInput.TabIndex = 1
        Me.lblMidiInput.Text = "MIDI 输入设备"
        '
        'lblMidiOutput
        '
        Me.lblMidiOutput.AutoSize = True
        Me.lblMidiOutput.Location = New System.Drawing.Point(40, 109)
        Me.lblMidiOutput.Name = "lblMidiOutput"
        Me.lblMidiOutput.Size = New System.Drawing.Size(89, 17)
        Me.lblMidiOutput.TabIndex = 2
        Me.lblMidiOutput.Text = "MIDI 输出设备"
        '
        'cmbAudioOutput
        '
        Me.cmbAudioOutput.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmbAudioOutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudioOutput.ForeColor = System.Drawing.Color.White
        Me.cmbAudioOutput.FormattingEnabled = True
        Me.cmbAudioOutput.Location = New System.Drawing.Point(137, 25)
        Me.cmbAudioOutput.Name = "cmbAudioOutput"
        Me.cmbAudioOutput.Size = New System.Drawing.Size(235, 25)
        Me.cmbAudioOutput.TabIndex = 3
        '
        'cmbMidiInput
        '
        Me.cmbMidiInput.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmbMidiInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMidiInput.ForeColor = System.Drawing.Color.White
        Me.cmbMidiInput.FormattingEnabled = True
        Me.cmbMidiInput.Location = New System.Drawing.Point(137, 65)
        Me.cmbMidiInput.Name = "cmbMidiInput"
        Me.cmbMidiInput.Size = New System.Drawing.Size(235, 25)
        Me.cmbMidiInput.TabIndex = 4
        '
        'cmbMidiOutput
        '
        Me.cmbMidiOutput.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmbMidiOutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMidiOutput.ForeColor = System.Drawing.Color.White
        Me.cmbMidiOutput.FormattingEnabled = True
        Me.cmbMidiOutput.Location = New System.Drawing.Point(137, 105)
        Me.cmbMidiOutput.Name = "cmbMidiOutput"
        Me.cmbMidiOutput.Size = New System.Drawing.Size(235, 25)
        Me.cmbMidiOutput.TabIndex = 5
        '
        'chkLyricsAutoPlay
        '
        Me.chkLyricsAutoPlay.AutoSize = True
        Me.chkLyricsAutoPlay.Checked = True
        Me.chkLyricsAutoPlay.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLyricsAutoPlay.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.chkLyricsAutoPlay.Location = New System.Drawing.Point(427, 185)
        Me.chkLyricsAutoPlay.Name = "chkLyricsAutoPlay"
        Me.chkLyricsAutoPlay.Size = New System.Drawing.Size(112, 24)
        Me.chkLyricsAutoPlay.TabIndex = 6
        Me.chkLyricsAutoPlay.Text = "唱词自动播放"
        Me.chkLyricsAutoPlay.UseVisualStyleBackColor = True
        '
        'lblMidiCenter
        '
        Me.lblMidiCenter.AutoSize = True
        Me.lblMidiCenter.Location = New System.Drawing.Point(55, 149)
        Me.lblMidiCenter.Name = "lblMidiCenter"
        Me.lblMidiCenter.Size = New System.Drawing.Size(73, 17)
        Me.lblMidiCenter.TabIndex = 7
        Me.lblMidiCenter.Text = "MIDI 中央C"
        '
        'lblMtcFps
        '
        Me.lblMtcFps.AutoSize = True
        Me.lblMtcFps.Location = New System.Drawing.Point(33, 189)
        Me.lblMtcFps.Name = "lblMtcFps"
        Me.lblMtcFps.Size = New System.Drawing.Size(96, 17)
        Me.lblMtcFps.TabIndex = 8
        Me.lblMtcFps.Text = "MIDI MTC 帧率"
        '
        'cmbMidiCenter
        '
        Me.cmbMidiCenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmbMidiCenter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMidiCenter.ForeColor = System.Drawing.Color.White
        Me.cmbMidiCenter.FormattingEnabled = True
        Me.cmbMidiCenter.Location = New System.Drawing.Point(137, 145)
        Me.cmbMidiCenter.Name = "cmbMidiCenter"
        Me.cmbMidiCenter.Size = New System.Drawing.Size(235, 25)
        Me.cmbMidiCenter.TabIndex = 9
        '
        'cmbMtcFps
        '
        Me.cmbMtcFps.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmbMtcFps.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMtcFps.ForeColor = System.Drawing.Color.White
        Me.cmbMtcFps.FormattingEnabled = True
        Me.cmbMtcFps.Location = New System.Drawing.Point(137, 185)
        Me.cmbMtcFps.Name = "cmbMtcFps"
        Me.cmbMtcFps.Size = New System.Drawing.Size(235, 25)
        Me.cmbMtcFps.TabIndex = 10
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox1.Location = New System.Drawing.Point(427, 25)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(112, 24)
        Me.CheckBox1.TabIndex = 79
        Me.CheckBox1.Text = "窗口总在最前"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Checked = True
        Me.CheckBox2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox2.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox2.Location = New System.Drawing.Point(427, 65)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(98, 24)
        Me.CheckBox2.TabIndex = 80
        Me.CheckBox2.Text = "频谱图显示"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Checked = True
        Me.CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox3.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox3.Location = New System.Drawing.Point(427, 105)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(98, 24)
        Me.CheckBox3.TabIndex = 81
        Me.CheckBox3.Text = "加载波形图"
        Me.CheckBox3.UseVisualStyleBackColor = True
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Checked = True
        Me.CheckBox4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox4.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox4.Location = New System.Drawing.Point(427, 145)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(140, 24)
        Me.CheckBox4.TabIndex = 82
        Me.CheckBox4.Text = "唱词文本自动打开"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'TrackBar1
        '
        Me.TrackBar1.LargeChange = 1
        Me.TrackBar1.Location = New System.Drawing.Point(128, 227)
        Me.TrackBar1.Maximum = 5
        Me.TrackBar1.Minimum = 1
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Size = New System.Drawing.Size(252, 45)
        Me.TrackBar1.TabIndex = 90
        Me.TrackBar1.TabStop = False
        Me.TrackBar1.Value = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(49, 232)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 17)
        Me.Label3.TabIndex = 91
        Me.Label3.Text = "音乐按钮尺寸"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("微软雅黑", 11.0!)
        Me.Label4.Location = New System.Drawing.Point(380, 230)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(18, 20)
        Me.Label4.TabIndex = 92
        Me.Label4.Text = "1"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Enabled = False
        Me.CheckBox5.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox5.Location = New System.Drawing.Point(427, 224)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(84, 24)
        Me.CheckBox5.TabIndex = 93
        Me.CheckBox5.Text = "淡入淡出"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'DeviceSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(584, 287)
        Me.Controls.Add(Me.CheckBox5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TrackBar1)
        Me.Controls.Add(Me.CheckBox4)
        Me.Controls.Add(Me.CheckBox3)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.cmbMtcFps)
        Me.Controls.Add(Me.lblMtcFps)
        Me.Controls.Add(Me.cmbMidiCenter)
        Me.Controls.Add(Me.lblMidiCenter)
        Me.Controls.Add(Me.chkLyricsAutoPlay)
        Me.Controls.Add(Me.cmbMidiOutput)
        Me.Controls.Add(Me.cmbMidiInput)
        Me.Controls.Add(Me.cmbAudioOutput)
        Me.Controls.Add(Me.lblMidiOutput)
        Me.Controls.Add(Me.lblMidiInput)
        Me.Controls.Add(Me.lblAudioOutput)
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DeviceSettingsForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AAPplayer 全局设置"
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAudioOutput As Label
    Friend WithEvents lblMidiInput As Label
    Friend WithEvents lblMidiOutput As Label
    Friend WithEvents cmbAudioOutput As ComboBox
    Friend WithEvents cmbMidiInput As ComboBox
    Friend WithEvents cmbMidiOutput As ComboBox
    Friend WithEvents chkLyricsAutoPlay As CheckBox
    Friend WithEvents lblMidiCenter As Label
    Friend WithEvents lblMtcFps As Label
    Friend WithEvents cmbMidiCenter As ComboBox
    Friend WithEvents cmbMtcFps As ComboBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents CheckBox5 As CheckBox
End Class
