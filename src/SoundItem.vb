''' <summary>
''' Holds one playlist entry: its audio file and duration, hotkey, grid position, play range, loop,
''' pitch and speed settings, lyrics file, MIDI bindings, schedule text and cached waveform peaks.
''' It also carries runtime-only flags and a cache for whether the audio and lyrics files exist.
''' Both constructors set the same base defaults. DisplayName and DurationText derive the menu name
''' and the time text from Name, FilePath and Duration.
''' </summary>
Public Class SoundItem
    ' ---------- 播放列表属性 ----------
    Public Property Name As String
    Public Property FilePath As String
    Public Property Duration As Double
    Public Property Hotkey As String
    ''' <summary>
    ''' Both grid coordinates default to -1, and both constructors set them back to -1.
    ''' </summary>
    Public Property GridX As Integer = -1
    Public Property GridY As Integer = -1
    Public Property HasPlayed As Boolean = False
    ''' <summary>
    ''' The range defaults to the whole span, 0.0 to 1.0; both constructors reset it to this.
    ''' </summary>
    Public Property StartFrac As Double = 0.0
    Public Property EndFrac As Double = 1.0

    '  歌词的INI 歌词数据
    Public Property LyricsFile As String = ""

    ' 音源文件丢失标识（运行时，不持久化）
    Public Property HasAudioFileError As Boolean = False
    Public Property HasLyricsFileError As Boolean = False
    ''' <summary>
    ''' Zero until a check records a time. Until then, both cached results say the files exist, so
    ''' nothing is reported missing before the first check.
    ''' </summary>
    Friend FileExistsCheckedAt As Long = 0        ' 上次实际检查文件是否存在的时间戳
    Friend CachedAudioExists As Boolean = True    ' 上次音源文件检查结果
    Friend CachedLyricsExists As Boolean = True   ' 上次歌词文件检查结果

    Public Property SingleLoop As Boolean = False

    ' 变调(半音)
    Public Property PitchSemitones As Integer = 0
    ' 变速(默认x1.0)
    Public Property SpeedRatio As Double = 1.00

    ' ---------- MIDI 相关属性（跟随项目存储） ----------
    Public Property MidiChannel As Integer = 1        ' 1-16
    Public Property MidiNote As Integer = -1          ' -1=不绑定
    Public Property MidiVelocity As Integer = 127     ' 0-127
    Public Property MidiReceiveEnabled As Boolean = True   ' MIDI接收是否启用
    Public Property MidiSendEnabled As Boolean = True      ' MIDI发送是否启用
    Public Property MtcEnabled As Boolean = False          ' MTC 发送开关

    ' ---------- 排程参数 ----------
    Public Property ScheduleTimeText As String = ""

    Public Property ScheduleRestore As Boolean = False


    ' ---------- 波形峰值缓存 ----------
    Public Property WaveformPeaks As Single()

    ' 无参构造（Grid 空行用）
    Public Sub New()
        ' These assignments repeat the property initializers. Properties not listed here, such as
        ' the MIDI, pitch and speed settings, keep their initializer defaults.
        Me.Name = ""
        Me.FilePath = ""
        Me.Duration = 0.0
        Me.Hotkey = ""
        Me.GridX = -1
        Me.GridY = -1
        Me.HasPlayed = False
        Me.StartFrac = 0.0
        Me.EndFrac = 1.0
        Me.LyricsFile = ""
        Me.SingleLoop = False
    End Sub

    ''' <summary>
    ''' Property initializers run before this body, so only the listed values are overwritten; the
    ''' hotkey is empty when it is omitted.
    ''' </summary>
    Public Sub New(name As String, filePath As String, duration As Double, Optional hotkey As String = "")
        Me.Name = name
        Me.FilePath = filePath
        Me.Duration = duration
        Me.Hotkey = hotkey
        Me.GridX = -1
        Me.GridY = -1
        Me.HasPlayed = False
        Me.StartFrac = 0.0
        Me.EndFrac = 1.0
        Me.LyricsFile = ""
        Me.SingleLoop = False
    End Sub

    ' 返回用于菜单显示的名称
    Public Function DisplayName() As String
        ' The fallback order is Name, then the file name without its extension ("song.mp3" gives
        ' "song"), then "(空)" when both are empty.
        If String.IsNullOrEmpty(Name) Then
            If String.IsNullOrEmpty(FilePath) Then Return "(空)"
            Return IO.Path.GetFileNameWithoutExtension(FilePath)
        End If
        Return Name
    End Function

    ' 返回格式化的时长文本（HH:mm:ss 或 mm:ss）
    Public Function DurationText() As String
        ' Zero or negative durations, including the parameterless constructor's 0.0, show as
        ' "--:--".
        If Duration <= 0 Then Return "--:--"
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Duration)
        ' For example, 3725 seconds gives "01:02:05", while 185 seconds gives "03:05".
        If ts.TotalHours >= 1 Then
            Return String.Format("{0:hh\:mm\:ss}", ts)
        Else
            Return String.Format("{0:mm\:ss}", ts)
        End If
    End Function

End Class
