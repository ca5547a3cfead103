' Draws lyrics itself and keeps a fractional scroll offset, measured in lines, that eases toward a
' target line index on a timer. SetPosition maps a playback time to the latest line that has
' already started, then starts the timer. Each tick moves the offset a quarter of the remaining
' gap and repaints. Painting places each line by its distance from the offset, shrinking and
' fading it as it moves away, and a click maps back through the same geometry to raise
' LineClicked. With no lyrics loaded, the info title and key/value rows are drawn as a centered
' table instead. Fonts are cached per quarter-point size and disposed with the control.
Option Strict On
Imports System.Drawing.Text

''' <summary>
''' 唱词歌词容器控件（参考 BetterLyrics 的核心思路）：
'''   · 单个 Control + 自绘，坐标/透明度/滑动动画均由代码控制，
'''     完全避免 Label 叠放时"上一行消失后，下一行才滑上来"的卡顿感；
'''   · 用平滑插值 (平滑缓动) 做相邻行的滑动过渡；
'''   · 只绘制视口附近，总行数再多也不卡；
'''   · 无歌词时显示歌曲信息（经 <see cref="SetInfoText" /> / <see cref="SetInfoRows" />）。
''' </summary>
<System.ComponentModel.ToolboxItem(True)>
Public Class LyricsControl
    Inherits Control

    ''' <summary>
    ''' Never Nothing: SetLyrics swaps in an empty list when given Nothing, so every Count check
    ''' here is safe to make without a null test.
    ''' </summary>
    Private _lines As New List(Of LyricsLine)()
    ''' <summary>
    ''' The scroll position painting actually uses; it only changes in SetLyrics, SetInfoRows and
    ''' OnAnimTick, and lags behind _targetIndex while an animation runs.
    ''' </summary>
    Private _offset As Double = 0.0          ' 浮点动画偏移（行单位）
    Private _targetIndex As Integer = 0      ' 目标居中行
    Private ReadOnly _animTimer As Timer
    ''' <summary>
    ''' Keyed by the point size times four, rounded, so sizes in quarter-point steps share one Font
    ''' instance; see GetFont.
    ''' </summary>
    Private ReadOnly _fontCache As New Dictionary(Of Integer, Font)()
    ''' <summary>
    ''' Once set, GetFont stops trying to build the custom font and returns the system default for
    ''' the control's lifetime.
    ''' </summary>
    Private _fontFailed As Boolean = False
    Private _infoTitle As String = ""
    Private _infoRows As New List(Of (Key As String, Value As String))()

    Private Const BASE_FONT_SIZE As Integer = 20
    Private Const ANIM_TICK_MS As Integer = 10

    ''' <summary>用户点击唱词行时触发，参数为该行时间（毫秒）。</summary>
    Public Event LineClicked(timeMs As Integer)

    Public Sub New()
        ' With UserPaint and AllPaintingInWmPaint, OnPaint draws everything, including the
        ' background, and double buffering keeps the roughly 10 ms repaints from flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        DoubleBuffered = True
        ForeColor = Color.White
        ' 告诉设计器一个合理的默认大小，避免在 MainForm 窗体设计器里看到控件被压成一条
        Size = New Size(260, 171)

        ' The timer is only started when the target line changes, and OnAnimTick stops it once the
        ' offset settles, so an idle control does not repaint.
        _animTimer = New Timer() With {.Interval = ANIM_TICK_MS}
        AddHandler _animTimer.Tick, AddressOf OnAnimTick
    End Sub

    ''' <summary>当前高亮行索引（-1 表示无）。</summary>
    Public ReadOnly Property ActiveIndex As Integer
        Get
            If _lines.Count = 0 Then Return -1
            Return _targetIndex
        End Get
    End Property

    Public ReadOnly Property HasLyrics As Boolean
        Get
            Return _lines.Count > 0
        End Get
    End Property

    ''' <summary>加载整首歌的唱词，并即刻回顶。</summary>
    Public Sub SetLyrics(lines As List(Of LyricsLine))
        ' Replacing the list also snaps the view to the first line with no animation, because the
        ' offset and the target are both reset.
        _lines = If(lines, New List(Of LyricsLine)())
        _offset = 0
        _targetIndex = 0
        _animTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>
    ''' 无唱词时显示的歌曲信息：左列（key）+ 中间留白 + 右列（value），逐行渲染。
    ''' 空白值只显示 key。
    ''' </summary>
    Public Sub SetInfoRows(title As String, rows As IEnumerable(Of (Key As String, Value As String)))
        ' Accepts Nothing for either argument; ClearInfoText and Reset rely on this to empty the
        ' info view.
        _infoTitle = If(title, "")
        _infoRows.Clear()
        If rows IsNot Nothing Then
            For Each r In rows
                Dim k = If(r.Key, "")
                Dim v = If(r.Value, "")
                ' A row is dropped only when both its key and its value are empty, so a key-only
                ' or value-only row still takes a line.
                If k.Length > 0 OrElse v.Length > 0 Then _infoRows.Add((k, v))
            Next
        End If
        ' The lyrics list is left untouched, so the info only shows while no lyrics are loaded;
        ' see InternalPaint.
        _offset = 0
        _targetIndex = 0
        _animTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>清空歌曲信息（无唱词时恢复默认的"暂无信息"）。</summary>
    Public Sub ClearInfoText()
        SetInfoRows(Nothing, Nothing)
    End Sub

    Public Sub SetInfoText(text As String)
        If String.IsNullOrEmpty(text) Then
            ClearInfoText()
            Return
        End If
        ' Handles both CRLF and LF text, since carriage returns are removed before splitting on
        ' line feeds.
        Dim lines = text.Replace(ChrW(13), "").Split(ChrW(10))
        Dim nonBlank As New List(Of String)()
        For Each ll In lines
            If ll.Trim().Length > 0 Then nonBlank.Add(ll)
        Next
        If nonBlank.Count = 0 Then
            ClearInfoText()
            Return
        End If
        ' The first non-blank line becomes the title and each later one becomes a key-only row.
        ' DrawCellKeyValue later splits a row at its first colon, so the input "Song\nArtist: X"
        ' gives the title "Song" and a row drawn as "Artist" followed by "X".
        Dim rows As New List(Of (String, String))()
        For i = 1 To nonBlank.Count - 1
            rows.Add((nonBlank(i), ""))
        Next
        SetInfoRows(nonBlank(0), rows)
    End Sub

    ''' <summary>清空歌曲信息并回顶。</summary>
    Public Sub Reset()
        SetInfoRows(Nothing, Nothing)
    End Sub

    ''' <summary>播放进度回调，平滑地把居中行推到正确位置。</summary>
    Public Sub SetPosition(positionMs As Integer)
        If _lines.Count = 0 Then Return
        Dim idx = FindActiveIndex(positionMs)
        ' The usual case while playing: the same line is still current, so the method returns
        ' before any timer work.
        If idx = _targetIndex Then Return
        Dim newTime = If(idx >= 0 AndAlso idx < _lines.Count, _lines(idx).TimeMs, -1)
        Dim curTime = If(_targetIndex >= 0 AndAlso _targetIndex < _lines.Count,
                         _lines(_targetIndex).TimeMs, -1)
        ' Moves only when the new line's timestamp differs from the current one. When several
        ' lines share a timestamp, FindActiveIndex already returns the first of them, so the view
        ' does not hop between them.
        If newTime < 0 OrElse newTime <> curTime Then
            _targetIndex = idx
            If Not _animTimer.Enabled Then _animTimer.Start()
        End If
    End Sub

    ''' <summary>UI 立即高亮指定索引（点击唱词后更新）。</summary>
    Public Sub ActivateLine(idx As Integer)
        If _lines.Count = 0 Then Return
        ' The index is clamped instead of rejected, so out-of-range values highlight the first or
        ' last line.
        If idx < 0 Then idx = 0
        If idx >= _lines.Count Then idx = _lines.Count - 1
        If idx <> _targetIndex Then
            _targetIndex = idx
            If Not _animTimer.Enabled Then _animTimer.Start()
        End If
        ' Repaints even when the target is unchanged, for example when the same line is clicked
        ' again.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If _lines.Count = 0 Then Return
        Dim center = Me.ClientSize.Height \ 2
        Dim lineH = Math.Max(30, CInt(Me.ClientSize.Height / 3.5))
        Dim idx = CInt((e.Y - center) / lineH + _offset)
        ' Lines with a negative TimeMs are treated as untimed and raise no event.
        If idx >= 0 AndAlso idx < _lines.Count AndAlso _lines(idx).TimeMs >= 0 Then
            RaiseEvent LineClicked(_lines(idx).TimeMs)
        End If
    End Sub

    ''' <summary>
    ''' Returns the line with the largest non-negative TimeMs that is at most ms. Because the
    ''' comparison is strictly greater, ties go to the earliest index. For times 0, 5000 and 9000
    ''' and ms = 7000, the result is 1. Before any line starts, the result falls back to 0.
    ''' </summary>
    Private Function FindActiveIndex(ms As Integer) As Integer
        Dim best = -1, bestT = -1
        For i = 0 To _lines.Count - 1
            If _lines(i).TimeMs >= 0 AndAlso _lines(i).TimeMs <= ms AndAlso _lines(i).TimeMs > bestT Then
                best = i : bestT = _lines(i).TimeMs
            End If
        Next
        If best < 0 Then best = 0
        Return best
    End Function

    Private Sub OnAnimTick(sender As Object, e As EventArgs)
        ' The easing is exponential: each tick closes 25% of the gap, so a one-line move goes
        ' 0.25, 0.44, 0.58 and so on. After about 19 ticks the gap is under 0.005 and the offset
        ' snaps exactly to the target.
        Dim delta = CDbl(_targetIndex) - _offset
        If Math.Abs(delta) < 0.005 Then
            _offset = CDbl(_targetIndex)
            _animTimer.Stop()
        Else
            _offset += delta * 0.25
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            InternalPaint(e.Graphics)
        Catch ex As Exception
            ' 绘制出错时不让异常冒出去，改为在控件上显示错误信息。
            Dim g = e.Graphics
            ' Catching here keeps a drawing exception from escaping the paint handler. The control
            ' is filled with dark gray, and the message is drawn in its place.
            g.Clear(Color.FromArgb(BASE_FONT_SIZE, BASE_FONT_SIZE, BASE_FONT_SIZE))
            Using f = SystemFonts.DefaultFont, br As New SolidBrush(Color.FromArgb(180, 80, 80))
                g.DrawString("唱词显示异常：" & ex.Message, f, br,
                             New RectangleF(2, 2, Me.ClientSize.Width - 4, Me.ClientSize.Height - 4))
            End Using
        End Try
    End Sub

    Private Sub InternalPaint(g As Graphics)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias

        ' The background and the one-pixel border are redrawn on every paint, because UserPaint
        ' means nothing else erases the old frame.
        Using br As New SolidBrush(Me.BackColor)
            g.FillRectangle(br, Me.ClientRectangle)
        End Using
        Using pen = New Pen(Color.FromArgb(50, 50, 50))
            g.DrawRectangle(pen, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
        End Using

        If _lines.Count = 0 Then
            ' Shows info whenever a title or at least one row exists, and falls back to the
            ' placeholder hint otherwise.
            If _infoRows.Count > 0 OrElse _infoTitle.Length > 0 Then
                DrawTrackInfo(g)
            Else
                DrawCenteredHint(g, "（暂无信息）")
            End If
            Return
        End If

        Dim center = Me.ClientSize.Height \ 2
        ' Line spacing is about two-sevenths of the height, with a 30-pixel floor, and
        ' OnMouseClick must use the same formula to hit-test correctly.
        Dim lineSpacing = Math.Max(30, CInt(Me.ClientSize.Height / 3.5))

        For i = 0 To _lines.Count - 1
            Dim dist = Math.Abs(CDbl(i) - _offset)
            ' Only lines near the offset are examined, so the painting cost does not grow with the
            ' song length.
            If dist >= 3 Then Continue For
            Dim screenY = CDbl(center) + (CDbl(i) - _offset) * CDbl(lineSpacing)
            Dim distSq = dist * dist
            ' Scale falls quadratically with distance, giving 1.0 at the center, 0.75 one line
            ' away and a floor of 0.55.
            Dim relScale = Math.Max(0.55, 1.0 - 0.25 * distSq)
            ' Width scaling: at 300 px the factor is 0.95, so the centered line gets 20 × 0.95 =
            ' 19 pt, and at 600 px it grows to 1.3.
            Dim scaleFactor = 0.6 + 0.35 * Math.Max(0.3, Me.ClientSize.Width / 300.0)
            Dim fontSize = Math.Max(9.0, BASE_FONT_SIZE * relScale * scaleFactor)
            ' Opacity drops 70% per line of distance, so an adjacent line gets 76. Beyond about
            ' 1.36 lines the value falls under 12 and the line is skipped, so in practice only
            ' about three lines are ever drawn.
            Dim alpha = CInt(255 * Math.Max(0, 1.0 - 0.7 * dist))
            If alpha < 12 Then Continue For
            Dim lineColor = Color.FromArgb(alpha, Me.ForeColor.R, Me.ForeColor.G, Me.ForeColor.B)
            Dim lineFont = GetFont(fontSize)
            Using br As New SolidBrush(lineColor), sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                ' 用 Trimming=None + NoWrap：单行绘制，不截断、不换行。
                sf.Trimming = StringTrimming.None
                sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                ' Each line gets a band one spacing tall centered on its screenY, with a 4-pixel
                ' margin on each side.
                Dim rect = New RectangleF(4, CSng(screenY - CDbl(lineSpacing) / 2.0), CSng(Me.ClientSize.Width - 8), lineSpacing)
                g.DrawString(_lines(i).Text, lineFont, br, rect, sf)
            End Using
        Next
    End Sub

    Private Sub DrawCenteredHint(g As Graphics, text As String)
        Dim f = GetFont(12)
        Using br As New SolidBrush(Color.FromArgb(130, 130, 130))
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                Dim r = New RectangleF(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
                g.DrawString(text, f, br, r, sf)
            End Using
        End Using
    End Sub

    Private Sub DrawTrackInfo(g As Graphics)
        Dim w = Me.ClientSize.Width
        Dim h = Me.ClientSize.Height
        Dim y As Single = h * 0.04F
        Dim titleBottom As Single

        If _infoTitle.Length > 0 Then
            ' The title size follows the width within 16–20 pt, so for w = 440 it is 20 pt.
            Dim tf = GetFont(Math.Max(16.0, Math.Min(20.0, w / 22.0)))
            Dim tc = Color.FromArgb(255, 220, 120)
            Dim lh = tf.GetHeight(g) * 1.4!
            Dim rt = New RectangleF(8, y, w - 16, lh)
            Using trb As New SolidBrush(tc), tsf As New StringFormat()
                tsf.Alignment = StringAlignment.Center
                tsf.LineAlignment = StringAlignment.Center
                tsf.Trimming = StringTrimming.Character
                tsf.FormatFlags = tsf.FormatFlags Or StringFormatFlags.NoWrap
                g.DrawString(_infoTitle, tf, trb, rt, tsf)
            End Using
            y += lh
        End If

        ' The separator line and the first row are both positioned from this value, so the table
        ' starts near the top when there is no title.
        titleBottom = y + 4

        ' 标题下面画一条浅色横线，与表格区分开
        If _infoRows.Count > 0 Then
            Using gp = New Pen(Color.FromArgb(80, 80, 80))
                g.DrawLine(gp, w * 0.18!, titleBottom, w * 0.82!, titleBottom)
            End Using
        End If

        If _infoRows.Count > 0 Then
            Dim kf = GetFont(Math.Max(10.0, Math.Min(12.0, w / 26.0)))
            Dim lineH = kf.GetHeight(g) + 4
            Dim firstLineY = titleBottom + 8
            Dim bottomY = h - 6
            Dim leftPad! = 10
            ' The column gap is a tenth of the width, clamped between 12 and 60 pixels.
            Dim gap! = Math.Max(12.0F, Math.Min(60.0F, w / 10.0F))
            Dim keyColor = Color.FromArgb(210, 210, 210)
            Using kb As New SolidBrush(keyColor)
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Near
                    sf.LineAlignment = StringAlignment.Near
                    sf.Trimming = StringTrimming.Character
                    sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                    Dim wrapW As Single = Math.Max(50, w)

                    ' 先测出各行"键"和"值"的自然宽度，按测量宽度分出两列
                    Dim keyW As Single = 0, valW As Single = 0
                    ' Widths are measured on the whole cell text, colon included. Both columns are
                    ' sized to their widest entry, so all keys line up on one edge and all values
                    ' on another.
                    For r = 0 To _infoRows.Count - 1
                        Dim kText = _infoRows(r).Key
                        Dim vText = _infoRows(r).Value
                        If kText.Length > 0 Then
                            Dim km = g.MeasureString(kText, kf, CInt(wrapW), sf).Width
                            If km > keyW Then keyW = km
                        End If
                        If vText.Length > 0 Then
                            Dim vm = g.MeasureString(vText, kf, CInt(wrapW), sf).Width
                            If vm > valW Then valW = vm
                        End If
                    Next

                    Dim contentW! = keyW + gap! + valW
                    ' The two columns are centered as one block. If the block is wider than the
                    ' control, the left edge is pinned at 10 pixels and the right side is clipped.
                    Dim slotL! = (w - contentW!) / 2.0F
                    If slotL! < leftPad! Then slotL! = leftPad!
                    Dim keyCellW! = keyW
                    Dim leftColX! = slotL!
                    Dim valCellW! = valW
                    Dim rightColX! = slotL! + keyCellW! + gap!

                    Dim keyValueColor As Color = Color.FromArgb(100, 220, 220)
                    Dim valColor As Color = Color.White
                    Const inCellGap As Single = 4

                    For r = 0 To _infoRows.Count - 1
                        Dim y2 = firstLineY + r * lineH
                        ' Rows that would pass within 6 pixels of the bottom are not drawn, and
                        ' the rest are dropped rather than scrolled.
                        If y2 + lineH > bottomY Then Exit For

                        DrawCellKeyValue(g, kf, sf, _infoRows(r).Key, leftColX, keyCellW, y2, lineH, keyValueColor, valColor, inCellGap)
                        DrawCellKeyValue(g, kf, sf, _infoRows(r).Value, rightColX, valCellW, y2, lineH, keyValueColor, valColor, inCellGap)
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>绘制一个单元格：按第一个冒号把内容分成"键/值"，键与值依次左对齐绘制。</summary>
    Private Sub DrawCellKeyValue(g As Graphics, infoFont As Font, sf As StringFormat, cellText As String, cellX As Single, cellWidth As Single, y As Single, lineH As Single, keyColor As Color, valueColor As Color, keyValueGap As Single)
        If String.IsNullOrEmpty(cellText) Then Return
        Dim k As String
        Dim v As String
        ' Only the first colon splits the text, so "Time: 3:45" yields the key "Time" and the
        ' value "3:45". Text without a colon is drawn entirely in the key color.
        Dim colonIdx = cellText.IndexOf(":"c)
        If colonIdx >= 0 Then
            k = cellText.Substring(0, colonIdx)
            v = cellText.Substring(colonIdx + 1).TrimStart()
        Else
            k = cellText : v = ""
        End If

        Dim kWidth As Single = 0

        If k.Length > 0 Then
            Using kb As New SolidBrush(keyColor)
                g.DrawString(k, infoFont, kb, New RectangleF(cellX, y, cellWidth, lineH), sf)
            End Using
        End If

        If v.Length > 0 Then
            ' The value starts after the measured width of the key plus the gap. Its cell shrinks
            ' to match, and never below zero.
            If k.Length > 0 Then kWidth = g.MeasureString(k, infoFont, CInt(cellWidth), sf).Width
            Using vb As New SolidBrush(valueColor)
                Dim va = cellX + kWidth + keyValueGap
                Dim vw = Math.Max(0.0F, cellWidth - kWidth - keyValueGap)
                g.DrawString(v, infoFont, vb, New RectangleF(va, y, vw, lineH), sf)
            End Using
        End If
    End Sub

    Private Function GetFont(size As Double) As Font
        If _fontFailed Then Return SystemFonts.DefaultFont
        SyncLock _fontCache
            ' Rounding to quarter points keeps the cache small while the size animates, so 19.1 pt
            ' maps to key 76 and a 19.0 pt font.
            Dim key = CInt(Math.Round(size * 4))
            If Not _fontCache.ContainsKey(key) Then
                Try
                    _fontCache(key) = New Font("微软雅黑", CSng(key / 4.0), FontStyle.Bold, GraphicsUnit.Point)
                Catch ex As Exception
                    ' Any failure to create the font flips _fontFailed, so later calls return the
                    ' default font without trying again.
                    _fontFailed = True : Return SystemFonts.DefaultFont
                End Try
            End If
            Return _fontCache(key)
        End SyncLock
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try : _animTimer.Stop() : Catch : End Try
            Try : _animTimer.Dispose() : Catch : End Try
            SyncLock _fontCache
                ' Cached fonts belong to this control and are disposed here. The lock matches the
                ' one in GetFont.
                For Each f In _fontCache.Values
                    f.Dispose()
                Next
                _fontCache.Clear()
            End SyncLock
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
