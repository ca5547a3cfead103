''' <summary>
''' A dialog for picking a time of day on hour, minute and second spinners, which returns either the
''' next future moment at that time or a request to clear the schedule. Confirm and Unschedule both
''' close with DialogResult.OK, so callers must check RemoveSchedule before reading ScheduledTime.
''' </summary>
Public Class SchedulePlayForm
    Public Property ScheduledTime As DateTime
    Public Property RemoveSchedule As Boolean = False

    Public Sub New()
        InitializeComponent()

        ' Only the time of day reaches the spinners, so the date part of this default is
        ' discarded.
        Dim defaultTime As DateTime = Now.AddMinutes(5)
        SetTime(defaultTime)
    End Sub

    Public Sub New(existing As DateTime)
        Me.New() ' 调用默认构造函数完成初始化
        ' Overwrites the five-minute default that Me.New() set.
        SetTime(existing)
    End Sub


    Private Sub SetTime(t As DateTime)
        nudHour.Value = t.Hour
        nudMinute.Value = t.Minute
        nudSecond.Value = t.Second
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        Dim t As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, CInt(nudHour.Value), CInt(nudMinute.Value), CInt(nudSecond.Value))

        ' Picking 08:00:00 at 09:30 gives today at 08:00, which this moves to tomorrow at 08:00. A
        ' time equal to now also moves to tomorrow.
        If t <= Now Then
            '比当前时间早，则时间推到明日
            t = t.AddDays(1)
        End If

        Me.ScheduledTime = t
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnUnschedule_Click(sender As Object, e As EventArgs) Handles btnUnschedule.Click
        Me.RemoveSchedule = True
        ' ScheduledTime is left unset on this path.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
