<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LyricSyncForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblAudioSource As Windows.Forms.Label
    Friend WithEvents lblLyricsSource As Windows.Forms.Label
    Friend WithEvents btnImportAudio As Windows.Forms.Button
    Friend WithEvents btnImportLyrics As Windows.Forms.Button
    Friend WithEvents dgvLyrics As Windows.Forms.DataGridView
    Friend WithEvents btnPlay As Windows.Forms.Button
    Friend WithEvents lblPosition As Windows.Forms.Label
    Friend WithEvents btnSetCurrentTime As Windows.Forms.Button
    Friend WithEvents txtOffsetTime As Windows.Forms.TextBox
    Friend WithEvents btnOffsetUp As Windows.Forms.Button
    Friend WithEvents btnOffsetDown As Windows.Forms.Button
    Friend WithEvents btnApplyOffset As Windows.Forms.Button
    Friend WithEvents btnAutoSync As Windows.Forms.Button
    Friend WithEvents lblAutoSyncStatus As Windows.Forms.Label
    Private lblOffset As Windows.Forms.Label

    ''' <summary>
    ''' 必需的设计器变量。
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LyricSyncForm))
        Me.lblAudioSource = New System.Windows.Forms.Label()
        Me.lblLyricsSource = New System.Windows.Forms.Label()
        Me.btnImportAudio = New System.Windows.Forms.Button()
        Me.btnImportLyrics = New System.Windows.Forms.Button()
        Me.dgvLyrics = New System.Windows.Forms.DataGridView()
        Me.colLine = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLyricText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.lblPosition = New System.Windows.Forms.Label()
        Me.btnSetCurrentTime = New System.Windows.Forms.Button()
        Me.lblOffset = New System.Windows.Forms.Label()
        Me.txtOffsetTime = New System.Windows.Forms.TextBox()
        Me.btnOffsetUp = New System.Windows.Forms.Button()
        Me.btnOffsetDown = New System.Windows.Forms.Button()
        Me.btnApplyOffset = New System.Windows.Forms.Button()
        Me.btnAutoSync = New System.Windows.Forms.Button()
        Me.lblAutoSyncStatus = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.LevelMeter1 = New GaltaTec.LevelMeter()
        Me.WaveformControl1 = New GaltaTec.WaveformControl()
        CType(Me.dgvLyrics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAudioSource
        '
        Me.lblAudioSource.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.lblAudioSource.ForeColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblAudioSource.Location = New System.Drawing.Point(884, 12)
        Me.lblAudioSource.Name = "lblAudioSource"
        Me.lblAudioSource.Size = New System.Drawing.Size(247, 46)
        Me.lblAudioSource.TabIndex = 0
        Me.lblAudioSource.Text = "音频文件："
        Me.lblAudioSource.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLyricsSource
        '
        Me.lblLyricsSource.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.lblLyricsSource.ForeColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblLyricsSource.Location = New System.Drawing.Point(884, 58)
        Me.lblLyricsSource.Name = "lblLyricsSource"
        Me.lblLyricsSource.Size = New System.Drawing.Size(247, 46)
        Me.lblLyricsSource.TabIndex = 1
        Me.lblLyricsSource.Text = "唱词文件："
        Me.lblLyricsSource.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnImportAudio
        '
        Me.btnImportAudio.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnImportAudio.FlatAppearance.BorderSize = 0
        Me.btnImportAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnImportAudio.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.btnImportAudio.Location = New System.Drawing.Point(884, 109)
        Me.btnImportAudio.Name = "btnImportAudio"
        Me.btnImportAudio.Size = New System.Drawing.Size(113, 44)
        Me.btnImportAudio.TabIndex = 15
        Me.btnImportAudio.TabStop = False
        Me.btnImportAudio.Text = "导入音乐"
        Me.btnImportAudio.UseVisualStyleBackColor = False
        '
        'btnImportLyrics
        '
        Me.btnImportLyrics.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnImportLyrics.FlatAppearance.BorderSize = 0
        Me.btnImportLyrics.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnImportLyrics.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.btnImportLyrics.Location = New System.Drawing.Point(1018, 109)
        Me.btnImportLyrics.Name = "btnImportLyrics"
        Me.btnImportLyrics.Size = New System.Drawing.Size(113, 44)
        Me.btnImportLyrics.TabIndex = 16
        Me.btnImportLyrics.TabStop = False
        Me.btnImportLyrics.Text = "导入唱词"
        Me.btnImportLyrics.UseVisualStyleBackColor = False
        '
        'dgvLyrics
        '
        Me.dgvLyrics.AllowUserToAddRows = False
        Me.dgvLyrics.AllowUserToDeleteRows = False
        Me.dgvLyrics.AllowUserToResizeColumns = False
        Me.dgvLyrics.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.dgvLyrics.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvLyrics.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLyrics.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvLyrics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvLyrics.ColumnHeadersVisible = False
        Me.dgvLyrics.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colLine, Me.colTime, Me.colLyricText})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        DataGridViewCellStyle3.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvLyrics.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvLyrics.EnableHeadersVisualStyles = False
        Me.dgvLyrics.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        Me.dgvLyrics.GridColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.dgvLyrics.Location = New System.Drawing.Point(449, 8)
        Me.dgvLyrics.MultiSelect = False
        Me.dgvLyrics.Name = "dgvLyrics"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle4.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLyrics.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvLyrics.RowHeadersVisible = False
        Me.dgvLyrics.RowTemplate.Height = 27
        Me.dgvLyrics.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvLyrics.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvLyrics.Size = New System.Drawing.Size(424, 506)
        Me.dgvLyrics.TabIndex = 1
        Me.dgvLyrics.TabStop = False
        '
        'colLine
        '
        Me.colLine.HeaderText = "行"
        Me.colLine.Name = "colLine"
        Me.colLine.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colLine.Width = 36
        '
        'colTime
        '
        Me.colTime.HeaderText = "时间"
        Me.colTime.Name = "colTime"
        Me.colTime.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colTime.Width = 80
        '
        'colLyricText
        '
        Me.colLyricText.HeaderText = "唱词"
        Me.colLyricText.Name = "colLyricText"
        Me.colLyricText.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colLyricText.Width = 280
        '
        'btnPlay
        '
        Me.btnPlay.BackColor = System.Drawing.Color.DarkGreen
        Me.btnPlay.FlatAppearance.BorderSize = 0
        Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlay.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnPlay.Location = New System.Drawing.Point(884, 463)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(113, 51)
        Me.btnPlay.TabIndex = 0
        Me.btnPlay.TabStop = False
        Me.btnPlay.Text = "播放"
        Me.btnPlay.UseVisualStyleBackColor = False
        '
        'lblPosition
        '
        Me.lblPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblPosition.Location = New System.Drawing.Point(883, 409)
        Me.lblPosition.Name = "lblPosition"
        Me.lblPosition.Size = New System.Drawing.Size(128, 28)
        Me.lblPosition.TabIndex = 2
        Me.lblPosition.Text = "00:00.00 / --:--.--"
        Me.lblPosition.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSetCurrentTime
        '
        Me.btnSetCurrentTime.BackColor = System.Drawing.Color.DarkCyan
        Me.btnSetCurrentTime.FlatAppearance.BorderSize = 0
        Me.btnSetCurrentTime.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSetCurrentTime.Font = New System.Drawing.Font("微软雅黑", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnSetCurrentTime.Location = New System.Drawing.Point(1015, 464)
        Me.btnSetCurrentTime.Name = "btnSetCurrentTime"
        Me.btnSetCurrentTime.Size = New System.Drawing.Size(99, 51)
        Me.btnSetCurrentTime.TabIndex = 4
        Me.btnSetCurrentTime.TabStop = False
        Me.btnSetCurrentTime.Text = "本行打点"
        Me.btnSetCurrentTime.UseVisualStyleBackColor = False
        '
        'lblOffset
        '
        Me.lblOffset.Location = New System.Drawing.Point(1024, 405)
        Me.lblOffset.Name = "lblOffset"
        Me.lblOffset.Size = New System.Drawing.Size(40, 37)
        Me.lblOffset.TabIndex = 9
        Me.lblOffset.Text = "整体偏移"
        Me.lblOffset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtOffsetTime
        '
        Me.txtOffsetTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.txtOffsetTime.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtOffsetTime.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        Me.txtOffsetTime.ForeColor = System.Drawing.Color.White
        Me.txtOffsetTime.Location = New System.Drawing.Point(1067, 395)
        Me.txtOffsetTime.Name = "txtOffsetTime"
        Me.txtOffsetTime.ReadOnly = True
        Me.txtOffsetTime.Size = New System.Drawing.Size(80, 29)
        Me.txtOffsetTime.TabIndex = 10
        Me.txtOffsetTime.TabStop = False
        Me.txtOffsetTime.Text = "00:00.00"
        Me.txtOffsetTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnOffsetUp
        '
        Me.btnOffsetUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnOffsetUp.FlatAppearance.BorderSize = 0
        Me.btnOffsetUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOffsetUp.Font = New System.Drawing.Font("Segoe UI", 6.0!)
        Me.btnOffsetUp.ForeColor = System.Drawing.Color.White
        Me.btnOffsetUp.Location = New System.Drawing.Point(1067, 430)
        Me.btnOffsetUp.Name = "btnOffsetUp"
        Me.btnOffsetUp.Size = New System.Drawing.Size(37, 19)
        Me.btnOffsetUp.TabIndex = 11
        Me.btnOffsetUp.TabStop = False
        Me.btnOffsetUp.Text = "▲"
        Me.btnOffsetUp.UseVisualStyleBackColor = False
        '
        'btnOffsetDown
        '
        Me.btnOffsetDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnOffsetDown.FlatAppearance.BorderSize = 0
        Me.btnOffsetDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOffsetDown.Font = New System.Drawing.Font("Segoe UI", 6.0!)
        Me.btnOffsetDown.ForeColor = System.Drawing.Color.White
        Me.btnOffsetDown.Location = New System.Drawing.Point(1110, 430)
        Me.btnOffsetDown.Name = "btnOffsetDown"
        Me.btnOffsetDown.Size = New System.Drawing.Size(37, 19)
        Me.btnOffsetDown.TabIndex = 12
        Me.btnOffsetDown.TabStop = False
        Me.btnOffsetDown.Text = "▼"
        Me.btnOffsetDown.UseVisualStyleBackColor = False
        '
        'btnApplyOffset
        '
        Me.btnApplyOffset.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnApplyOffset.FlatAppearance.BorderSize = 0
        Me.btnApplyOffset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnApplyOffset.Location = New System.Drawing.Point(1161, 395)
        Me.btnApplyOffset.Name = "btnApplyOffset"
        Me.btnApplyOffset.Size = New System.Drawing.Size(58, 56)
        Me.btnApplyOffset.TabIndex = 11
        Me.btnApplyOffset.TabStop = False
        Me.btnApplyOffset.Text = "应用"
        Me.btnApplyOffset.UseVisualStyleBackColor = False
        '
        'btnAutoSync
        '
        Me.btnAutoSync.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnAutoSync.FlatAppearance.BorderSize = 0
        Me.btnAutoSync.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAutoSync.Location = New System.Drawing.Point(884, 350)
        Me.btnAutoSync.Name = "btnAutoSync"
        Me.btnAutoSync.Size = New System.Drawing.Size(113, 28)
        Me.btnAutoSync.TabIndex = 12
        Me.btnAutoSync.TabStop = False
        Me.btnAutoSync.Text = "自动识别"
        Me.btnAutoSync.UseVisualStyleBackColor = False
        '
        'lblAutoSyncStatus
        '
        Me.lblAutoSyncStatus.AutoEllipsis = True
        Me.lblAutoSyncStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblAutoSyncStatus.Location = New System.Drawing.Point(884, 308)
        Me.lblAutoSyncStatus.Name = "lblAutoSyncStatus"
        Me.lblAutoSyncStatus.Size = New System.Drawing.Size(336, 28)
        Me.lblAutoSyncStatus.TabIndex = 13
        Me.lblAutoSyncStatus.Text = "自动识别进度提示"
        Me.lblAutoSyncStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.DarkCyan
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Font = New System.Drawing.Font("微软雅黑", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Button1.Location = New System.Drawing.Point(1120, 464)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(99, 51)
        Me.Button1.TabIndex = 14
        Me.Button1.TabStop = False
        Me.Button1.Text = " 下一行打点"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Font = New System.Drawing.Font("微软雅黑", 12.0!)
        Me.TextBox1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TextBox1.Location = New System.Drawing.Point(12, 9)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(424, 506)
        Me.TextBox1.TabIndex = 18
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = "自动识别结果显示区域"
        '
        'ComboBox1
        '
        Me.ComboBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.ComboBox1.ForeColor = System.Drawing.Color.White
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(1015, 350)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(204, 27)
        Me.ComboBox1.TabIndex = 39
        Me.ComboBox1.TabStop = False
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button2.FlatAppearance.BorderSize = 0
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button2.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.Button2.ForeColor = System.Drawing.Color.White
        Me.Button2.Location = New System.Drawing.Point(884, 187)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(47, 39)
        Me.Button2.TabIndex = 41
        Me.Button2.TabStop = False
        Me.Button2.Text = "▲+10"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.Button3.ForeColor = System.Drawing.Color.White
        Me.Button3.Location = New System.Drawing.Point(884, 241)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(47, 39)
        Me.Button3.TabIndex = 42
        Me.Button3.TabStop = False
        Me.Button3.Text = "▼"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button4.FlatAppearance.BorderSize = 0
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button4.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button4.Location = New System.Drawing.Point(950, 187)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(269, 93)
        Me.Button4.TabIndex = 43
        Me.Button4.TabStop = False
        Me.Button4.Text = "其他功能占位按钮"
        Me.Button4.UseVisualStyleBackColor = False
        '
        'LevelMeter1
        '
        Me.LevelMeter1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.LevelMeter1.GreenRatio = 0.7!
        Me.LevelMeter1.IsActive = False
        Me.LevelMeter1.LeftLevel = 0.0!
        Me.LevelMeter1.Location = New System.Drawing.Point(1140, 5)
        Me.LevelMeter1.MinimumSize = New System.Drawing.Size(20, 36)
        Me.LevelMeter1.Name = "LevelMeter1"
        Me.LevelMeter1.RightLevel = 0.0!
        Me.LevelMeter1.SegmentCount = 18
        Me.LevelMeter1.Size = New System.Drawing.Size(86, 156)
        Me.LevelMeter1.TabIndex = 40
        Me.LevelMeter1.TabStop = False
        Me.LevelMeter1.YellowRatio = 0.9!
        '
        'WaveformControl1
        '
        Me.WaveformControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WaveformControl1.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.WaveformControl1.Cursor = System.Windows.Forms.Cursors.Default
        Me.WaveformControl1.Location = New System.Drawing.Point(11, 534)
        Me.WaveformControl1.MinimumSize = New System.Drawing.Size(120, 50)
        Me.WaveformControl1.Name = "WaveformControl1"
        Me.WaveformControl1.ShowRangeMarkers = False
        Me.WaveformControl1.Size = New System.Drawing.Size(1210, 128)
        Me.WaveformControl1.TabIndex = 17
        '
        'LyricSyncForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1234, 674)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LevelMeter1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.WaveformControl1)
        Me.Controls.Add(Me.lblAutoSyncStatus)
        Me.Controls.Add(Me.btnAutoSync)
        Me.Controls.Add(Me.btnImportLyrics)
        Me.Controls.Add(Me.btnImportAudio)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.dgvLyrics)
        Me.Controls.Add(Me.lblAudioSource)
        Me.Controls.Add(Me.lblLyricsSource)
        Me.Controls.Add(Me.lblPosition)
        Me.Controls.Add(Me.btnApplyOffset)
        Me.Controls.Add(Me.btnSetCurrentTime)
        Me.Controls.Add(Me.lblOffset)
        Me.Controls.Add(Me.txtOffsetTime)
        Me.Controls.Add(Me.btnOffsetUp)
        Me.Controls.Add(Me.btnOffsetDown)
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1250, 713)
        Me.Name = "LyricSyncForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "语音转文本时间轨工具"
        CType(Me.dgvLyrics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As Button
    Friend WithEvents WaveformControl1 As WaveformControl
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents colLine As DataGridViewTextBoxColumn
    Friend WithEvents colTime As DataGridViewTextBoxColumn
    Friend WithEvents colLyricText As DataGridViewTextBoxColumn
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents LevelMeter1 As LevelMeter
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
End Class
