' Paints the custom sound buttons, keeps each item's file-existence flags current, filters
' drag-and-drop onto the panel and buttons, and manages MIDI devices, note triggering and the MTC
' readout. SoundButton_Paint reads shared form state: active players, drag sets, selection,
' marquee button and offset. It also calls RefreshItemFileExists, whose one-second cache
' FileExistsTimer_Tick refreshes, repainting only buttons whose error flags changed.
' MidiDeviceTimer_Tick polls devices and forces RefreshMidiDevices to reopen them through
' OpenMidiInput and OpenMidiOutput. Note On messages arrive on a background thread and are
' marshalled to HandleMidiNoteOn, which fires the first matching button; SendMidiNote applies the
' opposite center-note offset to outgoing notes.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Midi
Imports NAudio.Wave

Partial Public Class Form1
    Inherits Form

    ' Tracks all currently playing items (multiple items can play simultaneously).
    ' MIDI state: instance-based capture device, output device, and learn mode
    ' MIDI device settings from configuration.
    ' Current marquee button and scroll offset (only 1 scrolling at a time)

    Private Const FILE_EXISTS_CHECK_INTERVAL_TICKS As Long = 10000000L ' 1 second = 10,000,000 ticks

    ' Online mode state: True when playing list was loaded from server.

    Private Sub SoundButton_Paint(sender As Object, e As PaintEventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing Then Return

        ' Tag may hold something other than a SoundItem; item is then Nothing and only the rounded
        ' frame and btn.Text are drawn, with no badges, duration, lyrics or error marks.
        Dim item = TryCast(btn.Tag, SoundItem)

        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' Determine background color
        ' Priority: playing > played-complete > default
        Dim bgColor As Color = btn.BackColor

        If item IsNot Nothing Then
            Dim isPlaying As Boolean = False
            ' Only the first player entry for this item decides the colour. A stopped entry counts
            ' as not playing, so a finished player still in the list does not keep the button
            ' orange.
            For Each pi In _activePlayers
                If pi.Item Is item Then
                    If pi.IsStopped Then
                        isPlaying = False
                    Else
                        isPlaying = True
                        If pi.IsPaused Then
                            bgColor = ThemeColors.ContinueGold
                        Else
                            bgColor = ThemeColors.PlayingOrange
                        End If
                    End If
                    Exit For
                End If
            Next

            ' Played (not in active list, has been played): dim
            If Not _dragActive OrElse (Not _dragSourceButtons.Contains(btn) AndAlso Not _dragTargetButtons.Contains(btn) AndAlso Not _dragInvalidButtons.Contains(btn)) Then
                If Not isPlaying AndAlso item.HasPlayed Then
                    bgColor = ThemeColors.PlayedDim
                End If
            End If
        End If

        ' Width and height are reduced by one so the border stroke stays inside the client area
        ' instead of being cut off on the right and bottom edges.
        Dim rect As New Rectangle(0, 0, btn.Width - 1, btn.Height - 1)
        Using path = RoundedRect(rect, 6)
            Using br As New SolidBrush(bgColor)
                g.FillPath(br, path)
            End Using
            Dim borderColor As Color = btn.FlatAppearance.BorderColor
            ' The border is at least 1px, so a BorderSize of 0 still draws a visible outline.
            Dim borderSize As Integer = System.Math.Max(1, btn.FlatAppearance.BorderSize)
            Using pen As New Pen(borderColor, borderSize)
                g.DrawPath(pen, path)
            End Using
        End Using

        If item IsNot Nothing Then
            Dim hasLrc As Boolean = Not String.IsNullOrEmpty(item.LyricsFile) OrElse Not String.IsNullOrEmpty(item.LyricsRemoteUrl)
            Dim hasSpeed As Boolean = Math.Abs(item.SpeedRatio - 1.0) > 0.001
            Dim hasPitch As Boolean = item.PitchSemitones <> 0

            ' When a lyrics line will be drawn, the pitch row moves up 20px, from 23 to 43 above
            ' the bottom, so it does not overlap the lyrics text.
            Dim statusY As Integer = If(hasLrc, btn.Height - 43, btn.Height - 23)

            Using sspFont As New Font("Segoe UI", 10.0F, FontStyle.Bold)
                Using sFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
                    Using bFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
                        If hasPitch Then
                            ' A negative value already carries its own minus sign from ToString,
                            ' so -3 shows as "♭-3" and +3 as "♯+3".
                            Dim pitchStr As String = If(item.PitchSemitones > 0,
                                "♯+" & item.PitchSemitones,
                                "♭" & item.PitchSemitones.ToString())
                            TextRenderer.DrawText(g, pitchStr, sspFont,
                                     New Point(5, statusY), ThemeColors.PlayedDimYellow,
                                     TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If
                        ' Speed and MIDI note share the top-left row: the note label starts 8px
                        ' after the measured speed text, or at x=4 when speed is 1.0.
                        Dim speedLeft As Integer = 4
                        If hasSpeed Then
                            Dim speedStr As String = "▶ " & item.SpeedRatio.ToString("0.0")
                            TextRenderer.DrawText(g, speedStr, sFont,
                                                 New Point(speedLeft, 3), ThemeColors.PlayedDimYellow,
                                                 TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                            ' Measuring with the same NoPrefix and NoPadding flags used for
                            ' drawing keeps the gap exact. For example "▶ 1.5" at 30px wide puts
                            ' the note label at 4+30+8=42.
                            speedLeft += TextRenderer.MeasureText(g, speedStr, sFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width + 8
                        End If

                        ' A negative MidiNote means no note is assigned, and no note label is
                        ' drawn.
                        If item.MidiNote >= 0 Then
                            Dim noteStr As String = "N" & item.MidiNote.ToString()
                            TextRenderer.DrawText(g, noteStr, sFont,
                                             New Point(speedLeft, 3), Color.Orange,
                                             TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If
                        Dim extText As String = ResolveExtensionBadge(item)
                        Dim onlineMark As String = If(IsOnlineCacheFileExists(item), "★", "")
                        Dim fileSizeText As String = ResolveFileSizeBadge(item)

                        ' Badges left empty keep a zero Size, so they take no width in the layout
                        ' below and are skipped when drawing.
                        Dim onlineMarkSize As Size = Size.Empty
                        Dim fileSizeSize As Size = Size.Empty
                        Dim extSize As Size = Size.Empty

                        If Not String.IsNullOrEmpty(onlineMark) Then
                            onlineMarkSize = TextRenderer.MeasureText(g, onlineMark, bFont)
                        End If
                        If Not String.IsNullOrEmpty(fileSizeText) Then
                            fileSizeSize = TextRenderer.MeasureText(g, fileSizeText, bFont)
                        End If
                        If Not String.IsNullOrEmpty(extText) Then
                            extSize = TextRenderer.MeasureText(g, extText, bFont)
                        End If

                        ' Badges are packed right to left with 2px gaps: extension, then file
                        ' size, then the online star. Example: width 100, extension 24px gives
                        ' extLeft 75; a 30px size badge gives sizeLeft 43; a 12px star gives
                        ' onlineLeft 29. Each left edge is clamped to 1 so long text on a narrow
                        ' button starts at the edge.
                        Dim badgeRight As Integer = btn.Width - 1
                        Dim extLeft As Integer = badgeRight - extSize.Width
                        If extLeft < 1 Then extLeft = 1
                        Dim sizeRight As Integer = extLeft - 2
                        Dim sizeLeft As Integer = sizeRight - fileSizeSize.Width
                        If sizeLeft < 1 Then sizeLeft = 1
                        Dim onlineLeft As Integer = sizeLeft - 2 - onlineMarkSize.Width
                        If onlineLeft < 1 Then onlineLeft = 1

                        If extSize.Width > 0 Then
                            TextRenderer.DrawText(g, extText, bFont,
                                                 New Point(extLeft, 3), Color.White,
                                                 TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If

                        If fileSizeSize.Width > 0 Then
                            TextRenderer.DrawText(g, fileSizeText, bFont,
                                                 New Point(sizeLeft, 3), ThemeColors.PlayedDimYellow,
                                                 TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If

                        If onlineMarkSize.Width > 0 Then
                            TextRenderer.DrawText(g, onlineMark, bFont,
                                                 New Point(onlineLeft, 3), ThemeColors.LocalCacheMark,
                                                 TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                        End If
                    End Using
                End Using
            End Using
        End If

        ' Draw track name as marquee: center when fits, left-aligned scrolling when too wide.
        Dim displayText As String = If(item IsNot Nothing, item.DisplayName(), btn.Text)
        ' The hotkey is added before measuring, so it counts toward the width that decides between
        ' centring and scrolling.
        If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Hotkey) Then
            displayText &= "  [" & item.Hotkey & "]"
        End If
        Dim nameRow As New Rectangle(8, 10, btn.Width - 16, CInt(btn.Height * 0.5))

        ' Clip drawing to button padding for marquee scrolling
        Dim prevClip = g.Clip
        ' The clip covers only the 8px-padded inner area, so the scrolled text is cut at the
        ' padding rather than drawn over the border.
        g.SetClip(New Rectangle(8, 0, btn.Width - 16, btn.Height))

        Using nameSf As New StringFormat()
            nameSf.FormatFlags = nameSf.FormatFlags Or StringFormatFlags.NoWrap
            nameSf.Trimming = StringTrimming.None
            nameSf.LineAlignment = StringAlignment.Center

            ' Only one button scrolls at a time. It draws left-aligned in a 3000px-wide rectangle
            ' shifted left by _marqueeOffset, so increasing the offset slides the text left while
            ' the clip hides what leaves the padded area.
            If _marqueeBtn Is btn Then
                ' This button is the scrolling one: left-align at offset, no clipping on X
                nameSf.Alignment = StringAlignment.Near
                Dim drawRect As New RectangleF(8 - _marqueeOffset, nameRow.Y, 3000, nameRow.Height)
                Using nameBr As New SolidBrush(btn.ForeColor)
                    g.DrawString(displayText, _nameFont, nameBr, drawRect, nameSf)
                End Using
            Else
                ' Measure text width against the name font
                Dim textSize = TextRenderer.MeasureText(displayText, _nameFont)
                ' Text that fits is centred; text wider than the row is left-aligned, so its start
                ' stays visible while it is not the active marquee.
                If textSize.Width > nameRow.Width Then
                    nameSf.Alignment = StringAlignment.Near
                Else
                    nameSf.Alignment = StringAlignment.Center
                End If
                Using nameBr As New SolidBrush(btn.ForeColor)
                    g.DrawString(displayText, _nameFont, nameBr, nameRow, nameSf)
                End Using
            End If
        End Using

        ' Restore clip
        g.Clip = prevClip

        If item IsNot Nothing Then
            ' The return value is ignored here. Painting only refreshes the flags, and the
            ' one-second cache keeps frequent repaints from reaching the disk each time.
            RefreshItemFileExists(item)

            ' The cross is drawn across the name row after the name text, so it covers the name.
            If item.HasAudioFileError Then
                DrawErrorCross(g, nameRow)
            End If
        End If

        If item IsNot Nothing Then
            Dim durStr As String = item.DurationText()
            ' The duration row starts at 40% of the height and overlaps the name row (which ends
            ' near 10px plus half the height); both are vertically centred in their own
            ' rectangles.
            Dim durRow As New Rectangle(6, CInt(btn.Height * 0.4), btn.Width - 12, CInt(btn.Height * 0.45))
            TextRenderer.DrawText(g, durStr, _durFont, durRow, ThemeColors.TextLightCyan,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        End If

        If item IsNot Nothing Then
            If Not String.IsNullOrEmpty(item.LyricsFile) OrElse Not String.IsNullOrEmpty(item.LyricsRemoteKey) Then
                ' A remote key takes precedence over the local lyrics file name. GetFileName is
                ' applied again below, so a key containing path separators shows only its last
                ' segment.
                Dim displayName = If(Not String.IsNullOrEmpty(item.LyricsRemoteKey), item.LyricsRemoteKey, System.IO.Path.GetFileName(item.LyricsFile))
                Dim lrcStr As String = "♪ " & System.IO.Path.GetFileName(displayName)
                Dim lrcRow As New Rectangle(6, CInt(btn.Height * 0.62), btn.Width - 12, CInt(btn.Height * 0.46))
                TextRenderer.DrawText(g, lrcStr, _lyricFont, lrcRow, ThemeColors.TextOrange,
                                      TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)

                If item.HasLyricsFileError Then
                    ' The cross is clipped to a centred strip half as wide as the measured lyrics
                    ' text, capped at the row width, so only the middle of the label is struck
                    ' through instead of the whole row.
                    Dim crossWidth As Integer = System.Math.Min(lrcRow.Width, CInt(TextRenderer.MeasureText(lrcStr, _lyricFont).Width * 0.5F))
                    Dim lrcCrossRect As New Rectangle(lrcRow.Left + (lrcRow.Width - crossWidth) \ 2, lrcRow.Top, crossWidth, lrcRow.Height)
                    ' Save and Restore bracket the temporary clip so the selection border and loop
                    ' glyph drawn afterwards are not limited to the cross strip.
                    Dim gState = g.Save()
                    g.SetClip(lrcCrossRect)
                    DrawErrorCross(g, lrcRow)
                    g.Restore(gState)
                End If
            End If
        End If

        If item IsNot Nothing AndAlso _selectedSoundItems.Contains(item) Then
            ' Use the warning color (OrangeRed) with a 2px width for a finer, more precise look.
            Using pen As New Pen(Color.FromArgb(255, 60, 0), 2.0F)
                ' The rectangle is inset 2px and shrunk by 5 so the 2px pen stays inside the
                ' rounded frame.
                e.Graphics.DrawRectangle(pen, New Rectangle(2, 2, btn.Width - 5, btn.Height - 5))
            End Using
        End If

        If item IsNot Nothing AndAlso item.SingleLoop Then
            Dim loopChar As String = "↻"
            Dim loopFontSize As Single = 12.0F
            Dim hasLrc As Boolean = Not String.IsNullOrEmpty(item.LyricsFile) OrElse Not String.IsNullOrEmpty(item.LyricsRemoteUrl)
            ' The loop glyph uses the same vertical shift as the pitch row, lifting it when a
            ' lyrics line is shown, and sits 22px from the right edge.
            Dim loopY As Integer = If(hasLrc, btn.Height - 43, btn.Height - 24)
            Dim loopRect As New Rectangle(btn.Width - 22, loopY, 16, 16)
            Using loopBr As New SolidBrush(ThemeColors.PlayedDimYellow)
                Using loopFont As New Font("Segoe UI", loopFontSize, FontStyle.Bold)
                    g.DrawString(loopChar, loopFont, loopBr, loopRect)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Updates HasAudioFileError and HasLyricsFileError and returns True only when either flag
    ''' changed, which callers use to decide whether to repaint. Disk checks run at most once per
    ''' FILE_EXISTS_CHECK_INTERVAL_TICKS per item; inside that window the cached results are
    ''' reapplied.
    ''' </summary>
    Private Function RefreshItemFileExists(item As SoundItem) As Boolean
        If item Is Nothing Then Return False

        Dim nowTicks As Long = DateTime.UtcNow.Ticks
        ' A FileExistsCheckedAt of 0 means the item was never checked, so the first call always
        ' goes to the disk.
        If item.FileExistsCheckedAt > 0 AndAlso (nowTicks - item.FileExistsCheckedAt) < FILE_EXISTS_CHECK_INTERVAL_TICKS Then
            Dim prevAudioError = item.HasAudioFileError
            Dim prevLyricsError = item.HasLyricsFileError

            ' Within the interval, reuse the cached existence results.
            item.HasAudioFileError = Not item.CachedAudioExists
            item.HasLyricsFileError = Not item.CachedLyricsExists

            Return item.HasAudioFileError <> prevAudioError OrElse item.HasLyricsFileError <> prevLyricsError
        Else
            Dim prevAudioError = item.HasAudioFileError
            Dim prevLyricsError = item.HasLyricsFileError
            Try
                ' A blank path counts as present, so items without an audio or lyrics file never
                ' show an error cross.
                If String.IsNullOrWhiteSpace(item.FilePath) Then
                    item.CachedAudioExists = True
                Else
                    item.CachedAudioExists = IO.File.Exists(item.FilePath)
                End If
                If String.IsNullOrWhiteSpace(item.LyricsFile) Then
                    item.CachedLyricsExists = True
                Else
                    item.CachedLyricsExists = IO.File.Exists(item.LyricsFile)
                End If
            Catch
                ' Any exception from the existence checks marks both files as present, so an I/O
                ' failure never produces an error cross.
                item.CachedAudioExists = True
                item.CachedLyricsExists = True
            End Try
            ' The timestamp is stored even after a failure, so the next disk check waits out the
            ' full interval.
            item.FileExistsCheckedAt = nowTicks
            item.HasAudioFileError = Not item.CachedAudioExists
            item.HasLyricsFileError = Not item.CachedLyricsExists

            Return item.HasAudioFileError <> prevAudioError OrElse item.HasLyricsFileError <> prevLyricsError
        End If
    End Function

    Private Sub FileExistsTimer_Tick(sender As Object, e As EventArgs)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        ' The _isRefreshingFileExists flag keeps a second tick from starting while a refresh is
        ' still running.
        If _isRefreshingFileExists OrElse _soundButtonMap Is Nothing OrElse _soundButtonMap.Count = 0 Then Return

        _isRefreshingFileExists = True
        Try
            ' Iterating a snapshot of the keys lets the map change during the loop without
            ' breaking enumeration. TryGetValue then skips buttons removed in the meantime.
            Dim buttons() As Button = _soundButtonMap.Keys.ToArray()
            Dim buttonsToInvalidate As New List(Of Button)(buttons.Length)

            For Each btn In buttons
                If btn Is Nothing OrElse btn.IsDisposed Then Continue For
                Dim item As SoundItem = Nothing
                If _soundButtonMap.TryGetValue(btn, item) AndAlso item IsNot Nothing Then
                    If RefreshItemFileExists(item) Then
                        buttonsToInvalidate.Add(btn)
                    End If
                End If
            Next

            ' Invalidation waits until every item is checked, and only buttons whose flags changed
            ' are repainted, so an unchanged board causes no repaint.
            For Each btn In buttonsToInvalidate
                Try
                    If btn IsNot Nothing AndAlso Not btn.IsDisposed Then btn.Invalidate()
                Catch
                    ' Ignore per-button invalidation failures during shutdown.
                End Try
            Next
        Finally
            ' The Finally block clears the guard even if a check throws, so later ticks can still
            ' run.
            _isRefreshingFileExists = False
        End Try
    End Sub

    Private Sub DrawErrorCross(ByVal g As Graphics, ByVal rect As Rectangle)
        Dim margin As Integer = 2
        Using errorPen As New Pen(Color.Red, 3)
            errorPen.StartCap = LineCap.Round
            errorPen.EndCap = LineCap.Round
            ' Two diagonals inset 2px from each corner form an X; the 3px round-capped pen softens
            ' the line ends.
            g.DrawLine(errorPen, rect.Left + margin, rect.Top + margin, rect.Right - margin, rect.Bottom - margin)
            g.DrawLine(errorPen, rect.Right - margin, rect.Top + margin, rect.Left + margin, rect.Bottom - margin)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed path from four quarter arcs, clockwise from the top-left corner (starting at
    ''' 180°). The straight edges come from the segments that join the arcs. Example: radius 6 gives
    ''' 12px arc boxes in each corner.
    ''' </summary>
    Private Function RoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d = radius * 2
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Accepts a copy drop onto the panel as soon as any dropped file has an extension in
    ''' _audioExtensions. A drop with no such file is refused.
    ''' </summary>
    Private Sub Panel1_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Any() Then
                For Each f In files
                    ' The extension is lower-cased before lookup, so ".MP3" and ".mp3" are treated
                    ' alike.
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

    ''' <summary>
    ''' Buttons accept the same audio files as the panel, plus .lrc and .txt lyrics files. One
    ''' matching file in the set is enough to allow the copy.
    ''' </summary>
    Private Sub SoundButton_DragEnter(sender As Object, e As DragEventArgs)
        ' Allow an audio, .lrc or .txt file to be dropped on a button
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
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

    Private Sub LoadAudioDeviceSettings()
        ' Audio device selection has been removed.
    End Sub

    ''' <summary>
    ''' Only persists the current UI state through SaveCurrentUiState.
    ''' </summary>
    Private Sub SaveAudioDeviceSettings()
        ' Audio device selection has been removed.
        SaveCurrentUiState()
    End Sub

    Private Sub LoadMidiDeviceSettings()
    End Sub

    ''' <summary>
    ''' Persists device choices through the general UI-state save, and is called after every device
    ''' refresh.
    ''' </summary>
    Private Sub SaveMidiDeviceSettings()
        SaveCurrentUiState()
    End Sub

    ''' <summary>
    ''' Returns the index of the first input device whose product name matches, ignoring case, or -1
    ''' when the name is empty or not found. With duplicate names, the lowest index wins.
    ''' </summary>
    Private Function FindMidiInputDevice(name As String) As Integer
        If String.IsNullOrEmpty(name) Then Return -1
        For i As Integer = 0 To MidiIn.NumberOfDevices - 1
            If String.Equals(MidiIn.DeviceInfo(i).ProductName, name, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same lookup as FindMidiInputDevice, run against the output devices.
    ''' </summary>
    Private Function FindMidiOutputDevice(name As String) As Integer
        If String.IsNullOrEmpty(name) Then Return -1
        For i As Integer = 0 To MidiOut.NumberOfDevices - 1
            If String.Equals(MidiOut.DeviceInfo(i).ProductName, name, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Sub RefreshMidiDevices()
        Dim currentInputCount = MidiIn.NumberOfDevices
        Dim currentOutputCount = MidiOut.NumberOfDevices
        ' Returns early when device counts are unchanged and each port's open state agrees with
        ' its recorded id (open exactly when the id is 0 or more). Any mismatch falls through to a
        ' full reopen.
        If currentInputCount = _midiKnownInputCount AndAlso currentOutputCount = _midiKnownOutputCount AndAlso
           (_midiIn IsNot Nothing) = (_midiInputDeviceId >= 0) AndAlso (_midiOut IsNot Nothing) = (_midiOutputDeviceId >= 0) Then Exit Sub

        _midiKnownInputCount = currentInputCount
        _midiKnownOutputCount = currentOutputCount

        Dim inputId As Integer = FindMidiInputDevice(_midiInputDeviceName)
        ' Device 0 is picked automatically only before any device has been configured. Afterwards
        ' a missing named device leaves the port closed instead of switching to another one.
        If Not _midiInputConfigured AndAlso inputId < 0 AndAlso currentInputCount > 0 Then
            inputId = 0
            _midiInputDeviceName = MidiIn.DeviceInfo(inputId).ProductName
            _midiInputConfigured = True
        End If

        Dim outputId As Integer = FindMidiOutputDevice(_midiOutputDeviceName)
        If Not _midiOutputConfigured AndAlso outputId < 0 AndAlso currentOutputCount > 0 Then
            outputId = 0
            _midiOutputDeviceName = MidiOut.DeviceInfo(outputId).ProductName
            _midiOutputConfigured = True
        End If

        ' OpenMidiInput and OpenMidiOutput return at once when the same id is already open, so an
        ' unchanged device is not reopened. An id of -1 closes the port.
        OpenMidiInput(inputId)
        OpenMidiOutput(outputId)
        SaveMidiDeviceSettings()
    End Sub

    Private Sub MidiDeviceTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' Reopening is needed when a device count changed, when a named device disappeared, or
            ' when a named device is present but its port is not open.
            Dim inputCountChanged = (MidiIn.NumberOfDevices <> _midiKnownInputCount)
            Dim outputCountChanged = (MidiOut.NumberOfDevices <> _midiKnownOutputCount)
            Dim inputFound = FindMidiInputDevice(_midiInputDeviceName)
            Dim outputFound = FindMidiOutputDevice(_midiOutputDeviceName)
            Dim needsInputReopen = Not String.IsNullOrEmpty(_midiInputDeviceName) AndAlso inputFound < 0
            Dim needsOutputReopen = Not String.IsNullOrEmpty(_midiOutputDeviceName) AndAlso outputFound < 0
            Dim needsInputOpen = inputFound >= 0 AndAlso _midiIn Is Nothing
            Dim needsOutputOpen = outputFound >= 0 AndAlso _midiOut Is Nothing
            If inputCountChanged OrElse outputCountChanged OrElse needsInputReopen OrElse needsOutputReopen OrElse needsInputOpen OrElse needsOutputOpen Then
                ' Setting the known counts to -1 defeats RefreshMidiDevices' early exit, so it
                ' always recomputes and reopens.
                _midiKnownInputCount = -1
                _midiKnownOutputCount = -1
                RefreshMidiDevices()
            End If
        Catch
            ' Suppress errors during background polling
        End Try
    End Sub

    ''' <summary>
    ''' Closes any current input and opens deviceId. Passing -1 only closes. The id is recorded only
    ''' after Start succeeds; on failure the message appears in Label5.
    ''' </summary>
    Private Sub OpenMidiInput(deviceId As Integer)
        If deviceId = _midiInputDeviceId AndAlso _midiIn IsNot Nothing Then Exit Sub
        ' Each teardown step (stop, unhook, dispose) has its own Try, so a failure in one still
        ' lets the rest run and the field is still cleared.
        If _midiIn IsNot Nothing Then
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
        _midiInputDeviceId = -1
        If deviceId < 0 Then Exit Sub
        Try
            _midiIn = New MidiIn(deviceId)
            AddHandler _midiIn.MessageReceived, AddressOf MidiIn_MessageReceived
            _midiIn.Start()
            _midiInputDeviceId = deviceId
        Catch ex As Exception
            Label5.Text = "MIDI 输入打开失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Same close-then-open pattern as OpenMidiInput; the output port has no event handler or Start
    ''' call.
    ''' </summary>
    Private Sub OpenMidiOutput(deviceId As Integer)
        If deviceId = _midiOutputDeviceId AndAlso _midiOut IsNot Nothing Then Exit Sub
        If _midiOut IsNot Nothing Then
            Try
                _midiOut.Dispose()
            Catch
            End Try
            _midiOut = Nothing
        End If
        _midiOutputDeviceId = -1
        If deviceId < 0 Then Exit Sub
        Try
            _midiOut = New MidiOut(deviceId)
            _midiOutputDeviceId = deviceId
        Catch ex As Exception
            Label5.Text = "MIDI 输出打开失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Passing -1 to both openers closes each port and leaves both recorded ids at -1.
    ''' </summary>
    Private Sub CloseMidiDevices()
        OpenMidiInput(-1)
        OpenMidiOutput(-1)
    End Sub

    ''' <summary>
    ''' A Note On with velocity 0 is the common MIDI way of sending Note Off, so it is ignored, and
    ''' only real note-ons trigger anything.
    ''' </summary>
    Private Sub MidiIn_MessageReceived(sender As Object, e As MidiInMessageEventArgs)
        ' Runs on a background thread. Extract values here and marshal everything to the UI thread.
        Dim noteOn = TryCast(e.MidiEvent, NoteEvent)
        If noteOn IsNot Nothing AndAlso noteOn.CommandCode = MidiCommandCode.NoteOn AndAlso noteOn.Velocity > 0 Then
            Dim ch = noteOn.Channel
            Dim note = noteOn.NoteNumber
            Dim vel = Math.Max(1, Math.Min(127, noteOn.Velocity))
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                ' BeginInvoke queues the handler on the UI thread without blocking the MIDI
                ' callback. The disposed and handle checks prevent posting to a form that cannot
                ' accept messages.
                Me.BeginInvoke(CType(Sub() HandleMidiNoteOn(ch, note, vel), [Delegate]))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Learn mode takes every note. Otherwise the note is shifted by the center-note offset and
    ''' matched against channel and note. The first enabled item whose button exists is clicked, and
    ''' nothing else fires.
    ''' </summary>
    Private Sub HandleMidiNoteOn(channel As Integer, noteNumber As Integer, velocity As Integer)
        ' MIDI learn mode: pass everything to callback
        If _midiLearnCallback IsNot Nothing Then
            _midiLearnCallback(channel, noteNumber, velocity)
            Return
        End If

        ' Match the incoming note using the center note setting (global transposition uses -60..+60).
        Dim offsetCenter As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
        Dim transposedNote As Integer = noteNumber - offsetCenter
        ' The result is clamped to the valid 0..127 note range, so extreme offsets match the edge
        ' notes instead of falling out of range.
        transposedNote = Math.Max(0, Math.Min(127, transposedNote))

        ' MIDI trigger: search all items with MidiReceiveEnabled for channel+note match
        If _onlineMode AndAlso _currentBank IsNot Nothing Then
            For Each si In _currentBank.Items
                If si.MidiReceiveEnabled AndAlso si.MidiChannel = channel AndAlso si.MidiNote = transposedNote Then
                    ' Items with no button are skipped, and the search goes on to the next match.
                    Dim btn = FindButtonForItem(si)
                    If btn IsNot Nothing Then
                        SoundButton_Click(btn, EventArgs.Empty, False)
                        Return
                    End If
                End If
            Next
        Else
            For Each page In _pages
                For Each bank In page
                    For Each si In bank.Items
                        If si.MidiReceiveEnabled AndAlso si.MidiChannel = channel AndAlso si.MidiNote = transposedNote Then
                            Dim btn = FindButtonForItem(si)
                            If btn IsNot Nothing Then
                                SoundButton_Click(btn, EventArgs.Empty, False)
                                Return
                            End If
                        End If
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends a Note On or Note Off for an item. Nothing is sent when sending is disabled, no note
    ''' is assigned (negative) or no output port is open. Errors appear in Label5 and are not
    ''' raised.
    ''' </summary>
    Private Sub SendMidiNote(item As SoundItem, Optional noteOn As Boolean = True)
        If item Is Nothing OrElse Not item.MidiSendEnabled OrElse item.MidiNote < 0 OrElse _midiOut Is Nothing Then Exit Sub
        Try
            ' Apply center-note transposition for outgoing notes (-60..+60 global semitone range).
            ' Use a transposition baseline of 60 so Generic Center Note = 60 yields zero global offset.
            Dim offsetCenter As Integer = Math.Max(-60, Math.Min(60, _midiCenterNote - 60))
            ' Channel number
            Dim ch = (Math.Max(1, Math.Min(16, item.MidiChannel)) - 1) And &HF
            ' Note number
            Dim note = Math.Max(0, Math.Min(127, item.MidiNote + offsetCenter))
            ' velocity
            Dim vel = Math.Max(1, Math.Min(127, item.MidiVelocity))
            If noteOn Then
                ' Packs a short message as status | data1<<8 | data2<<16. Example: channel 10,
                ' note 64, velocity 100, center 60 gives status 0x99 and the packed value
                ' 0x644099.
                _midiOut.Send(CInt(&H90) Or ch Or (note << 8) Or (vel << 16))
            Else
                ' Note Off is sent with velocity 0 in the third byte.
                _midiOut.Send(CInt(&H80) Or ch Or (note << 8))
            End If
        Catch ex As Exception
            Label5.Text = "MIDI Note 发送失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Converts a position to hh:mm:ss:ff at _mtcFps frames per second, rounding down to whole
    ''' frames; negative positions become zero and hours wrap at 24. Example: at 25 fps, 3725.5 s
    ''' gives 93137 frames, which is 01:02:05:12.
    ''' </summary>
    Private Function FormatMtcTimecode(positionSeconds As Double) As String
        Dim totalFrames As Long = CLng(Math.Floor(Math.Max(0, positionSeconds) * _mtcFps))
        Dim frames As Integer = CInt(totalFrames Mod _mtcFps)
        Dim totalSeconds As Long = totalFrames \ _mtcFps
        Dim seconds As Integer = CInt(totalSeconds Mod 60)
        Dim minutes As Integer = CInt((totalSeconds \ 60) Mod 60)
        Dim hours As Integer = CInt((totalSeconds \ 3600) Mod 24)
        Return $"MTC{Environment.NewLine}{hours:00}:{minutes:00}:{seconds:00}:{frames:00}"
    End Function

    Private Sub UpdateMtcLabel(positionSeconds As Double)
        ' The label shows two lines: the word MTC above the timecode.
        Label4.Text = FormatMtcTimecode(positionSeconds)
    End Sub

End Class
