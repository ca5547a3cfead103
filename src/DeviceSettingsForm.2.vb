' Presents a settings dialog whose combo boxes and check boxes hold the audio output, MIDI input
' and MIDI output device choices, a MIDI middle-C note number, an MTC frame rate and several
' display toggles. The parameterised constructor fills the lists from NAudio's device enumeration
' and the two static option tables. It then selects the caller's current values, and only after
' that wires control change events to the form's public events. Subscribers get no payload and
' read the read-only properties instead. Those properties turn the current selection back into
' device names or numbers, with defaults when nothing valid is selected.
Imports NAudio.Wave
Imports NAudio.Midi

''' <summary>
''' 全局设置窗体（声卡输出 / MIDI 输入 / MIDI 输出 /
'''   唱词自动播放 / MIDI 中央C / MTC 帧率）
''' </summary>
Public Class DeviceSettingsForm
    ' ===== 暴露的事件（供 主窗口 订阅以立即生效） =====
    Public Event AudioOutputDeviceChanged As EventHandler
    Public Event MidiInputDeviceChanged As EventHandler
    Public Event MidiOutputDeviceChanged As EventHandler
    Public Event LyricsAutoPlayChanged As EventHandler
    Public Event MidiCenterNoteChanged As EventHandler
    Public Event MtcFpsChanged As EventHandler
    Public Event TopMostChanged As EventHandler
    Public Event SpectrumEnabledChanged As EventHandler
    Public Event WaveformEnabledChanged As EventHandler
    Public Event LyricsListEnabledChanged As EventHandler

    ' ===== MIDI 中央C / MTC 帧率 候选项 =====
    ' Note 60 = MIDI 标准 Middle C；Note 48 = Roland / 雅马哈 旧式 Middle C
    ' MTC (MIDI Time Code) 标准帧率：24 / 25 / 29.97 / 30 fps
    Private Shared ReadOnly MidiCenterOptions As (String, Integer)() = {
        ("Note 48 (C3 - Roland/雅马哈 旧)", 48),
        ("Note 60 (C4 - 标准 MIDI 中央C)", 60),
        ("Note 72 (C5 - 雅马哈 部分设备)", 72),
        ("Note 84 (C6 - 部分高端键盘)", 84)
    }
    ''' <summary>
    ''' Each tuple's position is its combo box index, so SelectMtcFps and MtcFps map between values
    ''' and indices through this order. 29.97 fps is stored and reported as the integer 29, so a
    ''' caller passing 29 selects the NTSC drop entry.
    ''' </summary>
    Private Shared ReadOnly MtcFpsOptions As (String, Integer)() = {
        ("24 fps (传统电影)", 24),
        ("25 fps (PAL/EBU)", 25),
        ("29.97 fps (NTSC drop)", 29),
        ("30 fps (NTSC non-drop)", 30)
    }

    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Every list is built before anything is selected. The parameterless New only runs
    ''' InitializeComponent, so it leaves the lists empty and attaches none of the handlers that
    ''' raise the public events.
    ''' </summary>
    Public Sub New(audioOutputDeviceName As String, midiInputDeviceName As String, midiOutputDeviceName As String, lyricsAutoPlayEnabled As Boolean, midiCenterNote As Integer, mtcFps As Integer, Optional topMostEnabled As Boolean = False, Optional spectrumEnabled As Boolean = True, Optional waveformEnabled As Boolean = True, Optional lyricsListEnabled As Boolean = True)
        Me.New()

        ' 填充音频输出设备下拉列表
        cmbAudioOutput.Items.Add("（不使用）")
        ' Item 0 is the "not used" placeholder, so a device's combo index is its NAudio device
        ' index plus one. The properties return the product name rather than either index.
        For i As Integer = 0 To WaveOut.DeviceCount - 1
            cmbAudioOutput.Items.Add(WaveOut.GetCapabilities(i).ProductName)
        Next

        ' 填充MIDI输入设备下拉列表
        cmbMidiInput.Items.Add("（不使用）")
        For i As Integer = 0 To MidiIn.NumberOfDevices - 1
            cmbMidiInput.Items.Add(MidiIn.DeviceInfo(i).ProductName)
        Next

        ' 填充MIDI输出设备下拉列表
        cmbMidiOutput.Items.Add("（不使用）")
        For i As Integer = 0 To MidiOut.NumberOfDevices - 1
            cmbMidiOutput.Items.Add(MidiOut.DeviceInfo(i).ProductName)
        Next

        ' 填充 MIDI 中央C 下拉列表
        For Each opt In MidiCenterOptions
            cmbMidiCenter.Items.Add(opt.Item1)
        Next

        ' 填充 MTC 帧率 下拉列表
        For Each opt In MtcFpsOptions
            cmbMtcFps.Items.Add(opt.Item1)
        Next

        ' 设置默认选中项
        SelectDevice(cmbAudioOutput, audioOutputDeviceName)
        SelectDevice(cmbMidiInput, midiInputDeviceName)
        SelectDevice(cmbMidiOutput, midiOutputDeviceName)
        ' An unlisted note or rate is not added to the list. For example, midiCenterNote 61
        ' matches nothing and selects Note 60 instead; mtcFps 60 likewise falls back to 30 fps.
        SelectMidiCenter(midiCenterNote)
        SelectMtcFps(mtcFps)

        ' 设置默认选中唱词自动播放选项
        chkLyricsAutoPlay.Checked = lyricsAutoPlayEnabled
        ' 顶置
        CheckBox1.Checked = topMostEnabled
        ' 频谱图
        CheckBox2.Checked = spectrumEnabled
        ' 波形图
        CheckBox3.Checked = waveformEnabled
        ' 歌词文本
        CheckBox4.Checked = lyricsListEnabled


        ' 订阅事件 → 触发公开事件，让 主窗口 实时响应
        AddHandler chkLyricsAutoPlay.CheckedChanged, Sub(sender, e) RaiseEvent LyricsAutoPlayChanged(Me, EventArgs.Empty)
        ' Handlers are attached only after the initial selections above, so filling in the
        ' caller's values raises no public event. Every later index or check change, whether from
        ' the user or from code, raises one with Me as sender and empty args.
        AddHandler cmbAudioOutput.SelectedIndexChanged, Sub(sender, e) RaiseEvent AudioOutputDeviceChanged(Me, EventArgs.Empty)
        AddHandler cmbMidiInput.SelectedIndexChanged, Sub(sender, e) RaiseEvent MidiInputDeviceChanged(Me, EventArgs.Empty)
        AddHandler cmbMidiOutput.SelectedIndexChanged, Sub(sender, e) RaiseEvent MidiOutputDeviceChanged(Me, EventArgs.Empty)
        AddHandler cmbMidiCenter.SelectedIndexChanged, Sub(sender, e) RaiseEvent MidiCenterNoteChanged(Me, EventArgs.Empty)
        AddHandler cmbMtcFps.SelectedIndexChanged, Sub(sender, e) RaiseEvent MtcFpsChanged(Me, EventArgs.Empty)
        AddHandler CheckBox1.CheckedChanged, Sub(sender, e) RaiseEvent TopMostChanged(Me, EventArgs.Empty)      ' 顶置
        AddHandler CheckBox2.CheckedChanged, Sub(sender, e) RaiseEvent SpectrumEnabledChanged(Me, EventArgs.Empty) ' 频谱图
        AddHandler CheckBox3.CheckedChanged, Sub(sender, e) RaiseEvent WaveformEnabledChanged(Me, EventArgs.Empty) ' 波形图
        AddHandler CheckBox4.CheckedChanged, Sub(sender, e) RaiseEvent LyricsListEnabledChanged(Me, EventArgs.Empty) ' 歌词文本
    End Sub

    ' 获取选中的音频输出设备名称（空字符串表示"不使用"）
    Public ReadOnly Property AudioOutputDeviceName As String
        Get
            Return SelectedDeviceName(cmbAudioOutput)
        End Get
    End Property

    ' 获取选中的MIDI输入设备名称（空字符串表示"不使用"）
    Public ReadOnly Property MidiInputDeviceName As String
        Get
            Return SelectedDeviceName(cmbMidiInput)
        End Get
    End Property

    ' 获取唱词是否自动播放
    Public ReadOnly Property LyricsAutoPlayEnabled As Boolean
        Get
            Return chkLyricsAutoPlay.Checked
        End Get
    End Property

    Public ReadOnly Property MidiOutputDeviceName As String
        Get
            Return SelectedDeviceName(cmbMidiOutput)
        End Get
    End Property

    ' 获取 MIDI 中央C 音符号（48=旧版C3, 60=标准C4, 72=雅马哈 C5, 84=高端 C6）
    Public ReadOnly Property MidiCenterNote As Integer
        Get
            Dim idx = cmbMidiCenter.SelectedIndex
            ' With no selection (index -1), this falls back to 60, the same default that
            ' SelectMidiCenter applies to unknown notes.
            If idx < 0 OrElse idx >= MidiCenterOptions.Length Then Return 60
            Return MidiCenterOptions(idx).Item2
        End Get
    End Property

    ' 获取 MTC 帧率（24 / 25 / 29 / 30 其中之一）
    Public ReadOnly Property MtcFps As Integer
        Get
            Dim idx = cmbMtcFps.SelectedIndex
            ' An out-of-range or missing selection reports 30, matching the fallback in
            ' SelectMtcFps.
            If idx < 0 OrElse idx >= MtcFpsOptions.Length Then Return 30
            Return MtcFpsOptions(idx).Item2
        End Get
    End Property


    Public ReadOnly Property TopMostEnabled As Boolean
        Get
            Return CheckBox1.Checked
        End Get
    End Property

    Public ReadOnly Property SpectrumEnabled As Boolean
        Get
            Return CheckBox2.Checked
        End Get
    End Property

    Public ReadOnly Property WaveformEnabled As Boolean
        Get
            Return CheckBox3.Checked
        End Get
    End Property

    Public ReadOnly Property LyricsListEnabled As Boolean
        Get
            Return CheckBox4.Checked
        End Get
    End Property

    Private Shared Sub SelectDevice(comboBox As ComboBox, deviceName As String)
        ' FindStringExact ignores case and returns the first match, so two devices with the same
        ' product name both resolve to the first one. An unknown or absent name selects the
        ' placeholder at index 0.
        Dim idx = comboBox.FindStringExact(deviceName)
        comboBox.SelectedIndex = If(idx >= 0, idx, 0)
    End Sub

    Private Sub SelectMidiCenter(note As Integer)
        For i As Integer = 0 To MidiCenterOptions.Length - 1
            If MidiCenterOptions(i).Item2 = note Then
                cmbMidiCenter.SelectedIndex = i
                Return
            End If
        Next
        cmbMidiCenter.SelectedIndex = Math.Max(0, IndexOfMidiCenter(60))
    End Sub

    Private Function IndexOfMidiCenter(note As Integer) As Integer
        For i As Integer = 0 To MidiCenterOptions.Length - 1
            If MidiCenterOptions(i).Item2 = note Then Return i
        Next
        ' The hard-coded 1 is the position of the Note 60 tuple in MidiCenterOptions, so
        ' reordering that table means changing this value too.
        Return 1 ' 默认 60
    End Function

    Private Sub SelectMtcFps(fps As Integer)
        For i As Integer = 0 To MtcFpsOptions.Length - 1
            If MtcFpsOptions(i).Item2 = fps Then
                cmbMtcFps.SelectedIndex = i
                Return
            End If
        Next
        cmbMtcFps.SelectedIndex = Math.Max(0, IndexOfMtcFps(30))
    End Sub

    Private Function IndexOfMtcFps(fps As Integer) As Integer
        For i As Integer = 0 To MtcFpsOptions.Length - 1
            If MtcFpsOptions(i).Item2 = fps Then Return i
        Next
        ' The hard-coded 3 is the position of the 30 fps tuple in MtcFpsOptions and must follow
        ' any reordering of that table.
        Return 3 ' 默认 30
    End Function

    Private Shared Function SelectedDeviceName(comboBox As ComboBox) As String
        ' Index 0 (the placeholder) and -1 (no selection) both give an empty string, which callers
        ' treat as "not used". Otherwise the displayed product name is returned as the device
        ' name.
        Return If(comboBox.SelectedIndex > 0, CStr(comboBox.SelectedItem), "")
    End Function

End Class
