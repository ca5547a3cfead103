Imports System.IO
Imports NAudio.Wave
Imports System.Reflection
Imports System.Management
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports NAudio.Midi

Partial Public Class Form1

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it is set through reflection on the
    ''' instance. Any failure, or a missing property, is swallowed and leaves the control's painting
    ''' as it was.
    ''' </summary>
    Private Shared Sub SetDoubleBuffered(ctrl As Control)
        Try
            Dim p = GetType(Control).GetProperty("DoubleBuffered",
                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If p IsNot Nothing Then p.SetValue(ctrl, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks the whole control tree under parent and takes every Button out of the Tab order. It
    ''' also hooks ControlAdded on each container it visits, so buttons added later, even deep
    ''' inside newly added panels, are caught too.
    ''' </summary>
    Private Sub SetAllButtonTabStopFalse(parent As Control)
        AddHandler parent.ControlAdded, AddressOf ControlAdded_SetButtonTabStopFalse
        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is Button Then
                ctrl.TabStop = False
            End If
            SetAllButtonTabStopFalse(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Handles the control that was just added and then recurses into it. This covers that
    ''' control's existing children and hooks its own ControlAdded for anything added to it later.
    ''' </summary>
    Private Sub ControlAdded_SetButtonTabStopFalse(sender As Object, e As ControlEventArgs)
        If TypeOf e.Control Is Button Then
            e.Control.TabStop = False
        End If
        SetAllButtonTabStopFalse(e.Control)
    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes of input with MD5 and writes each of the 16 hash bytes as two hex
    ''' digits. The result is always a 32-character lowercase hex string.
    ''' </summary>
    Private Function GetMd5Hash(input As String) As String
        Using md5 As MD5 = MD5.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = md5.ComputeHash(inputBytes)

            Dim sb As New StringBuilder()
            For i As Integer = 0 To hashBytes.Length - 1
                ' x2 表示转为两位小写十六进制
                sb.Append(hashBytes(i).ToString("x2"))
            Next

            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Asks the registration server whether hdsnzcm is registered. On a positive answer it stores
    ''' hdsnzcm under zcpath in HKCU, so the local comparison in Form1_Load matches on the next
    ''' start without a network call. It returns False on a negative answer and on any exception
    ''' (timeout, DNS, HTTP error, registry failure).
    ''' </summary>
    Private Function TrySyncRegistrationFromServer() As Boolean
        Try
            ' The client id is escaped with EscapeDataString, so any character in hdsnzcm is safe
            ' inside the query string.
            Dim checkUrl As String = "https://register.example/pay_api.php?action=check_registration&client_id=" &
                Uri.EscapeDataString(hdsnzcm)

            Using client As New Net.Http.HttpClient()
                ' The request blocks the UI thread through GetAwaiter().GetResult(). The 5-second
                ' timeout caps how long startup can stall.
                client.Timeout = TimeSpan.FromSeconds(5)
                Dim response As String = client.GetStringAsync(checkUrl).GetAwaiter().GetResult()

                ' This is a plain case-insensitive substring test, not JSON parsing. The literal
                ' must appear exactly, with no space after the colon.
                If response IsNot Nothing AndAlso response.IndexOf("""registered"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(zcpath)
                        key.SetValue("HDSN_Player", hdsnzcm)
                    End Using
                    Return True
                End If
            End Using
        Catch
            ' Ignore network errors
        End Try

        Return False
    End Function

#Region "加载窗口"

    ' MIDI 输入设备注册相关

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim hdsn As String

        ' 记住用户上次所在的页面（0-3），默认 0（第一页）
        Dim lastPage As Integer

        ' 记住页面关闭时所选择的库名称（用于恢复最后加载的音效库）
        Dim lastBankName As String

        ' 记住是否需要自动恢复最后加载的音效库（不在 UI 中展示，内部状态）
        Dim lastBankRestoreEnabled As Boolean

        ' 记住音频输出设备选择
        Dim savedOutputDeviceName As String
        Dim audioDeviceConfigured As Boolean

        ' 记住 MIDI 输入设备选择
        Dim savedMidiInputDevice As String
        Dim midiInputConfigured As Boolean
        Dim savedMidiOutputDevice As String
        Dim midiOutputConfigured As Boolean
        Dim onlineNoAudioJalroRexEnabled As Boolean
        Dim lyricsAutoPlayEnabled As Boolean

        ' Builds the machine code hdsnzcm from the serial number of physical disk index 0. Any WMI
        ' error, a missing disk, or a null Tag or SerialNumber property lands in one of the three
        ' branches that show a message and End the process.
        Try
            ' 获取硬盘信息
            Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive WHERE Index = 0")
            Dim disk As ManagementObject = searcher.Get().Cast(Of ManagementObject)().FirstOrDefault()

            If disk IsNot Nothing Then
                ' The DeviceID of disk 0 is the key used to find the matching row in
                ' Win32_PhysicalMedia below.
                Dim pnpDeviceID As String = disk("DeviceID").ToString().Trim()

                ' 获取物理磁盘序列号
                Dim oc As New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
                Dim CollCC As ManagementObjectCollection = oc.Get()
                Dim rokv As String = ""
                Dim dz As Boolean = False

                ' The first Win32_PhysicalMedia row whose Tag contains the disk's DeviceID
                ' supplies the serial. Later rows are not examined.
                For Each MgctCl As ManagementObject In CollCC
                    Dim qeue As String = MgctCl("Tag").ToString().Trim()
                    Dim sns As String = MgctCl("SerialNumber").ToString().Trim()

                    ' 检查Tag是否包含设备ID
                    If qeue.Contains(pnpDeviceID) Then
                        rokv = String.Format("{0}", sns)
                        dz = True
                        Exit For
                    End If
                Next

                If dz = False Then
                    MsgBox("发生错误: 无法获取磁盘信息")
                    End
                End If

                ' The sizes trace as follows. MD5 of the serial gives 32 hex chars, which are
                ' reversed and the first 6 kept. Those 6 ASCII chars become 6 bytes, which Base64
                ' encodes into 8 chars with no padding, and those are reversed. MD5 of that gives
                ' 32 chars again; the first 6 are kept and reversed, so hdsnzcm is always 6
                ' lowercase hex chars.
                Dim six As String = Mid(StrReverse(GetMd5Hash(rokv)), 1, 6)
                Dim x8 As String = StrReverse(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(six)))
                Dim mix As String = Mid(GetMd5Hash(x8), 1, 6)
                hdsnzcm = StrReverse(mix)
            Else
                MsgBox("发生错误: 没有发现硬盘")
                End
            End If
        Catch ex As Exception
            MsgBox("序列号获取错误: " & ex.Message)
            End
        End Try

        ' CreateSubKey opens zcpath or creates it if absent. GetValue returns Nothing when
        ' HDSN_Player was never written.
        Dim sctb As RegistryKey
        sctb = Registry.CurrentUser.CreateSubKey(zcpath)
        hdsn = sctb.GetValue("HDSN_Player")
        sctb.Close()

        ' In VB a Nothing string compares equal to "". A missing registry value therefore differs
        ' from the 6-character code and also triggers the server check.
        If hdsn <> hdsnzcm Then
            If TrySyncRegistrationFromServer() Then
                hdsn = hdsnzcm
            Else
                ' ShowPayBlocking only disables this form and shows the dialog modelessly. Load
                ' then carries on with all the setup below.
                ShowPayBlocking()
            End If
        End If

        ' 禁止按钮焦点栏显示
        SetAllButtonTabStopFalse(Me)

        ' KeyPreview lets the form see keyboard events before the focused child control does.
        KeyPreview = True

        Label5.Text = "就绪（NAudio 引擎）"

        ' 分离时间轴按钮状态设为禁用
        btnPause.BackColor = ThemeColors.DisabledGray
        btnPause.ForeColor = ThemeColors.DisabledText
        ' Refresh repaints immediately, so the grey disabled look shows before the rest of Load
        ' finishes.
        btnPause.Refresh()
        Button13.BackColor = ThemeColors.DisabledGray
        Button13.ForeColor = ThemeColors.DisabledText
        Button13.Refresh()

        Panel1.AllowDrop = True
        Panel1.AutoScroll = False

        ' 将 ButtonCanvas / ButtonVScroll 赋值给 Form1 字段
        _canvas = ButtonCanvas
        _vScroll = ButtonVScroll

        ' 启用双缓冲
        SetDoubleBuffered(Panel1)
        SetDoubleBuffered(_canvas)
        ' The canvas copies Panel1's background so no seam shows where the canvas does not cover
        ' the panel.
        _canvas.BackColor = Panel1.BackColor
        _canvas.AutoScroll = False
        _canvas.Visible = True
        ' 运行时加入 Panel1
        Panel1.Controls.Add(_canvas)
        Panel1.Controls.Add(_vScroll)

        ' VScrollBar 事件
        AddHandler _vScroll.Scroll, AddressOf ButtonVScroll_Scroll

        ' _panelViewport 上的事件
        AddHandler Panel1.Resize, AddressOf ButtonViewport_Resize

        AddHandler _canvas.MouseWheel, AddressOf ButtonArea_MouseWheel

        AddHandler _canvas.MouseDown, AddressOf ButtonCanvas_MouseDown
        AddHandler _canvas.MouseMove, AddressOf ButtonCanvas_MouseMove
        AddHandler _canvas.MouseUp, AddressOf ButtonCanvas_MouseUp

        AddHandler _canvas.Paint, AddressOf ButtonCanvas_Paint

        AddHandler Panel1.DragEnter, AddressOf Panel1_DragEnter
        AddHandler Panel1.DragDrop, AddressOf Panel1_DragDrop

        ' 播放列表 ListBox1 拖入文件支持：设置 AllowDrop 为 True 并绑定事件
        ListBox1.AllowDrop = True
        AddHandler ListBox1.DragEnter, AddressOf ListBox1_DragEnter
        AddHandler ListBox1.DragDrop, AddressOf ListBox1_DragDrop

        ' 播放列表 ListBox1 动态字体和悬停拖拽
        ListBox1.DrawMode = DrawMode.OwnerDrawFixed
        ' With OwnerDrawFixed every row is a fixed 38 px high and is painted entirely by
        ' ListBox1_DrawItem.
        ListBox1.ItemHeight = 38
        AddHandler ListBox1.DrawItem, AddressOf ListBox1_DrawItem

        ' 播放列表悬停动态文字
        AddHandler ListBox1.MouseMove, AddressOf ListBox1_MouseMove
        AddHandler ListBox1.MouseLeave, AddressOf ListBox1_MouseLeave
        ' The overlay is a child of ListBox1 itself, so it moves and clips with the list. It stays
        ' hidden until the hover handlers show it.
        _listMarqueeOverlay = New ListMarqueeOverlayControl(ListBox1)
        ListBox1.Controls.Add(_listMarqueeOverlay)
        _listMarqueeOverlay.Visible = False

        ' 双缓冲播放列表
        SetDoubleBuffered(ListBox1)

        Dim lastPath = GetLastProjectPath()
        ' The stored project path is applied only if that file still exists. Otherwise BankManager
        ' keeps whatever data file path it already had.
        If Not String.IsNullOrEmpty(lastPath) AndAlso System.IO.File.Exists(lastPath) Then
            BankManager.SetDataFilePath(lastPath)
        End If

        ' 从文件加载所有页面数据
        _pages = BankManager.LoadPages(5)

        ' 确保 _pages 至少有 4 个子列表
        EnsurePagesValid()

        ' 读取内部恢复开关（供 BankManager 使用，不在 UI 展示）
        lastPage = 0
        lastBankName = ""
        lastBankRestoreEnabled = False
        onlineNoAudioJalroRexEnabled = False
        Dim savedVolumePercent As Integer = 100
        Dim savedMidiCenterNote As Integer = 60
        Dim savedMtcFps As Integer = 30
        Dim savedTopMostEnabled As Boolean = False
        Dim savedSpectrumEnabled As Boolean = True
        Dim savedWaveformEnabled As Boolean = True
        Dim savedLyricsListEnabled As Boolean = True
        savedOutputDeviceName = ""
        audioDeviceConfigured = False
        savedMidiInputDevice = ""
        midiInputConfigured = False
        savedMidiOutputDevice = ""
        midiOutputConfigured = False
        lyricsAutoPlayEnabled = True

        BankManager.LoadUiState(lastPage, lastBankName, lastBankRestoreEnabled, onlineNoAudioJalroRexEnabled, savedVolumePercent,
                                savedMidiCenterNote, savedMtcFps, savedTopMostEnabled,
                                savedSpectrumEnabled, savedWaveformEnabled, savedLyricsListEnabled,
                                savedOutputDeviceName, audioDeviceConfigured,
                                savedMidiInputDevice, midiInputConfigured,
                                savedMidiOutputDevice, midiOutputConfigured,
                                lyricsAutoPlayEnabled)
        _outputDeviceName = savedOutputDeviceName
        _audioDeviceConfigured = audioDeviceConfigured
        _midiInputDeviceName = savedMidiInputDevice
        _midiOutputDeviceName = savedMidiOutputDevice
        _midiInputConfigured = midiInputConfigured
        _midiOutputConfigured = midiOutputConfigured
        _lyricsAutoPlayEnabled = lyricsAutoPlayEnabled
        _midiCenterNote = savedMidiCenterNote
        _mtcFps = savedMtcFps
        ' The restoring flag is raised only while stored values are pushed into TopMost, the
        ' visualizers and VolumeSlider1, and it is cleared right after the volume label update.
        _restoringUiState = True
        _topMostEnabled = savedTopMostEnabled
        TopMost = _topMostEnabled
        _spectrumEnabled = savedSpectrumEnabled
        _waveformEnabled = savedWaveformEnabled
        _lyricsListEnabled = savedLyricsListEnabled
        ' A disabled spectrum or waveform view is reset so it does not show stale content from
        ' before.
        If Not _spectrumEnabled Then
            SpectrumControl1.Reset()
        End If
        If Not _waveformEnabled Then
            WaveformControl1.Reset()
        End If
        TableLayoutPanel4.Visible = False  ' 强制隐藏
        VolumeSlider1.Value = savedVolumePercent
        UpdateVolumeLabel()
        _restoringUiState = False

        ' 切换到上次所在的页面（0-3）
        Dim targetPage = Math.Min(3, Math.Max(0, lastPage))
        SwitchPage(targetPage)

        ' 如果记录了上一次加载的音效库，则直接切换过去
        If Not String.IsNullOrEmpty(lastBankName) Then
            ' The bank is looked up by name on the target page only, and the first match wins. If
            ' no bank on that page has the name, the page is shown without switching bank.
            Dim lastBank = GetPageBanks(targetPage).FirstOrDefault(Function(b) b.Name = lastBankName)
            If lastBank IsNot Nothing Then SwitchToBank(lastBank)
        End If

        UpdateProjectTitle()
        UpdateBankButtons()

        AddHandler ComboBox2.DrawItem, AddressOf ComboBox2_DrawItem

        ' Add handler for ComboBox2 selection changed
        AddHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged

        ' 立即刷新时间标签，避免启动时空白或显示旧内容
        RefreshTimeLabels()

        ' 初始化文字跑马灯定时器
        _marqueeTimer.Interval = 30
        AddHandler _marqueeTimer.Tick, AddressOf MarqueeTimer_Tick

        ' 播放列表 ListBox1 悬停动态文字
        AddHandler ListBox1.MouseEnter, AddressOf ListBox1_MouseEnter

        ' 更新播放控制时间标签和歌词的定时器
        tmrUpdate.Start()

        ' 初始化音轨模式按钮
        UpdateModeButtons()

        ' Panel1 原地拖拽换位
        AddHandler Panel1.MouseMove, AddressOf Panel1_MouseMove
        AddHandler Panel1.MouseUp, AddressOf Panel1_MouseUp
        AddHandler Panel1.MouseDown, AddressOf Panel1_MouseDown

        ' Grey ForeColor is the marker for placeholder text. The Enter handlers test that colour,
        ' not the text, to decide whether to clear the box.
        If Me.TextBox1.Text = "" Then
            Me.TextBox1.ForeColor = Color.Gray
            Me.TextBox1.Text = "用户名"
        End If

        If Me.TextBox2.Text = "" Then
            Me.TextBox2.ForeColor = Color.Gray
            ' The password mask is turned off while the placeholder shows, so the placeholder word
            ' stays readable.
            Me.TextBox2.UseSystemPasswordChar = False
            Me.TextBox2.Text = "密码"
        End If

        ' 初始化文件存活检测定时器
        If _fileExistsTimer Is Nothing Then
            _fileExistsTimer = New Timer() With {.Interval = FILE_EXISTS_TIMER_INTERVAL_MS}
            AddHandler _fileExistsTimer.Tick, AddressOf FileExistsTimer_Tick
            _fileExistsTimer.Start()
        End If

        ' Saved device settings are loaded before the device lists are refreshed, so the refresh
        ' can match the stored device names.
        LoadAudioDeviceSettings()

        ' 先加载 MIDI 设备设置，再刷新设备列表
        LoadMidiDeviceSettings()

        ' 刷新输出设备列表
        _outputDeviceCount = -1
        RefreshOutputDeviceList(False)

        ' 刷新 MIDI 设备
        RefreshMidiDevices()

        ' 启动定时器
        _midiDeviceTimer = New Timer() With {.Interval = MIDI_DEVICE_TIMER_INTERVAL_MS}
        AddHandler _midiDeviceTimer.Tick, AddressOf MidiDeviceTimer_Tick
        _midiDeviceTimer.Start()

        ' The server connection starts last, after all UI state and devices are in place.
        ConnectMqttServerAsync()

    End Sub

#End Region

    Private Sub TextBox1_Enter(sender As Object, e As EventArgs) Handles TextBox1.Enter
        If TextBox1.ForeColor = Color.Gray Then
            TextBox1.Text = ""
            TextBox1.ForeColor = Color.White
        End If
    End Sub

    Private Sub TextBox1_Leave(sender As Object, e As EventArgs) Handles TextBox1.Leave
        ' Input made only of whitespace is treated as empty and is replaced by the grey
        ' placeholder.
        If TextBox1.Text.Trim() = "" Then
            TextBox1.ForeColor = Color.Gray
            TextBox1.Text = "用户名"
        End If
    End Sub

    Private Sub TextBox2_Enter(sender As Object, e As EventArgs) Handles TextBox2.Enter
        ' Only placeholder text, marked by grey, is cleared on focus. Real input the user typed is
        ' kept.
        If TextBox2.ForeColor = Color.Gray Then
            TextBox2.Text = ""
            TextBox2.ForeColor = Color.White
            TextBox2.UseSystemPasswordChar = True
        End If
    End Sub

    Private Sub TextBox2_Leave(sender As Object, e As EventArgs) Handles TextBox2.Leave
        If TextBox2.Text.Trim() = "" Then
            TextBox2.ForeColor = Color.Gray
            ' The mask is switched off again before the placeholder goes back in; otherwise the
            ' placeholder would show as dots.
            TextBox2.UseSystemPasswordChar = False
            TextBox2.Text = "密码"
        End If
    End Sub

#Region "关闭窗口"

    ''' <summary>
    ''' Playback and MIDI devices stop before the timers are disposed. The teardown steps for the
    ''' file timer, MQTT and cache download each sit in their own Try, so a failure there cannot
    ''' prevent the pages and UI state being saved at the end.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' 退出时停止所有播放
        StopAllPlayback(False)

        ' 停止 MIDI 设备监听
        CloseMidiDevices()

        ' 停止定时器
        If _midiDeviceTimer IsNot Nothing Then
            _midiDeviceTimer.Stop()
            _midiDeviceTimer.Dispose()
            ' The field is cleared so later checks for Nothing see that the timer is gone.
            _midiDeviceTimer = Nothing
        End If

        ' 停止文件存活检测定时器
        Try

            If _fileExistsTimer IsNot Nothing Then
                _fileExistsTimer.Stop()
                _fileExistsTimer.Dispose()
                _fileExistsTimer = Nothing
            End If
        Catch
        End Try

        Try
            DisconnectMqtt()
        Catch
        End Try

        Try
            CancelActiveCacheDownload()
        Catch
        End Try

        ' 窗口关闭时持久化所有页面数据
        BankManager.SavePages(_pages)
        SaveCurrentUiState()
    End Sub

    ''' <summary>
    ''' Centres the dialog on the primary screen's working area using integer division. For example,
    ''' an area of 1920×1040 at (0,0) with a 400×300 dialog gives (760,370). The main form is
    ''' disabled until the dialog's FormClosed re-enables and activates it, and any exception
    ''' re-enables the form at once.
    ''' </summary>
    Private Sub ShowPayBlocking()
        Try
            Dim bounds = Screen.PrimaryScreen.WorkingArea
            pay.StartPosition = FormStartPosition.Manual
            pay.Location = New Point(bounds.Left + (bounds.Width - pay.Width) \ 2, bounds.Top + (bounds.Height - pay.Height) \ 2)
            Me.Enabled = False
            AddHandler pay.FormClosed, Sub(s, args)
                                           Try
                                               Me.Enabled = True
                                               Me.Activate()
                                               Me.BringToFront()
                                           Catch
                                           End Try
                                       End Sub
            pay.ShowInTaskbar = False
            ' Show with an owner keeps the dialog above this form without a modal loop, so
            ' Form1_Load can continue.
            pay.Show(Me)
        Catch ex As Exception
            Me.Enabled = True
        End Try
    End Sub

#End Region

#Region "工程文件管理"

    Private Sub SaveCurrentUiState()
        ' The current bank's name is saved, or "" when no bank is loaded.
        Dim pageName = If(_currentBank Is Nothing, "", _currentBank.Name)
        ' The volume is clamped to 0–100, so a slider value of 130 is saved as 100. If the slider
        ' does not exist, 100 is saved.
        Dim volumePercent = If(VolumeSlider1 Is Nothing, 100, Math.Max(0, Math.Min(100, VolumeSlider1.Value)))
        BankManager.SaveUiState(_currentPage, _
                                pageName,
                                _lyricsAutoPlayEnabled,
                                False,
                                volumePercent,
                                _midiCenterNote,
                                _mtcFps,
                                _topMostEnabled,
                                _spectrumEnabled,
                                _waveformEnabled,
                                _lyricsListEnabled,
                                _outputDeviceName,
                                _audioDeviceConfigured,
                                _midiInputDeviceName,
                                _midiInputConfigured,
                                _midiOutputDeviceName,
                                _midiOutputConfigured,
                                _lyricsAutoPlayEnabled)
    End Sub

    Private Function GetLastProjectPath() As String
        Try
            ' The key is opened read-only. A missing key yields "", and a non-string value becomes
            ' Nothing through TryCast; the caller's IsNullOrEmpty check handles both cases.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(zcpath, False)
                If key Is Nothing Then Return ""
                Return TryCast(key.GetValue("LastProject", ""), String)
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes the path under zcpath, creating the key if needed. Any registry error is ignored.
    ''' </summary>
    Private Sub SetLastProjectPath(filePath As String)
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(zcpath)
                key.SetValue("LastProject", filePath)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadLyricsAutoPlaySetting(legacyDefault As Boolean)
    End Sub

    ''' <summary>
    ''' There is no separate storage for this setting; the whole UI state is written again.
    ''' </summary>
    Private Sub SaveLyricsAutoPlaySetting()
        SaveCurrentUiState()
    End Sub

    Private Sub 打开工程目录ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 打开工程目录ToolStripMenuItem.Click
        Dim dataFilePath As String = BankManager.GetDataFilePath()
        If String.IsNullOrWhiteSpace(dataFilePath) Then
            MessageBox.Show("当前没有可定位的工程文件。", "打开工程目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' GetFullPath resolves a relative data path against the current directory before it is
        ' passed to Explorer.
        dataFilePath = Path.GetFullPath(dataFilePath)
        If File.Exists(dataFilePath) Then
            ' The /select switch opens the folder with the file highlighted. The path is quoted so
            ' spaces in it survive.
            Dim psi As New ProcessStartInfo("explorer.exe", "/select,""" & dataFilePath & """") With {
                .UseShellExecute = True
            }
            Process.Start(psi)
            Return
        End If

        ' If the file is gone but its folder still exists, the folder is opened without a
        ' selection. If the folder is gone too, only a message is shown.
        Dim directoryPath As String = Path.GetDirectoryName(dataFilePath)
        If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
            MessageBox.Show("工程文件所在目录不存在。", "打开工程目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim fallbackPsi As New ProcessStartInfo("explorer.exe", """" & directoryPath & """") With {
            .UseShellExecute = True
        }
        Process.Start(fallbackPsi)
    End Sub

#End Region


    Private Sub 关于ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 关于ToolStripMenuItem.Click
        ' The version shown is the assembly version of the executable.
        Dim appVersion As Version = GetType(Form1).Assembly.GetName().Version
        ' The dialog is built in code and shown modally. Using disposes it and its labels once
        ' ShowDialog returns.
        Using aboutForm As New Form()
            aboutForm.Text = "关于 GaltaTec"
            aboutForm.FormBorderStyle = FormBorderStyle.FixedDialog
            aboutForm.StartPosition = FormStartPosition.CenterParent
            aboutForm.ClientSize = New Size(420, 180)
            aboutForm.MinimizeBox = False
            aboutForm.MaximizeBox = False
            aboutForm.ShowInTaskbar = False
            aboutForm.BackColor = ThemeColors.BgDark
            aboutForm.ForeColor = ThemeColors.TextWhite

            Dim titleLabel As New Label() With {
                .Text = "GaltaTec",
                .Font = New Font("微软雅黑", 18, FontStyle.Bold),
                .ForeColor = ThemeColors.TextLightCyan,
                .Location = New Point(20, 14),
                .Size = New Size(380, 32),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            Dim descLabel As New Label() With {
                .Text = "版本 " & appVersion.ToString() & Environment.NewLine & Environment.NewLine & "一款专业用于演出现场的音频播放器。",
                .Font = New Font("微软雅黑", 10),
                .ForeColor = ThemeColors.TextWhite,
                .Location = New Point(20, 52),
                .Size = New Size(380, 78),
                .TextAlign = ContentAlignment.TopCenter
            }

            Dim copyrightLabel As New Label() With {
                .Text = "Copyright © 2026",
                .Font = New Font("微软雅黑", 10),
                .ForeColor = ThemeColors.TextWhite,
                .Location = New Point(45, 130),
                .Size = New Size(BTN_W, 24),
                .TextAlign = ContentAlignment.MiddleRight
            }

            Dim webLinkLabel As New LinkLabel() With {
                .Text = "www.vendor.example",
                .Font = New Font("微软雅黑", 10),
                .LinkColor = ThemeColors.TextLightCyan,
                .ActiveLinkColor = Color.White,
                .VisitedLinkColor = ThemeColors.TextLightCyan,
                .Location = New Point(210, 130),
                .Size = New Size(165, 24),
                .TextAlign = ContentAlignment.MiddleLeft,
                .LinkBehavior = LinkBehavior.HoverUnderline,
                .TabStop = True
            }

            ' Clicking the link opens the site through the shell, so the default browser handles
            ' it.
            AddHandler webLinkLabel.LinkClicked,
                Sub(linkSender As Object, linkArgs As LinkLabelLinkClickedEventArgs)
                    Process.Start(New ProcessStartInfo("https://www.vendor.example") With {.UseShellExecute = True})
                End Sub

            aboutForm.Controls.AddRange({titleLabel, descLabel, copyrightLabel, webLinkLabel})
            aboutForm.ShowDialog(Me)
        End Using
    End Sub
End Class
