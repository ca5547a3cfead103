' Drives a sound-button player with NAudio. It sends MIDI Time Code, hosts a per-sound MIDI
' settings dialog and handles play, restart, pause and resume clicks. It also scans waveform peaks
' in the background, tidies up finished players, keeps the lyrics view in step with playback and
' stops everything. Player state lives in PlayerInfo objects in _activePlayers, and buttons map to
' sounds through _soundButtonMap. The IsPaused and IsStopped flags and _isUserStopping are set
' before any deliberate stop, so the stop handlers skip it. Pause, seek and lyric clicks act only
' on the first active player.
Imports NAudio.Wave
Imports NAudio.Midi

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Sends the full-frame message once, then keeps quarter frames flowing up to the current
    ''' position. Errors from the MIDI device are swallowed, so playback carries on if output fails.
    ''' The label is updated even when no MIDI output is open.
    ''' </summary>
    Private Sub SendMtc(pi As PlayerInfo, positionSeconds As Double)
        If pi Is Nothing OrElse pi.Item Is Nothing OrElse Not pi.Item.MtcEnabled Then Return

        UpdateMtcLabel(positionSeconds)

        If _midiOut Is Nothing Then Return

        Try
            ' Quarter frames run at four per video frame. For example, 2.0 s at 30 fps gives
            ' quarter 240.
            Dim currentQuarter = CLng(Math.Floor(Math.Max(0, positionSeconds) * _mtcFps * 4))

            ' A position earlier than the last quarter sent means a backward seek or restart. The
            ' full-frame flag is cleared so the receiver is told the new absolute time before
            ' quarter frames resume.
            If currentQuarter < pi.LastMtcQuarter Then
                pi.LastMtcQuarter = currentQuarter - 1
                pi.MtcFullFrameSent = False
            End If

            If Not pi.MtcFullFrameSent Then
                SendMtcFullFrame(positionSeconds)
                ' Setting the counter one below the current quarter makes the loop below send
                ' exactly the current quarter right after the full frame.
                pi.LastMtcQuarter = currentQuarter - 1
                pi.MtcFullFrameSent = True
            End If

            ' Catches up on every quarter missed since the last call. If 236 was last sent and the
            ' position is now at 240, quarters 237 to 240 go out in order.
            While pi.LastMtcQuarter < currentQuarter
                pi.LastMtcQuarter += 1
                SendMtcQuarterFrame(pi.LastMtcQuarter)
            End While
        Catch
        End Try
    End Sub

    ' MTC rate codes: 0 = 24 fps, 1 = 25 fps, 2 = 29.97 fps drop-frame, 3 = 30 fps.
    Private Function MtcRateCode() As Integer
        ' The position in this array is the rate code, so a frame rate not listed here gives -1.
        Return Array.IndexOf({24, 25, 29, 30}, _mtcFps)
    End Function

    ''' <summary>
    ''' Encodes the position as a SysEx full-frame message. For example, 3725.5 s at 30 fps gives
    ''' 111765 frames, so frames 15, seconds 5, minutes 2 and hours 1. The rate/hour byte is then (3
    ''' &lt;&lt; 5) Or 1 = &amp;H61. Hours wrap at 24.
    ''' </summary>
    Private Sub SendMtcFullFrame(positionSeconds As Double)
        Dim totalFrames = CLng(Math.Floor(Math.Max(0, positionSeconds) * _mtcFps))
        Dim frames As Integer = CInt(totalFrames Mod _mtcFps)
        Dim totalSeconds = totalFrames \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)

        ' Full-frame rate/hour byte: bits 6-5 = rate code, bits 4-0 = hours (0-23)
        Dim rateHourByte As Integer = (MtcRateCode() << 5) Or (hours And &H1F)

        ' Layout: SysEx start, universal real-time ID, all-devices ID, MTC sub-ID, full-frame
        ' sub-ID, the four time bytes, then SysEx end.
        _midiOut.SendBuffer(New Byte() {&HF0, &H7F, &H7F, &H1, &H1,
                                       CByte(rateHourByte), CByte(minutes), CByte(seconds), CByte(frames), &HF7})
    End Sub

    ''' <summary>
    ''' Sends one of the eight MTC quarter-frame pieces. The piece type is the quarter number mod 8,
    ''' and the time fields come from the frame that quarter falls in. For example, quarter 13 is in
    ''' frame 3 and carries piece 5, the high bits of minutes.
    ''' </summary>
    Private Sub SendMtcQuarterFrame(quarterNumber As Long)
        Dim frameNumber = quarterNumber \ 4
        Dim frames As Integer = CInt(frameNumber Mod _mtcFps)
        Dim totalSeconds = frameNumber \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)
        Dim messageType As Integer = CInt(quarterNumber Mod 8)
        Dim value As Integer

        ' Even pieces carry the low nibble of a field. Odd pieces carry its high bits, and piece 7
        ' also packs the rate code into bits 1 and 2.
        Select Case messageType
            Case 0 : value = frames And &HF
            Case 1 : value = (frames >> 4) And &H1
            Case 2 : value = seconds And &HF
            Case 3 : value = (seconds >> 4) And &H3
            Case 4 : value = minutes And &HF
            Case 5 : value = (minutes >> 4) And &H3
            Case 6 : value = hours And &HF
            Case Else : value = ((hours >> 4) And &H1) Or (MtcRateCode() << 1)
        End Select

        ' NAudio packs a short message with the status byte in the low byte, so F1 is the status
        ' and the data byte (type in the high nibble, value in the low) sits above it.
        _midiOut.Send(&HF1 Or ((messageType << 4) Or value) << 8)
    End Sub

    Private Sub MIDI设置ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MIDI设置ToolStripMenuItem.Click
        ' The context menu's Tag holds the sound item it was opened on, so a menu not opened over
        ' a sound does nothing.
        Dim item As SoundItem = TryCast(cmsSound.Tag, SoundItem)
        If item Is Nothing Then Return
        ShowMidiSettingsDialog(item)
    End Sub

    ''' <summary>
    ''' Builds a modal dialog in code for one item's MIDI channel, note, velocity and enable flags.
    ''' The item is written back and saved only when the dialog closes with OK.
    ''' </summary>
    Private Sub ShowMidiSettingsDialog(item As SoundItem)
        Using psd As New Form() With {
            .Text = "GaltaTec MIDI 设置",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(430, 270),
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ShowInTaskbar = False,
            .BackColor = ThemeColors.BgDark,
            .ForeColor = ThemeColors.TextWhite
        }
            ' Stored values are clamped into each control's range first, because NumericUpDown
            ' rejects a Value outside Minimum and Maximum.
            Dim numChannel As New NumericUpDown() With {
                .Location = New Point(135, 22), .Size = New Size(80, 26),
                .Minimum = 1, .Maximum = 16,
                .Value = Math.Max(1, Math.Min(16, item.MidiChannel))
            }
            ' -1 is kept as a valid value and means no note is assigned.
            Dim numNote As New NumericUpDown() With {
                .Location = New Point(135, 60), .Size = New Size(80, 26),
                .Minimum = -1, .Maximum = 127,
                .Value = Math.Max(-1, Math.Min(127, item.MidiNote))
            }
            Dim lblNote As New Label() With {
                .Location = New Point(225, 60), .Size = New Size(85, 26),
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = ThemeColors.TextWhite
            }
            Dim btnClearKey As New Button() With {
                .Location = New Point(315, 60), .Size = New Size(90, 26),
                .Text = "清空按键"
            }
            Dim numVelocity As New NumericUpDown() With {
                .Location = New Point(135, 98), .Size = New Size(80, 26),
                .Minimum = 1, .Maximum = 127,
                .Value = Math.Max(1, Math.Min(127, item.MidiVelocity))
            }
            Dim chkReceive As New CheckBox() With {
                .Location = New Point(135, 132), .Size = New Size(240, 25),
                .Text = "接收 Note 触发按钮",
                .Checked = item.MidiReceiveEnabled
            }
            Dim chkSend As New CheckBox() With {
                .Location = New Point(135, 159), .Size = New Size(240, 25),
                .Text = "按钮触发时发送 Note",
                .Checked = item.MidiSendEnabled
            }
            Dim chkMtc As New CheckBox() With {
                .Location = New Point(135, 186), .Size = New Size(240, 25),
                .Text = "播放时发送 MTC（30 fps）",
                .Checked = item.MtcEnabled
            }
            Dim btnLearn As New Button() With {
                .Location = New Point(225, 20), .Size = New Size(180, 30),
                .Text = "学习 MIDI 按键"
            }
            Dim btnOK As New Button() With {
                .Location = New Point(249, 225), .Size = New Size(75, 30),
                .Text = "确定", .DialogResult = DialogResult.OK
            }
            Dim btnCancel As New Button() With {
                .Location = New Point(330, 225), .Size = New Size(75, 30),
                .Text = "取消", .DialogResult = DialogResult.Cancel
            }

            ' Every button listed here gets the same flat dark style, and none of them takes part
            ' in tab order.
            For Each b In New Button() {btnLearn, btnClearKey, btnOK, btnCancel}
                b.BackColor = Color.FromArgb(60, 60, 60)
                b.ForeColor = Color.White
                b.FlatStyle = FlatStyle.Flat
                b.FlatAppearance.BorderSize = 0
                b.UseVisualStyleBackColor = False
                b.TabStop = False
            Next

            psd.Controls.AddRange(New Control() {
                New Label() With {.Text = "通道", .Location = New Point(20, 25), .AutoSize = True},
                New Label() With {.Text = "Note（-1=无）", .Location = New Point(20, 63), .AutoSize = True},
                New Label() With {.Text = "力度", .Location = New Point(20, 101), .AutoSize = True},
                numChannel, numNote, numVelocity, lblNote, btnClearKey,
                chkReceive, chkSend, chkMtc, btnLearn, btnOK, btnCancel
            })

            ' Shows the note name with its octave, where middle C is octave 4. For example, 60
            ' becomes "C4" and 69 becomes "A4"; negative values show the empty marker.
            Dim updateLabel As Action = Sub()
                                            Dim noteValue As Integer = CInt(numNote.Value)
                                            If noteValue < 0 Then
                                                lblNote.Text = "(无)"
                                            Else
                                                lblNote.Text = New String() {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}(noteValue Mod 12) & ((noteValue \ 12) - 1).ToString()
                                            End If
                                        End Sub
            AddHandler numNote.ValueChanged, Sub() updateLabel()
            AddHandler btnClearKey.Click, Sub() numNote.Value = -1
            ' Called once so the label is filled before the dialog is shown, not only after the
            ' first change.
            updateLabel()
            ' Toggles learn mode. While the form-wide _midiLearnCallback is set, a call to it
            ' writes the received channel, note and velocity into the controls and then clears
            ' itself. Clicking again cancels.
            AddHandler btnLearn.Click, Sub()
                                           If _midiLearnCallback IsNot Nothing Then
                                               _midiLearnCallback = Nothing
                                               btnLearn.Text = "学习 MIDI 按键"
                                           Else
                                               _midiLearnCallback = Sub(ch, note, vel)
                                                                        numChannel.Value = Math.Max(1, Math.Min(16, ch))
                                                                        ' A learned note is clamped to 0..127, so learning
                                                                        ' never yields the -1 "no note" value.
                                                                        numNote.Value = Math.Max(0, Math.Min(127, note))
                                                                        numVelocity.Value = Math.Max(1, Math.Min(127, vel))
                                                                        _midiLearnCallback = Nothing
                                                                        btnLearn.Text = "学习 MIDI 按键"
                                                                    End Sub
                                               btnLearn.Text = "学习中（点击取消）"
                                           End If
                                       End Sub
            psd.AcceptButton = btnOK
            psd.CancelButton = btnCancel

            ' AcceptButton and CancelButton let Enter and Esc close the dialog with the matching
            ' result.
            If psd.ShowDialog(Me) = DialogResult.OK Then
                item.MidiChannel = Convert.ToInt32(numChannel.Value)
                item.MidiNote = Convert.ToInt32(numNote.Value)
                item.MidiVelocity = Convert.ToInt32(numVelocity.Value)
                item.MidiReceiveEnabled = chkReceive.Checked
                item.MidiSendEnabled = chkSend.Checked
                item.MtcEnabled = chkMtc.Checked
                SaveItemSettings(item)
                ' Invalidating the item's button makes it repaint with the new settings.
                Dim btn = FindButtonForItem(item)
                If btn IsNot Nothing Then btn.Invalidate()
                Label5.Text = "MIDI 设置已保存：" & item.DisplayName()
            End If
            ' Clears the learn callback however the dialog closed, so a later call cannot write
            ' into disposed controls.
            _midiLearnCallback = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Decides what a sound-button click does. A playing sound restarts from its start position, a
    ''' paused one resumes, and an idle one starts through PlayItem. sendMidi is False when the
    ''' click comes from incoming MIDI, so a received note is not echoed back.
    ''' </summary>
    Private Sub SoundButton_Click(sender As Object, e As EventArgs, Optional sendMidi As Boolean = True)
        If _isDragMode Then Return

        If _currentOutputDeviceId < 0 Then
            Label5.Text = "声卡未启用，请先在全局设置中选择输出设备"
            Return
        End If

        Dim btn As Button = TryCast(sender, Button)
        If btn IsNot Nothing AndAlso _soundButtonMap.ContainsKey(btn) Then
            Dim item As SoundItem = _soundButtonMap(btn)
            If item Is Nothing Then Return

            ' Shows the MTC time right away, using the player's current position if it exists or 0
            ' otherwise.
            If item.MtcEnabled Then
                Dim initPos As Double = 0
                Dim initPi = FindPlayerForItem(item)
                If initPi IsNot Nothing AndAlso initPi.Reader IsNot Nothing Then
                    initPos = initPi.Reader.CurrentTime.TotalSeconds
                End If
                UpdateMtcLabel(initPos)
            End If

            If _kbSelectedBtn IsNot btn Then ClearKeyboardSelection()

            Dim existingPlayer As PlayerInfo = FindPlayerForItem(item)

            If sendMidi Then
                ' The second argument is True when this click starts or resumes playback, and
                ' False when it restarts a sound that is already playing.
                SendMidiNote(item, (existingPlayer Is Nothing OrElse existingPlayer.IsPaused))
            End If

            If existingPlayer IsNot Nothing Then
                If Not existingPlayer.IsPaused Then
                    ' Playing: restart from the start position
                    Dim savedPos As Double = existingPlayer.StartSec

                    ' Both flags are set before stopping, so OnPlaybackStopped returns early at
                    ' its flag check. The stop is not treated as a natural end that would trigger
                    ' looping.
                    existingPlayer.IsStopped = True
                    existingPlayer.IsPaused = True

                    ' The handler is detached before Stop and Dispose, so the old output's stopped
                    ' event has nothing to reach.
                    DetachWaveOutHandler(existingPlayer)

                    Try
                        existingPlayer.WaveOut.Stop()
                    Catch
                    End Try
                    Try
                        existingPlayer.WaveOut.Dispose()
                    Catch
                    End Try

                    ' Seeks the reader back to the start position and resets the smoothed position
                    ' display. The pitch shifter, if any, is also reset.
                    Try
                        If existingPlayer.Reader IsNot Nothing Then
                            existingPlayer.Reader.CurrentTime = TimeSpan.FromSeconds(savedPos)
                            If existingPlayer.PitchShifter IsNot Nothing Then
                                existingPlayer.PitchShifter.Reset()
                            End If
                            ResetSmoothPos(existingPlayer, savedPos)
                        End If
                    Catch
                    End Try

                    ' Checked again because the device may have been turned off while the old
                    ' output was being torn down.
                    If _currentOutputDeviceId < 0 Then
                        Label5.Text = "声卡未启用，请先在全局设置中选择输出设备"
                        Return
                    End If
                    ' A disposed output cannot be reused, so a new one is built on the current
                    ' device. It plays through the player's Spectrum provider, and its latency is
                    ' the spectrum delay setting.
                    existingPlayer.WaveOut = New WaveOutEvent() With {
                        .DeviceNumber = _currentOutputDeviceId,
                        .DesiredLatency = _spectrumDelayMs
                    }
                    existingPlayer.WaveOut.Init(existingPlayer.Spectrum, False)
                    AttachWaveOutHandler(existingPlayer)
                    Try
                        existingPlayer.WaveOut.Play()
                        existingPlayer.IsPaused = False
                        existingPlayer.IsStopped = False
                    Catch ex As Exception
                        Label5.Text = "重新播放失败：" & ex.Message
                        Return
                    End Try

                    HighlightButtonState(btn, True, False)

                    Dim reTotal As Double = existingPlayer.Reader.TotalTime.TotalSeconds
                    If reTotal > 0 Then
                        ' The waveform cursor takes a 0..1 fraction. For example, a start of 30 s
                        ' in a 120 s file puts it at 0.25.
                        WaveformControl1.SetPosition(savedPos / reTotal)
                    End If

                    Label5.Text = "从头开始：" & item.DisplayName()
                Else
                    ' Paused: resume
                    Try
                        ' A player left stopped by StopAllPlayback(True) has no running output, so
                        ' the output is rebuilt before Play.
                        If existingPlayer.IsStopped Then
                            RecreatePlayerOutput(existingPlayer, 0)
                        End If
                        existingPlayer.WaveOut.Play()
                        existingPlayer.IsPaused = False
                        existingPlayer.IsStopped = False
                        HighlightButtonState(btn, True, False)
                        Label5.Text = "已继续：" & item.DisplayName()
                    Catch ex As Exception
                        Label5.Text = "继续失败：" & ex.Message
                    End Try
                End If
            Else
                PlayItem(item, btn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles pause on the first active player only. Resuming goes through the same rebuild path
    ''' as SoundButton_Click when the player was stopped.
    ''' </summary>
    Private Sub btnPause_Click(sender As Object, e As EventArgs) Handles btnPause.Click
        If _activePlayers.Count = 0 Then Return
        Dim player As PlayerInfo = _activePlayers(0)
        If player.IsPaused Then
            If player.WaveOut IsNot Nothing Then
                If player.IsStopped Then
                    RecreatePlayerOutput(player, 0)
                End If
                player.WaveOut.Play()
                player.IsPaused = False
                player.IsStopped = False
                If player.Button IsNot Nothing Then
                    HighlightButtonState(player.Button, True, False)
                End If
                Label5.Text = "已继续：" & player.Item.DisplayName()
            End If
        Else
            If player.Reader IsNot Nothing Then
                Dim pos As Double = player.Reader.CurrentTime.TotalSeconds
                ' PausedAt is kept in bytes: seconds times AverageBytesPerSecond. For example, 10
                ' s of 44.1 kHz 16-bit stereo (176400 B/s) gives 1764000. Math.Max(1, ...) keeps
                ' the factor from being zero.
                player.PausedAt = CLng(pos * Math.Max(1, player.Reader.WaveFormat.AverageBytesPerSecond))
                ' The smoothing anchor is pinned to the pause position and its stopwatch reset, so
                ' the displayed time stops where playback stopped.
                player.SmoothPosAnchor = pos
                player.SmoothPosSW.Reset()
                player.SmoothPosPrevRaw = pos
            End If
            player.WaveOut.Pause()
            player.IsPaused = True
            If player.Button IsNot Nothing Then
                HighlightButtonState(player.Button, True, True)
            End If
            Label5.Text = "已暂停：" & player.Item.DisplayName()
        End If
    End Sub

    ''' <summary>
    ''' Matches by reference and returns the first player for the item, or Nothing when the item is
    ''' not playing.
    ''' </summary>
    Private Function FindPlayerForItem(item As SoundItem) As PlayerInfo
        For Each p As PlayerInfo In _activePlayers
            If p.Item Is item Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts an incremental peak scan on a thread-pool thread. Peak batches are sent to the UI
    ''' thread as they come in. gen marks this scan so batches from an older scan are dropped.
    ''' </summary>
    Private Sub StartWaveformBackgroundScan(filePath As String, gen As Integer)
        ' Example: a 300 px wide control gives 1200 peaks. The result is never below 120, and it
        ' is capped at 2000.
        Dim peakCount = Math.Min(2000, Math.Max(120, WaveformControl1.Width * 4))
        ' Readies the control for peakCount peaks before any batch can arrive from the worker.
        WaveformControl1.BeginIncrementalPeaks(peakCount, filePath)

        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ComputeWaveformPeaksIncremental(filePath, peakCount,
                        Sub(startIdx, batch, isDone)
                            ' The final "done" call is not forwarded. Batches after the form is
                            ' disposed or before its handle exists are dropped, because
                            ' BeginInvoke needs a live handle.
                            If Not isDone AndAlso Not IsDisposed AndAlso IsHandleCreated Then
                                BeginInvoke(New Action(Sub()
                                                           ' Checked on the UI thread: if a newer scan has
                                                           ' started since, this batch belongs to an old file
                                                           ' and is ignored.
                                                           If WaveformControl1.PeaksVersion = gen Then
                                                               WaveformControl1.AppendIncrementalPeaks(startIdx, batch, gen)
                                                           End If
                                                       End Sub))
                            End If
                        End Sub)
                Catch
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Reads the whole file and reduces it to peakCount values. Each value is the largest absolute
    ''' sample in its bin, across all channels. Peaks are reported in batches of 50 as (start index,
    ''' values, False), then a final (0, Nothing, True).
    ''' </summary>
    Private Sub ComputeWaveformPeaksIncremental(filePath As String, peakCount As Integer,
                                                 progress As Action(Of Integer, Single(), Boolean))
        If peakCount <= 0 Then peakCount = 800
        Using reader As New NAudio.Wave.AudioFileReader(filePath)
            Dim sampleProvider As NAudio.Wave.ISampleProvider = reader.ToSampleProvider()
            Dim format As NAudio.Wave.WaveFormat = sampleProvider.WaveFormat
            Dim channels As Integer = Math.Max(1, format.Channels)
            Dim totalSeconds As Double = reader.TotalTime.TotalSeconds
            If totalSeconds <= 0 Then
                progress(0, Nothing, True)
                Return
            End If

            ' Frames per bin. For example, 180 s at 44100 Hz with 1200 peaks gives 6615 frames per
            ' peak. The bin is at least 1 frame for very short files.
            Dim targetBinSize As Long = Math.Max(1L, CLng(totalSeconds * format.SampleRate / peakCount))

            Dim buffer As Single() = New Single(8191) {}
            Dim batch As New Collections.Generic.List(Of Single)()
            Dim totalPeaks As Integer = 0
            Dim frameInBin As Long = 0
            Dim channelMax As Single = 0.0F

            Dim samplesRead As Integer = sampleProvider.Read(buffer, 0, buffer.Length)
            ' Both loops also stop once peakCount peaks exist, so rounding in the bin size can
            ' never produce extra peaks.
            While samplesRead > 0 AndAlso totalPeaks < peakCount
                Dim pos As Integer = 0
                While pos < samplesRead AndAlso totalPeaks < peakCount
                    ' Peak across all channels for each frame
                    Dim frameMax As Single = 0.0F
                    If channels = 1 Then
                        frameMax = Math.Abs(buffer(pos))
                    Else
                        For ch As Integer = 0 To channels - 1
                            Dim val As Single = Math.Abs(buffer(pos + ch))
                            If val > frameMax Then frameMax = val
                        Next
                    End If
                    If frameMax > channelMax Then channelMax = frameMax
                    frameInBin += 1
                    ' The read position moves one whole frame at a time, so each bin counts
                    ' frames, not single samples.
                    pos += channels

                    If frameInBin >= targetBinSize Then
                        batch.Add(channelMax)
                        totalPeaks += 1
                        channelMax = 0.0F
                        frameInBin = 0
                        If batch.Count >= 50 Then
                            ' The start index is the index of the first peak in this batch. For
                            ' example, when the batch fills at totalPeaks = 100, its peaks start
                            ' at index 50.
                            progress(totalPeaks - batch.Count, batch.ToArray(), False)
                            batch.Clear()
                        End If
                    End If
                End While
                samplesRead = sampleProvider.Read(buffer, 0, buffer.Length)
            End While

            ' partial last bin
            If frameInBin > 0 AndAlso totalPeaks < peakCount Then
                ' Leftover frames at the end become one last, shorter bin if there is still room
                ' for a peak.
                batch.Add(channelMax)
                totalPeaks += 1
            End If
            If batch.Count > 0 Then
                progress(totalPeaks - batch.Count, batch.ToArray(), False)
            End If

            progress(0, Nothing, True)
        End Using
    End Sub

    ''' <summary>
    ''' The spectrum event can arrive off the UI thread. The control update is posted with
    ''' BeginInvoke in that case and called directly otherwise.
    ''' </summary>
    Private Sub OnSpectrumUpdated(sender As Object, e As SpectrumUpdatedEventArgs)
        If _spectrumEnabled AndAlso Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            Dim update As Action = Sub() SpectrumControl1.UpdateSpectrum(e.Spectrum)
            If Me.InvokeRequired Then
                Me.BeginInvoke(update)
                Return
            End If
            update()
        End If
    End Sub

    ''' <summary>
    ''' Handles an output's stopped event. It removes the finished player, then starts the next
    ''' sound based on the loop settings.
    ''' </summary>
    Private Sub OnPlaybackStopped(pi As PlayerInfo, playbackGeneration As Integer)
        ' Events from an output whose generation no longer matches the player's current one are
        ' ignored. A closing form is also ignored.
        If playbackGeneration <> pi.WaveOutGeneration OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() OnPlaybackStopped(pi, playbackGeneration)))
            Return
        End If

        ' Deliberate stops set these flags first, so only a natural end of playback passes this
        ' check.
        If _isUserStopping OrElse Not _activePlayers.Contains(pi) OrElse pi.IsStopped OrElse pi.IsPaused Then Return

        Dim item As SoundItem = pi.Item
        Dim btn As Button = pi.Button

        If btn IsNot Nothing Then
            HighlightButton(btn, False)
        End If
        _playerButtonMap.Remove(pi)
        pi.CloseAll()
        _activePlayers.Remove(pi)

        Try
            ' Loop rules, in priority order: the item's own single loop, then global loop-one,
            ' then loop-all moving to the next item in the current bank.
            If item IsNot Nothing AndAlso item.SingleLoop AndAlso btn IsNot Nothing Then
                PlayItem(item, btn)
            ElseIf _loopOne AndAlso item IsNot Nothing AndAlso btn IsNot Nothing Then
                PlayItem(item, btn)
            ElseIf _loopAll AndAlso item IsNot Nothing AndAlso _currentBank IsNot Nothing Then
                Dim items = _currentBank.Items
                If items.Count > 0 Then
                    Dim nextIndex = items.IndexOf(item) + 1
                    ' Wraps to the first item after the last. For example, with 5 items, the item
                    ' at index 4 gives next index 5, which becomes 0. An item not in the bank
                    ' gives IndexOf -1, so index 0.
                    If nextIndex >= items.Count Then nextIndex = 0
                    Dim nextItem = items(nextIndex)
                    Dim nextBtn = FindButtonForItem(nextItem)
                    If nextBtn IsNot Nothing Then
                        PlayItem(nextItem, nextBtn)
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reverse lookup through the button-to-item map by reference. It returns the first button
    ''' found, or Nothing.
    ''' </summary>
    Private Function FindButtonForItem(item As SoundItem) As Button
        If item Is Nothing Then Return Nothing
        For Each kvp In _soundButtonMap
            If kvp.Value Is item Then Return kvp.Key
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Polling fallback that removes players whose output stopped on its own. It does nothing while
    ''' a user stop is in progress.
    ''' </summary>
    Private Sub CleanupFinishedPlayers()
        If _isUserStopping Then Return
        ' Iterates backwards so RemoveAt does not shift players that are still to be checked.
        For i As Integer = _activePlayers.Count - 1 To 0 Step -1
            Dim pi As PlayerInfo = _activePlayers(i)
            Try
                If pi.WaveOut.PlaybackState = PlaybackState.Stopped AndAlso Not pi.IsPaused AndAlso Not pi.IsStopped Then
                    If _playerButtonMap.ContainsKey(pi) Then
                        Dim btn As Button = _playerButtonMap(pi)
                        If btn IsNot Nothing Then HighlightButton(btn, False)
                        _playerButtonMap.Remove(pi)
                    End If
                    pi.CloseAll()
                    _activePlayers.RemoveAt(i)
                End If
            Catch
                Try
                    pi.CloseAll()
                Catch
                End Try
                If i < _activePlayers.Count Then _activePlayers.RemoveAt(i)
            End Try
        Next
        ' The playback panel is hidden once no players remain.
        If _activePlayers.Count = 0 Then
            TableLayoutPanel4.Visible = False
        End If
    End Sub

    Private Sub HighlightButton(btn As Button, playing As Boolean)
        HighlightButtonState(btn, playing, False)
    End Sub

    ''' <summary>
    ''' Orange means playing, gold means paused, and anything else, including paused without
    ''' playing, shows the inactive colour.
    ''' </summary>
    Private Sub HighlightButtonState(btn As Button, playing As Boolean, paused As Boolean)
        If btn Is Nothing Then Return

        If playing AndAlso Not paused Then
            btn.BackColor = ThemeColors.PlayingOrange
        ElseIf playing AndAlso paused Then
            btn.BackColor = ThemeColors.ContinueGold
        Else
            btn.BackColor = ThemeColors.ModeInactive
        End If

        btn.ForeColor = ThemeColors.TextWhite
        btn.Invalidate()
    End Sub

    Private Function FormatChannelText(channels As Integer) As String
        If channels <= 0 Then Return "未知"
        If channels = 1 Then Return "单声道"
        If channels = 2 Then Return "立体声"
        Return channels.ToString() & " 声道"
    End Function

    ''' <summary>
    ''' Uses binary units with two decimals in the current culture. For example, 1536 gives "1.50
    ''' KB", and 1048576 is the first value shown in MB.
    ''' </summary>
    Private Function FormatFileSizeText(bytes As Long) As String
        If bytes <= 0 Then Return "未知"
        If bytes >= 1048576 Then
            Return (bytes / 1024 / 1024).ToString("F2") & " MB"
        ElseIf bytes >= 1024 Then
            Return (bytes / 1024).ToString("F2") & " KB"
        End If
        Return bytes.ToString() & " B"
    End Function

    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        ' Opens the title-bar menu just below the button's bottom-left corner.
        TitleBarMenu.Show(Button18, 0, Button18.Height)
    End Sub

    ''' <summary>
    ''' Moves the lyrics panel to the playback time and syncs the lyrics grid. The grid sync is
    ''' skipped while the user holds the left mouse button on it.
    ''' </summary>
    Private Sub UpdateLyricsPosition(pos As Double)
        If Panel3 Is Nothing OrElse Not Panel3.HasLyrics Then Return
        Dim posMs As Integer = CInt(pos * 1000)
        Panel3.SetPosition(posMs)
        ' Sync lyrics list selection
        If _lyricsListEnabled AndAlso Not _listBox2UserClick Then
            Dim idx = Panel3.ActiveIndex
            If idx >= 0 AndAlso idx < dgvLyrics.Rows.Count Then
                If dgvLyrics.CurrentRow Is Nothing OrElse dgvLyrics.CurrentRow.Index <> idx Then
                    dgvLyrics.CurrentCell = dgvLyrics.Rows(idx).Cells(0)
                    dgvLyrics.Rows(idx).Selected = True
                End If
                ' Reset suppressed flag when Panel3 has moved past the clicked line
                If _listBox2SuppressCenter AndAlso idx <> _suppressedCenterIndex Then
                    _listBox2SuppressCenter = False
                End If
                ' Centers only when the active line changes, so the grid is not scrolled on every
                ' position update.
                If Not _listBox2SuppressCenter AndAlso idx <> _lastCenteredIndex Then
                    CenterListBoxOnIndex(idx)
                    _lastCenteredIndex = idx
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls so the row sits in the middle of the visible rows. For example, a 210 px tall grid
    ''' with 21 px rows shows 10 rows, so index 20 gives top row 16. The top row is never below 0.
    ''' </summary>
    Private Sub CenterListBoxOnIndex(idx As Integer)
        Dim rowHeight As Integer = If(dgvLyrics.RowTemplate.Height > 0, dgvLyrics.RowTemplate.Height, 21)
        Dim visibleRows As Integer = Math.Max(1, dgvLyrics.ClientSize.Height \ rowHeight)
        Dim top As Integer = Math.Max(0, idx - (visibleRows - 1) \ 2)
        If dgvLyrics.FirstDisplayedScrollingRowIndex <> top Then
            dgvLyrics.FirstDisplayedScrollingRowIndex = top
        End If
    End Sub

    Private Sub Panel3_LineClicked(timeMs As Integer) Handles Panel3.LineClicked
        ' -1 tells SeekToTimeMs that the click came from the panel, not the grid, so it syncs the
        ' grid through UpdateLyricsPosition.
        SeekToTimeMs(timeMs, -1)
    End Sub

    Private Sub dgvLyrics_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvLyrics.MouseDown
        If e.Button = MouseButtons.Left Then
            _listBox2UserClick = True
        End If
    End Sub

    ''' <summary>
    ''' The press flag is cleared first so position updates resume. A left click on a row with a
    ''' valid time then seeks there. Centering is held off so the grid does not jump away from the
    ''' line clicked.
    ''' </summary>
    Private Sub dgvLyrics_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvLyrics.MouseUp
        _listBox2UserClick = False
        If e.Button = MouseButtons.Left Then
            Dim hit = dgvLyrics.HitTest(e.X, e.Y)
            Dim idx = hit.RowIndex
            If idx >= 0 AndAlso idx < _currentLyrics.Count Then
                Dim ms = _currentLyrics(idx).TimeMs
                If ms >= 0 Then
                    _listBox2SuppressCenter = True
                    _suppressedCenterIndex = idx
                    SeekToTimeMs(ms, idx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seeks the first active player to a lyric time, clamped to the file length. Playing and
    ''' paused players are both moved: PausedAt and the smoothed position are updated too, so
    ''' resuming starts from the new time.
    ''' </summary>
    Private Sub SeekToTimeMs(timeMs As Integer, Optional clickedIdx As Integer = -1)
        If _activePlayers.Count = 0 Then Return
        Dim pi As PlayerInfo = _activePlayers(0)
        If pi Is Nothing OrElse pi.Reader Is Nothing Then Return
        Try
            Dim seekSec As Double = timeMs / 1000.0
            Dim total As Double = pi.Reader.TotalTime.TotalSeconds
            If seekSec > total Then seekSec = total
            pi.Reader.CurrentTime = TimeSpan.FromSeconds(seekSec)
            If pi.PitchShifter IsNot Nothing Then pi.PitchShifter.Reset()
            pi.PausedAt = CLng(seekSec * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
            ResetSmoothPos(pi, seekSec)
            If total > 0 Then WaveformControl1.SetPosition(seekSec / total)
            Label2.Text = "已播 " & FormatTime(seekSec)
            Label3.Text = "剩余 " & FormatTime(Math.Max(0, total - seekSec))
            Label5.Text = "跳转到唱词 " & FormatTime(seekSec)
            ' Grid clicks set the row and the panel's active line directly. Other callers go
            ' through UpdateLyricsPosition, which works out the line from the time.
            If clickedIdx < 0 Then
                UpdateLyricsPosition(seekSec)
            End If
            If clickedIdx >= 0 Then
                If clickedIdx < dgvLyrics.Rows.Count Then
                    dgvLyrics.CurrentCell = dgvLyrics.Rows(clickedIdx).Cells(0)
                    dgvLyrics.Rows(clickedIdx).Selected = True
                End If
                Panel3.ActivateLine(clickedIdx)
            End If
        Catch ex As Exception
            Label5.Text = "跳转失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Stops every player. With preserveCurrent, players are kept, stopped and marked paused and
    ''' stopped at their current position. A later resume then rebuilds the output and continues
    ''' from there. Otherwise all players are closed and the display is reset.
    ''' </summary>
    Private Sub StopAllPlayback(Optional preserveCurrent As Boolean = False)
        ' Set for the whole operation so OnPlaybackStopped and CleanupFinishedPlayers ignore the
        ' stops made here.
        _isUserStopping = True
        If preserveCurrent Then
            Dim primaryPosition As Double = 0
            For Each pi In _activePlayers
                Try
                    If pi.Reader IsNot Nothing Then
                        If pi.IsPaused OrElse pi.IsStopped Then
                            ' A player that is already paused or stopped has its position taken
                            ' from PausedAt, in bytes, converted back to seconds.
                            primaryPosition = pi.PausedAt / Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond)
                        Else
                            primaryPosition = pi.Reader.CurrentTime.TotalSeconds
                            pi.PausedAt = CLng(primaryPosition * Math.Max(1, pi.Reader.WaveFormat.AverageBytesPerSecond))
                        End If
                        ' The reader is placed at the saved position, clamped to 0..total length,
                        ' so a resume starts exactly there.
                        pi.Reader.CurrentTime = TimeSpan.FromSeconds(
                            Math.Max(0, Math.Min(pi.Reader.TotalTime.TotalSeconds, primaryPosition)))
                        ResetSmoothPos(pi, primaryPosition)
                    End If
                    If pi.WaveOut IsNot Nothing Then
                        pi.WaveOut.Stop()
                    End If
                    pi.IsPaused = True
                    pi.IsStopped = True
                Catch
                End Try
            Next
            _isUserStopping = False
            For Each btn In _soundButtonMap.Keys
                HighlightButton(btn, False)
            Next
            If _activePlayers.Count > 0 Then
                Dim activePi = _activePlayers(0)
                If activePi.Button IsNot Nothing Then
                    activePi.Button.Invalidate()
                End If
            End If
        Else
            ' Every player is closed, even if closing another one throws, before the lists are
            ' cleared.
            For Each pi In _activePlayers
                Try
                    pi.CloseAll()
                Catch
                End Try
            Next
            _activePlayers.Clear()
            _playerButtonMap.Clear()
            _isUserStopping = False
            For Each btn In _soundButtonMap.Keys
                HighlightButton(btn, False)
            Next
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            WaveformControl1.Reset()
            SpectrumControl1.Reset()
            Panel3.Reset()
            TableLayoutPanel4.Visible = False
        End If
    End Sub

End Class
