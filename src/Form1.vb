' Holds the state of the main soundboard window: sound banks grouped into pages, maps linking
' buttons to sound items and to active players, loop and seek flags, MIDI and audio device
' selections, and the bookkeeping for dragging and box-selecting buttons. Layout constants fix the
' button grid. The audio filter string also yields a shared set that decides which file extensions
' count as audio. Field initializers run before the constructor body, so fonts, collections and
' the marquee timer already exist when the designer controls are built.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Threading
Imports NAudio.Midi
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports rubberband


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ReadOnly zcpath As String = "SoftWare\ledsys"
    Dim hdsnzcm As String

    ''' <summary>
    ''' Two levels of lists: each inner list holds the banks of one page.
    ''' </summary>
    Private _pages As New List(Of List(Of SoundBank))
    Private _currentBank As SoundBank = Nothing

    Private _playbackBank As SoundBank = Nothing
    Private _currentPage As Integer = 0
    Private _restoringUiState As Boolean = True

    Private _activePlayers As New List(Of PlayerInfo)
    Private _playerButtonMap As New Dictionary(Of PlayerInfo, Button)
    Private _spectrumDelayMs As Integer = 100


    Private _isDragMode As Boolean = False
    ''' <summary>
    ''' Built from the second segment of AUDIO_FILTER. For example, "*.mp3;*.wav;…" splits on ";"
    ''' into "*.mp3", and TrimStart then lowercasing gives ".mp3". The set compares
    ''' case-insensitively, so ".MP3" also matches. Reordering the filter pairs changes which
    ''' segment lands at index 1.
    ''' </summary>
    Private Shared ReadOnly _audioExtensions As New HashSet(Of String)(
        $"{AUDIO_FILTER.Split("|"c)(1)}".Split(";"c).Select(Function(s) s.TrimStart("*"c).ToLowerInvariant()),
        StringComparer.OrdinalIgnoreCase)

    Private Const LEGACY_PAGE_SIZE As Integer = 5

    Private _soundButtonMap As New Dictionary(Of Button, SoundItem)
    Private _fileExistsTimer As System.Windows.Forms.Timer = Nothing
    Private _isRefreshingFileExists As Boolean = False
    ''' <summary>
    ''' Millisecond interval for the file-existence timer, which starts as Nothing, unlike the
    ''' marquee timer.
    ''' </summary>
    Private Const FILE_EXISTS_TIMER_INTERVAL_MS As Integer = 3000

    Private _canvas As Panel
    Private _vScroll As VScrollBar

#Region "MIDI"
    Private _isUserStopping As Boolean = False


    Private _outputDeviceCount As Integer = 0
    Private _currentOutputDeviceId As Integer = -1
    Private _outputDeviceName As String = ""
    Private _audioDeviceConfigured As Boolean = False
    Private _lyricsAutoPlayEnabled As Boolean = False

    Private _midiIn As MidiIn = Nothing
    Private _midiOut As MidiOut = Nothing
    Private _midiInputDeviceId As Integer = -1
    Private _midiOutputDeviceId As Integer = -1
    Private _midiInputDeviceName As String = ""
    Private _midiOutputDeviceName As String = ""
    Private _midiInputConfigured As Boolean = False
    Private _midiOutputConfigured As Boolean = False
    ''' <summary>
    ''' These counts start at -1, which no real device count (0 or more) can equal, so the first
    ''' count read always differs from the stored one.
    ''' </summary>
    Private _midiKnownInputCount As Integer = -1
    Private _midiKnownOutputCount As Integer = -1
    Private _midiDeviceTimer As System.Windows.Forms.Timer = Nothing
    Private _midiLearnCallback As System.Action(Of Integer, Integer, Integer) = Nothing
    Private Const MIDI_DEVICE_TIMER_INTERVAL_MS As Integer = 2000
    ''' <summary>
    ''' In MIDI numbering, note 60 is middle C.
    ''' </summary>
    Private _midiCenterNote As Integer = 60

    ''' <summary>
    ''' Frames per second for MIDI time code; 30 is one of the standard MTC rates.
    ''' </summary>
    Private _mtcFps As Integer = 30
#End Region

    Private _topMostEnabled As Boolean = False
    Private _spectrumEnabled As Boolean = True
    Private _waveformEnabled As Boolean = True
    Private _lyricsListEnabled As Boolean = True
    Private _loopOne As Boolean = False
    Private _loopAll As Boolean = False
    Private _continuousPlay As Boolean = False

    Private _currentItem As SoundItem = Nothing
    Private _previousItem As SoundItem = Nothing
    Private _scheduleResumeItem As SoundItem = Nothing
    ''' <summary>
    ''' -1 cannot be a position in seconds, so it stands for no stored position;
    ''' _seekPendingPosition starts the same way.
    ''' </summary>
    Private _scheduleResumePosSec As Double = -1
    ''' <summary>
    ''' Keyed by sound item, so each item holds at most one date, and adding the same item again
    ''' means replacing its entry.
    ''' </summary>
    Private ReadOnly ScheduleMap As New Dictionary(Of SoundItem, Date)

    ''' <summary>
    ''' The fonts are named by family; if a family is not installed, GDI+ substitutes a default font
    ''' rather than failing.
    ''' </summary>
    Private _nameFont As New System.Drawing.Font("微软雅黑", 12, FontStyle.Bold, GraphicsUnit.Point)
    Private _durFont As New System.Drawing.Font("Consolas", 14, FontStyle.Bold, GraphicsUnit.Point)
    Private _lyricFont As New System.Drawing.Font("微软雅黑", 8.5F, FontStyle.Regular, GraphicsUnit.Point)

    Private _marqueeTimer As New System.Windows.Forms.Timer()
    Private _marqueeBtn As Button = Nothing
    Private _marqueeOffset As Single = 0
    Private _marqueeTextW As Integer = 0

    Private _kbSelectedBtn As Button = Nothing

    ''' <summary>
    ''' -1 matches the ListBox convention for "no item", so no hover is recorded at start.
    ''' </summary>
    Private _listHoverIndex As Integer = -1
    Private _listMarqueeOverlay As ListMarqueeOverlayControl = Nothing

    Private _dragSourceBtn As Button = Nothing
    Private _dragTargetBtn As Button = Nothing
    Private _dragTargetButtons As New HashSet(Of Button)
    Private _dragSourceButtons As New HashSet(Of Button)
    Private _dragInvalidButtons As New HashSet(Of Button)
    Private _dragSourceColor As Color = ThemeColors.DragSource
    Private _dragTargetColor As Color = ThemeColors.DragTarget
    Private _dragOriginalColor As New Dictionary(Of Button, Color)
    Private _dragSourceLocation As Point = Point.Empty
    Private _dragActive As Boolean = False
    Private _dragMouseDown As Boolean = False
    Private _dragStartScreen As Point = Point.Empty
    Private _dragOffset As Point = Point.Empty
    Private _selectedSoundItems As New HashSet(Of SoundItem)
    Private _selectionBoxActive As Boolean = False
    Private _selectionStart As Point = Point.Empty
    Private _selectionCurrent As Point = Point.Empty
    Private _dragSelectionPositions As New Dictionary(Of SoundItem, Point)
    Private _dragSelectionItems As New List(Of SoundItem)
    Private _dragSelectionButtonLocations As New Dictionary(Of Button, Point)

    ''' <summary>
    ''' Win32 device-notification values: WM_DEVICECHANGE is the window message.
    ''' DBT_DEVNODES_CHANGED, DBT_DEVICEARRIVAL and DBT_DEVICEREMOVECOMPLETE are its event codes in
    ''' wParam. DBT_DEVTYP_DEVICEINTERFACE is the device type found in the broadcast header.
    ''' </summary>
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVNODES_CHANGED As Integer = 7
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private ReadOnly GUID_DEVINTERFACE_VOLUME As New Guid("53F5630D-B6BF-11D0-94F2-00A0C91EFB8B")
    Private _lastDeviceChangeTick As Long = 0
    Private Const DEVICE_REFRESH_DEBOUNCE_MS As Integer = 500

    ''' <summary>
    ''' Grid geometry in pixels: CELL_W is 156 + 4 = 160, so horizontal spacing is the button plus
    ''' BTN_PAD. CELL_H is a fixed 94, which is 8 more than BTN_H rather than BTN_H + BTN_PAD (90).
    ''' </summary>
    Private Const BTN_W As Integer = 156
    Private Const BTN_H As Integer = 86
    Private Const BTN_PAD As Integer = 4
    Private Const CELL_W As Integer = BTN_W + BTN_PAD
    Private Const CELL_H As Integer = 94
    Private _soundButtonScale As Integer = 1

    ''' <summary>
    ''' Uses the standard dialog filter format of alternating description|pattern pairs. There are
    ''' two pairs here, and index 1 after splitting on "|" is the audio pattern list read by
    ''' _audioExtensions.
    ''' </summary>
    Private Const AUDIO_FILTER As String = "音频文件 (*.mp3;*.wav;*.wma;*.aac;*.m4a;*.flac;*.ogg;*.aiff;*.mid;*.mp4;*.opus)|*.mp3;*.wav;*.wma;*.aac;*.m4a;*.flac;*.ogg;*.aiff;*.mid;*.mp4;*.opus|所有文件 (*.*)|*.*"

    ''' <summary>
    ''' AppSettings returns Nothing for a missing key, and If(a, b) then falls back to the built-in
    ''' address; a key that is present is used as written.
    ''' </summary>
    Private Shared ReadOnly PayApiBase As String = If(Configuration.ConfigurationManager.AppSettings("PayApiBase"), "https://payments.example/pay_api.php")

    ''' <summary>
    ''' A .NET tick is 100 ns, so 10,000,000 ticks is one second.
    ''' </summary>
    Private Const FILE_EXISTS_CHECK_INTERVAL_TICKS As Long = 10000000

    Private _waveformGen As Integer = 0

    Private _playRequestGen As Integer = 0

    Private _currentLyrics As New List(Of LyricsLine)

#Region "pbsmeter"
    Private _lastLeft As Single = 0.0F
    Private _lastRight As Single = 0.0F
#End Region

    Private _listBox2UserClick As Boolean = False

    Private _listBox2SuppressCenter As Boolean = False
    Private _suppressedCenterIndex As Integer = -1

    Private _lastCenteredIndex As Integer = -1
    Private _seekWasPlaying As Boolean = False
    Private _isSeeking As Boolean = False
    Private _seekPendingPosition As Double = -1

#Region "top menu"

    Private _panelRightClickPoint As Point = New Point(-1, -1)

#End Region

    Private _dragFloating As Boolean = False

    Private _searchForm As Search = Nothing

    ''' <summary>
    ''' InitializeComponent creates and places the designer controls. Because fields such as
    ''' _nameFont are initialized before this body runs, those fields can be used during layout.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "SetDoubleBuffered"
    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it is reached by reflection with
    ''' Instance|NonPublic binding. Being Shared, the helper works on any control without
    ''' subclassing. If the property is not found, nothing changes. Any exception is swallowed,
    ''' leaving the control single-buffered.
    ''' </summary>
    Private Shared Sub SetDoubleBuffered(ctrl As Control)
        Try
            Dim info = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If info IsNot Nothing Then info.SetValue(ctrl, True)
        Catch
        End Try
    End Sub
#End Region

    'Windows Form 设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents fields attach any Handles-clause handlers as soon as each field is assigned,
    ''' which happens inside InitializeComponent.
    ''' </summary>
    Friend WithEvents Button9 As Button
    Friend WithEvents 删除快捷键ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 单曲循环ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 取消单曲循环ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents 变调ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents TitleBarMenu As ContextMenuStrip
    Friend WithEvents 载入工程ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 工程另存为ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 关于ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 变速设置ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Button18 As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents 按钮有效性检测ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 打开工程目录ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MIDI设置ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents Label4 As Label
    Friend WithEvents Button7 As Button
    Friend WithEvents Panel3 As LyricsControl
    Friend WithEvents Button11 As Button
    Friend WithEvents Button14 As Button
    Friend WithEvents Button15 As Button
    Friend WithEvents Button16 As Button
    Friend WithEvents Button17 As Button
    Friend WithEvents Button12 As Button
    Friend WithEvents 定时播放ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 重置按钮位置ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 添加文件夹ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator

End Class
