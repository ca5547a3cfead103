<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeviceSettingsForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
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
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.CheckBox6 = New System.Windows.Forms.CheckBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblAudioOutput
        '
        Me.lblAudioOutput.AutoSize = True
        Me.lblAudioOutput.Location = New System.Drawing.Point(41, 29)
        Me.lblAudioOutput.Name = "lblAudioOutput"
        Me.lblAudioOutput.Size = New System.Drawing.Size(80, 17)
        Me.lblAudioOutput.TabIndex = 0
        Me.lblAudioOutput.Text = "声卡输出设备"
        '
        'lblMidiInput
        '
        Me.lblMidiInput.AutoSize = True
        Me.lblMidiInput.Location = New System.Drawing.Point(32, 69)
        Me.lblMidiInput.Name = "lblMidiInput"
        Me.lblMidiInput.Size = New System.Drawing.Size(89, 17)
        Me.lblMidiInput.TabIndex = 1
        Me.lblMidiInput.Text = "MIDI 输入设备"
        '
        'lblMidiOutput
        '
        Me.lblMidiOutput.AutoSize = True
        Me.lblMidiOutput.Location = New System.Drawing.Point(32, 109)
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
        Me.cmbAudioOutput.Location = New System.Drawing.Point(129, 25)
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
        Me.cmbMidiInput.Location = New System.Drawing.Point(129, 65)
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
        Me.cmbMidiOutput.Location = New System.Drawing.Point(129, 105)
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
        Me.chkLyricsAutoPlay.Location = New System.Drawing.Point(419, 185)
        Me.chkLyricsAutoPlay.Name = "chkLyricsAutoPlay"
        Me.chkLyricsAutoPlay.Size = New System.Drawing.Size(112, 24)
        Me.chkLyricsAutoPlay.TabIndex = 6
        Me.chkLyricsAutoPlay.Text = "唱词自动播放"
        Me.chkLyricsAutoPlay.UseVisualStyleBackColor = True
        '
        'lblMidiCenter
        '
        Me.lblMidiCenter.AutoSize = True
        Me.lblMidiCenter.Location = New System.Drawing.Point(47, 149)
        Me.lblMidiCenter.Name = "lblMidiCenter"
        Me.lblMidiCenter.Size = New System.Drawing.Size(73, 17)
        Me.lblMidiCenter.TabIndex = 7
        Me.lblMidiCenter.Text = "MIDI 中央C"
        '
        'lblMtcFps
        '
        Me.lblMtcFps.AutoSize = True
        Me.lblMtcFps.Location = New System.Drawing.Point(25, 189)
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
        Me.cmbMidiCenter.Location = New System.Drawing.Point(129, 145)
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
        Me.cmbMtcFps.Location = New System.Drawing.Point(129, 185)
        Me.cmbMtcFps.Name = "cmbMtcFps"
        Me.cmbMtcFps.Size = New System.Drawing.Size(235, 25)
        Me.cmbMtcFps.TabIndex = 10
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox1.Location = New System.Drawing.Point(419, 25)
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
        Me.CheckBox2.Location = New System.Drawing.Point(419, 65)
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
        Me.CheckBox3.Location = New System.Drawing.Point(419, 105)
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
        Me.CheckBox4.Location = New System.Drawing.Point(419, 145)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(140, 24)
        Me.CheckBox4.TabIndex = 82
        Me.CheckBox4.Text = "唱词文本自动打开"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Enabled = False
        Me.CheckBox5.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox5.Location = New System.Drawing.Point(599, 25)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(84, 24)
        Me.CheckBox5.TabIndex = 83
        Me.CheckBox5.Text = "音频淡入"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'CheckBox6
        '
        Me.CheckBox6.AutoSize = True
        Me.CheckBox6.Enabled = False
        Me.CheckBox6.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.CheckBox6.Location = New System.Drawing.Point(599, 65)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.Size = New System.Drawing.Size(84, 24)
        Me.CheckBox6.TabIndex = 84
        Me.CheckBox6.Text = "音频淡出"
        Me.CheckBox6.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.TextBox1.Location = New System.Drawing.Point(701, 25)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(59, 23)
        Me.TextBox1.TabIndex = 86
        Me.TextBox1.Text = "500"
        '
        'TextBox2
        '
        Me.TextBox2.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.TextBox2.Location = New System.Drawing.Point(701, 65)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(59, 23)
        Me.TextBox2.TabIndex = 87
        Me.TextBox2.Text = "500"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(768, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 17)
        Me.Label1.TabIndex = 88
        Me.Label1.Text = "毫秒（ms)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(768, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 17)
        Me.Label2.TabIndex = 89
        Me.Label2.Text = "毫秒（ms)"
        '
        'DeviceSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(595, 246)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.CheckBox6)
        Me.Controls.Add(Me.CheckBox5)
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
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CheckBox6 As CheckBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
End Class
