Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.btnPause = New System.Windows.Forms.Button()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.cmsList = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miAddBank = New System.Windows.Forms.ToolStripMenuItem()
        Me.miRenameBank = New System.Windows.Forms.ToolStripMenuItem()
        Me.miDeleteBank = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.miBankUp = New System.Windows.Forms.ToolStripMenuItem()
        Me.miBankDown = New System.Windows.Forms.ToolStripMenuItem()
        Me.dgvLyrics = New System.Windows.Forms.DataGridView()
        Me.colTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLyricText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmsPanel = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miAddSounds = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.miClearPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.ButtonVScroll = New System.Windows.Forms.VScrollBar()
        Me.ButtonCanvas = New System.Windows.Forms.Panel()
        Me.按钮有效性检测ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmsSound = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miSoundRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.miSoundShowInExplorer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.miSoundHotkey = New System.Windows.Forms.ToolStripMenuItem()
        Me.删除快捷键ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MIDI设置ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.单曲循环ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.取消单曲循环ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.变速设置ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.变调ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.miSoundAddLyrics = New System.Windows.Forms.ToolStripMenuItem()
        Me.miSoundRemoveLyrics = New System.Windows.Forms.ToolStripMenuItem()
        Me.miSoundOpenLyrics = New System.Windows.Forms.ToolStripMenuItem()
        Me.miSoundOpenLyricsFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.miSoundDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblVolumeValue = New System.Windows.Forms.Label()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.TitleBarMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.载入工程ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.工程另存为ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.打开工程目录ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.关于ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LevelMeter1 = New GaltaTec.LevelMeter()
        Me.WaveformControl1 = New GaltaTec.WaveformControl()
        Me.Panel3 = New GaltaTec.LyricsControl()
        Me.SpectrumControl1 = New GaltaTec.SpectrumControl()
        Me.VolumeSlider1 = New GaltaTec.VolumeSlider()
        Me.cmsList.SuspendLayout()
        CType(Me.dgvLyrics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.cmsPanel.SuspendLayout()
        Me.cmsSound.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.TitleBarMenu.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.Button1.ForeColor = System.Drawing.Color.White
        Me.Button1.Location = New System.Drawing.Point(12, 122)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(36, 30)
        Me.Button1.TabIndex = 0
        Me.Button1.TabStop = False
        Me.Button1.Text = "A"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button2.FlatAppearance.BorderSize = 0
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button2.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.Button2.ForeColor = System.Drawing.Color.White
        Me.Button2.Location = New System.Drawing.Point(54, 122)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(36, 30)
        Me.Button2.TabIndex = 1
        Me.Button2.TabStop = False
        Me.Button2.Text = "B"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.Button3.ForeColor = System.Drawing.Color.White
        Me.Button3.Location = New System.Drawing.Point(96, 122)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(36, 30)
        Me.Button3.TabIndex = 2
        Me.Button3.TabStop = False
        Me.Button3.Text = "C"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button4.FlatAppearance.BorderSize = 0
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button4.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.Button4.ForeColor = System.Drawing.Color.White
        Me.Button4.Location = New System.Drawing.Point(138, 122)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(36, 30)
        Me.Button4.TabIndex = 3
        Me.Button4.TabStop = False
        Me.Button4.Text = "D"
        Me.Button4.UseVisualStyleBackColor = False
        '
        'Button10
        '
        Me.Button10.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button10.FlatAppearance.BorderSize = 0
        Me.Button10.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button10.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button10.ForeColor = System.Drawing.Color.White
        Me.Button10.Location = New System.Drawing.Point(371, 58)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button10.TabIndex = 9
        Me.Button10.TabStop = False
        Me.Button10.Text = "排序模式"
        Me.Button10.UseVisualStyleBackColor = False
        '
        'Button13
        '
        Me.Button13.BackColor = System.Drawing.Color.DarkRed
        Me.Button13.FlatAppearance.BorderSize = 0
        Me.Button13.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button13.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Bold)
        Me.Button13.ForeColor = System.Drawing.Color.White
        Me.Button13.Location = New System.Drawing.Point(328, 200)
        Me.Button13.Name = "Button13"
        Me.Button13.Size = New System.Drawing.Size(128, 47)
        Me.Button13.TabIndex = 15
        Me.Button13.TabStop = False
        Me.Button13.Text = "停止"
        Me.Button13.UseVisualStyleBackColor = False
        '
        'btnPause
        '
        Me.btnPause.BackColor = System.Drawing.Color.DarkGreen
        Me.btnPause.Enabled = False
        Me.btnPause.FlatAppearance.BorderSize = 0
        Me.btnPause.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPause.Font = New System.Drawing.Font("微软雅黑", 18.0!, System.Drawing.FontStyle.Bold)
        Me.btnPause.ForeColor = System.Drawing.Color.White
        Me.btnPause.Location = New System.Drawing.Point(186, 200)
        Me.btnPause.Name = "btnPause"
        Me.btnPause.Size = New System.Drawing.Size(128, 47)
        Me.btnPause.TabIndex = 35
        Me.btnPause.TabStop = False
        Me.btnPause.Text = "暂停"
        Me.btnPause.UseVisualStyleBackColor = False
        '
        'ListBox1
        '
        Me.ListBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ListBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.ListBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ListBox1.ContextMenuStrip = Me.cmsList
        Me.ListBox1.Font = New System.Drawing.Font("微软雅黑", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListBox1.ForeColor = System.Drawing.Color.White
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.IntegralHeight = False
        Me.ListBox1.ItemHeight = 19
        Me.ListBox1.Items.AddRange(New Object() {"新合集1", "新合集2", "新合集3"})
        Me.ListBox1.Location = New System.Drawing.Point(12, 163)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(162, 499)
        Me.ListBox1.TabIndex = 16
        Me.ListBox1.TabStop = False
        '
        'cmsList
        '
        Me.cmsList.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmsList.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.cmsList.ForeColor = System.Drawing.Color.White
        Me.cmsList.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miAddBank, Me.miRenameBank, Me.miDeleteBank, Me.ToolStripSeparator1, Me.miBankUp, Me.miBankDown})
        Me.cmsList.Name = "cmsList"
        Me.cmsList.Size = New System.Drawing.Size(149, 130)
        '
        'miAddBank
        '
        Me.miAddBank.ForeColor = System.Drawing.Color.White
        Me.miAddBank.Name = "miAddBank"
        Me.miAddBank.Size = New System.Drawing.Size(148, 24)
        Me.miAddBank.Text = "添加合集"
        '
        'miRenameBank
        '
        Me.miRenameBank.Name = "miRenameBank"
        Me.miRenameBank.Size = New System.Drawing.Size(148, 24)
        Me.miRenameBank.Text = "重命名合集"
        '
        'miDeleteBank
        '
        Me.miDeleteBank.Name = "miDeleteBank"
        Me.miDeleteBank.Size = New System.Drawing.Size(148, 24)
        Me.miDeleteBank.Text = "删除合集"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(145, 6)
        '
        'miBankUp
        '
        Me.miBankUp.Name = "miBankUp"
        Me.miBankUp.Size = New System.Drawing.Size(148, 24)
        Me.miBankUp.Text = "上移"
        '
        'miBankDown
        '
        Me.miBankDown.Name = "miBankDown"
        Me.miBankDown.Size = New System.Drawing.Size(148, 24)
        Me.miBankDown.Text = "下移"
        '
        'dgvLyrics
        '
        Me.dgvLyrics.AllowUserToAddRows = False
        Me.dgvLyrics.AllowUserToDeleteRows = False
        Me.dgvLyrics.AllowUserToResizeColumns = False
        Me.dgvLyrics.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.dgvLyrics.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvLyrics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvLyrics.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("微软雅黑", 11.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLyrics.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvLyrics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvLyrics.ColumnHeadersVisible = False
        Me.dgvLyrics.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colTime, Me.colLyricText})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        DataGridViewCellStyle3.Font = New System.Drawing.Font("微软雅黑", 11.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvLyrics.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvLyrics.EnableHeadersVisualStyles = False
        Me.dgvLyrics.Font = New System.Drawing.Font("微软雅黑", 11.0!)
        Me.dgvLyrics.GridColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.dgvLyrics.Location = New System.Drawing.Point(0, 0)
        Me.dgvLyrics.Margin = New System.Windows.Forms.Padding(0)
        Me.dgvLyrics.MultiSelect = False
        Me.dgvLyrics.Name = "dgvLyrics"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle4.Font = New System.Drawing.Font("微软雅黑", 11.0!)
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLyrics.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvLyrics.RowHeadersVisible = False
        Me.dgvLyrics.RowTemplate.Height = 24
        Me.dgvLyrics.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvLyrics.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvLyrics.Size = New System.Drawing.Size(295, 282)
        Me.dgvLyrics.TabIndex = 49
        Me.dgvLyrics.TabStop = False
        '
        'colTime
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colTime.DefaultCellStyle = DataGridViewCellStyle5
        Me.colTime.HeaderText = "时间"
        Me.colTime.Name = "colTime"
        Me.colTime.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colTime.Width = 80
        '
        'colLyricText
        '
        Me.colLyricText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colLyricText.HeaderText = "唱词"
        Me.colLyricText.Name = "colLyricText"
        Me.colLyricText.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'Panel1
        '
        Me.Panel1.AllowDrop = True
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.Panel1.ContextMenuStrip = Me.cmsPanel
        Me.Panel1.Controls.Add(Me.ButtonVScroll)
        Me.Panel1.Controls.Add(Me.ButtonCanvas)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(733, 282)
        Me.Panel1.TabIndex = 17
        '
        'cmsPanel
        '
        Me.cmsPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmsPanel.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.cmsPanel.ForeColor = System.Drawing.Color.White
        Me.cmsPanel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miAddSounds, Me.ToolStripSeparator2, Me.miClearPage})
        Me.cmsPanel.Name = "cmsPanel"
        Me.cmsPanel.Size = New System.Drawing.Size(163, 58)
        '
        'miAddSounds
        '
        Me.miAddSounds.Name = "miAddSounds"
        Me.miAddSounds.Size = New System.Drawing.Size(162, 24)
        Me.miAddSounds.Text = "添加音频文件"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(159, 6)
        '
        'miClearPage
        '
        Me.miClearPage.Name = "miClearPage"
        Me.miClearPage.Size = New System.Drawing.Size(162, 24)
        Me.miClearPage.Text = "重置页面颜色"
        '
        'ButtonVScroll
        '
        Me.ButtonVScroll.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtonVScroll.Location = New System.Drawing.Point(716, 0)
        Me.ButtonVScroll.Margin = New System.Windows.Forms.Padding(3)
        Me.ButtonVScroll.Name = "ButtonVScroll"
        Me.ButtonVScroll.Size = New System.Drawing.Size(17, 282)
        Me.ButtonVScroll.TabIndex = 91
        Me.ButtonVScroll.Visible = False
        '
        'ButtonCanvas
        '
        Me.ButtonCanvas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCanvas.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.ButtonCanvas.Location = New System.Drawing.Point(0, 0)
        Me.ButtonCanvas.Margin = New System.Windows.Forms.Padding(0)
        Me.ButtonCanvas.Name = "ButtonCanvas"
        Me.ButtonCanvas.Size = New System.Drawing.Size(713, 282)
        Me.ButtonCanvas.TabIndex = 90
        '
        '按钮有效性检测ToolStripMenuItem
        '
        Me.按钮有效性检测ToolStripMenuItem.Name = "按钮有效性检测ToolStripMenuItem"
        Me.按钮有效性检测ToolStripMenuItem.Size = New System.Drawing.Size(176, 24)
        Me.按钮有效性检测ToolStripMenuItem.Text = "按钮有效性检测"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.Font = New System.Drawing.Font("微软雅黑", 14.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.ForeColor = System.Drawing.Color.Turquoise
        Me.Label2.Location = New System.Drawing.Point(209, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(201, 53)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "已播 00:00.00"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Font = New System.Drawing.Font("微软雅黑", 14.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.ForeColor = System.Drawing.Color.Tomato
        Me.Label3.Location = New System.Drawing.Point(416, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(202, 53)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "剩余 00:00.00"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmsSound
        '
        Me.cmsSound.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.cmsSound.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.cmsSound.ForeColor = System.Drawing.Color.White
        Me.cmsSound.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miSoundRename, Me.miSoundShowInExplorer, Me.ToolStripSeparator7, Me.miSoundHotkey, Me.删除快捷键ToolStripMenuItem, Me.ToolStripSeparator3, Me.MIDI设置ToolStripMenuItem, Me.ToolStripSeparator8, Me.单曲循环ToolStripMenuItem, Me.取消单曲循环ToolStripMenuItem, Me.ToolStripSeparator4, Me.变速设置ToolStripMenuItem, Me.变调ToolStripMenuItem, Me.ToolStripSeparator5, Me.miSoundAddLyrics, Me.miSoundRemoveLyrics, Me.miSoundOpenLyrics, Me.miSoundOpenLyricsFolder, Me.ToolStripSeparator6, Me.miSoundDelete})
        Me.cmsSound.Name = "cmsSound"
        Me.cmsSound.Size = New System.Drawing.Size(163, 376)
        '
        'miSoundRename
        '
        Me.miSoundRename.Name = "miSoundRename"
        Me.miSoundRename.Size = New System.Drawing.Size(162, 24)
        Me.miSoundRename.Text = "按钮重命名"
        '
        'miSoundShowInExplorer
        '
        Me.miSoundShowInExplorer.Name = "miSoundShowInExplorer"
        Me.miSoundShowInExplorer.Size = New System.Drawing.Size(162, 24)
        Me.miSoundShowInExplorer.Text = "打开文件目录"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(159, 6)
        '
        'miSoundHotkey
        '
        Me.miSoundHotkey.Name = "miSoundHotkey"
        Me.miSoundHotkey.Size = New System.Drawing.Size(162, 24)
        Me.miSoundHotkey.Text = "设置快捷键"
        '
        '删除快捷键ToolStripMenuItem
        '
        Me.删除快捷键ToolStripMenuItem.Name = "删除快捷键ToolStripMenuItem"
        Me.删除快捷键ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.删除快捷键ToolStripMenuItem.Text = "删除快捷键"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(159, 6)
        '
        'MIDI设置ToolStripMenuItem
        '
        Me.MIDI设置ToolStripMenuItem.Name = "MIDI设置ToolStripMenuItem"
        Me.MIDI设置ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.MIDI设置ToolStripMenuItem.Text = "MIDI设置"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(159, 6)
        '
        '单曲循环ToolStripMenuItem
        '
        Me.单曲循环ToolStripMenuItem.Name = "单曲循环ToolStripMenuItem"
        Me.单曲循环ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.单曲循环ToolStripMenuItem.Text = "单曲循环 开"
        '
        '取消单曲循环ToolStripMenuItem
        '
        Me.取消单曲循环ToolStripMenuItem.Name = "取消单曲循环ToolStripMenuItem"
        Me.取消单曲循环ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.取消单曲循环ToolStripMenuItem.Text = "单曲循环 关"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(159, 6)
        '
        '变速设置ToolStripMenuItem
        '
        Me.变速设置ToolStripMenuItem.Name = "变速设置ToolStripMenuItem"
        Me.变速设置ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.变速设置ToolStripMenuItem.Text = "变速设置  ▶"
        '
        '变调ToolStripMenuItem
        '
        Me.变调ToolStripMenuItem.Name = "变调ToolStripMenuItem"
        Me.变调ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.变调ToolStripMenuItem.Text = "变调设置 🎵"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(159, 6)
        '
        'miSoundAddLyrics
        '
        Me.miSoundAddLyrics.Name = "miSoundAddLyrics"
        Me.miSoundAddLyrics.Size = New System.Drawing.Size(162, 24)
        Me.miSoundAddLyrics.Text = "添加唱词"
        '
        'miSoundRemoveLyrics
        '
        Me.miSoundRemoveLyrics.Name = "miSoundRemoveLyrics"
        Me.miSoundRemoveLyrics.Size = New System.Drawing.Size(162, 24)
        Me.miSoundRemoveLyrics.Text = "删除唱词"
        '
        'miSoundOpenLyrics
        '
        Me.miSoundOpenLyrics.Name = "miSoundOpenLyrics"
        Me.miSoundOpenLyrics.Size = New System.Drawing.Size(162, 24)
        Me.miSoundOpenLyrics.Text = "打开唱词文件"
        '
        'miSoundOpenLyricsFolder
        '
        Me.miSoundOpenLyricsFolder.Name = "miSoundOpenLyricsFolder"
        Me.miSoundOpenLyricsFolder.Size = New System.Drawing.Size(162, 24)
        Me.miSoundOpenLyricsFolder.Text = "打开唱词目录"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(159, 6)
        '
        'miSoundDelete
        '
        Me.miSoundDelete.Name = "miSoundDelete"
        Me.miSoundDelete.Size = New System.Drawing.Size(162, 24)
        Me.miSoundDelete.Text = "删除"
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Interval = 20
        '
        'lblVolumeValue
        '
        Me.lblVolumeValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVolumeValue.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblVolumeValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblVolumeValue.Location = New System.Drawing.Point(1105, 13)
        Me.lblVolumeValue.Name = "lblVolumeValue"
        Me.lblVolumeValue.Size = New System.Drawing.Size(37, 21)
        Me.lblVolumeValue.TabIndex = 23
        Me.lblVolumeValue.Text = "100"
        Me.lblVolumeValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button5
        '
        Me.Button5.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button5.FlatAppearance.BorderSize = 0
        Me.Button5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button5.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button5.ForeColor = System.Drawing.Color.White
        Me.Button5.Location = New System.Drawing.Point(187, 58)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button5.TabIndex = 33
        Me.Button5.TabStop = False
        Me.Button5.Text = "单曲循环"
        Me.Button5.UseVisualStyleBackColor = False
        '
        'Button6
        '
        Me.Button6.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button6.FlatAppearance.BorderSize = 0
        Me.Button6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button6.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button6.ForeColor = System.Drawing.Color.White
        Me.Button6.Location = New System.Drawing.Point(279, 58)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button6.TabIndex = 34
        Me.Button6.TabStop = False
        Me.Button6.Text = "全部循环"
        Me.Button6.UseVisualStyleBackColor = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 55.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.SpectrumControl1, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(462, 11)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(643, 184)
        Me.TableLayoutPanel1.TabIndex = 36
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("微软雅黑", 14.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.LightGray
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(200, 53)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "总长 00:00.00"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Panel1)
        Me.Panel2.Controls.Add(Me.Splitter1)
        Me.Panel2.Controls.Add(Me.TableLayoutPanel4)
        Me.Panel2.Location = New System.Drawing.Point(186, 378)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1036, 284)
        Me.Panel2.TabIndex = 48
        '
        'Splitter1
        '
        Me.Splitter1.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Location = New System.Drawing.Point(733, 0)
        Me.Splitter1.Margin = New System.Windows.Forms.Padding(0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(6, 282)
        Me.Splitter1.TabIndex = 65
        Me.Splitter1.TabStop = False
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.TableLayoutPanel4.ColumnCount = 1
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 295.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.dgvLyrics, 0, 0)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Right
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(739, 0)
        Me.TableLayoutPanel4.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 1
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(295, 282)
        Me.TableLayoutPanel4.TabIndex = 64
        Me.TableLayoutPanel4.Visible = False
        '
        'Button8
        '
        Me.Button8.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button8.FlatAppearance.BorderSize = 0
        Me.Button8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button8.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button8.ForeColor = System.Drawing.Color.White
        Me.Button8.Location = New System.Drawing.Point(279, 12)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button8.TabIndex = 76
        Me.Button8.TabStop = False
        Me.Button8.Text = "时间轨"
        Me.Button8.UseVisualStyleBackColor = False
        '
        'Button9
        '
        Me.Button9.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button9.FlatAppearance.BorderSize = 0
        Me.Button9.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button9.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button9.ForeColor = System.Drawing.Color.White
        Me.Button9.Location = New System.Drawing.Point(187, 13)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button9.TabIndex = 77
        Me.Button9.TabStop = False
        Me.Button9.Text = "全局设置"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'TitleBarMenu
        '
        Me.TitleBarMenu.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.TitleBarMenu.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.TitleBarMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.载入工程ToolStripMenuItem, Me.工程另存为ToolStripMenuItem, Me.打开工程目录ToolStripMenuItem, Me.关于ToolStripMenuItem})
        Me.TitleBarMenu.Name = "TitleBarMenu"
        Me.TitleBarMenu.Size = New System.Drawing.Size(163, 100)
        '
        '载入工程ToolStripMenuItem
        '
        Me.载入工程ToolStripMenuItem.ForeColor = System.Drawing.Color.White
        Me.载入工程ToolStripMenuItem.Name = "载入工程ToolStripMenuItem"
        Me.载入工程ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.载入工程ToolStripMenuItem.Text = "载入工程"
        '
        '工程另存为ToolStripMenuItem
        '
        Me.工程另存为ToolStripMenuItem.ForeColor = System.Drawing.Color.White
        Me.工程另存为ToolStripMenuItem.Name = "工程另存为ToolStripMenuItem"
        Me.工程另存为ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.工程另存为ToolStripMenuItem.Text = "工程另存为"
        '
        '打开工程目录ToolStripMenuItem
        '
        Me.打开工程目录ToolStripMenuItem.ForeColor = System.Drawing.Color.White
        Me.打开工程目录ToolStripMenuItem.Name = "打开工程目录ToolStripMenuItem"
        Me.打开工程目录ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.打开工程目录ToolStripMenuItem.Text = "打开工程目录"
        '
        '关于ToolStripMenuItem
        '
        Me.关于ToolStripMenuItem.ForeColor = System.Drawing.Color.White
        Me.关于ToolStripMenuItem.Name = "关于ToolStripMenuItem"
        Me.关于ToolStripMenuItem.Size = New System.Drawing.Size(162, 24)
        Me.关于ToolStripMenuItem.Text = "关于"
        '
        'Button18
        '
        Me.Button18.AutoSize = True
        Me.Button18.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.Button18.FlatAppearance.BorderSize = 0
        Me.Button18.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button18.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Button18.ForeColor = System.Drawing.Color.White
        Me.Button18.Location = New System.Drawing.Point(12, 13)
        Me.Button18.Name = "Button18"
        Me.Button18.Size = New System.Drawing.Size(77, 26)
        Me.Button18.TabIndex = 90
        Me.Button18.TabStop = False
        Me.Button18.Text = "工程"
        Me.Button18.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.Label5.ForeColor = System.Drawing.Color.Silver
        Me.Label5.Location = New System.Drawing.Point(186, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(270, 46)
        Me.Label5.TabIndex = 91
        Me.Label5.Text = "操作提示："
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33332!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 130.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Label2, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Label3, 2, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(465, 199)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(621, 53)
        Me.TableLayoutPanel2.TabIndex = 96
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.Label4.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label4.ForeColor = System.Drawing.Color.DarkOrange
        Me.Label4.Location = New System.Drawing.Point(1092, 199)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(130, 53)
        Me.Label4.TabIndex = 43
        Me.Label4.Text = "MTC"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.TextBox1.ForeColor = System.Drawing.Color.White
        Me.TextBox1.Location = New System.Drawing.Point(13, 50)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(76, 27)
        Me.TextBox1.TabIndex = 101
        Me.TextBox1.TabStop = False
        Me.TextBox1.Tag = ""
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ComboBox2
        '
        Me.ComboBox2.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.ComboBox2.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox2.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.ComboBox2.ForeColor = System.Drawing.Color.White
        Me.ComboBox2.FormattingEnabled = True
        Me.ComboBox2.ItemHeight = 30
        Me.ComboBox2.Location = New System.Drawing.Point(13, 58)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(161, 36)
        Me.ComboBox2.TabIndex = 102
        Me.ComboBox2.TabStop = False
        Me.ComboBox2.Visible = False
        '
        'Button12
        '
        Me.Button12.AutoSize = True
        Me.Button12.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.Button12.FlatAppearance.BorderSize = 0
        Me.Button12.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button12.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Button12.ForeColor = System.Drawing.Color.White
        Me.Button12.Location = New System.Drawing.Point(12, 83)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(161, 29)
        Me.Button12.TabIndex = 105
        Me.Button12.TabStop = False
        Me.Button12.Text = "登录在线列表"
        Me.Button12.UseVisualStyleBackColor = False
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox2.Font = New System.Drawing.Font("微软雅黑", 11.0!, System.Drawing.FontStyle.Bold)
        Me.TextBox2.ForeColor = System.Drawing.Color.White
        Me.TextBox2.Location = New System.Drawing.Point(96, 50)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(77, 27)
        Me.TextBox2.TabIndex = 106
        Me.TextBox2.TabStop = False
        Me.TextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Button7
        '
        Me.Button7.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.Button7.Enabled = False
        Me.Button7.FlatAppearance.BorderSize = 0
        Me.Button7.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button7.Font = New System.Drawing.Font("微软雅黑", 10.0!)
        Me.Button7.ForeColor = System.Drawing.Color.White
        Me.Button7.Location = New System.Drawing.Point(371, 12)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(BTN_H, 38)
        Me.Button7.TabIndex = 116
        Me.Button7.TabStop = False
        Me.Button7.Text = "NDI设置"
        Me.Button7.UseVisualStyleBackColor = False
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.Label6.ForeColor = System.Drawing.Color.Silver
        Me.Label6.Location = New System.Drawing.Point(185, 105)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(270, 34)
        Me.Label6.TabIndex = 121
        Me.Label6.Text = "服务器连接状态"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LevelMeter1
        '
        Me.LevelMeter1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LevelMeter1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.LevelMeter1.GreenRatio = 0.7!
        Me.LevelMeter1.IsActive = False
        Me.LevelMeter1.LeftLevel = 0!
        Me.LevelMeter1.Location = New System.Drawing.Point(1138, 6)
        Me.LevelMeter1.MinimumSize = New System.Drawing.Size(40, 100)
        Me.LevelMeter1.Name = "LevelMeter1"
        Me.LevelMeter1.RightLevel = 0!
        Me.LevelMeter1.SegmentCount = 20
        Me.LevelMeter1.Size = New System.Drawing.Size(90, 193)
        Me.LevelMeter1.TabIndex = 22
        Me.LevelMeter1.TabStop = False
        Me.LevelMeter1.YellowRatio = 0.9!
        '
        'WaveformControl1
        '
        Me.WaveformControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WaveformControl1.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.WaveformControl1.Cursor = System.Windows.Forms.Cursors.Default
        Me.WaveformControl1.Font = New System.Drawing.Font("宋体", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.WaveformControl1.Location = New System.Drawing.Point(186, 261)
        Me.WaveformControl1.MinimumSize = New System.Drawing.Size(120, 30)
        Me.WaveformControl1.Name = "WaveformControl1"
        Me.WaveformControl1.Size = New System.Drawing.Size(1035, 105)
        Me.WaveformControl1.TabIndex = 32
        Me.WaveformControl1.TabStop = False
        '
        'Panel3
        '
        Me.Panel3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BackColor = System.Drawing.Color.Black
        Me.Panel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Panel3.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.Panel3.ForeColor = System.Drawing.Color.White
        Me.Panel3.Location = New System.Drawing.Point(3, 3)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(347, 178)
        Me.Panel3.TabIndex = 52
        Me.Panel3.TabStop = False
        '
        'SpectrumControl1
        '
        Me.SpectrumControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SpectrumControl1.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.SpectrumControl1.Location = New System.Drawing.Point(356, 3)
        Me.SpectrumControl1.MinimumSize = New System.Drawing.Size(120, 50)
        Me.SpectrumControl1.Name = "SpectrumControl1"
        Me.SpectrumControl1.Size = New System.Drawing.Size(284, 178)
        Me.SpectrumControl1.TabIndex = 31
        Me.SpectrumControl1.TabStop = False
        '
        'VolumeSlider1
        '
        Me.VolumeSlider1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VolumeSlider1.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.VolumeSlider1.Cursor = System.Windows.Forms.Cursors.Default
        Me.VolumeSlider1.Location = New System.Drawing.Point(1107, 35)
        Me.VolumeSlider1.Name = "VolumeSlider1"
        Me.VolumeSlider1.Size = New System.Drawing.Size(31, 164)
        Me.VolumeSlider1.TabIndex = 34
        Me.VolumeSlider1.TabStop = False
        Me.VolumeSlider1.Value = 100
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1234, 674)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Button12)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.LevelMeter1)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.WaveformControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.Button13)
        Me.Controls.Add(Me.btnPause)
        Me.Controls.Add(Me.Button10)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.VolumeSlider1)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblVolumeValue)
        Me.Controls.Add(Me.Button18)
        Me.Controls.Add(Me.ComboBox2)
        Me.ForeColor = System.Drawing.Color.White
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1250, 713)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GaltaTec"
        Me.cmsList.ResumeLayout(False)
        CType(Me.dgvLyrics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.cmsPanel.ResumeLayout(False)
        Me.cmsSound.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TitleBarMenu.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
