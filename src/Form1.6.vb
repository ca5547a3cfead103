' Drives the MIDI side of the player, turns sound-button clicks into playback, and feeds the
' waveform and spectrum views. Incoming Note On messages are posted to the UI thread and either go
' to a pending MIDI-learn callback or trigger the first matching button; outgoing notes and MIDI
' Time Code go through the single `_midiOut` device. A shared `_midiCenterNote` offset is applied
' one way on send and undone on receive, so an item's stored note stays the same when the centre
' note moves. `PlayItem` builds each player's chain: reader, metering, pitch/tempo, EQ, volume,
' spectrum capture, `WaveOutEvent`. The `_playRequestGen` and `_waveformGen` counters let slow or
' background work detect that a newer request has replaced it and drop its results.
Imports NAudio
Imports NAudio.Midi
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Wave.SampleProviders
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Pages: collection of banks
    ' Currently selected bank (in left config panel)
    ' Bank that is actually playing/taking effect (set on every PlayItem)

    ' Multiple concurrent players
    ' Maps each active PlayerInfo to its corresponding UI Button

    ' ===== MIDI input/output =====
    ' ====================================

    Private Sub OpenMidiOutput(deviceId As Integer)
        ' Reopening the device that is already open is a no-op, so callers can pass the configured
        ' id repeatedly without dropping and recreating the handle.
        If deviceId = _midiOutputDeviceId AndAlso _midiOut IsNot Nothing Then
            Return
        End If

        ' Any previous device is released first, and a failure while disposing is ignored so that
        ' the handle is always cleared.
        If _midiOut IsNot Nothing Then
            Try
                _midiOut.Dispose()
            Catch
            End Try
            _midiOut = Nothing
        End If
        ' The id is reset before the open is attempted, so after a failed open
        ' `_midiOutputDeviceId` is -1 and `_midiOut` is Nothing, never a stale pair.
        _midiOutputDeviceId = -1

        ' A negative id means "closed": the method stops after releasing the old device.
        If deviceId < 0 Then Return

        Try
            _midiOut = New MidiOut(deviceId)
            _midiOutputDeviceId = deviceId
        Catch ex As Exception
            Label5.Text = "MIDI 输出打开失败：" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Passing -1 to the output side only releases the current device, as shown in
    ''' `OpenMidiOutput`.
    ''' </summary>
    Private Sub CloseMidiDevices()
        OpenMidiInput(-1)
        OpenMidiOutput(-1)
    End Sub
    ''' <summary>
    ''' NAudio raises this on its MIDI callback thread, so only value extraction happens here and
    ''' the real work is posted to the UI thread.
    ''' </summary>
    Private Sub MidiIn_MessageReceived(sender As Object, e As MidiInMessageEventArgs)
        Try
            Dim noteEvt As NoteEvent = TryCast(e.MidiEvent, NoteEvent)
            ' By MIDI convention a Note On with velocity 0 is a note-off, so it is ignored along
            ' with every non-note message.
            If noteEvt Is Nothing OrElse noteEvt.CommandCode <> MidiCommandCode.NoteOn OrElse noteEvt.Velocity <= 0 Then Return

            Dim channel As Integer = noteEvt.Channel
            Dim noteNumber As Integer = noteEvt.NoteNumber
            ' NAudio reports `Channel` as 1–16, the same range the settings dialog stores in
            ' `item.MidiChannel`, so no conversion is needed before matching.
            Dim velocity As Integer = Math.Max(1, Math.Min(127, noteEvt.Velocity))

            ' Posting to a disposed form or one without a handle would throw, so late messages
            ' during shutdown are dropped.
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            Me.BeginInvoke(New Action(Sub() HandleMidiNoteOn(channel, noteNumber, velocity)))
        Catch
        End Try
    End Sub
    Private Sub HandleMidiNoteOn(channel As Integer, noteNumber As Integer, velocity As Integer)
        ' While the settings dialog is learning, every incoming note goes to its callback and no
        ' button is triggered.
        If _midiLearnCallback IsNot Nothing Then
            _midiLearnCallback(channel, noteNumber, velocity)
            Return
        End If

        ' The offset is the centre note's distance from 60, clamped to ±60. Example: centre 72
        ' gives offset 12, so incoming note 72 matches an item stored as note 60.
        Dim globalOffset As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
        Dim localNote As Integer = noteNumber - globalOffset
        localNote = Math.Max(0, Math.Min(127, localNote))

        ' Search runs across all pages and banks in order and stops at the first enabled item with
        ' the same channel and note whose button exists. A match without a button is skipped and
        ' the search continues.
        For Each pageBanks In _pages
            For Each bank In pageBanks
                For Each item In bank.Items
                    If item.MidiReceiveEnabled AndAlso item.MidiChannel = channel AndAlso item.MidiNote = localNote Then
                        Dim btn = FindButtonForItem(item)
                        If btn IsNot Nothing Then
                            ' `sendMidi` is False so that a note received from MIDI is not echoed
                            ' back out as a new Note On.
                            SoundButton_Click(btn, EventArgs.Empty, False)
                            Return
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    Private Sub SendMidiNote(item As SoundItem, Optional noteOn As Boolean = True)
        ' Note -1 means "no note" in the settings dialog, so such items never send. Missing output
        ' or disabled sending is also silent.
        If item Is Nothing OrElse Not item.MidiSendEnabled OrElse item.MidiNote < 0 OrElse _midiOut Is Nothing Then Return
        Try
            Dim globalOffset As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
            ' Converts the stored 1–16 channel into the 0–15 nibble of the status byte.
            Dim channel As Integer = (Math.Max(1, Math.Min(16, item.MidiChannel)) - 1) And &HF
            ' Applies the same centre-note offset that `HandleMidiNoteOn` subtracts, so a round
            ' trip through another device lands on the same item.
            Dim note As Integer = Math.Max(0, Math.Min(127, item.MidiNote + globalOffset))
            Dim velocity As Integer = Math.Max(1, Math.Min(127, item.MidiVelocity))
            If noteOn Then
                ' Packs a short message as status | data1<<8 | data2<<16. Example: channel 1, note
                ' 60, velocity 100 gives &H90 | &H3C00 | &H640000 = &H643C90.
                _midiOut.Send(&H90 Or channel Or (note << 8) Or (velocity << 16))
            Else
                ' A note-off carries velocity 0 in the third byte.
                _midiOut.Send(&H80 Or channel Or (note << 8))
            End If
        Catch ex As Exception
            Label5.Text = "MIDI Note 发送失败：" & ex.Message
        End Try
    End Sub
    Private Function FormatMtcTimecode(positionSeconds As Double) As String
        ' Frames are floored, so the display only advances on whole frames. Example at 30 fps:
        ' 3723.5 s gives 111705 frames, and the label shows 01:02:03:15.
        Dim totalFrames As Long = CLng(Math.Floor(Math.Max(0.0, positionSeconds) * _mtcFps))
        Dim frames As Integer = CInt(totalFrames Mod _mtcFps)
        Dim totalSeconds As Long = totalFrames \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        ' Hours wrap at 24, as the MTC hour field only holds 0–23.
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)
        Return $"MTC{Environment.NewLine}{hours:00}:{minutes:00}:{seconds:00}:{frames:00}"
    End Function
    Private Sub UpdateMtcLabel(positionSeconds As Double)
        Label4.Text = FormatMtcTimecode(positionSeconds)
    End Sub
    ''' <summary>
    ''' Called with the current playback position. It keeps a per-player quarter-frame counter so
    ''' that successive calls emit a continuous quarter-frame stream.
    ''' </summary>
    Private Sub SendMtc(pi As PlayerInfo, positionSeconds As Double)
        If pi Is Nothing OrElse pi.Item Is Nothing OrElse Not pi.Item.MtcEnabled Then Return
        ' The on-screen timecode is refreshed even when no MIDI output is open.
        UpdateMtcLabel(positionSeconds)
        If _midiOut Is Nothing Then Return
        Try
            ' Four quarter-frame messages make up one frame, so the counter is position × fps × 4.
            ' Example: 2.0 s at 25 fps is quarter 200.
            Dim currentQuarter As Long = CLng(Math.Floor(Math.Max(0.0, positionSeconds) * _mtcFps * 4))
            ' A position earlier than the last sent quarter (seek back or restart) forces a fresh
            ' full-frame message so the receiver relocates instead of seeing time run backwards.
            If currentQuarter < pi.LastMtcQuarter Then
                pi.LastMtcQuarter = currentQuarter - 1
                pi.MtcFullFrameSent = False
            End If
            If Not pi.MtcFullFrameSent Then
                SendMtcFullFrame(positionSeconds)
                ' Setting the counter to one below the current quarter makes the loop below send
                ' exactly the current quarter right after the full frame.
                pi.LastMtcQuarter = currentQuarter - 1
                pi.MtcFullFrameSent = True
            End If
            ' Every quarter between the previous call and now is sent in order, so the eight-piece
            ' cycle is never skipped even if calls arrive less than a quarter frame apart or
            ' further.
            Do While pi.LastMtcQuarter < currentQuarter
                pi.LastMtcQuarter += 1
                SendMtcQuarterFrame(pi.LastMtcQuarter)
            Loop
        Catch
        End Try
    End Sub
    ' MTC rate codes: 0 = 24 fps, 1 = 25 fps, 2 = 29.97 fps drop-frame, 3 = 30 fps.
    Private Function MtcRateCode() As Integer
        ' Rates missing from the list give -1. 29 stands for the 29.97 drop-frame code 2.
        Return Array.IndexOf({24, 25, 29, 30}, _mtcFps)
    End Function
    Private Sub SendMtcFullFrame(positionSeconds As Double)
        Dim totalFrames As Long = CLng(Math.Floor(Math.Max(0.0, positionSeconds) * _mtcFps))
        Dim frames As Integer = CInt(totalFrames Mod _mtcFps)
        Dim totalSeconds As Long = totalFrames \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)
        ' The hour byte holds the rate code in bits 6–5 and hours in bits 4–0. Example: 25 fps
        ' (code 1) at hour 1 gives &H21.
        Dim hourRate As Integer = (MtcRateCode() << 5) Or (hours And &H1F)
        ' Universal real-time SysEx full-frame message: F0 7F (real-time), 7F (all devices), 01 01
        ' (MTC full frame), then hr mn sc fr and F7.
        _midiOut.SendBuffer(New Byte() {
            CByte(&HF0), &H7F, &H7F, &H1, &H1, CByte(hourRate), CByte(minutes), CByte(seconds), CByte(frames), CByte(&HF7)
        })
    End Sub
    ''' <summary>
    ''' The timecode is derived from the quarter counter itself, not from the player, so the pieces
    ''' of one eight-quarter cycle describe consecutive frames consistently.
    ''' </summary>
    Private Sub SendMtcQuarterFrame(quarterNumber As Long)
        Dim totalFrames As Long = quarterNumber \ 4
        Dim frames As Integer = CInt(totalFrames Mod _mtcFps)
        Dim totalSeconds As Long = totalFrames \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)
        ' Pieces 0–7 repeat every eight quarters (two frames). Even pieces carry a low nibble and
        ' odd pieces the high bits of frames, seconds, minutes and hours in that order.
        Dim pieceIndex As Integer = CInt(quarterNumber Mod 8)
        Dim dataValue As Integer
        Select Case pieceIndex
            Case 0 : dataValue = frames And &HF
            Case 1 : dataValue = (frames >> 4) And &H1
            Case 2 : dataValue = seconds And &HF
            Case 3 : dataValue = (seconds >> 4) And &H3
            Case 4 : dataValue = minutes And &HF
            Case 5 : dataValue = (minutes >> 4) And &H3
            Case 6 : dataValue = hours And &HF
            Case Else
                ' Bits 2-1 carry the same frame-rate code that the full-frame message puts in the
                ' hour byte.
                dataValue = ((hours >> 4) And &H1) Or (MtcRateCode() << 1)
        End Select
        ' Shifts bind tighter than `Or`, so this is &HF1 with data byte (piece<<4 | value) in bits
        ' 8–15. Example: piece 2 with 35 seconds sends value 3, byte &H23, message &H23F1.
        _midiOut.Send(&HF1 Or ((pieceIndex << 4) Or dataValue) << 8)
    End Sub
    Private Sub MIDI设置ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MIDI设置ToolStripMenuItem.Click
        ' The context menu's `Tag` holds the item the menu was opened on; without one the dialog
        ' is not shown.
        Dim item = TryCast(cmsSound.Tag, SoundItem)
        If item IsNot Nothing Then ShowMidiSettingsDialog(item)
    End Sub
    ''' <summary>
    ''' Builds a modal dialog in code. Edits go to local controls and reach the item only when the
    ''' dialog closes with OK.
    ''' </summary>
    Private Sub ShowMidiSettingsDialog(item As SoundItem)
        Using dlg As New Form With {
            .Text = "GaltaTec MIDI 设置",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(430, 270),
            .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
            .BackColor = ThemeColors.BgDark,
            .ForeColor = ThemeColors.TextWhite
        }
            ' Initial values are clamped into each control's Minimum/Maximum because assigning an
            ' out-of-range `Value` to a NumericUpDown throws.
            Dim channelInput As New NumericUpDown With {
                .Location = New Point(135, 22), .Size = New Size(80, 26), .Minimum = 1, .Maximum = 16,
                .Value = Math.Max(1, Math.Min(16, item.MidiChannel))
            }
            ' -1 is allowed here and means no note, which both `SendMidiNote` and
            ' `HandleMidiNoteOn` then ignore.
            Dim noteInput As New NumericUpDown With {
                .Location = New Point(135, 60), .Size = New Size(80, 26), .Minimum = -1, .Maximum = 127,
                .Value = Math.Max(-1, Math.Min(127, item.MidiNote))
            }
            Dim noteNameLabel As New Label With {
                .Location = New Point(225, 60), .Size = New Size(85, 26), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = ThemeColors.TextWhite
            }
            Dim clearBtn As New Button With {.Location = New Point(315, 60), .Size = New Size(90, 26), .Text = "清空按键"}
            Dim velocityInput As New NumericUpDown With {
                .Location = New Point(135, 98), .Size = New Size(80, 26), .Minimum = 1, .Maximum = 127,
                .Value = Math.Max(1, Math.Min(127, item.MidiVelocity))
            }
            Dim receiveCheck As New CheckBox With {.Location = New Point(135, 132), .Size = New Size(240, 25), .Text = "接收 Note 触发按钮", .Checked = item.MidiReceiveEnabled}
            Dim sendCheck As New CheckBox With {.Location = New Point(135, 159), .Size = New Size(240, 25), .Text = "按钮触发时发送 Note", .Checked = item.MidiSendEnabled}
            Dim mtcCheck As New CheckBox With {.Location = New Point(135, 186), .Size = New Size(240, 25), .Text = "播放时发送 MTC（30 fps）", .Checked = item.MtcEnabled}
            Dim learnBtn As New Button With {.Location = New Point(225, 20), .Size = New Size(180, 30), .Text = "学习 MIDI 按键"}
            Dim okBtn As New Button With {.Location = New Point(249, 225), .Size = New Size(75, 30), .Text = "确定", .DialogResult = DialogResult.OK}
            Dim cancelBtn As New Button With {.Location = New Point(330, 225), .Size = New Size(75, 30), .Text = "取消", .DialogResult = DialogResult.Cancel}

            For Each btn In {learnBtn, clearBtn, okBtn, cancelBtn}
                btn.BackColor = Color.FromArgb(60, 60, 60) : btn.ForeColor = Color.White
                btn.FlatStyle = FlatStyle.Flat : btn.FlatAppearance.BorderSize = 0
                btn.UseVisualStyleBackColor = False : btn.TabStop = False
            Next

            dlg.Controls.AddRange({
                New Label With {.Text = "通道", .Location = New Point(20, 25), .AutoSize = True},
                New Label With {.Text = "Note（-1=无）", .Location = New Point(20, 63), .AutoSize = True},
                New Label With {.Text = "力度", .Location = New Point(20, 101), .AutoSize = True},
                channelInput, noteInput, velocityInput, noteNameLabel, clearBtn,
                receiveCheck, sendCheck, mtcCheck, learnBtn, okBtn, cancelBtn
            })

            ' The name shows the pitch actually sent, that is the stored note plus the centre-note
            ' offset. Example: stored 60 with offset 12 shows C5.
            Dim updateNoteName As Action = Sub()
                                               Dim globalOffset As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
                                               noteNameLabel.Text = GetMidiNoteName(CInt(noteInput.Value) + globalOffset)
                                           End Sub

            AddHandler noteInput.ValueChanged, Sub() updateNoteName()
            AddHandler clearBtn.Click, Sub()
                                           noteInput.Value = -1
                                       End Sub

            ' Fills the label once for the starting value, since `ValueChanged` does not fire for
            ' the initial assignment.
            updateNoteName()

            ' A click while `Tag` is True only schedules the button's reset after the delay. It
            ' leaves `_midiLearnCallback` as it is.
            AddHandler learnBtn.Click, Sub()
                                           If learnBtn.Tag IsNot Nothing AndAlso CBool(learnBtn.Tag) Then
                                               Dim delayMs As Integer = Math.Max(100, Math.Min(5000, _spectrumDelayMs))
                                               Dim cancelTimer As New System.Windows.Forms.Timer With {.Interval = delayMs}
                                               AddHandler cancelTimer.Tick, Sub()
                                                                                cancelTimer.Stop()
                                                                                cancelTimer.Dispose()
                                                                                learnBtn.Tag = Nothing
                                                                                learnBtn.Enabled = True
                                                                                learnBtn.Text = "学习 MIDI 按键"
                                                                            End Sub
                                               cancelTimer.Start()
                                               Return
                                           End If

                                           ' Learning is armed by installing `_midiLearnCallback`,
                                           ' which `HandleMidiNoteOn` checks before any button
                                           ' matching.
                                           learnBtn.Tag = True
                                           learnBtn.Enabled = False
                                           learnBtn.Text = "等待 MIDI 输入..."
                                           _midiLearnCallback = Sub(ch, note, vel)
                                                                    If dlg.IsDisposed OrElse Not dlg.IsHandleCreated Then Return
                                                                    ' Control updates are posted to the dialog's own
                                                                    ' message loop.
                                                                    dlg.BeginInvoke(New Action(Sub()
                                                                                                   Dim globalOffset As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
                                                                                                   ' The received note is converted back into the
                                                                                                   ' stored, offset-free form, the inverse of
                                                                                                   ' `updateNoteName`. Example: offset 12 and received
                                                                                                   ' 72 put 60 into the note box.
                                                                                                   Dim localNote As Integer = Math.Max(0, Math.Min(127, note - globalOffset))

                                                                                                   channelInput.Value = ch
                                                                                                   noteInput.Value = localNote
                                                                                                   velocityInput.Value = vel
                                                                                                   receiveCheck.Checked = True

                                                                                                   ' The button stays disabled and learning stays armed
                                                                                                   ' for 100–5000 ms, taken from `_spectrumDelayMs`. A
                                                                                                   ' second note in that window overwrites the fields
                                                                                                   ' again.
                                                                                                   Dim delayMs As Integer = Math.Max(100, Math.Min(5000, _spectrumDelayMs))
                                                                                                   Dim delayTimer As New System.Windows.Forms.Timer With {.Interval = delayMs}
                                                                                                   AddHandler delayTimer.Tick, Sub()
                                                                                                                                    delayTimer.Stop()
                                                                                                                                    delayTimer.Dispose()
                                                                                                                                    ' Only after the delay is the callback removed, so
                                                                                                                                    ' incoming notes trigger buttons again.
                                                                                                                                    _midiLearnCallback = Nothing
                                                                                                                                    learnBtn.Tag = Nothing
                                                                                                                                    learnBtn.Enabled = True
                                                                                                                                    learnBtn.Text = "学习 MIDI 按键"
                                                                                                                                End Sub
                                                                                                   delayTimer.Start()
                                                                                               End Sub))
                                                                End Sub
                                       End Sub

            dlg.AcceptButton = okBtn : dlg.CancelButton = cancelBtn
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                item.MidiChannel = CInt(channelInput.Value)
                item.MidiNote = CInt(noteInput.Value)
                item.MidiVelocity = CInt(velocityInput.Value)
                item.MidiReceiveEnabled = receiveCheck.Checked
                item.MidiSendEnabled = sendCheck.Checked
                item.MtcEnabled = mtcCheck.Checked
                ' The item is persisted and its button repainted so any MIDI indicator drawn on it
                ' reflects the new settings.
                SaveItemSettings(item)
                Dim btn = FindButtonForItem(item)
                If btn IsNot Nothing Then btn.Invalidate()
                Label5.Text = "MIDI 设置已保存：" & item.DisplayName()
            End If
            ' Cleared on every close, OK or Cancel, so a learn started in this dialog never
            ' outlives it and never captures a note meant for a button.
            _midiLearnCallback = Nothing
        End Using
    End Sub
    ''' <summary>
    ''' Three outcomes per click: a playing item restarts from its range start, a paused item
    ''' resumes, and an item with no player starts through `PlayItem`. `sendMidi` is False when the
    ''' click comes from incoming MIDI.
    ''' </summary>
    Private Sub SoundButton_Click(sender As Object, e As EventArgs, Optional sendMidi As Boolean = True)

        If _isDragMode Then Return
        ' Without a selected output device no click does anything except show the message.
        If _currentOutputDeviceId < 0 Then
            Label5.Text = "声卡未启用，请在全局设置中选择设备"
            Return
        End If
        Dim btn = TryCast(sender, Button)
        ' Only buttons registered in `_soundButtonMap` are sound buttons. Other senders are
        ' ignored.
        If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then Return
        Dim item = _soundButtonMap(btn)
        If item Is Nothing Then Return

        ' Shows the item's current timecode right away, or 00:00:00:00 when it is not yet playing.
        If item.MtcEnabled Then
            Dim currentTime As Double = 0.0
            Dim currentPlayer = FindPlayerForItem(item)
            If currentPlayer IsNot Nothing AndAlso currentPlayer.Reader IsNot Nothing Then
                currentTime = currentPlayer.Reader.CurrentTime.TotalSeconds
            End If
            UpdateMtcLabel(currentTime)
        End If

        ' Clear keyboard selection when user clicks a button with mouse
        If _kbSelectedBtn IsNot btn Then ClearKeyboardSelection()

        Dim player = FindPlayerForItem(item)
        ' The note-on flag is True when this click starts or resumes playback. A restart of a
        ' playing item sends a note-off instead.
        If sendMidi Then SendMidiNote(item, player Is Nothing OrElse player.IsPaused)

        If player IsNot Nothing Then
            If Not player.IsPaused Then
                ' ── Restart from start ───────────────────────────────────────
                Dim startSec As Double = player.StartSec

                ' Flags are set before the output is torn down, so the player reads as stopped and
                ' paused while it has no working output.
                player.IsStopped = True

                player.IsPaused = True
                ' The handler comes off before the old output is stopped and disposed, and is
                ' attached again to the replacement below.
                DetachWaveOutHandler(player)
                Try
                    player.WaveOut.Stop()
                Catch
                End Try
                Try
                    player.WaveOut.Dispose()
                Catch
                End Try

                Try
                    If player.Reader IsNot Nothing Then
                        player.Reader.CurrentTime = TimeSpan.FromSeconds(startSec)
                        ' Resetting the pitch shifter drops audio it had buffered from the old
                        ' position so the restart does not begin with stale samples.
                        If player.PitchShifter IsNot Nothing Then player.PitchShifter.Reset()
                        ResetSmoothPos(player, startSec)   ' re-seed anchor at start
                    End If
                Catch
                End Try

                ' ===== 声卡检查 =====
                If _currentOutputDeviceId < 0 Then
                    Label5.Text = "声卡未启用，请在全局设置中选择设备。"
                    Return
                End If

                ' Only the output device is recreated. The existing provider chain ending in
                ' `Spectrum` is reused, so EQ, pitch and volume settings carry over.
                player.WaveOut = New WaveOutEvent() With {
                    .DeviceNumber = _currentOutputDeviceId,
                    .DesiredLatency = _spectrumDelayMs
                }
                player.WaveOut.Init(player.Spectrum)
                AttachWaveOutHandler(player)
                Try
                    player.WaveOut.Play()
                    ' The playing flags are cleared only after `Play` succeeds. On failure the
                    ' player stays marked paused and stopped.
                    player.IsPaused = False
                    player.IsStopped = False
                Catch ex As Exception
                    Label5.Text = "重新播放失败：" & ex.Message
                    Return
                End Try

                HighlightButtonState(btn, True, False)
                ' Update waveform position to start
                Dim totalTime As Double = player.Reader.TotalTime.TotalSeconds
                ' The waveform takes a fraction of the total length. Example: start 30 s of a 120
                ' s file gives 0.25. A zero length is skipped to avoid dividing by zero.
                If totalTime > 0 Then WaveformControl1.SetPosition(startSec / totalTime)
                Label5.Text = "从头开始：" & item.DisplayName()
            Else
                ' ── Resume from pause ────────────────────────────────────────
                Try
                    ' Resume reuses the paused output; a stopped player gets it recreated first.
                    If player.IsStopped Then RecreatePlayerOutput(player, 0)
                    player.WaveOut.Play()
                    player.IsPaused = False
                    player.IsStopped = False
                    HighlightButtonState(btn, True, False)
                    Label5.Text = "已继续：" & item.DisplayName()

                Catch ex As Exception
                    Label5.Text = "继续失败：" & ex.Message
                End Try
            End If
        Else
            ' Not playing → start playback
            PlayItem(item, btn)
        End If
    End Sub

    ' BtnPause (global "Pause" bottom button): pauses/resumes the first active player
    Private Sub BtnPause_Click(sender As Object, e As EventArgs) Handles btnPause.Click
        ' Only the first entry of `_activePlayers` is paused or resumed, whatever other players
        ' exist.
        If _activePlayers.Count = 0 Then Return
        Dim pi = _activePlayers(0)
        If pi.IsPaused Then
            If pi.WaveOut IsNot Nothing Then
                If pi.IsStopped Then RecreatePlayerOutput(pi, 0)
                pi.WaveOut.Play()
                pi.IsPaused = False
                pi.IsStopped = False
                If pi.Button IsNot Nothing Then HighlightButtonState(pi.Button, True, False)
                Label5.Text = "已继续：" & pi.Item.DisplayName()
            End If
        Else
            ' ── Record waveform anchor so it freezes at the pause position ──
            If pi.Reader IsNot Nothing Then
                ' The pause position is kept both in bytes and as the smooth-position anchor.
                ' Example: an AverageBytesPerSecond of 352800 at 2.5 s gives 882000. `Max(1, …)`
                ' keeps a zero rate from zeroing the byte value.
                Dim posAtPause As Double = pi.Reader.CurrentTime.TotalSeconds
                pi.PausedAt = CLng(posAtPause * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
                pi.SmoothPosAnchor = posAtPause
                ' Resetting the stopwatch and setting the previous raw position to the anchor
                ' freezes the interpolated waveform position at the pause point.
                pi.SmoothPosSW.Reset()
                pi.SmoothPosPrevRaw = posAtPause
            End If
            pi.WaveOut.Pause()
            pi.IsPaused = True
            If pi.Button IsNot Nothing Then HighlightButtonState(pi.Button, True, True)
            Label5.Text = "已暂停：" & pi.Item.DisplayName()
        End If
    End Sub

    ''' <summary>
    ''' Matching is by reference, and the first player whose `Item` is this exact object wins.
    ''' Nothing means the item is not playing.
    ''' </summary>
    Private Function FindPlayerForItem(item As SoundItem) As PlayerInfo
        For Each p In _activePlayers
            If p.Item Is item Then Return p
        Next
        Return Nothing
    End Function

    Private Sub PlayItem(item As SoundItem, btn As Button)
        If item Is Nothing Then Return
        ' Snapshot the bank that is actually taking effect on this playback
        _playbackBank = _currentBank

        If String.IsNullOrWhiteSpace(item.FilePath) Then
            Label5.Text = "未选择文件"
            Return
        End If

        ' Each call takes a new generation number. If another `PlayItem` starts while this one is
        ' opening the file, the number no longer matches and this request backs out.
        Dim reqId As Integer = Interlocked.Increment(_playRequestGen)

        ' Replaying the item that played last is passed to `StopAllPlayback` and also keeps the
        ' already computed waveform instead of rescanning it.
        Dim sameTrackReplay As Boolean = (_previousItem Is item) AndAlso (item IsNot Nothing)
        StopAllPlayback(False, sameTrackReplay)

        HighlightButton(btn, True)
        item.HasPlayed = True

        Dim reader As WaveStream
        Try
            If Not File.Exists(item.FilePath) Then
                Label5.Text = "无法播放，音频文件不存在"
                HighlightButton(btn, False)
                Return
            End If

            reader = New AudioFileReader(item.FilePath)   ' ← slow header parse

        Catch ex As Exception
            Label5.Text = "无法播放：" & ex.Message
            HighlightButton(btn, False)
            Return
        End Try

        ' The reader was opened while a newer request may have started, so a stale request
        ' disposes its reader and leaves the current playback alone.
        If reqId <> _playRequestGen Then
            Try : reader.Dispose() : Catch : End Try
            Return
        End If

        Dim newPlayer As PlayerInfo = Nothing
        Try
            newPlayer = New PlayerInfo() With {.Reader = reader, .Item = item, .Button = btn}

            Dim meterSource As NAudio.Wave.ISampleProvider = reader.ToSampleProvider()
            ' NAudio's metering provider reports peak values every 256 samples through
            ' `StreamVolume`.
            newPlayer.Metering = New MeteringSampleProvider(meterSource, 256)
            ' The player is captured through its own local so the handler keeps writing to this
            ' player.
            Dim meteredPlayer As PlayerInfo = newPlayer
            AddHandler newPlayer.Metering.StreamVolume, Sub(s, ev)
                                                            meteredPlayer.ChannelCount = ev.MaxSampleValues.Length
                                                            meteredPlayer.LeftPeak = ev.MaxSampleValues(0)
                                                            ' For mono audio only the left peak is updated and
                                                            ' `RightPeak` keeps whatever value it had.
                                                            If ev.MaxSampleValues.Length >= 2 Then meteredPlayer.RightPeak = ev.MaxSampleValues(1)
                                                        End Sub

            ' Pitch is converted from semitones to a frequency ratio, 2^(n/12). Example: +12 gives
            ' 2.0, -12 gives 0.5. When there is neither pitch shift nor speed change the stage is
            ' bypassed.
            newPlayer.PitchShifter = New RubberBandSampleProvider(newPlayer.Metering) With {
                .PitchScale = Math.Pow(2, item.PitchSemitones / 12.0),
                .TempoScale = item.SpeedRatio,
                .IsBypassed = (item.PitchSemitones = 0 AndAlso item.SpeedRatio = 1.0)
            }

            ' Restore the last saved EQ gains / bypass state
            Dim eqSaved = BankManager.GetEqSettings()
            Dim eqProvider = New EqualizerSampleProvider(newPlayer.PitchShifter)
            ' Saved gains are applied only when exactly 32 values are stored. Otherwise the bands
            ' keep their defaults, while the bypass state is always restored.
            If eqSaved.Gains IsNot Nothing AndAlso eqSaved.Gains.Length = 32 Then
                For ei = 0 To 31
                    eqProvider.SetBandGain(ei, eqSaved.Gains(ei))
                Next
            End If
            eqProvider.IsBypassed = eqSaved.Bypassed
            newPlayer.Equalizer = eqProvider

            ' The slider's 0–100 range becomes a 0.0–1.0 gain, clamped.
            newPlayer.VolumeProvider = New VolumeSampleProvider(eqProvider) With {
                    .Volume = Math.Max(0.0F, Math.Min(1.0F, VolumeSlider1.Value / 100.0F))
                    }
            newPlayer.Spectrum = New SpectrumCaptureProvider(newPlayer.VolumeProvider)
            ' Spectrum capture is the last stage before the output, so it sees audio after EQ and
            ' volume.
            AddHandler newPlayer.Spectrum.SpectrumUpdated, AddressOf OnSpectrumUpdated

            ' ===== 声卡检查 =====
            If _currentOutputDeviceId < 0 Then
                Label5.Text = "声卡未启用，请在全局设置中选择设备。"
                ' A failure after the chain is built releases everything the player holds through
                ' `CloseAll`.
                newPlayer.CloseAll()
                HighlightButton(btn, False)
                Return
            End If

            newPlayer.WaveOut = New WaveOutEvent() With {
                .DeviceNumber = _currentOutputDeviceId,
                .DesiredLatency = _spectrumDelayMs
            }
            newPlayer.WaveOut.Init(newPlayer.Spectrum)
            AttachWaveOutHandler(newPlayer)

            ' Playback starts before the player is registered and before lyrics load, so audio
            ' begins as early as possible.
            newPlayer.WaveOut.Play()  ' ← play immediately, then load lyrics

            _activePlayers.Add(newPlayer)
            _playerButtonMap(newPlayer) = btn
            RefreshTimeLabels()
            ' Lyrics loading receives the request number so results for a replaced request can be
            ' recognized.
            LoadLyricsForItem(item, reqId)


        Catch ex As Exception
            Label5.Text = "无法播放：" & ex.Message
            If newPlayer IsNot Nothing Then newPlayer.CloseAll()
            HighlightButton(btn, False)
            Return
        End Try

        ' A newer request that started during the steps above makes this one skip its UI and range
        ' setup, leaving those to the newer call.
        If reqId <> _playRequestGen Then Return
        If (newPlayer Is Nothing OrElse newPlayer.Reader Is Nothing) Then Return

        HighlightButton(btn, True)
        item.HasPlayed = True
        SaveItemSettings(item)
        Label5.Text = "播放：" & item.DisplayName()

        If sameTrackReplay Then
            ' Same-track replay keeps the drawn peaks and only resets duration and position.
            WaveformControl1.SetTotalDuration(newPlayer.Reader.TotalTime.TotalSeconds)
            WaveformControl1.SetPosition(0.0)
        Else
            WaveformControl1.Reset()
            ' Any other item clears the waveform and, if waveforms are enabled, rescans peaks in
            ' the background.
            If _waveformEnabled Then BeginWaveformScanAsync(newPlayer, item)
        End If

        _currentItem = item
        _previousItem = item

        ' Init playback range from item (fracs need reader total to convert to seconds)
        Dim totalSec As Double = newPlayer.Reader.TotalTime.TotalSeconds
        ' The stored range is held as fractions of the file length. Example: a 200 s file with
        ' StartFrac 0.25 starts at 50 s.
        newPlayer.StartSec = item.StartFrac * totalSec
        ' An end fraction of 0.999 or more counts as "play to the end" and is stored as -1.
        newPlayer.EndSec = If(item.EndFrac >= 0.999, -1.0, item.EndFrac * totalSec)
        SyncRangeSliderFromItem(item)

        ' Starts within the first half second are not sought to, so such items play from the very
        ' beginning on first start. A restart in `SoundButton_Click` seeks to `StartSec` exactly.
        If newPlayer.StartSec > 0.5 Then
            SeekTo(newPlayer, newPlayer.StartSec)
        End If
    End Sub

    Private Sub BeginWaveformScanAsync(pi As PlayerInfo, item As SoundItem)
        If Not _waveformEnabled OrElse pi Is Nothing OrElse pi.Reader Is Nothing OrElse item Is Nothing Then Return
        WaveformControl1.CurrentItem = item
        WaveformControl1.SetTotalDuration(pi.Reader.TotalTime.TotalSeconds)
        WaveformControl1.SetLoading(True)
        ' The generation is bumped before the file check, so callbacks still arriving from any
        ' earlier scan are discarded even when this scan is abandoned.
        Dim myGen As Integer = Interlocked.Increment(_waveformGen)
        Dim audioPath As String = item.FilePath
        If String.IsNullOrWhiteSpace(audioPath) OrElse Not File.Exists(audioPath) Then
            WaveformControl1.SetLoading(False)
            Return
        End If
        StartWaveformBackgroundScan(audioPath, myGen)
    End Sub
    Private Sub StartWaveformBackgroundScan(filePath As String, gen As Integer)
        ' About four peaks per pixel of width, clamped to 120–2000. Example: width 300 gives 1200,
        ' width 600 gives 2000.
        Dim peakCount As Integer = Math.Min(2000, Math.Max(120, WaveformControl1.Width * 4))
        WaveformControl1.BeginIncrementalPeaks(peakCount, filePath)
        System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ComputeWaveformPeaksIncremental(filePath, peakCount,
                                                  Sub(startIndex As Integer, peaks As Single(), done As Boolean)
                                                      ' The generation is checked on the worker and again
                                                      ' inside each posted action, because a newer scan
                                                      ' may start between posting and running.
                                                      If gen <> _waveformGen Then Return
                                                      If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
                                                      If done Then
                                                          Me.BeginInvoke(New Action(Sub()
                                                                                        If gen <> _waveformGen Then Return
                                                                                        WaveformControl1.SetLoading(False)
                                                                                        WaveformControl1.EndIncrementalPeaks(filePath)
                                                                                    End Sub))
                                                      Else
                                                          Me.BeginInvoke(New Action(Sub()
                                                                                        If gen <> _waveformGen Then Return
                                                                                        WaveformControl1.AppendPeaks(startIndex, peaks)
                                                                                    End Sub))
                                                      End If
                                                  End Sub)
                Catch
                    ' On a read error the loading indicator is cleared only if this scan is still
                    ' the current one and the form can still receive posts.
                    If gen = _waveformGen AndAlso Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                        Me.BeginInvoke(New Action(Sub()
                                                      WaveformControl1.SetLoading(False)
                                                      WaveformControl1.EndIncrementalPeaks(filePath)
                                                  End Sub))
                    End If
                End Try
            End Sub)
    End Sub
    ''' <summary>
    ''' Uses its own reader, separate from the playback reader, so scanning never moves the playback
    ''' position. Peaks reach `progress` in index order, followed by one final call with `done`
    ''' True.
    ''' </summary>
    Private Sub ComputeWaveformPeaksIncremental(filePath As String, peakCount As Integer, progress As Action(Of Integer, Single(), Boolean))
        ' A non-positive count falls back to 800 peaks.
        If peakCount <= 0 Then peakCount = 800
        Using reader As New AudioFileReader(filePath)
            Dim sampleProvider As ISampleProvider = reader.ToSampleProvider()
            Dim wf As WaveFormat = sampleProvider.WaveFormat
            Dim channels As Integer = Math.Max(1, wf.Channels)
            Dim totalSeconds As Double = reader.TotalTime.TotalSeconds
            ' A file that reports no length gets only the completion call, with no peaks.
            If totalSeconds <= 0 Then
                progress(0, Nothing, True)
                Return
            End If
            ' Sample frames per peak bucket, at least 1. Example: 180 s at 44100 Hz with 1200
            ' peaks gives 6615 frames per bucket.
            Dim totalSampleFrames As Long = Math.Max(1L, CLng(totalSeconds * wf.SampleRate / peakCount))
            Dim buf As Single() = New Single(8191) {}
            Dim pending As New List(Of Single)()
            Dim done As Integer = 0
            Dim currentPeakSampleCount As Long = 0
            Dim currentPeak As Single = 0.0F
            Dim read As Integer = sampleProvider.Read(buf, 0, buf.Length)
            ' Reading stops once `peakCount` buckets are filled, even if audio remains, so the
            ' peak array never exceeds the size the control was prepared for.
            While read > 0 AndAlso done < peakCount
                Dim i As Integer = 0
                While i < read AndAlso done < peakCount
                    Dim v As Single = 0.0F
                    If channels = 1 Then
                        v = Math.Abs(buf(i))
                    Else
                        ' For multichannel audio each frame contributes its loudest channel, and
                        ' `i` then advances by the channel count.
                        For c As Integer = 0 To channels - 1
                            Dim cv As Single = Math.Abs(buf(i + c))
                            If cv > v Then v = cv
                        Next
                    End If
                    If v > currentPeak Then currentPeak = v
                    currentPeakSampleCount += 1
                    i += channels
                    If currentPeakSampleCount >= totalSampleFrames Then
                        pending.Add(currentPeak)
                        done += 1
                        currentPeak = 0.0F
                        currentPeakSampleCount = 0
                        ' Peaks are sent in batches of 50. The start index is the number of
                        ' finished peaks minus the batch size. Example: after 100 peaks the second
                        ' batch starts at index 50.
                        If pending.Count >= 50 Then
                            progress(done - pending.Count, pending.ToArray(), False)
                            pending.Clear()
                        End If
                    End If
                End While
                read = sampleProvider.Read(buf, 0, buf.Length)
            End While
            ' A final partial bucket still becomes one peak, so the tail of the file is drawn.
            If currentPeakSampleCount > 0 AndAlso done < peakCount Then
                pending.Add(currentPeak)
                done += 1
            End If
            ' Sends whatever is left of the last batch before the completion call.
            If pending.Count > 0 Then
                progress(done - pending.Count, pending.ToArray(), False)
            End If
            progress(0, Nothing, True)
        End Using
    End Sub

    ''' <summary>
    ''' The spectrum event may be raised off the UI thread, so it is posted when `InvokeRequired`
    ''' and run directly otherwise. Any exception is swallowed and never reaches the event's raiser.
    ''' </summary>
    Private Sub OnSpectrumUpdated(sender As Object, e As SpectrumUpdatedEventArgs)
        Try
            If Not _spectrumEnabled Then Return
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            Dim d As New Action(Sub() Me.UpdateSpectrumDisplay(e))
            If Me.InvokeRequired Then
                Me.BeginInvoke(d)
            Else
                d()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Note name with octave, middle C (60) being C4; "-" outside 0..127.
    ''' </summary>
    Private Function GetMidiNoteName(note As Integer) As String
        If note < 0 OrElse note > 127 Then Return "-"
        Dim names As String() = {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}
        ' Octave is note \ 12 - 1. Example: 61 gives names(1) "C#" and octave 4, so "C#4". Note 0
        ' gives "C-1".
        Return names(note Mod 12) & (note \ 12 - 1).ToString()
    End Function

    Private Sub UpdateSpectrumDisplay(e As SpectrumUpdatedEventArgs)
        ' The enabled flag is checked again because spectrum display may be switched off between
        ' posting and running.
        If e Is Nothing OrElse Not _spectrumEnabled Then Return
        SpectrumControl1.Update(e.Levels)
    End Sub

End Class
