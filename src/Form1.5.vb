' Draws the custom face of each sound button, tracks whether the audio and lyrics files still
' exist, takes files dropped onto the grid or onto a button, and keeps MIDI input and output
' devices open across hot-plugging. SoundButton_Paint reads the item in the button's Tag, the
' active player list and the drag sets to choose colours and badges, and it calls
' RefreshItemFileExists to decide on the red error crosses. FileExistsTimer_Tick calls the same
' cached check for every mapped button and repaints only the buttons whose flags changed. Dropped
' audio flows through HandleAudioFileDrop into the grid, while a dropped lyrics file is attached
' to the target item. MidiDeviceTimer_Tick resets the known device counts so that
' RefreshMidiDevices re-resolves the saved device names and reopens devices through OpenMidiInput.
Imports NAudio.Wave
Imports NAudio.Midi
Imports NAudio.Dsp
Imports NAudio.Utils
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paints the whole button face in layers: the rounded background and border, the badges, the
    ''' name, the error cross, the duration, the lyrics line, the selection frame and the loop mark.
    ''' Later layers draw over earlier ones, so the selection frame stays on top of the text.
    ''' </summary>
    Private Sub SoundButton_Paint(sender As Object, e As PaintEventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing Then Return

        ' A button whose Tag holds no SoundItem still gets its background, border and btn.Text as
        ' the name, but no badges, duration or overlays.
        Dim item = TryCast(btn.Tag, SoundItem)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' ── Determine background color ──
        Dim bgColor = btn.BackColor
        If item IsNot Nothing Then
            Dim isPlaying = False
            ' Only the first active player that refers to this item decides the colour. A stopped
            ' player ends the search with the item treated as not playing, a paused one gives
            ' gold, and any other gives orange.
            For Each pInfo In _activePlayers
                If pInfo.Item Is item Then
                    ' 停止后窗口未过期，或已到停止时序时，都保持未播放状态
                    If pInfo.IsStopped Then
                        isPlaying = False
                        Exit For
                    End If

                    isPlaying = True

                    ' ⭐ 暂停：金色背景
                    If pInfo.IsPaused Then
                        bgColor = ThemeColors.ContinueGold
                        Exit For
                    End If

                    bgColor = ThemeColors.PlayingOrange
                    Exit For
                End If
            Next

            ' ⭐ 拖拽期间禁用已播放压暗，避免视觉干扰
            If Not _dragActive OrElse
           Not (_dragSourceButtons.Contains(btn) OrElse _dragTargetButtons.Contains(btn) OrElse _dragInvalidButtons.Contains(btn)) Then
                ' The played dim colour applies only to an item that is not playing and has played
                ' before. While a drag is active, buttons in the source, target or invalid sets
                ' keep their drag colour instead.
                If Not isPlaying AndAlso item.HasPlayed Then
                    bgColor = ThemeColors.PlayedDim
                End If
            End If
        End If

        ' One pixel is taken off the width and height so the border path stays inside the drawable
        ' area.
        Dim rect As New Rectangle(0, 0, btn.Width - 1, btn.Height - 1)
        ' ── Draw rounded rectangle background + border ──
        Using path = RoundedRect(rect, 6)
            Using bgBrush As New SolidBrush(bgColor)
                g.FillPath(bgBrush, path)
            End Using

            ' ── Draw border ──
            Dim borderColor = btn.FlatAppearance.BorderColor
            ' The border is at least one pixel wide even when the button's BorderSize is 0.
            Dim borderWidth = Math.Max(1, btn.FlatAppearance.BorderSize)
            Using pen As New Pen(borderColor, borderWidth)
                g.DrawPath(pen, path)
            End Using
        End Using ' ⭐ path 在这里自动释放

        ' Badge fonts grow at one eighth of the button scale. For example, _soundButtonScale 1.8
        ' gives mFactor 1 + 0.8/8 = 1.1, so the 10 pt badge font becomes 11.0 pt.
        Dim mFactor = 1 + (_soundButtonScale - 1) / 8.0
        mFactor = 1 + (mFactor - 1) / 1

        ' ── Badges (pitch ±N, speed, midi note, schedule, file size, extension) ──
        If item IsNot Nothing Then
            Dim hasLyrics = Not String.IsNullOrEmpty(item.LyricsFile)
            Dim hasSpeed = Math.Abs(item.SpeedRatio - 1.0) > 0.001
            Dim hasPitch = item.PitchSemitones <> 0
            ' With a lyrics line, the pitch badge moves up to leave room for it. At a height of
            ' 100 and an mFactor of 1.1, badgeY is 100 − CInt(47.3) = 53 instead of 100 −
            ' CInt(25.3) = 75.
            Dim badgeY As Integer = If(hasLyrics, btn.Height - CInt(43 * mFactor), btn.Height - CInt(23 * mFactor))

            Using badgeFont As New Font("Segoe UI", CSng(Math.Round(10 * mFactor, 1)), FontStyle.Bold)
                Using speedFont As New Font("Segoe UI", CSng(Math.Round(8 * mFactor, 1)), FontStyle.Bold)
                    Using badgeFont2 As New Font("Segoe UI", CSng(Math.Round(8 * mFactor, 1)), FontStyle.Bold)
                        ' ── Pitch badge: ♯/+N or ♭/−N (yellow) ──
                        If hasPitch Then
                            Dim pText As String
                            ' A positive value gets an explicit plus, such as "♯+3". A negative
                            ' value carries its own minus from ToString, such as "♭-2".
                            If item.PitchSemitones > 0 Then pText = "♯+" & item.PitchSemitones Else pText = "♭" & item.PitchSemitones.ToString()
                            ' When lyrics are present, the pitch badge is vertically centred on
                            ' 60% of the button height rather than placed at badgeY.
                            If hasLyrics Then
                                Dim baseY = CInt(btn.Height * 0.6)
                                Dim pRect As New Rectangle(6, baseY - CInt(badgeFont.GetHeight(g) / 2), 60, CInt(badgeFont.GetHeight(g)) + 2)
                                TextRenderer.DrawText(g, pText, badgeFont, pRect, ThemeColors.PlayedDimYellow,
                                          TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                            Else
                                TextRenderer.DrawText(g, pText, badgeFont, New Point(6, badgeY), ThemeColors.PlayedDimYellow,
                                          TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                            End If
                        End If

                        ' ── Left badges: speed + midi note N## ──
                        Dim leftRowX As Integer = 6
                        ' A ratio within 0.001 of 1.0 is treated as normal speed, so 1.0005 shows
                        ' no badge. The ratio is shown with one decimal, for example 1.5 as "▶
                        ' 1.5".
                        If hasSpeed Then
                            Dim sText = "▶ " & item.SpeedRatio.ToString("0.0")
                            TextRenderer.DrawText(g, sText, speedFont, New Point(leftRowX, 3), ThemeColors.PlayedDimYellow, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                            ' leftRowX advances by the measured text width plus 8 px, so the MIDI
                            ' note badge starts just right of the speed badge, or at x = 6 when
                            ' there is no speed badge.
                            leftRowX += TextRenderer.MeasureText(g, sText, speedFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width + 8
                        End If
                        ' A negative MidiNote means no note is assigned and no badge is drawn.
                        If item.MidiNote >= 0 Then
                            Dim nText = "N" & item.MidiNote.ToString()
                            TextRenderer.DrawText(g, nText, speedFont, New Point(leftRowX, 3), Color.Orange, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                            leftRowX += TextRenderer.MeasureText(g, nText, speedFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width + 8
                        End If

                        ' ── Right: scheduled time badge (no border, orange text) ──
                        Dim scheduleTime = GetScheduleTime(item)
                        If scheduleTime.HasValue Then
                            Using clockFont As New Font("Segoe UI", CSng(Math.Round(8 * mFactor, 1)), FontStyle.Bold)
                                ' The prefix shows the kind of schedule: "‖ " when ScheduleRestore
                                ' is set and "▶| " otherwise, followed by the time in 24-hour
                                ' format.
                                Dim scheduleText = If(item.ScheduleRestore, "‖ ", "▶| ") & scheduleTime.Value.ToString("HH:mm:ss")
                                Dim scheduleWidth = TextRenderer.MeasureText(g, scheduleText, clockFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width + 2
                                ' The badge is right-aligned 6 px from the right edge and starts
                                ' at 62% of the height, on the same row as the lyrics line.
                                Dim scheduleRect As New Rectangle(btn.Width - scheduleWidth - 6, CInt(btn.Height * 0.62), scheduleWidth, CInt(btn.Height * 0.46))
                                TextRenderer.DrawText(g, scheduleText, clockFont, scheduleRect, ThemeColors.TextOrange, TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                            End Using
                        End If

                        ' ── Top-right badges: file size + EX/WAV/MP4 ──
                        Dim extBadge As String = ResolveExtensionBadge(item)
                        Dim sizeBadge As String = ""
                        sizeBadge = ResolveFileSizeBadge(item)
                        Dim extSize As Size = Size.Empty
                        Dim sizeSize As Size = Size.Empty
                        If Not String.IsNullOrEmpty(sizeBadge) Then sizeSize = TextRenderer.MeasureText(g, sizeBadge, badgeFont2)
                        If Not String.IsNullOrEmpty(extBadge) Then extSize = TextRenderer.MeasureText(g, extBadge, badgeFont2)
                        ' The extension badge sits flush against the right edge, and the size
                        ' badge sits directly to its left. For example, with a width of 120, an
                        ' extension badge 30 px wide and a size badge 40 px wide, sizeLeft is 90
                        ' and nameLeft is 50. Both values are clamped to at least 1.
                        Dim sizeLeft As Integer = btn.Width - 0 - extSize.Width
                        If sizeLeft < 1 Then sizeLeft = 1
                        Dim nameLeft As Integer = sizeLeft - 0 - sizeSize.Width
                        If nameLeft < 1 Then nameLeft = 1
                        ' Each badge is drawn only if its resolver returned text, because an empty
                        ' string leaves its measured width at 0.
                        If extSize.Width > 0 Then
                            TextRenderer.DrawText(g, extBadge, badgeFont2, New Point(sizeLeft, 3), Color.White, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If
                        If sizeSize.Width > 0 Then
                            TextRenderer.DrawText(g, sizeBadge, badgeFont2, New Point(nameLeft, 3), ThemeColors.PlayedDimYellow, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If
                    End Using
                End Using
            End Using
        End If

        Dim baseName = If(item IsNot Nothing, item.DisplayName(), btn.Text)
        If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Hotkey) Then
            ' The hotkey becomes part of the name string, so it scrolls with the marquee and
            ' counts toward the width check.
            baseName += "  [" & item.Hotkey & "]"
        End If

        Dim nameYOffset As Integer = CInt(10 * mFactor)
        Dim nameRect As New Rectangle(8, nameYOffset, btn.Width - 16, CInt(btn.Height * 0.5))
        Dim savedClip = g.Clip
        ' Clipping to an 8 px margin on each side keeps the marquee text from running over the
        ' rounded border.
        g.SetClip(New Rectangle(8, 0, btn.Width - 16, btn.Height))
        Using fmt As New StringFormat()
            fmt.FormatFlags = fmt.FormatFlags Or StringFormatFlags.NoWrap
            fmt.Trimming = StringTrimming.None
            fmt.LineAlignment = StringAlignment.Center
            ' For the marquee button, the text is laid out in a 3000 px wide rectangle shifted
            ' left by _marqueeOffset. The clip hides whatever falls outside the name area.
            If _marqueeBtn Is btn Then
                fmt.Alignment = StringAlignment.Near
                Dim marqueeRect As New RectangleF(8 - _marqueeOffset, nameRect.Y, 3000, nameRect.Height)
                Using textBrush As New SolidBrush(btn.ForeColor)
                    g.DrawString(baseName, _nameFont, textBrush, marqueeRect, fmt)
                End Using
            Else
                Dim textW = TextRenderer.MeasureText(baseName, _nameFont).Width
                ' A name that fits is centred. A name that is too wide is left-aligned, so its
                ' start stays visible and the clip cuts the end.
                If textW > nameRect.Width Then
                    fmt.Alignment = StringAlignment.Near
                Else
                    fmt.Alignment = StringAlignment.Center
                End If
                Using textBrush As New SolidBrush(btn.ForeColor)
                    g.DrawString(baseName, _nameFont, textBrush, nameRect, fmt)
                End Using
            End If
        End Using
        ' The earlier clip is restored before the later layers are drawn. The Region obtained from
        ' g.Clip is then disposed.
        g.Clip = savedClip
        savedClip.Dispose()

        ' ── Draw error indicator if audio file is missing (red X over name) ──
        If item IsNot Nothing Then
            ' This runs on every paint, but RefreshItemFileExists reuses its cached result within
            ' the check interval, so most repaints do not touch the disk.
            RefreshItemFileExists(item)
            If item.HasAudioFileError Then
                DrawErrorCross(g, nameRect)
            End If
        End If

        ' ── Duration at vertical center, horizontally centered (light cyan) ──
        If item IsNot Nothing Then
            Dim durText = item.DurationText()
            ' The duration band spans 40% to 85% of the height, between the name area and the
            ' lyrics row.
            Dim durRect As New Rectangle(6, CInt(btn.Height * 0.4), btn.Width - 12, CInt(btn.Height * 0.45))
            TextRenderer.DrawText(g, durText, _durFont, durRect, ThemeColors.TextLightCyan, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        End If

        ' ── Lyrics file name (orange, music icon; shortened when schedule badge shares the row) ──
        If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.LyricsFile) Then
            Dim lrcText = "♪ " & IO.Path.GetFileName(item.LyricsFile)
            Dim hasScheduleBadge = GetScheduleTime(item).HasValue
            Dim lrcRect As Rectangle
            Dim lrcFmt As TextFormatFlags
            ' When a schedule badge shares the row, the lyrics text is left-aligned and limited to
            ' 62% of the width so it does not run under the right-aligned time.
            If hasScheduleBadge Then
                ' 与时间徽标同一行，缩短可用区域，末尾显示省略号
                Dim availW = CInt(btn.Width * 0.62)
                lrcRect = New Rectangle(2, CInt(btn.Height * 0.62), availW, CInt(btn.Height * 0.48))
                lrcFmt = TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter
            Else
                lrcRect = New Rectangle(2, CInt(btn.Height * 0.62), btn.Width - 12, CInt(btn.Height * 0.48))
                lrcFmt = TextFormatFlags.NoPrefix Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter
            End If
            TextRenderer.DrawText(g, lrcText, _lyricFont, lrcRect, ThemeColors.TextOrange, lrcFmt)
            If item.HasLyricsFileError Then
                ' The cross covers about half of the measured lyrics text, capped at the rectangle
                ' width, and is never smaller than 8 px. For example, text 100 px wide gives
                ' crossW 50 and crossSize 25, and a rectangle 48 px high gives crossH 24.
                Dim crossW = Math.Min(lrcRect.Width, CInt(TextRenderer.MeasureText(lrcText, _lyricFont).Width * 0.5F))
                Dim crossSize = Math.Max(8, crossW \ 2)
                Dim crossH = Math.Max(8, lrcRect.Height \ 2)
                ' The cross is centred over centred text. Over left-aligned text, beside a
                ' schedule badge, it is offset half its width from the left.
                Dim crossRect As New Rectangle(If(hasScheduleBadge, lrcRect.Left + crossSize \ 2, lrcRect.Left + (lrcRect.Width - crossSize) \ 2), lrcRect.Top + (lrcRect.Height - crossH) \ 2, crossSize, crossH)
                DrawErrorCross(g, crossRect)
            End If
        End If

        ' ── Selection border (orange-red) ──
        If item IsNot Nothing AndAlso _selectedSoundItems.Contains(item) Then
            Using selPen As New Pen(Color.FromArgb(255, 60, 0), 2)
                e.Graphics.DrawRectangle(selPen, New Rectangle(2, 2, btn.Width - 5, btn.Height - 5))
            End Using
        End If

        ' --- Draw single-loop indicator (bottom-right ↻) – bold large font ---
        If item IsNot Nothing AndAlso item.SingleLoop Then
            Dim loopText = "↻"
            Dim hasLyrics = Not String.IsNullOrEmpty(item.LyricsFile)
            Dim hasScheduleBadge = GetScheduleTime(item).HasValue
            ' The font is disposed in the Finally block, so it is released even if measuring or
            ' drawing throws.
            Dim loopFont As New Font("Segoe UI", CSng(Math.Round(11 * mFactor, 1)), FontStyle.Bold)
            Try
                Dim lineH = CInt(loopFont.GetHeight(g)) + 2
                Dim loopW = CInt(16 * mFactor)
                ' Align vertically with the lower row when lyrics or schedule badge present
                Dim loopY As Integer
                ' The loop mark moves up to the lyrics and schedule row at 62.5% of the height
                ' when either is present. Otherwise it sits 24 scaled pixels above the bottom.
                If hasLyrics OrElse hasScheduleBadge Then
                    loopY = CInt(btn.Height * 0.625) - CInt(loopFont.GetHeight(g) / 2)
                Else
                    loopY = btn.Height - CInt(24 * mFactor)
                End If
                Dim loopRect As New Rectangle(btn.Width - loopW - CInt(6 * mFactor), loopY, loopW, lineH)
                Using brush As New SolidBrush(ThemeColors.PlayedDimYellow)
                    g.DrawString(loopText, loopFont, brush, loopRect)
                End Using
            Finally
                loopFont.Dispose()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Updates HasAudioFileError and HasLyricsFileError and returns True only when either flag
    ''' changed. Callers use that result to decide whether a repaint is needed.
    ''' </summary>
    Private Function RefreshItemFileExists(item As SoundItem) As Boolean
        If item Is Nothing Then Return False

        ' 避免每帧都访问磁盘（一个列表可能上千按钮）；短时间内直接复用缓存
        Dim now As Long = DateTime.UtcNow.Ticks
        ' A FileExistsCheckedAt of 0 means the item was never checked, so the disk is always read
        ' the first time. Within the interval, which is measured in 100 ns DateTime ticks, the
        ' flags are rebuilt from the cached existence values only.
        If item.FileExistsCheckedAt > 0 AndAlso (now - item.FileExistsCheckedAt) < FILE_EXISTS_CHECK_INTERVAL_TICKS Then
            Dim prevAudioCached = item.HasAudioFileError
            Dim prevLyricsCached = item.HasLyricsFileError
            item.HasAudioFileError = Not item.CachedAudioExists
            item.HasLyricsFileError = Not item.CachedLyricsExists
            Return item.HasAudioFileError <> prevAudioCached OrElse
                   item.HasLyricsFileError <> prevLyricsCached
        End If

        Dim prevAudio = item.HasAudioFileError
        Dim prevLyrics = item.HasLyricsFileError

        ' 空路径视为未配置，不算错误
        Try
            ' An empty or blank path counts as existing. An item with no audio or lyrics
            ' configured therefore never shows an error cross.
            If String.IsNullOrWhiteSpace(item.FilePath) Then
                item.CachedAudioExists = True
            Else
                item.CachedAudioExists = File.Exists(item.FilePath)
            End If

            If String.IsNullOrWhiteSpace(item.LyricsFile) Then
                item.CachedLyricsExists = True
            Else
                item.CachedLyricsExists = File.Exists(item.LyricsFile)
            End If
        Catch
            ' 访问失败时保守地视为无错误
            item.CachedAudioExists = True
            item.CachedLyricsExists = True
        End Try

        ' The timestamp is written after both checks, so the next call within the interval uses
        ' this result.
        item.FileExistsCheckedAt = now
        item.HasAudioFileError = Not item.CachedAudioExists
        item.HasLyricsFileError = Not item.CachedLyricsExists
        Dim changed = (item.HasAudioFileError <> prevAudio OrElse
                       item.HasLyricsFileError <> prevLyrics)
        Return changed
    End Function

    ''' <summary>
    ''' Checks every mapped button's files and repaints only the buttons whose error flags changed.
    ''' </summary>
    Private Sub FileExistsTimer_Tick(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        ' The flag prevents a tick from starting while a previous refresh is still running. The
        ' Finally block clears it even if a pass throws.
        If _isRefreshingFileExists Then Return
        If _soundButtonMap Is Nothing OrElse _soundButtonMap.Count = 0 Then Return

        _isRefreshingFileExists = True
        Try
            ' The keys are copied to an array first, so changes to the map during the pass cannot
            ' break the enumeration. TryGetValue then skips any button that has since been removed
            ' from the map.
            Dim btns = _soundButtonMap.Keys.ToArray()
            Dim changedButtons As New List(Of Button)(btns.Length)

            ' 第一遍：仅刷新缓存，收集需要重绘的条目
            For Each btn As Button In btns
                If btn Is Nothing OrElse btn.IsDisposed Then Continue For
                Dim item As SoundItem = Nothing
                If _soundButtonMap.TryGetValue(btn, item) AndAlso item IsNot Nothing AndAlso
                   RefreshItemFileExists(item) Then
                    changedButtons.Add(btn)
                End If
            Next

            ' 第二遍：只直接刷新真正变化的按钮
            For Each btn In changedButtons
                Try
                    ' Disposal is checked again here because a button can be disposed between the
                    ' two passes. Any exception from Invalidate is swallowed so the remaining
                    ' buttons are still refreshed.
                    If btn IsNot Nothing AndAlso Not btn.IsDisposed Then btn.Invalidate()
                Catch
                End Try
            Next

        Finally
            _isRefreshingFileExists = False
        End Try
    End Sub

    ''' <summary>
    ''' Draws a red X from corner to corner, inset 2 px. The 3 px pen with round caps gives soft
    ''' line ends.
    ''' </summary>
    Private Sub DrawErrorCross(g As Graphics, rect As Rectangle)
        Dim inset As Integer = 2
        Using errPen As New Pen(Color.Red, 3)
            errPen.StartCap = Drawing2D.LineCap.Round
            errPen.EndCap = Drawing2D.LineCap.Round
            g.DrawLine(errPen, CInt(rect.Left) + inset, CInt(rect.Top) + inset, CInt(rect.Right) - inset, CInt(rect.Bottom) - inset)
            g.DrawLine(errPen, CInt(rect.Right) - inset, CInt(rect.Top) + inset, CInt(rect.Left) + inset, CInt(rect.Bottom) - inset)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed path with four quarter-circle corners, going clockwise from the top-left
    ''' corner at 180°. A radius of 6 gives 12 px arc boxes, and the straight edges come from
    ''' CloseFigure and the joins between the arcs. The caller owns and disposes the path.
    ''' </summary>
    Private Function RoundedRect(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d = radius * 2
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

#Region "拖拽音频文件"
    ''' <summary>
    ''' Accepts the drag as a copy if at least one dropped file has a supported audio extension.
    ''' Otherwise it rejects the drag.
    ''' </summary>
    Private Sub Panel1_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Any() Then
                For Each f In files
                    Dim ext = Path.GetExtension(f).ToLowerInvariant()
                    If _audioExtensions.Contains(ext) Then
                        e.Effect = DragDropEffects.Copy
                        Return
                    End If
                Next
            End If
        End If
        e.Effect = DragDropEffects.None
    End Sub

    Private Sub Panel1_DragDrop(sender As Object, e As DragEventArgs)
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Return
        ' DragEventArgs gives screen coordinates, which HandleAudioFileDrop converts itself.
        HandleAudioFileDrop(files, New Point(e.X, e.Y))
    End Sub

    ''' <summary>
    ''' Places each supported audio file in the current bank, in row-major order starting at the
    ''' drop cell. Unsupported files are skipped without a message.
    ''' </summary>
    Private Sub HandleAudioFileDrop(files As String(), screenPoint As Point)
        If _currentBank Is Nothing Then
            Label5.Text = "请先在左侧合集列表添加一个合集"
            Return
        End If

        ' ── 过滤支持的音频文件 ──────────────────────────
        Dim audioFiles = files.Where(Function(f) _audioExtensions.Contains(Path.GetExtension(f).ToLowerInvariant())).ToList()
        If audioFiles.Count = 0 Then Return

        ' ── 确定起始网格位置 ────────────────────────────
        ' 将屏幕坐标转换为客户坐标，加上垂直滚动量
        Dim clientPoint As Point = Panel1.PointToClient(screenPoint)
        ' The scroll value is added because PointToGrid works in content coordinates, not in the
        ' visible viewport.
        If _vScroll IsNot Nothing Then clientPoint.Y = clientPoint.Y + _vScroll.Value
        Dim gridPos As Point = PointToGrid(clientPoint)
        Dim startCol As Integer = gridPos.X
        Dim startRow As Integer = gridPos.Y

        ' 如果落点已被占用，找最近空位
        If IsGridOccupied(startCol, startRow) Then
            Dim nearest As Point = FindNearestFreeGrid(startCol, startRow)
            startCol = nearest.X
            startRow = nearest.Y
        End If

        Dim addedCount As Integer = 0

        For Each f As String In audioFiles
            ' 尝试将音频文件加入当前位置（或下一个空位）
            If AddSoundFile(f, startCol, startRow) Then
                addedCount += 1

                ' 将下一个文件放到下一个空格
                startCol += 1
                If startCol >= MaxGridCols() Then
                    startCol = 0
                    startRow += 1
                End If
                If IsGridOccupied(startCol, startRow) Then
                    Dim nearest As Point = FindNearestFreeGrid(startCol, startRow)
                    startCol = nearest.X
                    startRow = nearest.Y
                End If
            Else
                ' 位置不可用，stay at current for next file
            End If
        Next

        ' The lists are refreshed and the pages saved only once, after the loop, and only if
        ' something was added.
        If addedCount > 0 Then
            RefreshBankList()
            RefreshSoundButtons()
            BankManager.SavePages(_pages)
            Label5.Text = "已添加 " & addedCount & " 个音频到当前合集"
        End If
    End Sub


#End Region

#Region "拖拽歌词文件"

    ''' <summary>
    ''' Accepts a drop on a button if any file is a .lrc, a .txt or a supported audio file.
    ''' </summary>
    Private Sub SoundButton_DragEnter(sender As Object, e As DragEventArgs)
        ' 优先查询是否包含 FileDrop 类型数据
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' 安全转换类型，防止非法拖放
            Dim files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Length > 0 Then
                For Each f In files
                    Dim ext = Path.GetExtension(f).ToLowerInvariant()
                    If ext = ".lrc" OrElse ext = ".txt" OrElse _audioExtensions.Contains(ext) Then
                        e.Effect = DragDropEffects.Copy
                        Return
                    End If
                Next
            End If
        End If

        e.Effect = DragDropEffects.None
    End Sub


    Private Sub SoundButton_DragDrop(sender As Object, e As DragEventArgs)
        Dim targetButton = TryCast(sender, Button)
        If targetButton Is Nothing OrElse Not _soundButtonMap.ContainsKey(targetButton) Then Return

        Dim files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Return

        ' Only the first file's extension decides how the drop is handled.
        Dim ext = Path.GetExtension(files(0)).ToLowerInvariant()

        If _audioExtensions.Contains(ext) Then
            ' Audio dropped on a button goes through the grid drop path at that point. Because the
            ' button occupies that cell, the files land in the nearest free cells.
            HandleAudioFileDrop(files, New Point(e.X, e.Y))
            Return
        End If

        If ext <> ".lrc" AndAlso ext <> ".txt" Then Return

        ' Only the first file becomes the lyrics file, and any other dropped files are ignored.
        Dim lyricsPath = files(0)

        If Not File.Exists(lyricsPath) Then
            Label5.Text = "唱词文件不存在：" & lyricsPath
            Return
        End If

        Dim targetItem = _soundButtonMap(targetButton)
        targetItem.LyricsFile = lyricsPath
        ' The error flag and the cached existence result are both cleared here, so the next
        ' RefreshItemFileExists call does not bring the error back from its cache.
        targetItem.HasLyricsFileError = False
        targetItem.CachedLyricsExists = True
        BankManager.SavePages(_pages)

        ' The button is looked up from the item rather than reusing targetButton, and is repainted
        ' so the lyrics line appears.
        Dim sideBtn = FindButtonForItem(targetItem)
        If sideBtn IsNot Nothing Then sideBtn.Invalidate()

        Label5.Text = "已设置唱词：" & Path.GetFileName(lyricsPath) & " → " & targetItem.DisplayName()
    End Sub


#End Region


    Private Sub LoadAudioDeviceSettings()
    End Sub

    Private Sub SaveAudioDeviceSettings()
        SaveCurrentUiState()
    End Sub


#Region "MIDI 设备"

    Private Sub LoadMidiDeviceSettings()
    End Sub

    Private Sub SaveMidiDeviceSettings()
        SaveCurrentUiState()
    End Sub

    ''' <summary>在当前设备列表中按名称查找输入设备 ID（未找到返回 -1）</summary>
    Private Function FindMidiInputDevice(name As String) As Integer
        If System.String.IsNullOrEmpty(name) Then Return -1
        For i As Integer = 0 To MidiIn.NumberOfDevices - 1
            If System.String.Equals(MidiIn.DeviceInfo(i).ProductName, name, System.StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>在当前设备列表中按名称查找输出设备 ID（未找到返回 -1）</summary>
    Private Function FindMidiOutputDevice(name As String) As Integer
        If System.String.IsNullOrEmpty(name) Then Return -1
        For i As Integer = 0 To MidiOut.NumberOfDevices - 1
            If System.String.Equals(MidiOut.DeviceInfo(i).ProductName, name, System.StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' 重新检测 MIDI 设备，并按保存的设备名称重新打开输入/输出设备。
    ''' </summary>
    Private Sub RefreshMidiDevices()
        Dim inCount As Integer = MidiIn.NumberOfDevices
        Dim outCount As Integer = MidiOut.NumberOfDevices

        ' ─ 计数或打开状态发生了变化 ──
        If inCount <> _midiKnownInputCount OrElse
       outCount <> _midiKnownOutputCount OrElse
       (_midiIn Is Nothing) <> (_midiInputDeviceId < 0) OrElse
       (_midiOut Is Nothing) <> (_midiOutputDeviceId < 0) Then

            _midiKnownInputCount = inCount
            _midiKnownOutputCount = outCount

            ' 1. 查找目标设备 ID（基于保存的名称）
            Dim targetInId As Integer = FindMidiInputDevice(_midiInputDeviceName)

            ' 2. 若首次配置且指定名称找不到，选第 0 项
            If Not _midiInputConfigured AndAlso targetInId < 0 AndAlso inCount > 0 Then
                targetInId = 0
                _midiInputDeviceName = MidiIn.DeviceInfo(targetInId).ProductName
                _midiInputConfigured = True
            End If

            Dim targetOutId As Integer = FindMidiOutputDevice(_midiOutputDeviceName)
            If Not _midiOutputConfigured AndAlso targetOutId < 0 AndAlso outCount > 0 Then
                targetOutId = 0
                _midiOutputDeviceName = MidiOut.DeviceInfo(targetOutId).ProductName
                _midiOutputConfigured = True
            End If

            ' 3. 重新打开设备（若 targetId 变化则重开）
            OpenMidiInput(targetInId)
            OpenMidiOutput(targetOutId)  ' targetOutId 若无设备则为 -1（跳过）

            ' 4. 保存最新配置
            SaveMidiDeviceSettings()
        End If
    End Sub

    ''' <summary>MIDI 设备定时器：检测设备热插拔</summary>
    Private Sub MidiDeviceTimer_Tick(sender As Object, e As EventArgs)
        ' Any detected change sets the known counts to −1, which forces the count test in
        ' RefreshMidiDevices to pass so that it re-resolves and reopens the devices.
        Try
            ' 1. 检查设备数量变化
            Dim inCountChanged = (MidiIn.NumberOfDevices <> _midiKnownInputCount)
            Dim outCountChanged = (MidiOut.NumberOfDevices <> _midiKnownOutputCount)

            ' 2. 检查配置名称在当前设备列表中是否找到（处理设备顺序变化）
            Dim foundInId As Integer = FindMidiInputDevice(_midiInputDeviceName)
            Dim foundOutId As Integer = FindMidiOutputDevice(_midiOutputDeviceName)

            ' 3. 如果配置了名称但当前找不到 → 设备已移除 → 重新检测
            Dim configuredInMissing = (Not System.String.IsNullOrEmpty(_midiInputDeviceName) AndAlso foundInId < 0)
            Dim configuredOutMissing = (Not System.String.IsNullOrEmpty(_midiOutputDeviceName) AndAlso foundOutId < 0)

            ' 4. 检查找到的设备是否已打开（处理设备延迟到达的情况）
            Dim deviceFoundButNotOpen = (foundInId >= 0 AndAlso _midiIn Is Nothing)
            Dim deviceFoundButNotOutOpen = (foundOutId >= 0 AndAlso _midiOut Is Nothing)

            If inCountChanged OrElse outCountChanged OrElse
           configuredInMissing OrElse configuredOutMissing OrElse
           deviceFoundButNotOpen OrElse deviceFoundButNotOutOpen Then
                _midiKnownInputCount = -1
                _midiKnownOutputCount = -1
                RefreshMidiDevices()
            End If

        Catch
            ' 静默忽略检测异常
        End Try
    End Sub


    ''' <summary>
    ''' Opens the given input device and closes any previously open one. On success,
    ''' _midiInputDeviceId holds the new ID. On failure, or when deviceId is negative, it stays at
    ''' −1.
    ''' </summary>
    Private Sub OpenMidiInput(deviceId As Integer)
        If deviceId = _midiInputDeviceId AndAlso _midiIn IsNot Nothing Then Return
        If _midiIn IsNot Nothing Then
            ' Stop, RemoveHandler and Dispose are each wrapped in their own Try block, so a
            ' failure in one does not prevent the others or the clearing of the reference.
            Try
                _midiIn.Stop()
            Catch
            End Try
            Try
                RemoveHandler _midiIn.MessageReceived, AddressOf MidiIn_MessageReceived
            Catch
            End Try
            Try
                _midiIn.Dispose()
            Catch
            End Try
            _midiIn = Nothing
        End If
        ' The ID is reset before opening, so a failed open leaves the state reading as closed,
        ' which the timer treats as a device found but not open.
        _midiInputDeviceId = -1
        If deviceId < 0 Then Return
        Try
            _midiIn = New MidiIn(deviceId)
            ' The handler is attached before Start, so no incoming message is missed.
            AddHandler _midiIn.MessageReceived, AddressOf MidiIn_MessageReceived
            _midiIn.Start()
            _midiInputDeviceId = deviceId
        Catch ex As Exception
            Label5.Text = "MIDI 输入打开失败：" & ex.Message
        End Try
    End Sub

#End Region

End Class
