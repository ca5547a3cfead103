''' <summary>
''' A dialog that lets the user pick a time of day, then reports the choice through its properties
''' once closed. The caller checks DialogResult, then reads RemoveSchedule, ScheduledTime and
''' RestoreAfterPlay. The second constructor preloads an existing time, and its flag stops Load from
''' overwriting the spinners with the current clock.
''' </summary>
Public Class Timetask

    Public Property RemoveSchedule As Boolean = False
    Public ReadOnly Property RestoreAfterPlay As Boolean
        Get
            Return RadioButton1.Checked
        End Get
    End Property
    Public ReadOnly Property ScheduledTime As DateTime
        Get
            ' Text that fails to parse leaves the value at zero, and the clamps below pull any
            ' out-of-range entry into a valid hour, minute or second.
            Dim h As Integer : Integer.TryParse(DomainUpDown1.Text, h)
            Dim m As Integer : Integer.TryParse(DomainUpDown2.Text, m)
            Dim s As Integer : Integer.TryParse(DomainUpDown3.Text, s)
            h = Math.Max(0, Math.Min(23, h))
            m = Math.Max(0, Math.Min(59, m))
            s = Math.Max(0, Math.Min(59, s))
            Dim t = Date.Today.AddHours(h).AddMinutes(m).AddSeconds(s)
            ' A time not later than now rolls over to tomorrow, e.g. picking 08:00:00 at 09:30
            ' gives 08:00:00 the next day.
            If t <= Date.Now Then t = t.AddDays(1)
            Return t
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub
    Private _prefilled As Boolean = False
    Public Sub New(existing As DateTime, Optional restore As Boolean = False)
        Me.New()
        ' Load runs after construction, when the form is shown, so this flag keeps the preloaded
        ' values from being replaced by the current time.
        _prefilled = True
        DomainUpDown1.Text = existing.Hour.ToString("00")
        DomainUpDown2.Text = existing.Minute.ToString("00")
        DomainUpDown3.Text = existing.Second.ToString("00")
        If restore Then RadioButton1.Checked = True
    End Sub

    Private Sub Timetask_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 小时 00-23，分钟/秒 00-59
        For i = 23 To 0 Step -1
            DomainUpDown1.Items.Add(i.ToString("00"))
        Next
        For i = 59 To 0 Step -1
            DomainUpDown2.Items.Add(i.ToString("00"))
            DomainUpDown3.Items.Add(i.ToString("00"))
        Next
        ' 默认填充当前时间
        If Not _prefilled Then
            Dim now = DateTime.Now
            DomainUpDown1.Text = now.Hour.ToString("00")
            DomainUpDown2.Text = now.Minute.ToString("00")
            DomainUpDown3.Text = now.Second.ToString("00")
        End If
    End Sub

    ' 确定：只返回用户选择的时间，不立即播放
    Private Sub Button17_Click(sender As Object, e As EventArgs) Handles Button17.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ' 删除定时
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' OK is still returned here, so callers must test RemoveSchedule before trusting
        ' ScheduledTime.
        RemoveSchedule = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
