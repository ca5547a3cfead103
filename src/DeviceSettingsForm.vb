' Lets the user pick an audio output device, MIDI input and output devices, a MIDI center note, an
' MTC frame rate, four on/off options and a button scale. The caller passes the current values to
' the constructor, which fills the lists, selects the matching entries and only then attaches the
' change handlers, so setting the starting values raises none of the events. Each later user
' change raises one argument-free event, and subscribers read the new value back through the
' matching read-only property. Index 0 of each device list is a "not used" entry, which the name
' properties report as an empty string.
Imports NAudio.Midi
Imports NAudio.Wave

Public Class DeviceSettingsForm

    ' ── 设备切换事件（主程序订阅以响应实时切换）──────────────────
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
    Public Event SoundButtonScaleChanged As EventHandler

    ''' <summary>
    ''' Combo index i maps to entry i because the constructor adds the labels in this order, and
    ''' MidiCenterNote and SelectMidiCenter both depend on that order.
    ''' </summary>
    Private Shared ReadOnly MidiCenterOptions() As (Label As String, Note As Integer) = {
        ("Note 48 (C3 - Roland/雅马哈 旧)", 48),
        ("Note 60 (C4 - 标准 MIDI 中央C)", 60),
        ("Note 72 (C5 - 雅马哈 部分设备)", 72),
        ("Note 84 (C6 - 部分高端键盘)", 84)
    }

    ''' <summary>
    ''' The 29.97 entry stores 29, so MtcFps reports 29 for it, and a caller passing 29 gets that
    ''' entry selected.
    ''' </summary>
    Private Shared ReadOnly MtcFpsOptions() As (Label As String, Fps As Integer) = {
        ("24 fps (传统电影)", 24),
        ("25 fps (PAL/EBU)", 25),
        ("29.97 fps (NTSC drop)", 29),
        ("30 fps (NTSC non-drop)", 30)
    }

    ''' <summary>
    ''' Builds only the controls, with empty lists and no change events, so the properties return
    ''' their fallbacks: empty device names, center note 60 and 30 fps.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="audioOutputDeviceName">当前声卡输出设备名（WaveOut 产品名）</param>
    ''' <param name="midiInputDeviceName">当前 MIDI 输入设备名（MidiIn 产品名）</param>
    ''' <param name="midiOutputDeviceName">当前 MIDI 输出设备名（MidiOut 产品名）</param>
    ''' <param name="lyricsAutoPlayEnabled">唱词是否自动播放</param>
    Public Sub New(audioOutputDeviceName As String, midiInputDeviceName As String, midiOutputDeviceName As String,
                   lyricsAutoPlayEnabled As Boolean, midiCenterNote As Integer, mtcFps As Integer,
                   Optional topMostEnabled As Boolean = False,
                   Optional spectrumEnabled As Boolean = True,
                   Optional waveformEnabled As Boolean = True,
                   Optional lyricsListEnabled As Boolean = True,
                   Optional soundButtonScale As Integer = 1)
        ' Must run first so the controls exist before items are added to them.
        Me.New()

        ' ── 填充声卡输出设备下拉 ──────────────────────────────────────
        cmbAudioOutput.Items.Add("（不使用）")
        ' The "not used" entry comes first, so WaveOut device i lands at combo index i+1.
        Dim audioOutCount As Integer = NAudio.Wave.WaveOut.DeviceCount
        For i As Integer = 0 To audioOutCount - 1
            cmbAudioOutput.Items.Add(WaveOut.GetCapabilities(i).ProductName)
        Next
        ' ── 填充 MIDI 输入设备下拉 ────────────────────────────────────
        cmbMidiInput.Items.Add("（不使用）")
        ' Same layout as the audio list: MIDI input device i sits at combo index i+1.
        Dim midiInCount As Integer = NAudio.Midi.MidiIn.NumberOfDevices
        For i As Integer = 0 To midiInCount - 1
            cmbMidiInput.Items.Add(MidiIn.DeviceInfo(i).ProductName)
        Next

        cmbMidiOutput.Items.Add("（不使用）")
        Dim midiOutCount As Integer = NAudio.Midi.MidiOut.NumberOfDevices
        For i As Integer = 0 To midiOutCount - 1
            cmbMidiOutput.Items.Add(MidiOut.DeviceInfo(i).ProductName)
        Next

        For Each opt In MidiCenterOptions
            cmbMidiCenter.Items.Add(opt.Label)
        Next
        For Each opt In MtcFpsOptions
            cmbMtcFps.Items.Add(opt.Label)
        Next

        ' ── 选中当前设备 ──────────────────────────────────────────────
        SelectDevice(cmbAudioOutput, audioOutputDeviceName)
        SelectDevice(cmbMidiInput, midiInputDeviceName)
        SelectDevice(cmbMidiOutput, midiOutputDeviceName)
        ' An unknown note falls back to the 60 entry; for example, 64 selects index 1.
        SelectMidiCenter(midiCenterNote)
        SelectMtcFps(mtcFps)
        chkLyricsAutoPlay.Checked = lyricsAutoPlayEnabled

        ' ── 同步 CheckBox + TrackBar ──────────────────────────────────
        CheckBox1.Checked = topMostEnabled
        CheckBox2.Checked = spectrumEnabled
        CheckBox3.Checked = waveformEnabled
        CheckBox4.Checked = lyricsListEnabled
        ' Clamps to the control's own range before assigning, since Value rejects out-of-range
        ' numbers; the label is set here because the Scroll handler runs only on user input.
        TrackBar1.Value = Math.Max(TrackBar1.Minimum, Math.Min(TrackBar1.Maximum, soundButtonScale))
        Label4.Text = TrackBar1.Value.ToString()

        ' ── 用户切换时触发相应事件，主程序订阅后立即生效 ──
        AddHandler chkLyricsAutoPlay.CheckedChanged, Sub(sender, e)
                                                         RaiseEvent LyricsAutoPlayChanged(Me, EventArgs.Empty)
                                                     End Sub
        AddHandler cmbAudioOutput.SelectedIndexChanged, Sub(sender, e)
                                                            RaiseEvent AudioOutputDeviceChanged(Me, EventArgs.Empty)
                                                        End Sub
        AddHandler cmbMidiInput.SelectedIndexChanged, Sub(sender, e)
                                                          RaiseEvent MidiInputDeviceChanged(Me, EventArgs.Empty)
                                                      End Sub
        AddHandler cmbMidiOutput.SelectedIndexChanged, Sub(sender, e)
                                                           RaiseEvent MidiOutputDeviceChanged(Me, EventArgs.Empty)
                                                       End Sub
        AddHandler cmbMidiCenter.SelectedIndexChanged, Sub(sender, e)
                                                           RaiseEvent MidiCenterNoteChanged(Me, EventArgs.Empty)
                                                       End Sub
        AddHandler cmbMtcFps.SelectedIndexChanged, Sub(sender, e)
                                                       RaiseEvent MtcFpsChanged(Me, EventArgs.Empty)
                                                   End Sub
        AddHandler CheckBox1.CheckedChanged, Sub(sender, e)
                                                RaiseEvent TopMostChanged(Me, EventArgs.Empty)
                                            End Sub
        AddHandler CheckBox2.CheckedChanged, Sub(sender, e)
                                                RaiseEvent SpectrumEnabledChanged(Me, EventArgs.Empty)
                                            End Sub
        AddHandler CheckBox3.CheckedChanged, Sub(sender, e)
                                                RaiseEvent WaveformEnabledChanged(Me, EventArgs.Empty)
                                            End Sub
        AddHandler CheckBox4.CheckedChanged, Sub(sender, e)
                                                RaiseEvent LyricsListEnabledChanged(Me, EventArgs.Empty)
                                            End Sub
        AddHandler TrackBar1.ValueChanged, Sub(sender, e)
                                               ' ValueChanged fires on every value change, not only
                                               ' on Scroll, so subscribers hear keyboard and wheel
                                               ' changes too.
                                               RaiseEvent SoundButtonScaleChanged(Me, EventArgs.Empty)
                                           End Sub
    End Sub

    ''' <summary>选中的声卡输出设备名（未选时返回空串）</summary>
    Public ReadOnly Property AudioOutputDeviceName As String
        Get
            ' Empty when the "not used" entry is chosen or nothing is selected.
            Return SelectedDeviceName(cmbAudioOutput)
        End Get
    End Property

    ''' <summary>选中的 MIDI 输入设备名（未选时返回空串）</summary>
    Public ReadOnly Property MidiInputDeviceName As String
        Get
            Return SelectedDeviceName(cmbMidiInput)
        End Get
    End Property

    ''' <summary>唱词是否自动播放</summary>
    Public ReadOnly Property LyricsAutoPlayEnabled As Boolean
        Get
            Return chkLyricsAutoPlay.Checked
        End Get
    End Property

    ''' <summary>MIDI 输出设备名称，"" 表示不用。</summary>
    Public ReadOnly Property MidiOutputDeviceName As String
        Get
            Return SelectedDeviceName(cmbMidiOutput)
        End Get
    End Property

    Public ReadOnly Property MidiCenterNote As Integer
        Get
            ' Maps the combo index back into MidiCenterOptions; with no valid selection (index -1)
            ' it returns 60.
            Dim idx As Integer = cmbMidiCenter.SelectedIndex
            If idx < 0 OrElse idx >= MidiCenterOptions.Length Then Return 60
            Return MidiCenterOptions(idx).Note
        End Get
    End Property

    Public ReadOnly Property MtcFps As Integer
        Get
            ' Same mapping as MidiCenterNote; with no valid selection it returns 30.
            Dim idx As Integer = cmbMtcFps.SelectedIndex
            If idx < 0 OrElse idx >= MtcFpsOptions.Length Then Return 30
            Return MtcFpsOptions(idx).Fps
        End Get
    End Property

    ''' <summary>窗口总在最前</summary>
    Public ReadOnly Property TopMostEnabled As Boolean
        Get
            Return CheckBox1.Checked
        End Get
    End Property

    ''' <summary>频谱图显示</summary>
    Public ReadOnly Property SpectrumEnabled As Boolean
        Get
            Return CheckBox2.Checked
        End Get
    End Property

    ''' <summary>加载波形图</summary>
    Public ReadOnly Property WaveformEnabled As Boolean
        Get
            Return CheckBox3.Checked
        End Get
    End Property

    ''' <summary>唱词文本自动打开</summary>
    Public ReadOnly Property LyricsListEnabled As Boolean
        Get
            Return CheckBox4.Checked
        End Get
    End Property

    ''' <summary>音乐按钮尺寸（1..5）</summary>
    Public ReadOnly Property SoundButtonScaleValue As Integer
        Get
            ' Keeps the result inside the TrackBar's Minimum..Maximum range.
            Return Math.Max(TrackBar1.Minimum, Math.Min(TrackBar1.Maximum, TrackBar1.Value))
        End Get
    End Property

    ' ── 辅助方法 ─────────────────────────────────────────────

    ''' <summary>在 comboBox 中按显示名查找并选中；找不到时选第 0 项。</summary>
    Private Shared Sub SelectDevice(comboBox As ComboBox, deviceName As String)
        ' FindStringExact matches the whole text without regard to case and returns the first hit,
        ' so two devices with the same product name resolve to the first one; a name that is not
        ' listed gives -1 and selects the "not used" entry.
        Dim idx As Integer = comboBox.FindStringExact(deviceName)
        comboBox.SelectedIndex = If(idx >= 0, idx, 0)
    End Sub

    Private Sub SelectMidiCenter(note As Integer)
        ' Selects the first option whose note equals the requested one and stops there.
        For i As Integer = 0 To MidiCenterOptions.Length - 1
            If MidiCenterOptions(i).Note = note Then
                cmbMidiCenter.SelectedIndex = i
                Exit Sub
            End If
        Next
        ' IndexOfMidiCenter(60) finds index 1; its own fallback is also 1, and Math.Max keeps the
        ' index at 0 or above. Example: note 50 matches nothing, so index 1 (note 60) is selected.
        cmbMidiCenter.SelectedIndex = Math.Max(0, IndexOfMidiCenter(60))
    End Sub

    ''' <summary>
    ''' Linear search of MidiCenterOptions; returns 1 when the note is absent, which is the position
    ''' of the 60 entry.
    ''' </summary>
    Private Function IndexOfMidiCenter(note As Integer) As Integer
        For i As Integer = 0 To MidiCenterOptions.Length - 1
            If MidiCenterOptions(i).Note = note Then Return i
        Next
        Return 1
    End Function

    Private Sub SelectMtcFps(fps As Integer)
        ' Example: fps 29 selects index 2, and 25 selects index 1.
        For i As Integer = 0 To MtcFpsOptions.Length - 1
            If MtcFpsOptions(i).Fps = fps Then
                cmbMtcFps.SelectedIndex = i
                Exit Sub
            End If
        Next
        ' An unlisted rate such as 50 falls back to IndexOfMtcFps(30), which is index 3.
        cmbMtcFps.SelectedIndex = Math.Max(0, IndexOfMtcFps(30))
    End Sub

    ''' <summary>
    ''' Linear search of MtcFpsOptions; returns 3 when the rate is absent, which is the position of
    ''' the 30 entry.
    ''' </summary>
    Private Function IndexOfMtcFps(fps As Integer) As Integer
        For i As Integer = 0 To MtcFpsOptions.Length - 1
            If MtcFpsOptions(i).Fps = fps Then Return i
        Next
        Return 3
    End Function

    ''' <summary>返回 comboBox 的value,index:0 表示为未选中。</summary>
    Private Shared Function SelectedDeviceName(comboBox As ComboBox) As String
        ' Using <= 0 covers both "no selection" (-1) and the "not used" entry (0), so device names
        ' always come back as a string and never as Nothing.
        If comboBox.SelectedIndex <= 0 Then Return ""
        Return CStr(comboBox.SelectedItem)
    End Function

    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        ' Scroll fires only when the user moves the thumb, so this keeps Label4 in step during
        ' dragging; the constructor sets the starting text itself.
        Label4.Text = TrackBar1.Value.ToString()
    End Sub

End Class
