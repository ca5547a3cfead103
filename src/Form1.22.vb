' Declares fields and constants for the player form, grouped in regions: grid layout sizes, the
' set of importable audio extensions, state for online music, and settings plus reconnect state
' for an MQTT subscription. Most regions are empty markers. The audio extension set is built once
' from the file-dialog filter string, so both stay in step.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports NAudio.Midi
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "常量"
#End Region

#Region "多页音频库"
#End Region

#Region "按钮映射"
#End Region

#Region "定时检测文件是否存在更新"
#End Region

#Region "自定义可视化控件ButtonCanvas"
#End Region

#Region "AinOut音频输出"
#End Region

#Region "动态设置频谱延迟，使频谱和音量峰值表匹配"
#End Region

#Region "拖动按钮变色"
#End Region

#Region "绑定空格播放快捷键"
#End Region

#Region "音频设备管理"
#End Region

#Region "MIDI设备管理"
#End Region

#Region "窗体置顶"
#End Region

#Region "显示频谱"
#End Region

#Region "显示波形"
#End Region

#Region "显示歌词列表"
#End Region

#Region "循环方式"
#End Region

#Region "播放时按钮文字滚动及停止播放后立即恢复"
#End Region

#Region "跨页排版选中按钮"
#End Region

#Region "listbox2悬停滚动文字"
#End Region

#Region "拖动排版"
    ' 拖曳源/目标按钮，用于按钮换色排版提示。
    ' 拖曳悬停同色目标集合，用于 Ctrl 复制或 Alt 替换时显示多个目标颜色。
    ' 拖曳源同色集合，用于 Shift+拖动时同时着色多个源按钮。
    ' 不合法拖曳目标，用于 Alt+拖动源按钮未命中目标时按非法色提示。
    ' 拖曳着色前的原始背景色，拖动结束时恢复按钮外观。
#End Region

#Region "ctrl多选拖动排版"
#End Region

#Region "固定偏移录制"
#End Region

#Region "分组处理"
    ' ─── 布局常量 ───
    Const BTN_W As Integer = 160        ' 按钮宽度
    ''' <summary>
    ''' Eight pixels wider than BTN_W, which leaves that gap between neighbouring buttons; for
    ''' example, column 2 starts at 336.
    ''' </summary>
    Const CELL_W As Integer = 168       ' 单元格宽（含间距）
#End Region

#Region "音频文件加载"
    ' 用于识别可导入的音频文件。
    Private Const AUDIO_FILTER As String =
        "音频文件 (*.mp3;*.wav;*.wma;*.aac;*.m4a;*.flac;*.ogg;*.aiff;*.mid;*.mp4;*.opus)" & _
        "|*.mp3;*.wav;*.wma;*.aac;*.m4a;*.flac;*.ogg;*.aiff;*.mid;*.mp4;*.opus" & _
        "|所有文件 (*.*)|*.*"
    ''' <summary>
    ''' Built from the second "|" segment of AUDIO_FILTER: "*.mp3;*.wav;..." is split on ";" and the
    ''' leading "*" is trimmed, giving ".mp3", ".wav" and so on. Lookups ignore case, so ".FLAC"
    ''' matches. The extension list must stay in that second segment.
    ''' </summary>
    Private Shared ReadOnly _audioExtensions As New HashSet(Of String)(
        AUDIO_FILTER.Split("|"c)(1).Split(";"c).Select(Function(s) s.TrimStart("*"c).ToLowerInvariant()),
        StringComparer.OrdinalIgnoreCase)
#End Region

#Region "时间戳"
    Private Const PayApiBase As String = "https://player-service.example/pay_api.php"
#End Region

#Region "文件存在更新间隔属性"
#End Region

#Region "波形生成取消"
#End Region

#Region "空格抢占"
#End Region

#Region "歌词列表"
#End Region

#Region "listbox抑制中心索引使用户点击时不自动定位"
#End Region

#Region "拖动进度条"
#End Region

#Region "拖放面板上右键菜单"
#End Region

#Region "拖动悬浮图标移动"
#End Region

#Region "设备插拔自动刷新"
#End Region

#Region "在线音乐"
    Private ReadOnly _onlineApi As OnlineMusicApi
    Private _onlinePages As List(Of Dictionary(Of String, Object))
    Private _onlineCollections As List(Of Dictionary(Of String, Object))
    Private _onlineMode As Boolean
    Private _onlineLoggedIn As Boolean
    Private _onlineUsername As String
    Private _onlineRequestVersion As Integer
    Private _onlineBank As SoundBank
    Private _onlineTrackOrderDirty As Boolean
    ''' <summary>
    ''' Keyed by SoundItem, so each item has at most one save Timer at a time.
    ''' </summary>
    Private ReadOnly _onlineSettingsSaveTimers As Dictionary(Of SoundItem, Timer)
    Private ReadOnly _onlineCachePath As String
    ''' <summary>
    ''' Source and path for the one cache download currently tracked, so it can be cancelled and its
    ''' target path identified.
    ''' </summary>
    Private _activeCacheDownloadCts As Threading.CancellationTokenSource
    Private _activeCacheDownloadPath As String
#End Region

#Region "MQTT订阅"
    Private Const MQTT_BROKER_ADDRESS As String = "player-service.example"
    Private Const MQTT_BROKER_PORT As Integer = 1883
    Private Const MQTT_SUBSCRIBE_TOPIC As String = "GaltaTec/"
    ''' <summary>
    ''' QoS 0 is MQTT's at-most-once delivery, with no acknowledgement or redelivery.
    ''' </summary>
    Private Const MQTT_QOS_LEVEL As Byte = 0

    Private _mqttClient As MqttClient
    Private _mqttReconnectTimer As Timer
    ''' <summary>
    ''' In milliseconds, so 10 seconds.
    ''' </summary>
    Private Const MQTT_RECONNECT_INTERVAL As Integer = 10000
    Private Const MQTT_MAX_RETRIES As Integer = 3
    Private _isMqttReconnecting As Boolean
    Private _mqttManualDisconnect As Boolean
    Private _mqttRetryCount As Integer
    Private _mqttAnonymousId As String
    Private _lastMqttUrl As String
    Private Shared ReadOnly MqttUrlRegex As New System.Text.RegularExpressions.Regex(
        "https?://[^\s""'<>]+",
        System.Text.RegularExpressions.RegexOptions.Compiled)
#End Region

#Region "在线音乐combobox2用户名显示"
    ''' <summary>
    ''' Text of the ComboBox2 entry used for logging out.
    ''' </summary>
    Private Const COMBOBOX_LOGOUT_TEXT As String = "退出登录"
    Private _suppressNextComboBox2Change As Boolean
#End Region

    'Windows 窗体设计器所必需的

    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents Label6 As Label

End Class
