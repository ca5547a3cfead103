Imports System.IO

''' <summary>
''' One cue on the board. StartFrac and EndFrac are fractions of Duration: with Duration 200,
''' StartFrac 0.25 and EndFrac 0.75 mark 50 s to 150 s.
''' </summary>
Public Class SoundItem

    ''' <summary>
    ''' 顯示名稱（預設使用檔名；可調整為更貼近現場用途的短名稱）
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' 音效檔案之實際路徑
    ''' </summary>
    Public Property FilePath As String

    ''' <summary>
    ''' 音效長度（秒）
    ''' </summary>
    Public Property Duration As Double

    ''' <summary>
    ''' 熱鍵，例如 "Ctrl+A"；若為空字串代表尚未指定熱鍵
    ''' </summary>
    Public Property Hotkey As String

    ''' <summary>
    ''' 在 SoundBank Grid 中的欄位索引（0-based）；-1 代表尚未擺放
    ''' </summary>
    Public Property GridX As Integer = -1

    ''' <summary>
    ''' 在 SoundBank Grid 中的列索引（0-based）；-1 代表尚未擺放
    ''' </summary>
    Public Property GridY As Integer = -1

    ''' <summary>
    ''' 執行期狀態：是否曾經播放過
    ''' </summary>
    Public Property HasPlayed As Boolean = False

    ''' <summary>
    ''' 播放起始百分比（0.0 ~ 1.0，0.0 代表從頭）
    ''' </summary>
    Public Property StartFrac As Double = 0

    ''' <summary>
    ''' 播放結束百分比（0.0 ~ 1.0，1.0 代表播放到最後）
    ''' </summary>
    Public Property EndFrac As Double = 1

    ''' <summary>
    ''' 關聯的歌詞檔路徑（LRC，可為空字串）
    ''' </summary>
    Public Property LyricsFile As String = ""

    ''' <summary>
    ''' 播放 / 預載入時，若偵測到音效檔不存在或無法讀取，標記為 True 供 UI 顯示黃燈
    ''' 此狀態不序列化（僅執行期狀態）
    ''' </summary>
    Public Property HasAudioFileError As Boolean = False

    ''' <summary>
    ''' 載入 LRC 時，若偵測到歌詞檔不存在，標記為 True；有時間行時標記為 False
    ''' 此狀態不序列化（僅執行期狀態）
    ''' </summary>
    Public Property HasLyricsFileError As Boolean = False

    ''' <summary>
    ''' 執行期快取：上次（同一執行期間）檢查音訊檔的 Ticks UTC，用於計時器故障偵測
    ''' </summary>
    Friend FileExistsCheckedAt As Long = CLng(0)

    ''' <summary>
    ''' 執行期快取：音訊檔是否存在（計時器故障偵測時參考）
    ''' </summary>
    Friend CachedAudioExists As Boolean = True

    ''' <summary>
    ''' 執行期快取：歌詞檔是否存在（計時器故障偵測時參考）
    ''' </summary>
    Friend CachedLyricsExists As Boolean = True

    ''' <summary>單曲循環：開啟時，播完整段後直接重新開始</summary>
    Public Property SingleLoop As Boolean = False

    ''' <summary>音高移調（半音數）；0 = 不移調</summary>
    Public Property PitchSemitones As Integer = 0

    ''' <summary>播放速度倍率（1.2 = 1.2倍速）</summary>
    Public Property SpeedRatio As Double = 1.0

    ''' <summary>此項目的 MIDI 通道（1-16）</summary>
    Public Property MidiChannel As Integer = 1

    ''' <summary>
    ''' 127 is the highest MIDI velocity; MidiNote -1 lies outside the 0–127 note range.
    ''' </summary>
    Public Property MidiNote As Integer = -1
    Public Property MidiVelocity As Integer = 127
    Public Property MidiReceiveEnabled As Boolean = True
    Public Property MidiSendEnabled As Boolean = True
    Public Property MtcEnabled As Boolean = False

    ''' <summary>
    ''' 關聯的雲端 Page 完整 URL（空字串代表無關聯）
    ''' </summary>
    Public Property RemoteUrl As String = ""

    ''' <summary>音效項目對應的雲端 Page ID（0 代表無）</summary>
    Public Property RemoteId As Long = 0

    ''' <summary>音效項目對應的雲端 Page key（由 API 回傳；空字串代表無）</summary>
    Public Property RemoteKey As String = ""

    ''' <summary>音效項目雲端 Page 的名稱（由 API 回傳；空字串代表無）</summary>
    Public Property RemotePageName As String = ""

    ''' <summary>音效項目雲端 Page 所屬 Collection 名稱（由 API 回傳；空字串代表無）</summary>
    Public Property RemoteCollectionName As String = ""

    ''' <summary>歌詞關聯之雲端 Item key（空字串代表無）</summary>
    Public Property LyricsRemoteKey As String = ""

    ''' <summary>歌詞關聯之雲端 Item URL（空字串代表無）</summary>
    Public Property LyricsRemoteUrl As String = ""

    ''' <summary>音訊檔案大小（byte）</summary>
    Public Property FileSize As Long = 0

    ''' <summary>波形峰值資料快取；每格一個 float（0.0~1.0，已標準化）；Nothing 代表尚未計算</summary>
    Public Property WaveformPeaks As Single() = Nothing

    ''' <summary>
    ''' Repeats the property initializers, so keep both constructors in step with them when a
    ''' default changes. Fields not set here keep their initializer values.
    ''' </summary>
    Sub New()
        Me.Name = ""
        Me.FilePath = ""
        Me.Duration = 0
        Me.Hotkey = ""
        Me.GridX = -1
        Me.GridY = -1
        Me.HasPlayed = False
        Me.StartFrac = 0
        Me.EndFrac = 1
        Me.LyricsFile = ""
        Me.SingleLoop = False
    End Sub

    ''' <summary>
    ''' Hotkey defaults to an empty string, which means no hotkey is assigned.
    ''' </summary>
    Sub New(name As String, filePath As String, duration As Double, Optional hotkey As String = "")
        Me.Name = name
        Me.FilePath = filePath
        Me.Duration = duration
        Me.Hotkey = hotkey
        Me.GridX = -1
        Me.GridY = -1
        Me.HasPlayed = False
        Me.StartFrac = 0
        Me.EndFrac = 1
        Me.LyricsFile = ""
        Me.SingleLoop = False
    End Sub

    ''' <summary>
    ''' 取得顯示用名稱；若 Name 為空則退回使用檔名
    ''' </summary>
    Public Function DisplayName() As String
        ' Nothing and "" both count as no name; a name of only spaces is shown as is.
        If String.IsNullOrEmpty(Me.Name) Then
            If String.IsNullOrEmpty(Me.FilePath) Then
                Return "(空)"
            End If
            ' A path such as "C:\a\Intro.wav" shows as "Intro".
            Return IO.Path.GetFileNameWithoutExtension(Me.FilePath)
        Else
            Return Me.Name
        End If
    End Function

    ''' <summary>
    ''' 取得易讀的長度文字（例如 "03:25"）
    ''' </summary>
    Public Function DurationText() As String
        ' Zero or negative length means unknown and shows a placeholder instead of "00:00".
        If Me.Duration <= 0 Then Return "--:--"

        Dim ts As TimeSpan = TimeSpan.FromSeconds(Me.Duration)
        ' hh is only the hour component, so days are dropped: 3725 s shows "01:02:05", but
        ' 90000 s shows "01:00:00". Fractional seconds are truncated, so 59.9 s shows "00:59".
        If ts.TotalHours >= 1 Then
            Return $"{ts:hh\:mm\:ss}"
        Else
            Return $"{ts:mm\:ss}"
        End If
    End Function

End Class
