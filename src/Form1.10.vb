' Plays sound items on a daily schedule and also resets the button grid layout. The context-menu
' dialog sets or removes an item's time in ScheduleMap and copies it into the item's
' ScheduleTimeText, which is saved with the pages so RestoreSchedulesFromItems can rebuild the map
' later. A 200 ms timer polls the map and plays each due item. When the item asks for it, the
' timer first records the first active player's item and position, then moves the schedule forward
' by whole days. UpdateScheduleCountdown shows the nearest schedule in Panel3 during its last ten
' seconds.
Imports System.Drawing.Drawing2D
Imports System.Net.Http.Headers
Imports NAudio.Wave
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Xml.Schema
Imports System.Net.Mail
Imports System.Management

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private WithEvents ScheduleTimer As Timer

    'Windows 窗体设计器所必需的

    Private Function GetScheduleTime(item As SoundItem) As Date?
        Dim t As Date
        ' Returns Nothing both when the item is Nothing and when it has no entry in ScheduleMap.
        If item IsNot Nothing AndAlso ScheduleMap.TryGetValue(item, t) Then
            Return t
        End If
        Return Nothing
    End Function

    Private Sub 定时播放ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 定时播放ToolStripMenuItem.Click
        ' The menu's target item is read from cmsSound.Tag; if no SoundItem is there, the click
        ' does nothing.
        Dim itm = TryCast(cmsSound.Tag, SoundItem)
        If itm Is Nothing Then Exit Sub

        Dim existingTime = GetScheduleTime(itm)

        Dim dlg As Timetask
        ' An existing schedule pre-fills the dialog with its time and restore flag; otherwise the
        ' dialog opens with its defaults.
        If existingTime.HasValue Then
            dlg = New Timetask(existingTime.Value, itm.ScheduleRestore)
        Else
            dlg = New Timetask()
        End If

        Using dlg

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Removal clears the map entry and text, saves, repaints the button and refreshes the
            ' countdown; the cancel message is shown even if the item had no schedule.
            If dlg.RemoveSchedule Then
                If ScheduleMap.ContainsKey(itm) Then
                    ScheduleMap.Remove(itm)
                    itm.ScheduleTimeText = ""
                    PersistScheduleChange()
                    Dim btn0 = FindButtonForItem(itm)
                    If btn0 IsNot Nothing Then btn0.Invalidate()
                    UpdateScheduleCountdown()
                End If
                Label5.Text = $"取消定时：{itm.DisplayName()}"
                Exit Sub
            End If

            ' Setting a time overwrites any earlier schedule; the map value and the saved text are
            ' updated together so they stay in step.
            ScheduleMap(itm) = dlg.ScheduledTime
            itm.ScheduleTimeText = dlg.ScheduledTime.ToString("yyyy-MM-dd HH:mm:ss")
            itm.ScheduleRestore = dlg.RestoreAfterPlay
            PersistScheduleChange()

            Dim btn = FindButtonForItem(itm)
            If btn IsNot Nothing Then btn.Invalidate()

            ' The timer is created once and its handler attached once; later calls only restart
            ' it.
            If ScheduleTimer Is Nothing Then
                ScheduleTimer = New Timer()
                AddHandler ScheduleTimer.Tick, AddressOf ScheduleTimer_Tick
            End If
            ScheduleTimer.Interval = 200
            ScheduleTimer.Start()

            Label5.Text = $"定时：{itm.DisplayName()} 于 {dlg.ScheduledTime:HH:mm:ss} 播放"
        End Using
    End Sub

    Private Sub PersistScheduleChange()
        Try
            ' Save failures are swallowed, so the saved pages can lag behind the in-memory
            ' schedule.
            BankManager.SavePages(_pages)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub RestoreSchedulesFromItems()
        ScheduleMap.Clear()
        For Each page In _pages
            For Each bank In page
                If bank Is Nothing OrElse bank.Items Is Nothing Then Continue For
                For Each it In bank.Items
                    If it Is Nothing OrElse String.IsNullOrWhiteSpace(it.ScheduleTimeText) Then Continue For
                    Dim t As Date
                    ' A past time moves forward one day at a time until it is in the future. For
                    ' example, 08:00 yesterday checked at 09:00 today becomes 08:00 tomorrow. Text
                    ' that does not parse is cleared.
                    If Date.TryParse(it.ScheduleTimeText, t) Then
                        Do While t <= Now
                            t = t.AddDays(1)
                        Loop
                        it.ScheduleTimeText = t.ToString("yyyy-MM-dd HH:mm:ss")
                        ScheduleMap(it) = t
                    Else
                        it.ScheduleTimeText = ""
                    End If
                Next
            Next
        Next

        If ScheduleMap.Count > 0 Then
            If ScheduleTimer Is Nothing Then
                ScheduleTimer = New Timer()
                AddHandler ScheduleTimer.Tick, AddressOf ScheduleTimer_Tick
            End If
            ScheduleTimer.Interval = 200
            ScheduleTimer.Start()
        End If
    End Sub

    Private Sub ScheduleTimer_Tick(sender As Object, e As EventArgs)
        Try
            TickScheduleCore()
        Catch ex As Exception
            ' Exceptions are logged here so a failing tick does not leave the timer event.
            GlobalExceptionHandler.Log(ex)
        End Try
    End Sub

    Private Sub TickScheduleCore()
        ' With nothing scheduled, polling stops and the countdown is cleared.
        If ScheduleMap.Count = 0 Then
            ScheduleTimer.Stop()
            UpdateScheduleCountdown()
            Exit Sub
        End If

        ' Due items are collected first because the loop below assigns to ScheduleMap, which
        ' cannot change while it is being enumerated.
        Dim dueList As New List(Of SoundItem)()

        For Each kv In ScheduleMap
            If Now >= kv.Value Then dueList.Add(kv.Key)
        Next

        For Each it In dueList
            Dim btn = FindButtonForItem(it)
            Label5.Text = $"定时播放：{it.DisplayName()}"

            ' Resume data is reset for each due item. It is captured only when the item has
            ' ScheduleRestore set and a player is active, and it is taken from the first active
            ' player. A position of -1 means nothing to resume.
            _scheduleResumeItem = Nothing
            _scheduleResumePosSec = -1

            If it.ScheduleRestore AndAlso _activePlayers.Count > 0 Then
                Dim cand = _activePlayers(0)
                If cand.Item IsNot Nothing AndAlso cand.Reader IsNot Nothing Then
                    Try
                        _scheduleResumeItem = cand.Item
                        _scheduleResumePosSec = cand.Reader.CurrentTime.TotalSeconds
                    Catch
                    End Try
                End If
            End If

            PlayItem(it, btn)

            ' The next run is the scheduled time plus whole days until it is ahead of Now, not Now
            ' plus one day, so the daily time does not drift by the tick delay.
            Dim nextT = ScheduleMap(it).AddDays(1)
            Do While nextT <= Now
                nextT = nextT.AddDays(1)
            Loop
            ScheduleMap(it) = nextT
            it.ScheduleTimeText = nextT.ToString("yyyy-MM-dd HH:mm:ss")
            PersistScheduleChange()

            Dim btn2 = FindButtonForItem(it)
            If btn2 IsNot Nothing Then btn2.Invalidate()
        Next

        UpdateScheduleCountdown()
    End Sub

    Private Sub UpdateScheduleCountdown()

        ' Picks the entry with the fewest seconds left; already-due entries have negative values
        ' and would win.
        Dim nearest As KeyValuePair(Of SoundItem, Date)? = Nothing
        Dim nearestSec As Double = Double.MaxValue

        For Each kv In ScheduleMap
            Dim sec = (kv.Value - Now).TotalSeconds
            If sec < nearestSec Then
                nearestSec = sec
                nearest = kv
            End If
        Next

        ' The countdown shows only while 0 < seconds ≤ 10 and is rounded up. For example, 3.2 s
        ' left shows 4; past-due or distant times hide it.
        If nearest.HasValue AndAlso nearestSec <= 10 AndAlso nearestSec > 0 Then
            Dim sec = Math.Max(0, CInt(Math.Ceiling(nearestSec)))
            Dim title As String = nearest.Value.Key.DisplayName()
            Panel3.SetScheduleCountdown(sec, title)
        Else
            Panel3.SetScheduleCountdown(Nothing, Nothing)
        End If
    End Sub

    Private Sub 重置按钮位置ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 重置按钮位置ToolStripMenuItem.Click


        If _currentBank Is Nothing OrElse _currentBank.Items.Count = 0 Then Return
        Dim maxCols = MaxGridCols()

        Dim idx As Integer = 0
        For Each itm In _currentBank.Items
            ' Items are laid out row by row in item order. With maxCols = 5, index 7 gets GridX 2
            ' and GridY 1.
            itm.GridX = idx Mod maxCols
            itm.GridY = idx \ maxCols
            idx += 1
        Next

        ' Buttons are moved to the new grid before the viewport, repaint and save, so the saved
        ' layout matches the screen.
        SyncButtonLocationsToGrid()
        UpdateButtonViewport()
        _canvas.Invalidate()
        BankManager.SavePages(_pages)


    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer components are released only on an explicit dispose, and the base dispose
            ' runs even if that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
