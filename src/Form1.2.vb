Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports Microsoft.Win32
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Net.Http
Imports System.Diagnostics
Imports System.Drawing.Imaging


Partial Public Class Form1
    Inherits Form

    Private ReadOnly Property CurBtnW As Integer
        Get
            ' Width grows linearly with _soundButtonScale, which is clamped to 1..5 on load. Each
            ' step above 1 adds one eighth of the 156 px base. Scale 1 gives 156, and scale 5
            ' gives 156 × 1.5 = 234.
            Return CInt(156 * (1 + (_soundButtonScale - 1) / 8.0R))
        End Get
    End Property

    Private ReadOnly Property CurBtnH As Integer
        Get
            ' Height uses the same factor as the width, on an 86 px base. Scale 1 gives 86, and
            ' scale 5 gives 129.
            Return CInt(86 * (1 + (_soundButtonScale - 1) / 8.0R))
        End Get
    End Property

    Private ReadOnly Property CurBtnFontSize As Single
        Get
            ' The font size follows the same factor and is rounded to one decimal. Scale 1 gives
            ' 10.0, scale 3 gives 12.5 and scale 5 gives 15.0.
            Return CSng(Math.Round(10 * (1 + (_soundButtonScale - 1) / 8.0R), 1))
        End Get
    End Property

    Private ReadOnly Property CurCellW As Integer
        Get
            ' A cell is the button plus a 4 px margin on each side. At scale 1 this gives 156 + 8
            ' = 164.
            Return CurBtnW + 4 + 4
        End Get
    End Property

    Private ReadOnly Property CurCellH As Integer
        Get
            ' The cell height also adds 4 px above and 4 px below the button. At scale 1 this
            ' gives 86 + 8 = 94.
            Return CurBtnH + 4 + 4
        End Get
    End Property

    ''' <summary>
    ''' Walks the control tree depth first and clears TabStop on every Button. It also subscribes
    ''' ControlAdded on every container it visits, so buttons added later anywhere below the
    ''' starting control are caught too. As a result, Tab never moves focus onto a button.
    ''' </summary>
    Private Sub SetAllButtonTabStopFalse(ByVal parent As Control)
        AddHandler parent.ControlAdded, AddressOf ControlAdded_SetButtonTabStopFalse
        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is Button Then
                ctrl.TabStop = False
            End If
            SetAllButtonTabStopFalse(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Fires for controls added after the initial walk. It applies the same rule to the new
    ''' control, then recurses into it so its children and future children are covered as well.
    ''' </summary>
    Private Sub ControlAdded_SetButtonTabStopFalse(ByVal sender As Object, ByVal e As ControlEventArgs)
        If TypeOf e.Control Is Button Then
            e.Control.TabStop = False
        End If
        SetAllButtonTabStopFalse(e.Control)
    End Sub

    ''' <summary>
    ''' Returns the MD5 of the UTF-8 bytes as lowercase hex, two characters per byte. The result is
    ''' therefore always 32 characters long, even for an empty input.
    ''' </summary>
    Private Function GetMd5Hash(input As String) As String
        Using md5Hasher As MD5 = MD5.Create()
            Dim data As Byte() = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(input))
            Dim hexBuilder As StringBuilder = New StringBuilder()
            For i As Integer = 0 To data.Length - 1
                hexBuilder.Append(data(i).ToString("x2"))
            Next
            Return hexBuilder.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Asks the payment API whether this machine code is registered. The call blocks the UI thread
    ''' for at most 5 seconds. The reply is matched as a plain substring, case-insensitively, so
    ''' only the exact spelling without spaces counts.
    ''' </summary>
    Private Function TrySyncRegistrationFromServer() As Boolean
        Try
            Dim url As String = PayApiBase & "?action=check_registration&client_id=" & Uri.EscapeDataString(hdsnzcm)
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(5)
                Dim response As String = client.GetStringAsync(url).GetAwaiter().GetResult()
                If response IsNot Nothing AndAlso response.IndexOf("""registered"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' A positive answer is written to the same registry value that Form1_Load
                    ' compares against. The next launch then matches locally without a network
                    ' call.
                    Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(zcpath)
                        rk.SetValue("HDSN_Player", hdsnzcm)
                    End Using
                    Return True
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The exception handler is installed before any other startup work in this method.
        GlobalExceptionHandler.Install()

        ' Startup order matters here. First the machine code is computed and the registration
        ' checked. Then controls are wired, the project and UI state are loaded, and the window is
        ' placed. After that the page and bank are selected and the timers and devices are
        ' started.
        Try
            ' Takes the physical disk with WMI index 0. It then looks for the Win32_PhysicalMedia
            ' entry whose Tag contains that disk's DeviceID, to read that disk's serial number.
            Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive WHERE Index = 0")
            Dim disk As ManagementObject = searcher.Get().Cast(Of ManagementObject)().FirstOrDefault()
            If disk IsNot Nothing Then
                Dim diskNumber As String = disk("DeviceID").ToString().Trim()
                Dim mediaSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
                Dim querycollection As ManagementObjectCollection = mediaSearcher.Get()
                Dim hdsn1 As String = ""
                Dim foundMatch As Boolean = False
                For Each diskObj As ManagementObject In querycollection
                    ' If Tag or SerialNumber is null, ToString throws. The Catch below then
                    ' reports the error and ends the process.
                    Dim tagValue As String = diskObj("Tag").ToString().Trim()
                    Dim serialNumber As String = diskObj("SerialNumber").ToString().Trim()
                    If tagValue.Contains(diskNumber) Then
                        hdsn1 = $"{serialNumber}"
                        foundMatch = True
                        Exit For
                    End If
                Next
                If foundMatch Then
                    ' Derives the machine code from the serial. It reverses the MD5 hex and keeps
                    ' six characters, Base64-encodes them in the default ANSI encoding, and
                    ' reverses that. Then it hashes again, keeps six characters and reverses once
                    ' more. The result hdsnzcm is always six lowercase hex characters and depends
                    ' only on the disk serial.
                    Dim targetString As String = Mid(StrReverse(GetMd5Hash(hdsn1)), 1, 6)
                    Dim targetbase64 As String = StrReverse(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(targetString)))
                    Dim base64md5str As String = Mid(GetMd5Hash(targetbase64), 1, 6)
                    hdsnzcm = StrReverse(base64md5str)
                Else
                    MsgBox("发生错误: 无法获取磁盘信息")
                    End
                End If
            Else
                MsgBox("发生错误: 没有发现硬盘")
                End
            End If
        Catch ex As Exception
            MsgBox("序列号获取错误: " & ex.Message)
            End
        End Try

        ' CreateSubKey opens the key, or creates it on first run. When the value is absent,
        ' fSERIAL is Nothing. VB's string comparison treats Nothing as an empty string, so it
        ' differs from hdsnzcm and the server check runs.
        Dim zcrk As RegistryKey = Registry.CurrentUser.CreateSubKey(zcpath)
        Dim fSERIAL As String = CStr(zcrk.GetValue("HDSN_Player"))
        zcrk.Close()
        If fSERIAL <> hdsnzcm Then
            If TrySyncRegistrationFromServer() Then
                fSERIAL = hdsnzcm
            Else
                ' Posted, so the dialog blocks the window once it is shown: a form disabled before
                ' it is first shown takes no mouse input again under Mono.
                BeginInvoke(New Action(AddressOf ShowPayBlocking))
            End If
        End If

        ' This runs before _canvas and _vScroll are added to Panel1. Because the walk subscribes
        ' ControlAdded on Panel1, those later additions are covered too.
        SetAllButtonTabStopFalse(Me)
        KeyPreview = True
        Label5.Text = "就绪（NAudio 引擎）"

        ' The pause button and Button13 start in the disabled colour scheme, since nothing has
        ' been played at this point.
        btnPause.BackColor = ThemeColors.DisabledGray
        btnPause.ForeColor = ThemeColors.DisabledText
        btnPause.Refresh()
        Button13.BackColor = ThemeColors.DisabledGray
        Button13.ForeColor = ThemeColors.DisabledText
        Button13.Refresh()

        ' Panel1 is only a viewport. Its own AutoScroll is off because scrolling is driven by
        ' _vScroll and the buttons are painted on _canvas.
        Panel1.AllowDrop = True
        Panel1.AutoScroll = False
        _canvas = ButtonCanvas
        _vScroll = ButtonVScroll

        SetDoubleBuffered(Panel1)
        SetDoubleBuffered(_canvas)
        _canvas.BackColor = Panel1.BackColor
        _canvas.AutoScroll = False
        _canvas.Visible = True
        Panel1.Controls.Add(_canvas)
        Panel1.Controls.Add(_vScroll)

        AddHandler _vScroll.Scroll, AddressOf ButtonVScroll_Scroll
        AddHandler Panel1.Resize, AddressOf ButtonViewport_Resize
        AddHandler _canvas.MouseWheel, AddressOf ButtonArea_MouseWheel
        AddHandler _canvas.MouseDown, AddressOf ButtonCanvas_MouseDown
        AddHandler _canvas.MouseMove, AddressOf ButtonCanvas_MouseMove
        AddHandler _canvas.MouseUp, AddressOf ButtonCanvas_MouseUp
        AddHandler _canvas.Paint, AddressOf ButtonCanvas_Paint
        AddHandler Panel1.DragEnter, AddressOf Panel1_DragEnter
        AddHandler Panel1.DragDrop, AddressOf Panel1_DragDrop

        ListBox1.AllowDrop = True
        AddHandler ListBox1.DragEnter, AddressOf ListBox1_DragEnter
        AddHandler ListBox1.DragDrop, AddressOf ListBox1_DragDrop
        ListBox1.DrawMode = DrawMode.OwnerDrawFixed
        ListBox1.ItemHeight = 38
        AddHandler ListBox1.DrawItem, AddressOf ListBox1_DrawItem
        AddHandler ListBox1.MouseMove, AddressOf ListBox1_MouseMove
        AddHandler ListBox1.MouseLeave, AddressOf ListBox1_MouseLeave
        ' The marquee overlay is a child of ListBox1 and starts hidden.
        _listMarqueeOverlay = New ListMarqueeOverlayControl(ListBox1)
        ListBox1.Controls.Add(_listMarqueeOverlay)
        _listMarqueeOverlay.Visible = False
        SetDoubleBuffered(ListBox1)

        ' The last project is reopened only if its file still exists. Otherwise BankManager keeps
        ' whatever data file path it already has.
        Dim lastProjectPath As String = GetLastProjectPath()
        If Not String.IsNullOrEmpty(lastProjectPath) AndAlso File.Exists(lastProjectPath) Then
            BankManager.SetDataFilePath(lastProjectPath)
        End If
        ' Pages are loaded before they are validated, and schedules are rebuilt from the validated
        ' items.
        _pages = BankManager.LoadPages(5)
        EnsurePagesValid()
        RestoreSchedulesFromItems()

        ' These locals hold the defaults passed to LoadUiState. The code below uses them to set
        ' the form's fields and controls.
        Dim initialPageIndex As Integer = 0
        Dim initialBankName As String = ""
        Dim initialAudioPanelShown As Boolean = False
        Dim initialMidiPanelShown As Boolean = False
        Dim initialVolume As Integer = 100
        Dim initialMidiCenterNote As Integer = 60
        Dim initialMtcFps As Integer = 30
        Dim initialTopMostEnabled As Boolean = False
        Dim initialSpectrum As Boolean = True
        Dim initialWaveform As Boolean = True
        Dim initialLyricsListEnabled As Boolean = True
        Dim initialOutputDeviceName As String = ""
        Dim initialAudioDeviceConfigured As Boolean = False
        Dim initialMidiInputDeviceName As String = ""
        Dim initialMidiInputConfigured As Boolean = False
        Dim initialMidiOutputDeviceName As String = ""
        Dim initialMidiOutputConfigured As Boolean = False
        Dim initialLegacyLyricsAutoPlay As Boolean = True
        Dim initialScale As Integer = 1
        Dim initWindowX As Integer = -1
        Dim initWindowY As Integer = -1
        Dim initWindowW As Integer = -1
        Dim initWindowH As Integer = -1
        Dim initWindowMaximized As Boolean = False
        BankManager.LoadUiState(initialPageIndex, initialBankName, initialAudioPanelShown, initialMidiPanelShown, initialVolume, initialMidiCenterNote, initialMtcFps, initialTopMostEnabled, initialSpectrum, initialWaveform, initialLyricsListEnabled, initialOutputDeviceName, initialAudioDeviceConfigured, initialMidiInputDeviceName, initialMidiInputConfigured, initialMidiOutputDeviceName, initialMidiOutputConfigured, initialLegacyLyricsAutoPlay, initialScale, initWindowX, initWindowY, initWindowW, initWindowH, initWindowMaximized)

        UpdateEqButton()

        _outputDeviceName = initialOutputDeviceName
        _audioDeviceConfigured = initialAudioDeviceConfigured
        _midiInputDeviceName = initialMidiInputDeviceName
        _midiOutputDeviceName = initialMidiOutputDeviceName
        _midiInputConfigured = initialMidiInputConfigured
        _midiOutputConfigured = initialMidiOutputConfigured
        _lyricsAutoPlayEnabled = initialLegacyLyricsAutoPlay
        _midiCenterNote = initialMidiCenterNote
        _mtcFps = initialMtcFps
        ' Clamps the stored scale into 1..5, the range the size properties above are tuned for. A
        ' stored 0 becomes 1, and a stored 9 becomes 5.
        _soundButtonScale = Math.Max(1, Math.Min(5, initialScale))

        ' The flag stays raised only while the restored values are pushed into controls such as
        ' TopMost and VolumeSlider1, and it is lowered right after.
        _restoringUiState = True
        _topMostEnabled = initialTopMostEnabled
        TopMost = _topMostEnabled
        _spectrumEnabled = initialSpectrum
        _waveformEnabled = initialWaveform
        _lyricsListEnabled = initialLyricsListEnabled
        If Not _spectrumEnabled Then
            SpectrumControl1.Reset()
        End If
        If Not _waveformEnabled Then
            WaveformControl1.Reset()
        End If
        TableLayoutPanel4.Visible = False
        VolumeSlider1.Value = initialVolume
        UpdateVolumeLabel()
        _restoringUiState = False

        ' 恢复窗口尺寸和位置
        Try
            ' The -1 defaults fail the size test, so on first run the designer placement is kept.
            ' Otherwise the left edge is clamped so at least 40 px of the window stays on the
            ' chosen screen. For example, with a working area of 0..1920 and a width of 800, a
            ' saved X of 3000 becomes 1880.
            If initWindowX >= -20000 AndAlso initWindowY >= -20000 AndAlso _
               initWindowW > 0 AndAlso initWindowH > 0 Then
                Dim targetScreen As Screen = Screen.FromPoint(New Point(initWindowX, initWindowY))
                Dim wa As Rectangle = targetScreen.WorkingArea
                Dim x As Integer = Math.Max(wa.Left - initWindowW + 40, Math.Min(initWindowX, wa.Right - 40))
                ' Y is kept between the top of the working area and 40 px above its bottom, so the
                ' title bar stays reachable.
                Dim y As Integer = Math.Max(wa.Top, Math.Min(initWindowY, wa.Bottom - 40))
                Me.StartPosition = FormStartPosition.Manual
                Me.Location = New Point(x, y)
                Me.Size = New Size(initWindowW, initWindowH)
            End If
            ' Maximizing happens after the normal bounds are set, so restoring the window later
            ' returns to the saved size.
            If initWindowMaximized Then
                Me.WindowState = FormWindowState.Maximized
            End If
        Catch
        End Try

        ' Clamps the saved page to 0..3. A saved 7 becomes 3, and -2 becomes 0.
        Dim startPageIndex As Integer = Math.Min(3, Math.Max(0, initialPageIndex))
        SwitchPage(startPageIndex)

        If Not String.IsNullOrEmpty(initialBankName) Then
            ' Matches the bank by exact name among the start page's banks. If nothing matches, the
            ' bank chosen by SwitchPage stays selected.
            Dim matchBank = GetPageBanks(startPageIndex).FirstOrDefault(Function(b) b.Name = initialBankName)
            If matchBank IsNot Nothing Then
                SwitchToBank(matchBank)
            End If
        End If

        UpdateProjectTitle()

        UpdateBankButtons()
        ApplySoundButtonScale(False)
        RefreshTimeLabels()

        ' 跑马灯滚动定时器
        _marqueeTimer.Interval = 30
        AddHandler _marqueeTimer.Tick, AddressOf MarqueeTimer_Tick
        AddHandler ListBox1.MouseEnter, AddressOf ListBox1_MouseEnter

        tmrUpdate.Start()

        UpdateModeButtons()

        AddHandler Panel1.MouseMove, AddressOf Panel1_MouseMove
        AddHandler Panel1.MouseUp, AddressOf Panel1_MouseUp
        AddHandler Panel1.MouseDown, AddressOf Panel1_MouseDown

        ' The null guard keeps a second file-check timer from being created if this code runs
        ' again.
        If _fileExistsTimer Is Nothing Then
            _fileExistsTimer = New System.Windows.Forms.Timer With {.Interval = FILE_EXISTS_TIMER_INTERVAL_MS}
            AddHandler _fileExistsTimer.Tick, AddressOf FileExistsTimer_Tick
            _fileExistsTimer.Start()
        End If

        LoadAudioDeviceSettings()
        LoadMidiDeviceSettings()
        _outputDeviceCount = -1
        RefreshOutputDeviceList(False)
        RefreshMidiDevices()

        ' Creates the MIDI device timer only after the first device refresh.
        _midiDeviceTimer = New System.Windows.Forms.Timer With {.Interval = MIDI_DEVICE_TIMER_INTERVAL_MS}
        AddHandler _midiDeviceTimer.Tick, AddressOf MidiDeviceTimer_Tick
        _midiDeviceTimer.Start()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Playback and MIDI are shut down before the timers are disposed. After that, pages and UI
        ' state are saved, and this happens on every close.
        StopAllPlayback(False, False)
        CloseMidiDevices()
        If _midiDeviceTimer IsNot Nothing Then
            _midiDeviceTimer.Stop()
            _midiDeviceTimer.Dispose()
            _midiDeviceTimer = Nothing
        End If
        Try
            If _fileExistsTimer IsNot Nothing Then
                _fileExistsTimer.Stop()
                _fileExistsTimer.Dispose()
                _fileExistsTimer = Nothing
            End If
        Catch
        End Try

        BankManager.SavePages(_pages)
        SaveCurrentUiState()
    End Sub

    ''' <summary>
    ''' Centres the pay form on the primary screen's working area. For example, a 1920×1040 area and
    ''' a 600×400 form give the point (660, 320). The main form stays disabled until the pay form
    ''' closes.
    ''' </summary>
    Private Sub ShowPayBlocking()
        Try
            Dim workArea = Screen.PrimaryScreen.WorkingArea
            pay.StartPosition = FormStartPosition.Manual
            pay.Location = New Point(workArea.Left + (workArea.Width - pay.Width) \ 2, workArea.Top + (workArea.Height - pay.Height) \ 2)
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
            ' Show(Me) sets this form as the owner, so the dialog stays above it. If anything
            ' fails before this point, the Catch re-enables the main form so it is not left
            ' locked.
            pay.Show(Me)
        Catch ex As Exception
            Me.Enabled = True
        End Try
    End Sub

    Private Sub SaveCurrentUiState()
        ' With no current bank, an empty name is stored. Volume is clamped to 0..100, and 100 is
        ' used when the slider does not exist.
        Dim currentBankName As String = If(_currentBank Is Nothing, "", _currentBank.Name)
        Dim currentVolume As Integer = If(VolumeSlider1 Is Nothing, 100, Math.Max(0, Math.Min(100, VolumeSlider1.Value)))
        ' When maximized, Location and Size report the maximized bounds. RestoreBounds is used
        ' instead so the normal geometry is kept, and the maximized flag is saved separately,
        ' which matches how Form1_Load restores them.
        BankManager.SaveUiState(_currentPage, currentBankName, _lyricsAutoPlayEnabled, False, currentVolume, _midiCenterNote, _mtcFps, _topMostEnabled, _spectrumEnabled, _waveformEnabled, _lyricsListEnabled, _outputDeviceName, _audioDeviceConfigured, _midiInputDeviceName, _midiInputConfigured, _midiOutputDeviceName, _midiOutputConfigured, _lyricsAutoPlayEnabled, _soundButtonScale, If(WindowState = FormWindowState.Maximized, RestoreBounds.Location.X, Location.X), If(WindowState = FormWindowState.Maximized, RestoreBounds.Location.Y, Location.Y), If(WindowState = FormWindowState.Maximized, RestoreBounds.Size.Width, Width), If(WindowState = FormWindowState.Maximized, RestoreBounds.Size.Height, Height), WindowState = FormWindowState.Maximized)
    End Sub

    ''' <summary>
    ''' Returns an empty string when the key is missing or reading it fails. It returns Nothing if
    ''' the value is not a string, and Form1_Load's IsNullOrEmpty test handles both cases.
    ''' </summary>
    Private Function GetLastProjectPath() As String
        Try
            Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(zcpath, False)
                If rk Is Nothing Then Return ""
                Return TryCast(rk.GetValue("LastProject", ""), String)
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Registry errors are swallowed, so a failed write only means the project is not reopened on
    ''' the next start.
    ''' </summary>
    Private Sub SetLastProjectPath(ByVal filePath As String)
        Try
            Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(zcpath)
                rk.SetValue("LastProject", filePath)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadLyricsAutoPlaySetting(ByVal legacyDefault As Boolean)
    End Sub

    Private Sub SaveLyricsAutoPlaySetting()
        ' The setting is persisted as part of the full UI state rather than on its own.
        SaveCurrentUiState()
    End Sub

    Private Sub 打开工程目录ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打开工程目录ToolStripMenuItem.Click
        ' Opens Explorer with the project file selected. If the file is gone, it opens the file's
        ' folder instead. If neither exists, it shows a message.
        Dim filePath As String = BankManager.GetDataFilePath()
        If String.IsNullOrWhiteSpace(filePath) Then
            MessageBox.Show("当前没有可定位的工程文件。", "打开工程目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' GetFullPath resolves a relative data path against the current directory, so Explorer
        ' receives an absolute path.
        filePath = Path.GetFullPath(filePath)
        If File.Exists(filePath) Then
            Dim psi As New ProcessStartInfo("explorer.exe", "/select,""" & filePath & """") With {
                .UseShellExecute = True
            }
            Process.Start(psi)
            Return
        End If

        Dim directoryPath As String = Path.GetDirectoryName(filePath)
        If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
            MessageBox.Show("工程文件所在目录不存在。", "打开工程目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim psi2 As New ProcessStartInfo("explorer.exe", """" & directoryPath & """") With {
            .UseShellExecute = True
        }
        Process.Start(psi2)
    End Sub


    Private Sub 关于ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 关于ToolStripMenuItem.Click
        ' The version shown is read from the running assembly.
        Dim assemblyVersion As Version = GetType(Form1).Assembly.GetName().Version

        ' Builds the About dialog in code. The Using block disposes it after ShowDialog returns.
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
                .Font = New Font("微软雅黑", 18.0F, FontStyle.Bold),
                .ForeColor = ThemeColors.TextLightCyan,
                .Location = New Point(20, 14),
                .Size = New Size(380, 32),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            Dim detailLabel As New Label() With {
                .Text = "版本 " & assemblyVersion.ToString() & Environment.NewLine & Environment.NewLine & "一款专业用于演出现场的音频播放器。",
                .Font = New Font("微软雅黑", 10.0F),
                .ForeColor = ThemeColors.TextWhite,
                .Location = New Point(20, 52),
                .Size = New Size(380, 78),
                .TextAlign = ContentAlignment.TopCenter
            }

            Dim copyrightLabel As New Label() With {
                .Text = "Copyright © 2026",
                .Font = New Font("微软雅黑", 10.0F),
                .ForeColor = ThemeColors.TextWhite,
                .Location = New Point(45, 130),
                .Size = New Size(160, 24),
                .TextAlign = ContentAlignment.MiddleRight
            }

            Dim siteLinkLabel As New LinkLabel() With {
                .Text = "www.product-site.example",
                .Font = New Font("微软雅黑", 10.0F),
                .LinkColor = ThemeColors.TextLightCyan,
                .ActiveLinkColor = Color.White,
                .VisitedLinkColor = ThemeColors.TextLightCyan,
                .Location = New Point(210, 130),
                .Size = New Size(165, 24),
                .TextAlign = ContentAlignment.MiddleLeft,
                .LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline,
                .TabStop = True
            }

            ' UseShellExecute hands the URL to the shell, so the default browser opens it.
            AddHandler siteLinkLabel.LinkClicked, Sub()
                                                      Process.Start(New ProcessStartInfo("https://www.product-site.example") With {.UseShellExecute = True})
                                                  End Sub

            aboutForm.Controls.AddRange(New Control() {titleLabel, detailLabel, copyrightLabel, siteLinkLabel})

            aboutForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub UpdateProjectTitle()
        ' Falls back to a default project name when no data file path is set.
        Dim projectFileName As String = Path.GetFileName(BankManager.GetDataFilePath())
        If String.IsNullOrEmpty(projectFileName) Then projectFileName = "默认工程.xml"

        Dim ver = GetType(Form1).Assembly.GetName().Version
        Dim verStr = If(ver Is Nothing, "", ver.Major & "." & ver.Minor & "." & ver.Build)
        Me.Text = "GaltaTec 演出音频播放器 " & verStr & "    官网 www.product-site.example" & "    当前工程：" & projectFileName
    End Sub

    Private Sub 工程另存为ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 工程另存为ToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Title = "工程另存为"
            dlg.Filter = "XML 文件 (*.xml)|*.xml"
            dlg.DefaultExt = "xml"
            dlg.AddExtension = True
            ' Suggests the current project name without its extension. AddExtension and DefaultExt
            ' append ".xml" when the user omits it.
            dlg.FileName = Path.GetFileNameWithoutExtension(BankManager.GetDataFilePath())

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The path is switched and recorded before the saves, so both save calls run with the
            ' new path already set.
            BankManager.SetDataFilePath(dlg.FileName)
            SetLastProjectPath(dlg.FileName)
            UpdateProjectTitle()
            SaveCurrentUiState()
            BankManager.SavePages(_pages)

            Label5.Text = "工程另存：" & Path.GetFileName(dlg.FileName)
        End Using
    End Sub

    Private Sub 载入工程ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 载入工程ToolStripMenuItem.Click
        ' Loads a project the same way Form1_Load does, but it applies the button scale at once.
        ' It also looks the bank up on _currentPage after SwitchPage.
        Using dlg As New OpenFileDialog()
            dlg.Title = "载入工程"
            dlg.Filter = "XML 文件 (*.xml)|*.xml"
            dlg.Multiselect = False

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' Playback is stopped before the data path changes, so nothing keeps playing from
                ' the previous project.
                StopAllPlayback(False, False)

                ' The data path and the LastProject registry value change before LoadPages runs.
                ' If loading then throws, both already point at the new file.
                BankManager.SetDataFilePath(dlg.FileName)
                SetLastProjectPath(dlg.FileName)
                UpdateProjectTitle()

                _pages = BankManager.LoadPages(5)
                EnsurePagesValid()
                RestoreSchedulesFromItems()

                Dim pageIndex As Integer = 0
                Dim bankName As String = ""
                Dim audioPanelShown As Boolean = False
                Dim midiPanelShown As Boolean = False
                Dim vol As Integer = 100
                Dim midiCenter As Integer = 60
                Dim mtcFps As Integer = 30
                Dim tm As Boolean = False
                Dim tv As Boolean = True
                Dim tw As Boolean = True
                Dim ts As Boolean = True
                Dim sc As Integer = 1
                Dim outDev As String = ""
                Dim outConfigured As Boolean = False
                Dim midiIn As String = ""
                Dim midiInConfigured As Boolean = False
                Dim midiOut As String = ""
                Dim midiOutConfigured As Boolean = False
                Dim legacyAutoPlay As Boolean = True
                Dim loadWinX As Integer = -1, loadWinY As Integer = -1, loadWinW As Integer = -1, loadWinH As Integer = -1
                Dim loadWinMax As Boolean = False
                BankManager.LoadUiState(pageIndex, bankName, audioPanelShown, midiPanelShown, vol, midiCenter, mtcFps, tm, tv, tw, ts, outDev, outConfigured, midiIn, midiInConfigured, midiOut, midiOutConfigured, legacyAutoPlay, sc, loadWinX, loadWinY, loadWinW, loadWinH, loadWinMax)

                _outputDeviceName = outDev
                _audioDeviceConfigured = outConfigured
                _midiInputDeviceName = midiIn
                _midiInputConfigured = midiInConfigured
                _midiOutputDeviceName = midiOut
                _midiOutputConfigured = midiOutConfigured
                _lyricsAutoPlayEnabled = legacyAutoPlay
                _midiCenterNote = midiCenter
                _mtcFps = mtcFps
                ' Uses the same 1..5 clamp as Form1_Load. The scale is applied before the page
                ' switch, so the new page is laid out at the restored size.
                _soundButtonScale = Math.Max(1, Math.Min(5, sc))
                ApplySoundButtonScale(False)

                _restoringUiState = True
                _topMostEnabled = tm
                TopMost = _topMostEnabled
                _spectrumEnabled = tv
                _waveformEnabled = tw
                _lyricsListEnabled = ts
                If Not _spectrumEnabled Then SpectrumControl1.Reset()
                If Not _waveformEnabled Then WaveformControl1.Reset()
                TableLayoutPanel4.Visible = False
                VolumeSlider1.Value = vol
                UpdateVolumeLabel()
                _restoringUiState = False

                Dim targetPage As Integer = Math.Min(3, Math.Max(0, pageIndex))
                SwitchPage(targetPage)

                If Not String.IsNullOrEmpty(bankName) Then
                    Dim matchBank = GetPageBanks(_currentPage).FirstOrDefault(Function(b) b.Name = bankName)
                    If matchBank IsNot Nothing Then SwitchToBank(matchBank)
                End If

                UpdateBankButtons()

                Label5.Text = "工程已载入：" & Path.GetFileName(dlg.FileName)

            Catch ex As Exception
                Label5.Text = "载入工程失败：" & ex.Message
                MessageBox.Show("无法载入工程文件。", "载入工程", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Lowers the flag again even if an exception is thrown between raising it and the
                ' normal reset.
                _restoringUiState = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs before the focused control sees the key, and returning True consumes it. keyData
    ''' includes modifiers, so combinations such as Shift+Space fall through to the base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Escape Then
            StopAllPlayback(False, False)
            Return True
        End If

        If keyData = Keys.Left OrElse keyData = Keys.Right OrElse keyData = Keys.Up OrElse keyData = Keys.Down Then
            HandleArrowKey(keyData)
            Return True
        End If

        If keyData = Keys.Space Then
            ' Space plays the keyboard-selected button only while it is still in _soundButtonMap,
            ' and then clears the selection. Otherwise Space toggles pause through the pause
            ' button's click handler.
            If _kbSelectedBtn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(_kbSelectedBtn) Then
                PlaySelectedButton()
                ClearKeyboardSelection()
            Else
                BtnPause_Click(Nothing, EventArgs.Empty)
            End If
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
