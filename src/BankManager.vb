' Stores a sound-bank project and the player's interface state in one XML file. The file's path
' defaults to a file beside the executable unless SetDataFilePath replaces it. Interface and
' equalizer settings live in module-level fields that act as a cache: SaveUiState and
' SetEqSettings update the cache, reload the file, swap in fresh AppSettings and Equalizer
' elements through AppendUiState, and save it, so bank data already in the file is kept.
' LoadUiState reads those elements back into ByRef outputs and the cache, while SavePages writes
' banks as Page elements and LoadPages reads them, falling back to Load and SplitIntoPages for
' files with Bank elements directly under the root. Read and write errors are swallowed everywhere
' except SavePages, which shows a message.
Imports System.IO

Public Module BankManager

    ''' <summary>
    ''' Equalizer snapshot returned by GetEqSettings. Gains is Nothing when no full 32-band curve is
    ''' cached; otherwise it is a separate 32-element copy that the caller can change without
    ''' touching the cache.
    ''' </summary>
    Public Class EqPreset
        Public Gains As Single() = Nothing
        Public Bypassed As Boolean = False
        Public WaveWidth As Integer = 3
    End Class

    ''' <summary>
    ''' In-memory copy of the interface state. Every save writes these fields to AppSettings through
    ''' AppendUiState, so a field never set by SaveUiState or LoadUiState is saved with the
    ''' initializer value given here.
    ''' </summary>
    Private _uiPage As Integer = 0
    Private _uiBankName As String = ""
    Private _uiCheckBox1 As Boolean = False
    Private _uiCheckBox2 As Boolean = False
    Private _uiVolume As Integer = 100
    Private _uiFormWidth As Integer = 0
    Private _uiFormHeight As Integer = 0
    Private _uiMidiCenterNote As Integer = 60
    Private _uiMtcFps As Integer = 30
    Private _uiTopMost As Boolean = False
    Private _uiSpectrumEnabled As Boolean = True
    Private _uiWaveformEnabled As Boolean = True
    Private _uiLyricsListEnabled As Boolean = True
    Private _uiAudioOutputDevice As String = ""
    Private _uiAudioOutputConfigured As Boolean = False
    Private _uiMidiInputDevice As String = ""
    Private _uiMidiInputConfigured As Boolean = False
    Private _uiMidiOutputDevice As String = ""
    Private _uiMidiOutputConfigured As Boolean = False
    Private _uiLyricsAutoPlay As Boolean = True
    Private _uiSoundButtonScale As Integer = 1
    ''' <summary>
    ''' -1 is the default window position and size, both here and in the SaveUiState and LoadUiState
    ''' parameters.
    ''' </summary>
    Private _uiFormX As Integer = -1
    Private _uiFormY As Integer = -1
    Private _uiFormW As Integer = -1
    Private _uiFormH As Integer = -1
    Private _uiFormMaximized As Boolean = False
    ''' <summary>
    ''' Either Nothing or an array of 32 gains. LoadUiState clamps each loaded gain to -12..12, and
    ''' SetEqSettings stores a clone of the caller's array as given.
    ''' </summary>
    Private _uiEqGains As Single() = Nothing
    Private _uiEqBypassed As Boolean = False
    Private _uiEqWaveWidth As Integer = 3

    ''' <summary>
    ''' An empty value makes GetDataFilePath fall back to the default file beside the executable.
    ''' </summary>
    Private _dataFilePath As String = ""

    ''' <summary>
    ''' Rebuilds the AppSettings and Equalizer children of root from the cached fields. Any existing
    ''' ones are removed first, so repeated saves keep a single copy of each, and both are appended
    ''' at the end of root after any Page or Bank elements. Booleans are written as "1" or "0",
    ''' which ParseBool reads back.
    ''' </summary>
    Private Sub AppendUiState(ByVal root As XElement)
        If root Is Nothing Then Return

        Dim existingAppSettings = root.Element("AppSettings")
        If existingAppSettings IsNot Nothing Then
            existingAppSettings.Remove()
        End If

        ' Element names here must match those LoadUiState looks up. FormW and FormH are written as
        ' FormWidth and FormHeight.
        root.Add(New XElement("AppSettings",
            New XElement("CurrentPage", _uiPage.ToString()),
            New XElement("CurrentBank", _uiBankName),
            New XElement("CheckBox1", If(_uiCheckBox1, "1", "0")),
            New XElement("CheckBox2", If(_uiCheckBox2, "1", "0")),
            New XElement("Volume", _uiVolume.ToString()),
            New XElement("MidiCenterNote", _uiMidiCenterNote.ToString()),
            New XElement("MtcFps", _uiMtcFps.ToString()),
            New XElement("TopMost", If(_uiTopMost, "1", "0")),
            New XElement("SpectrumEnabled", If(_uiSpectrumEnabled, "1", "0")),
            New XElement("WaveformEnabled", If(_uiWaveformEnabled, "1", "0")),
            New XElement("LyricsListEnabled", If(_uiLyricsListEnabled, "1", "0")),
            New XElement("AudioOutputDevice", _uiAudioOutputDevice),
            New XElement("AudioOutputConfigured", If(_uiAudioOutputConfigured, "1", "0")),
            New XElement("MidiInputDevice", _uiMidiInputDevice),
            New XElement("MidiInputConfigured", If(_uiMidiInputConfigured, "1", "0")),
            New XElement("MidiOutputDevice", _uiMidiOutputDevice),
            New XElement("MidiOutputConfigured", If(_uiMidiOutputConfigured, "1", "0")),
            New XElement("LyricsAutoPlay", If(_uiLyricsAutoPlay, "1", "0")),
            New XElement("SoundButtonScale", _uiSoundButtonScale.ToString()),
            New XElement("FormX", _uiFormX.ToString()),
            New XElement("FormY", _uiFormY.ToString()),
            New XElement("FormWidth", _uiFormW.ToString()),
            New XElement("FormHeight", _uiFormH.ToString()),
            New XElement("FormMaximized", If(_uiFormMaximized, "1", "0"))
        ))

        Dim existingEq = root.Element("Equalizer")
        If existingEq IsNot Nothing Then existingEq.Remove()
        Dim eqEl As New XElement("Equalizer")
        eqEl.Add(New XElement("Bypassed", If(_uiEqBypassed, "1", "0")))
        eqEl.Add(New XElement("WaveWidth", _uiEqWaveWidth.ToString()))
        ' Band elements are written only for a full 32-entry curve. Otherwise the element holds
        ' just Bypassed and WaveWidth, and a later LoadUiState finds no Band1.
        If _uiEqGains IsNot Nothing AndAlso _uiEqGains.Length = 32 Then
            For b As Integer = 0 To 31
                ' Band names are 1-based (Band1..Band32) while the array is 0-based. Invariant
                ' culture keeps a dot as the decimal separator in every locale, and "0.0#" keeps
                ' one or two decimals, e.g. 2 becomes "2.0" and -3.456 becomes "-3.46".
                eqEl.Add(New XElement("Band" & (b + 1).ToString(),
                    _uiEqGains(b).ToString("0.0#", Globalization.CultureInfo.InvariantCulture)))
            Next
        End If
        root.Add(eqEl)
    End Sub

    ''' <summary>仅写入界面状态，不动音效数据</summary>
    Public Sub SaveUiState(ByVal currentPage As Integer, ByVal currentBankName As String,
                           Optional ByVal checkBox1 As Boolean = False,
                           Optional ByVal checkBox2 As Boolean = False,
                           Optional ByVal volume As Integer = 100,
                           Optional ByVal midiCenterNote As Integer = 60,
                           Optional ByVal mtcFps As Integer = 30,
                           Optional ByVal topMostEnabled As Boolean = False,
                           Optional ByVal spectrumEnabled As Boolean = True,
                           Optional ByVal waveformEnabled As Boolean = True,
                           Optional ByVal lyricsListEnabled As Boolean = True,
                           Optional ByVal audioOutputDevice As String = "",
                           Optional ByVal audioOutputConfigured As Boolean = False,
                           Optional ByVal midiInputDevice As String = "",
                           Optional ByVal midiInputConfigured As Boolean = False,
                           Optional ByVal midiOutputDevice As String = "",
                           Optional ByVal midiOutputConfigured As Boolean = False,
                           Optional ByVal lyricsAutoPlay As Boolean = True,
                           Optional ByVal soundButtonScale As Integer = 1,
                           Optional ByVal formX As Integer = -1,
                           Optional ByVal formY As Integer = -1,
                           Optional ByVal formW As Integer = -1,
                           Optional ByVal formH As Integer = -1,
                           Optional ByVal formMaximized As Boolean = False)
        ' 同时刷新内存缓存（界面状态在 GUI 下会频繁重置，必须同步更新）
        _uiPage = currentPage
        _uiBankName = currentBankName
        _uiCheckBox1 = checkBox1
        _uiCheckBox2 = checkBox2
        ' Values are clamped before caching, e.g. volume 150 becomes 100 and -5 becomes 0, note
        ' 200 becomes 127, and button scale 0 becomes 1.
        _uiVolume = Math.Max(0, Math.Min(100, volume))
        _uiMidiCenterNote = Math.Max(0, Math.Min(127, midiCenterNote))
        _uiMtcFps = NormalizeMtcFps(mtcFps)
        _uiTopMost = topMostEnabled
        _uiSpectrumEnabled = spectrumEnabled
        _uiWaveformEnabled = waveformEnabled
        _uiLyricsListEnabled = lyricsListEnabled
        ' A Nothing device name is cached as an empty string, so the cache never holds Nothing for
        ' these three names.
        _uiAudioOutputDevice = If(audioOutputDevice, "")
        _uiAudioOutputConfigured = audioOutputConfigured
        _uiMidiInputDevice = If(midiInputDevice, "")
        _uiMidiInputConfigured = midiInputConfigured
        _uiMidiOutputDevice = If(midiOutputDevice, "")
        _uiMidiOutputConfigured = midiOutputConfigured
        _uiLyricsAutoPlay = lyricsAutoPlay
        _uiSoundButtonScale = Math.Max(1, Math.Min(5, soundButtonScale))
        ' Window geometry is cached exactly as passed, with no range checks.
        _uiFormX = formX
        _uiFormY = formY
        _uiFormW = formW
        _uiFormH = formH
        _uiFormMaximized = formMaximized

        ' The existing file is reloaded rather than rebuilt, so the Page and Bank data already
        ' saved stays intact and only the interface nodes are replaced. A missing file yields a
        ' new document with an empty SoundBanks root. Load or save failures are ignored, but the
        ' cache above is already updated, so the next successful save still writes these values.
        ' The EQ nodes are rewritten from whatever the EQ cache holds now.
        Try
            Dim dataPath As String = GetDataFilePath()
            Dim xdoc As XDocument
            If File.Exists(dataPath) Then
                xdoc = XDocument.Load(dataPath)
            Else
                xdoc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                    New XElement("SoundBanks"))
            End If

            AppendUiState(xdoc.Root)
            xdoc.Save(dataPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>仅加载界面状态，不读取音效数据</summary>
    Public Sub LoadUiState(ByRef currentPage As Integer, ByRef currentBankName As String,
                         Optional ByRef checkBox1 As Boolean = False,
                         Optional ByRef checkBox2 As Boolean = False,
                         Optional ByRef volume As Integer = 100,
                         Optional ByRef midiCenterNote As Integer = 60,
                         Optional ByRef mtcFps As Integer = 30,
                         Optional ByRef topMostEnabled As Boolean = False,
                         Optional ByRef spectrumEnabled As Boolean = True,
                         Optional ByRef waveformEnabled As Boolean = True,
                         Optional ByRef lyricsListEnabled As Boolean = True,
                         Optional ByRef audioOutputDevice As String = "",
                         Optional ByRef audioOutputConfigured As Boolean = False,
                         Optional ByRef midiInputDevice As String = "",
                         Optional ByRef midiInputConfigured As Boolean = False,
                         Optional ByRef midiOutputDevice As String = "",
                         Optional ByRef midiOutputConfigured As Boolean = False,
                         Optional ByRef lyricsAutoPlay As Boolean = True,
                         Optional ByRef soundButtonScale As Integer = 1,
                         Optional ByRef formX As Integer = -1,
                         Optional ByRef formY As Integer = -1,
                         Optional ByRef formW As Integer = -1,
                         Optional ByRef formH As Integer = -1,
                         Optional ByRef formMaximized As Boolean = False)
        ' 默认值
        currentPage = 0
        ' Outputs are reset to defaults first, so a missing file, a missing element or an
        ' exception part-way through leaves the caller with defaults for whatever was not read.
        currentBankName = ""
        checkBox1 = False
        checkBox2 = False
        volume = 100
        midiCenterNote = 60
        mtcFps = 30
        topMostEnabled = False
        spectrumEnabled = True
        waveformEnabled = True
        lyricsListEnabled = True
        audioOutputDevice = ""
        audioOutputConfigured = False
        midiInputDevice = ""
        midiInputConfigured = False
        midiOutputDevice = ""
        midiOutputConfigured = False
        lyricsAutoPlay = True
        soundButtonScale = 1
        formX = -1
        formY = -1
        formW = -1
        formH = -1
        formMaximized = False

        Dim dataPath As String = GetDataFilePath()
        ' This early return and the one below clear only the EQ gains and bypass flag. Every other
        ' cached field, including the wave width, keeps its previous value.
        If Not File.Exists(dataPath) Then
            ' ✅ 文件不存在：清除 EQ 缓存
            _uiEqGains = Nothing : _uiEqBypassed = False
            Return
        End If

        Try
            Dim xdoc As XDocument = XDocument.Load(dataPath)
            Dim appSettings As XElement = xdoc.Root.Element("AppSettings")
            If appSettings Is Nothing Then
                ' ✅ 旧文件（或新建文件）没有 AppSettings：清除 EQ 缓存
                _uiEqGains = Nothing : _uiEqBypassed = False
                Return
            End If

            Dim el As XElement
            Dim tmp As Integer
            el = appSettings.Element("CurrentPage")
            ' A missing or non-numeric value leaves the default in place. The page number is not
            ' range-checked.
            If el IsNot Nothing AndAlso Integer.TryParse(el.Value, tmp) Then currentPage = tmp
            el = appSettings.Element("CurrentBank")
            If el IsNot Nothing Then currentBankName = el.Value
            el = appSettings.Element("CheckBox1")
            If el IsNot Nothing Then checkBox1 = ParseBool(el.Value)
            el = appSettings.Element("CheckBox2")
            If el IsNot Nothing Then checkBox2 = ParseBool(el.Value)
            el = appSettings.Element("Volume")
            ' These are the same clamps SaveUiState applies, so a hand-edited Volume of 250 is
            ' read as 100.
            If el IsNot Nothing AndAlso Integer.TryParse(el.Value, tmp) Then volume = Math.Max(0, Math.Min(100, tmp))
            el = appSettings.Element("MidiCenterNote")
            If el IsNot Nothing AndAlso Integer.TryParse(el.Value, tmp) Then midiCenterNote = Math.Max(0, Math.Min(127, tmp))
            el = appSettings.Element("MtcFps")
            ' NormalizeMtcFps turns any rate other than 24, 25, 29 or 30 into 30, e.g. 60 becomes
            ' 30.
            If el IsNot Nothing AndAlso Integer.TryParse(el.Value, tmp) Then mtcFps = NormalizeMtcFps(tmp)
            el = appSettings.Element("TopMost")
            If el IsNot Nothing Then topMostEnabled = ParseBool(el.Value)
            el = appSettings.Element("SpectrumEnabled")
            ' These three flags, and LyricsAutoPlay, fall back to True when the text is empty or
            ' not recognised, matching their parameter defaults. The other flags fall back to
            ' False.
            If el IsNot Nothing Then spectrumEnabled = ParseBool(el.Value, True)
            el = appSettings.Element("WaveformEnabled")
            If el IsNot Nothing Then waveformEnabled = ParseBool(el.Value, True)
            el = appSettings.Element("LyricsListEnabled")
            If el IsNot Nothing Then lyricsListEnabled = ParseBool(el.Value, True)
            el = appSettings.Element("AudioOutputDevice")
            If el IsNot Nothing Then audioOutputDevice = el.Value
            el = appSettings.Element("AudioOutputConfigured")
            If el IsNot Nothing Then audioOutputConfigured = ParseBool(el.Value)
            el = appSettings.Element("MidiInputDevice")
            If el IsNot Nothing Then midiInputDevice = el.Value
            el = appSettings.Element("MidiInputConfigured")
            If el IsNot Nothing Then midiInputConfigured = ParseBool(el.Value)
            el = appSettings.Element("MidiOutputDevice")
            If el IsNot Nothing Then midiOutputDevice = el.Value
            el = appSettings.Element("MidiOutputConfigured")
            If el IsNot Nothing Then midiOutputConfigured = ParseBool(el.Value)
            el = appSettings.Element("LyricsAutoPlay")
            If el IsNot Nothing Then lyricsAutoPlay = ParseBool(el.Value, True)
            el = appSettings.Element("SoundButtonScale")
            If el IsNot Nothing AndAlso Integer.TryParse(el.Value, tmp) Then
                soundButtonScale = Math.Max(1, Math.Min(5, tmp))
            End If

            ' ── Equalizer 独立节点 ──
            Dim eqEl As XElement = xdoc.Root.Element("Equalizer")
            ' Equalizer is a sibling of AppSettings under the root, not a child. It is only
            ' consulted when AppSettings exists.
            If eqEl IsNot Nothing Then
                Dim gains(31) As Single
                Dim allFound As Boolean = True
                For b As Integer = 0 To 31
                    ' Bands are read in order, and the loop stops at the first one that is missing
                    ' or fails to parse. Parsing uses invariant culture to match how AppendUiState
                    ' writes the values.
                    Dim bEl As XElement = eqEl.Element("Band" & (b + 1).ToString())
                    Dim fv As Single
                    If bEl Is Nothing OrElse Not Single.TryParse(bEl.Value, Globalization.NumberStyles.Float,
                            Globalization.CultureInfo.InvariantCulture, fv) Then
                        allFound = False : Exit For
                    End If
                    ' Each gain is clamped, e.g. 15.5 becomes 12 and -20 becomes -12.
                    gains(b) = Math.Max(-12.0F, Math.Min(12.0F, fv))
                Next
                ' The curve is applied only if all 32 bands parse. Otherwise the cached gains keep
                ' whatever they held before; Bypassed and WaveWidth are read either way.
                If allFound Then _uiEqGains = gains
                Dim outEl As XElement
                outEl = eqEl.Element("Bypassed") : If outEl IsNot Nothing Then _uiEqBypassed = ParseBool(outEl.Value)
                ' TryParse writes straight into the cached field, and a parsed width is then
                ' clamped to 0..8, e.g. 11 becomes 8.
                outEl = eqEl.Element("WaveWidth") : If outEl IsNot Nothing AndAlso Integer.TryParse(outEl.Value, _uiEqWaveWidth) Then _uiEqWaveWidth = Math.Max(0, Math.Min(8, _uiEqWaveWidth))
            Else
                ' With no Equalizer element, gains and bypass are cleared but the wave width keeps
                ' its cached value.
                _uiEqGains = Nothing : _uiEqBypassed = False
            End If
            ' ✅ 更新内存缓存
            _uiPage = currentPage
            ' The non-EQ cache is refreshed from the already clamped outputs only after every
            ' element above was read. An exception earlier leaves that cache as it was, while the
            ' outputs hold whatever had been parsed so far.
            _uiBankName = currentBankName
            _uiCheckBox1 = checkBox1
            _uiCheckBox2 = checkBox2
            _uiVolume = volume
            _uiMidiCenterNote = midiCenterNote
            _uiMtcFps = mtcFps
            _uiTopMost = topMostEnabled
            _uiSpectrumEnabled = spectrumEnabled
            _uiWaveformEnabled = waveformEnabled
            _uiLyricsListEnabled = lyricsListEnabled
            _uiAudioOutputDevice = audioOutputDevice
            _uiAudioOutputConfigured = audioOutputConfigured
            _uiMidiInputDevice = midiInputDevice
            _uiMidiInputConfigured = midiInputConfigured
            _uiMidiOutputDevice = midiOutputDevice
            _uiMidiOutputConfigured = midiOutputConfigured
            _uiLyricsAutoPlay = lyricsAutoPlay
            _uiSoundButtonScale = soundButtonScale

            ' 窗口位置/大小（可能不存在于旧文件中）
            Dim fxEl As XElement = appSettings.Element("FormX")
            ' Window values are parsed straight into the ByRef outputs and copied to the cache
            ' only when the parse succeeds. A missing element leaves the output at -1 while the
            ' cache keeps its earlier value.
            If fxEl IsNot Nothing AndAlso Integer.TryParse(fxEl.Value, formX) Then _uiFormX = formX
            Dim fyEl As XElement = appSettings.Element("FormY")
            If fyEl IsNot Nothing AndAlso Integer.TryParse(fyEl.Value, formY) Then _uiFormY = formY
            Dim fwEl As XElement = appSettings.Element("FormWidth")
            If fwEl IsNot Nothing AndAlso Integer.TryParse(fwEl.Value, formW) Then _uiFormW = formW
            Dim fhEl As XElement = appSettings.Element("FormHeight")
            If fhEl IsNot Nothing AndAlso Integer.TryParse(fhEl.Value, formH) Then _uiFormH = formH
            Dim fMaxEl As XElement = appSettings.Element("FormMaximized")
            If fMaxEl IsNot Nothing Then _uiFormMaximized = ParseBool(fMaxEl.Value)
            ' Unlike the other window fields, this output is taken from the cache. With no
            ' FormMaximized element, the caller gets the previously cached flag rather than False.
            formMaximized = _uiFormMaximized
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only 24, 25, 29 and 30 pass through, and anything else becomes 30. Both SaveUiState and
    ''' LoadUiState use this, so the cached rate is always one of these four.
    ''' </summary>
    Private Function NormalizeMtcFps(ByVal value As Integer) As Integer
        Select Case value
            Case 24, 25, 29, 30
                Return value
            Case Else
                Return 30
        End Select
    End Function

    ''' <summary>
    ''' Returns a copy of the EQ cache. Gains are cloned so the caller's edits never reach the
    ''' cache, and Gains stays Nothing unless exactly 32 gains are cached.
    ''' </summary>
    Public Function GetEqSettings() As EqPreset
        Dim ep As New EqPreset()
        If _uiEqGains IsNot Nothing AndAlso _uiEqGains.Length = 32 Then ep.Gains = DirectCast(_uiEqGains.Clone(), Single())
        ep.Bypassed = _uiEqBypassed
        ep.WaveWidth = _uiEqWaveWidth
        Return ep
    End Function

    Public Sub SetEqSettings(ByVal gains As Single(), ByVal bypassed As Boolean, ByVal waveWidth As Integer)
        ' An array of any length other than 32 is ignored without a word: gains, bypass and wave
        ' width stay unchanged and nothing is saved. Nothing is accepted and clears the curve.
        If gains IsNot Nothing AndAlso gains.Length <> 32 Then Return
        If gains IsNot Nothing Then
            ' A clone is cached, so later changes to the caller's array don't alter what is cached
            ' and saved.
            _uiEqGains = DirectCast(gains.Clone(), Single())
        Else
            _uiEqGains = Nothing
        End If
        _uiEqBypassed = bypassed
        ' Clamped the same way as the loaded value, e.g. -2 becomes 0 and 10 becomes 8.
        _uiEqWaveWidth = Math.Max(0, Math.Min(8, waveWidth))
        Try
            Dim dataPath As String = GetDataFilePath()
            Dim xdoc As XDocument
            ' This is the same reload-and-replace step as in SaveUiState, so the interface cache
            ' is written too. A failure here is ignored after the cache has already changed.
            If File.Exists(dataPath) Then xdoc = XDocument.Load(dataPath) Else xdoc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing), New XElement("SoundBanks"))
            AppendUiState(xdoc.Root)
            xdoc.Save(dataPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Accepts 1/0, true/false, yes/no and on/off in any case, with surrounding spaces trimmed,
    ''' e.g. " Yes " gives True. Nothing, blank text, or text that Boolean.TryParse also rejects
    ''' gives defaultValue.
    ''' </summary>
    Private Function ParseBool(ByVal value As String, Optional ByVal defaultValue As Boolean = False) As Boolean
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Dim normalized As String = value.Trim()
        If normalized.Length = 0 Then Return defaultValue

        Select Case normalized.ToLowerInvariant()
            Case "1", "true", "yes", "on"
                Return True
            Case "0", "false", "no", "off"
                Return False
            Case Else
                Dim result As Boolean
                If Boolean.TryParse(normalized, result) Then Return result
                Return defaultValue
        End Select
    End Function

    ''' <summary>
    ''' Every load and save method resolves the path here on each call. A path set through
    ''' SetDataFilePath therefore redirects all later reads and writes, and a Nothing or empty one
    ''' falls back to the default file in Application.StartupPath.
    ''' </summary>
    Public Function GetDataFilePath() As String
        If Not String.IsNullOrEmpty(_dataFilePath) Then Return _dataFilePath
        Return Path.Combine(Application.StartupPath, "默认工程.xml")
    End Function

    Public Sub SetDataFilePath(ByVal filePath As String)
        ' Stored as given; passing Nothing or "" brings back the default path.
        _dataFilePath = filePath
    End Sub

    ' ─── 加载为 List(Of SoundBank)（供播放器 GUI 使用）────────────

    Public Function Load() As List(Of SoundBank)
        ' Reads the flat layout, where Bank elements sit directly under the root; banks nested in
        ' Page elements are not seen. Only name, path, duration, hotkey, loop, MIDI channel and
        ' note, and the MIDI and MTC flags are read. Every other SoundItem field keeps the value
        ' its constructor gives it, and a missing file yields an empty list.
        Dim result As New List(Of SoundBank)
        Dim path As String = GetDataFilePath()
        If Not File.Exists(path) Then Return result
        Try
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim root As XElement = xdoc.Root
            If root Is Nothing Then Return result
            For Each bElem As XElement In root.Elements("Bank")
                Dim bank As New SoundBank(GetAttr(bElem, "name", ""))
                For Each iElem As XElement In bElem.Elements("Item")
                    Dim it As New SoundItem()
                    it.Name = GetElem(iElem, "Name", "")
                    it.FilePath = GetElem(iElem, "FilePath", "")
                    ' Duration is assigned even when parsing fails, in which case it becomes 0. It
                    ' is parsed with the current culture, the same culture SavePages uses to
                    ' format it.
                    Dim d As Double : Double.TryParse(GetElem(iElem, "Duration", "0"), d) : it.Duration = d
                    it.Hotkey = GetElem(iElem, "Hotkey", "")
                    Dim bv As Boolean
                    If Boolean.TryParse(GetElem(iElem, "Loop", "False"), bv) Then it.SingleLoop = bv
                    Dim i32 As Integer
                    ' The channel is clamped to 1..16 and the note to -1..127, e.g. channel 20
                    ' becomes 16 and note -5 becomes -1.
                    If Integer.TryParse(GetElem(iElem, "MidiChannel", "1"), i32) Then it.MidiChannel = Math.Max(1, Math.Min(16, i32))
                    If Integer.TryParse(GetElem(iElem, "MidiNote", "-1"), i32) Then it.MidiNote = Math.Max(-1, Math.Min(127, i32))
                    If Boolean.TryParse(GetElem(iElem, "MidiReceiveEnabled", "True"), bv) Then it.MidiReceiveEnabled = bv
                    If Boolean.TryParse(GetElem(iElem, "MidiSendEnabled", "True"), bv) Then it.MidiSendEnabled = bv
                    If Boolean.TryParse(GetElem(iElem, "MtcEnabled", "False"), bv) Then it.MtcEnabled = bv
                    bank.Items.Add(it)
                Next
                result.Add(bank)
            Next
        Catch ex As Exception
            ' 文件损坏
        End Try
        ' On a parse error, the banks finished before it are returned and the bank being read is
        ' dropped.
        Return result
    End Function

    ''' <summary>将 List(Of SoundBank) 按页分组（共 4 页，超出部分归入最后一页）</summary>
    Public Function SplitIntoPages(ByVal flatBanks As List(Of SoundBank), ByVal pageSize As Integer) As List(Of List(Of SoundBank))
        ' Always returns exactly four pages, even for Nothing or an empty list, so callers can
        ' index pages 0..3.
        Dim pages As New List(Of List(Of SoundBank))
        For i As Integer = 0 To 3
            pages.Add(New List(Of SoundBank))
        Next
        If flatBanks Is Nothing Then Return pages
        For i As Integer = 0 To flatBanks.Count - 1
            ' Bank i goes to page i \ pageSize, capped at 3, so everything past the fourth page
            ' lands on the last one. For example, with pageSize 8 and 40 banks, banks 0–7 fill
            ' page 0 and banks 24–39 all go to page 3. A pageSize of 0 or less is treated as 1.
            Dim targetPage As Integer = Math.Min(3, i \ Math.Max(1, pageSize))
            pages(targetPage).Add(flatBanks(i))
        Next
        Return pages
    End Function

    Public Sub SavePages(ByVal pages As List(Of List(Of SoundBank)))
        Try
            ' The whole file is rewritten from pages, and each page becomes a Page element in list
            ' order. Empty pages are still written, so page positions survive a reload. If the file
            ' cannot be written, or pages is Nothing, a message says so and nothing is written.
            Dim xdoc As New XDocument(
                New XDeclaration("1.0", "utf-8", Nothing),
                New XElement("SoundBanks",
                    From page In pages
                    Select New XElement("Page",
                        From bank In page
                        Select New XElement("Bank",
                            New XAttribute("name", bank.Name),
                            From it In bank.Items
                            Select New XElement("Item",
                                New XElement("Name", it.Name),
                                New XElement("FilePath", it.FilePath),
                                New XElement("Duration", it.Duration.ToString("F2")),
                                New XElement("Hotkey", it.Hotkey),
                                New XElement("GridX", it.GridX.ToString()),
                                New XElement("GridY", it.GridY.ToString()),
                                New XElement("HasPlayed", it.HasPlayed.ToString()),
                                New XElement("StartFrac", it.StartFrac.ToString("F6")),
                                New XElement("EndFrac", it.EndFrac.ToString("F6")),
                                New XElement("LyricsFile", it.LyricsFile),
                                New XElement("Loop", it.SingleLoop.ToString()),
                                New XElement("PitchSemitones", it.PitchSemitones.ToString()),
                                New XElement("SpeedRatio", it.SpeedRatio.ToString("F1")),
                                New XElement("MidiChannel", it.MidiChannel.ToString()),
                                New XElement("MidiNote", it.MidiNote.ToString()),
                                New XElement("MidiVelocity", it.MidiVelocity.ToString()),
                                New XElement("MidiReceiveEnabled", it.MidiReceiveEnabled.ToString()),
                                New XElement("MidiSendEnabled", it.MidiSendEnabled.ToString()),
                                New XElement("MtcEnabled", it.MtcEnabled.ToString()),
                                New XElement("ScheduleTimeText", it.ScheduleTimeText),
                                New XElement("ScheduleRestore", it.ScheduleRestore.ToString())
                            )
                        )
                    )
                )
            )
            ' The document is new, so AppendUiState only appends the cached interface and EQ state
            ' after the pages. The saved file therefore carries the latest cache, not whatever was
            ' on disk.
            AppendUiState(xdoc.Root)
            ' Numbers above are formatted with the current culture, and BuildBank parses them with
            ' the current culture as well.
            xdoc.Save(GetDataFilePath())
        Catch ex As Exception
            MessageBox.Show("无法保存工程文件：" & ex.Message, "保存工程", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Function LoadPages(ByVal pageSize As Integer) As List(Of List(Of SoundBank))
        ' Four empty pages are prepared up front, so every return path, including a missing file
        ' or an error, yields four lists.
        Dim pages As New List(Of List(Of SoundBank))
        For i As Integer = 0 To 3
            pages.Add(New List(Of SoundBank))
        Next
        Dim path As String = GetDataFilePath()
        If Not File.Exists(path) Then Return pages
        Try
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim root As XElement = xdoc.Root
            If root Is Nothing Then Return pages
            ' A file with any Page element is read in the paged layout. Otherwise it is treated as
            ' the flat layout and split by pageSize, so pageSize only matters in that case.
            If root.Elements("Page").Any() Then
                Dim pageIdx As Integer = 0
                For Each pElem As XElement In root.Elements("Page")
                    ' Page elements after the fourth are ignored, and banks keep their document
                    ' order within each page.
                    If pageIdx > 3 Then Exit For
                    For Each bElem As XElement In pElem.Elements("Bank")
                        pages(pageIdx).Add(BuildBank(bElem))
                    Next
                    pageIdx += 1
                Next
            Else
                Return SplitIntoPages(Load(), pageSize)
            End If
        Catch ex As Exception
            ' A parse error returns the pages as filled up to that point.
            Return pages
        End Try
        Return pages
    End Function

    ''' <summary>
    ''' Builds one SoundBank from a Bank element, reading every field SavePages writes. Numeric and
    ''' Boolean fields are assigned only when their text parses, so a missing element gets the
    ''' default string shown, which parses, while unparseable text leaves the SoundItem's own
    ''' initial value. Duration is the exception and becomes 0.
    ''' </summary>
    Private Function BuildBank(ByVal bElem As XElement) As SoundBank
        Dim bank As New SoundBank(GetAttr(bElem, "name", ""))
        For Each iElem As XElement In bElem.Elements("Item")
            Dim it As New SoundItem()
            it.Name = GetElem(iElem, "Name", "")
            it.FilePath = GetElem(iElem, "FilePath", "")
            Dim d As Double : Double.TryParse(GetElem(iElem, "Duration", "0"), d) : it.Duration = d
            it.Hotkey = GetElem(iElem, "Hotkey", "")
            Dim i As Integer : If Integer.TryParse(GetElem(iElem, "GridX", "-1"), i) Then it.GridX = i
            Dim m As Integer : If Integer.TryParse(GetElem(iElem, "GridY", "-1"), m) Then it.GridY = m
            Dim b2 As Boolean : If Boolean.TryParse(GetElem(iElem, "HasPlayed", "False"), b2) Then it.HasPlayed = b2
            Dim s As Double : If Double.TryParse(GetElem(iElem, "StartFrac", "0"), s) Then it.StartFrac = s
            Dim e As Double : If Double.TryParse(GetElem(iElem, "EndFrac", "1"), e) Then it.EndFrac = e
            it.LyricsFile = GetElem(iElem, "LyricsFile", "")
            Dim bv As Boolean
            If Boolean.TryParse(GetElem(iElem, "Loop", "False"), bv) Then it.SingleLoop = bv
            ' Pitch is clamped to -12..12, speed to 0.1..3.0 and velocity to 1..127, e.g.
            ' SpeedRatio 5 becomes 3.0 and PitchSemitones -15 becomes -12.
            Dim p As Integer : If Integer.TryParse(GetElem(iElem, "PitchSemitones", "0"), p) Then it.PitchSemitones = Math.Max(-12, Math.Min(12, p))
            Dim sp As Double : If Double.TryParse(GetElem(iElem, "SpeedRatio", "1.0"), sp) Then it.SpeedRatio = Math.Max(0.1, Math.Min(3.0, sp))
            Dim ch As Integer : If Integer.TryParse(GetElem(iElem, "MidiChannel", "1"), ch) Then it.MidiChannel = Math.Max(1, Math.Min(16, ch))
            Dim note As Integer : If Integer.TryParse(GetElem(iElem, "MidiNote", "-1"), note) Then it.MidiNote = Math.Max(-1, Math.Min(127, note))
            Dim velocity As Integer : If Integer.TryParse(GetElem(iElem, "MidiVelocity", "127"), velocity) Then it.MidiVelocity = Math.Max(1, Math.Min(127, velocity))
            Dim bv2 As Boolean : If Boolean.TryParse(GetElem(iElem, "MidiReceiveEnabled", "True"), bv2) Then it.MidiReceiveEnabled = bv2
            If Boolean.TryParse(GetElem(iElem, "MidiSendEnabled", "True"), bv2) Then it.MidiSendEnabled = bv2
            If Boolean.TryParse(GetElem(iElem, "MtcEnabled", "False"), bv2) Then it.MtcEnabled = bv2
            it.ScheduleTimeText = GetElem(iElem, "ScheduleTimeText", "")
            If Boolean.TryParse(GetElem(iElem, "ScheduleRestore", "False"), bv2) Then it.ScheduleRestore = bv2
            bank.Items.Add(it)
        Next
        Return bank
    End Function

    ''' <summary>
    ''' def is returned only when the attribute is absent; an attribute that is present but empty
    ''' gives "".
    ''' </summary>
    Private Function GetAttr(ByVal e As XElement, ByVal name As String, ByVal def As String) As String
        Dim a As XAttribute = e.Attribute(name) : If a Is Nothing Then Return def Else Return a.Value
    End Function

    Private Function GetElem(ByVal parent As XElement, ByVal name As String, ByVal def As String) As String
        ' def is returned only when the element is absent. An empty element gives "", which then
        ' fails the numeric and Boolean parses in BuildBank and Load, leaving those fields
        ' unassigned.
        Dim el As XElement = parent.Element(name) : If el Is Nothing Then Return def Else Return el.Value
    End Function

End Module
