' Draws a scrolling, timed lyrics view as a custom-painted WinForms control. When no lyrics are
' loaded, it shows a track-information table or a centered hint instead. Callers load lines with
' SetLyrics and feed playback time to SetPosition, which picks the target line; a 10 ms timer then
' eases a fractional scroll offset toward it, and painting places, shrinks and fades each line by
' its distance from that offset. The same offset maps clicks back to lines for LineClicked. A
' hover-driven 30 ms timer slides an over-wide title or countdown caption sideways, a countdown
' overlay is painted on top of either view, and fonts are cached per quarter-point size until
' Dispose.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms

''' <summary>
''' 滚动歌词控件（ASS 风格 UI）：
''' 当前行在中央高亮大字号，上下相邻行按距离缩小，远行淡出，整体滚动过渡。
''' </summary>
<System.ComponentModel.ToolboxItem(True)>
Public Class LyricsControl
    Inherits Control

#Region "数据"
    ''' <summary>
    ''' Lines in display order; an index into this list is what _targetIndex, ActiveIndex and the
    ''' click mapping all refer to.
    ''' </summary>
    Private _lines As New List(Of LyricsLine)()
    Private _offset As Double = 0.0   ' 当前滚动偏移（单位：行）——插值中
    ''' <summary>
    ''' Index the scroll is heading to; it changes at once on a line switch while _offset catches up
    ''' over several ticks.
    ''' </summary>
    Private _targetIndex As Integer = 0
    Private ReadOnly _animTimer As Timer
#End Region

#Region "字体与缩放"
    Private Const BASE_FONT_SIZE As Integer = 20
    Private Const ANIM_TICK_MS As Integer = 10
    ''' <summary>
    ''' Keyed by point size times four and owned by this control; entries are handed out without
    ''' copying and released only in Dispose.
    ''' </summary>
    Private ReadOnly _fontCache As New Dictionary(Of Integer, Font)()
    ''' <summary>
    ''' Once one font creation throws, every later GetFont call returns the system default without
    ''' trying again.
    ''' </summary>
    Private _fontFailed As Boolean = False
#End Region

#Region "无歌词提示：展示曲目信息"
    Private _infoTitle As String = ""
    ''' <summary>
    ''' Each entry is a pair of cells drawn in two aligned columns; a cell may itself hold
    ''' "key:value", which DrawCellKeyValue splits and colors.
    ''' </summary>
    Private ReadOnly _infoRows As New List(Of (String, String))

    ''' <summary>是否已加载歌词。</summary>
    Public ReadOnly Property HasLyrics As Boolean
        Get
            Return _lines.Count > 0
        End Get
    End Property

    ''' <summary>设置要展示的结构化信息：标题加一行行 key:value 表格。传 null/空 清除。</summary>
    Public Sub SetInfoRows(title As String, rows As IEnumerable(Of (String, String)))
        ' Null inputs become empty values, so the painting code can test lengths without null
        ' checks.
        _infoTitle = If(title, "")
        _infoRows.Clear()
        If rows IsNot Nothing Then
            For Each r As (String, String) In rows
                Dim k As String = If(r.Item1, "")
                Dim v As String = If(r.Item2, "")
                ' Pairs whose two cells are both empty are dropped, so they take no row height.
                If k.Length > 0 OrElse v.Length > 0 Then _infoRows.Add((k, v))
            Next
        End If
        ' Scroll and marquee state are reset, so a new title always starts unscrolled and
        ' centered.
        _offset = 0 : _targetIndex = 0
        _animTimer.Stop()
        _marqueeOffset = 0 : _marqueeTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>清除信息模式，回到「（暂无信息）」。</summary>
    Public Sub ClearInfoText()
        SetInfoRows(Nothing, Nothing)
    End Sub

    ''' <summary>向后兼容：把多行文本的第一行作为标题，其余均作为来源，逐一映射到 rows。</summary>
    Public Sub SetInfoText(text As String)
        If String.IsNullOrEmpty(text) Then : ClearInfoText() : Exit Sub : End If
        ' Carriage returns are stripped before splitting on line feeds, so CRLF and LF input give
        ' the same rows.
        Dim rows As String() = text.Replace(ChrW(13), "").Split(ChrW(10))
        ' 跳过空行
        Dim valid As New List(Of String)
        For Each line As String In rows
            If line.Trim().Length > 0 Then valid.Add(line)
        Next
        If valid.Count = 0 Then : ClearInfoText() : Exit Sub : End If

        ' Every line after the first becomes a row with only its first cell filled; a colon inside
        ' that line still splits it into colored key and value parts when drawn.
        Dim meta As New List(Of (String, String))
        For i As Integer = 1 To valid.Count - 1
            meta.Add((valid(i), ""))
        Next
        SetInfoRows(valid(0), meta)
    End Sub

    Private _countdownSeconds As Integer? = Nothing
    Private _countdownName As String = ""

    ''' <summary>显示定时歌单倒计时覆盖层。传 null 清除。</summary>
    Public Sub SetScheduleCountdown(secLeft As Integer?, name As String)
        ' Three cases count as a change: the countdown appearing or disappearing, the remaining
        ' seconds differing, or the name differing. A null name compares as empty.
        Dim changed As Boolean = (_countdownSeconds IsNot Nothing) <> (secLeft IsNot Nothing) _
            OrElse (_countdownSeconds IsNot Nothing AndAlso _countdownSeconds.Value <> secLeft.GetValueOrDefault()) _
            OrElse _countdownName <> (If(name, ""))
        _countdownSeconds = secLeft
        _countdownName = If(name, "")
        ' A running countdown repaints on every call even when nothing changed, while clearing
        ' repaints only if a countdown was actually showing.
        If changed OrElse secLeft IsNot Nothing Then
            Invalidate()
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        ' Together these flags give flicker-free, fully owner-drawn painting and a full repaint on
        ' resize, which the center-relative layout depends on.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint, True)
        DoubleBuffered = True
        ForeColor = Color.White
        Size = New Size(260, 171)
        ' The 10 ms interval combined with the 25% step in OnAnimTick sets how quickly a line
        ' switch settles.
        _animTimer = New Timer() With {.Interval = ANIM_TICK_MS}
        AddHandler _animTimer.Tick, AddressOf OnAnimTick
        ' 跑马灯
        _marqueeTimer = New Timer() With {.Interval = 30}
        AddHandler _marqueeTimer.Tick, AddressOf OnMarqueeTick
    End Sub

#Region "歌名跑马灯（悬停时左右滚动）"
    Private ReadOnly _marqueeTimer As Timer
    ''' <summary>
    ''' Horizontal scroll of the title or countdown caption in pixels; any value above zero also
    ''' switches those captions from centered to left-aligned drawing.
    ''' </summary>
    Private _marqueeOffset As Single = 0
    ''' <summary>
    ''' Measured caption width plus 2 px, set on mouse enter and used by OnMarqueeTick to find where
    ''' scrolling ends.
    ''' </summary>
    Private _marqueeTextW As Single = 0
    Private _marqueeHovering As Boolean = False

    Private Sub OnMouseEnterCore()
        _marqueeHovering = True
        _marqueeOffset = 0
        Dim winW As Integer = ClientSize.Width
        ' Chooses the same caption text that painting will show: the countdown prefix (plus name)
        ' while a countdown is active, otherwise the info title.
        Dim title As String = If(_countdownSeconds IsNot Nothing, If(_countdownName.Length > 0, $"即将播放：{_countdownName}", "即将播放"), _infoTitle)
        If title.Length > 0 AndAlso winW > BASE_FONT_SIZE Then
            ' 计算标题实际文字宽度
            Dim titleFont As Font = If(_countdownSeconds IsNot Nothing, New Font("微软雅黑", 14, FontStyle.Bold), GetFont(Math.Max(16, Math.Min(25, winW / 20))))
            Using g As Graphics = CreateGraphics()
                _marqueeTextW = g.MeasureString(title, titleFont).Width + 2
            End Using
            ' Only the countdown font was created here; the title font comes from the cache, which
            ' still owns it.
            If _countdownSeconds IsNot Nothing Then titleFont.Dispose()
            ' 仅当超出显示宽度时才滚动
            If _marqueeTextW > winW - 16 AndAlso Not _marqueeTimer.Enabled Then
                _marqueeTimer.Start()
            End If
        End If
    End Sub

    Private Sub OnMouseLeaveCore()
        _marqueeHovering = False
        _marqueeTimer.Stop()
        If _marqueeOffset <> 0 Then
            _marqueeOffset = 0
            Invalidate()
        End If
    End Sub

    Private Sub OnMarqueeTick(sender As Object, e As EventArgs)
        Dim winW As Integer = ClientSize.Width
        ' Scrolling ends once the text's right edge reaches the visible area; e.g. a 300 px
        ' caption in a 260 px control gives 300 - 244 = 56 px.
        Dim maxOff As Single = Math.Max(0, _marqueeTextW - (winW - 16))
        ' 滚到底即停，不反弹
        If _marqueeOffset >= maxOff Then
            _marqueeOffset = maxOff
            _marqueeTimer.Stop()
        Else
            ' The offset may overshoot maxOff by up to 2 px on one tick; the next tick clamps it
            ' back and stops the timer.
            _marqueeOffset += 2
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        OnMouseEnterCore()
    End Sub
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        OnMouseLeaveCore()
    End Sub
#End Region

    ''' <summary>外部查询当前选中（居中）歌词行的索引。</summary>
    Public ReadOnly Property ActiveIndex As Integer
        Get
            ' With no lyrics there is no valid line, so -1 is returned even though _targetIndex
            ' stays 0.
            If _lines.Count = 0 Then Return -1
            Return _targetIndex
        End Get
    End Property
#End Region

#Region "公开接口"
    ''' <summary>设置整首曲目的时间轴歌词。</summary>
    Public Sub SetLyrics(lines As List(Of LyricsLine))
        ' A null list is treated as no lyrics, which switches painting to the info view.
        _lines = If(lines, New List(Of LyricsLine)())
        _offset = 0
        _targetIndex = 0
        _animTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>向后兼容别名：保留旧名字但内部改走 SetInfoRows。</summary>
    Public Sub Reset()
        SetInfoRows(Nothing, Nothing)
    End Sub

    ''' <summary>根据当前播放位置（ms）切换高亮行。仅在行切换时启动平滑滚动。</summary>
    Public Sub SetPosition(positionMs As Integer)
        If _lines.Count = 0 Then Return
        Dim idx As Integer = FindActiveIndex(positionMs)
        ' Repeated calls within the same line return here, so the animation timer is started only
        ' on an actual line change.
        If idx = _targetIndex Then Return
        ' 新旧行时间相同时不切换：避免同一时间戳的多行之间跳变带来的闪烁。
        Dim newMs As Integer = If(idx >= 0 AndAlso idx < _lines.Count, _lines(idx).TimeMs, -1)
        Dim curMs As Integer = If(_targetIndex >= 0 AndAlso _targetIndex < _lines.Count, _lines(_targetIndex).TimeMs, -1)
        If newMs >= 0 AndAlso newMs = curMs Then Return
        _targetIndex = idx
        If Not _animTimer.Enabled Then _animTimer.Start()
    End Sub

    ''' <summary>外部主动激活某一行：把偏移平滑滚动到该索引。</summary>
    Public Sub ActivateLine(idx As Integer)
        If _lines.Count = 0 Then Return
        ' Out-of-range indexes are clamped to the first or last line rather than rejected.
        If idx < 0 Then idx = 0
        If idx >= _lines.Count Then idx = _lines.Count - 1
        If idx <> _targetIndex Then
            _targetIndex = idx
            If Not _animTimer.Enabled Then _animTimer.Start()
        End If
        Invalidate()
    End Sub

    ''' <summary>用户单击某一行歌词时触发，返回该行的 TimeMs。</summary>
    Public Event LineClicked(timeMs As Integer)

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If _lines.Count = 0 Then Return
        Dim centerY As Integer = ClientSize.Height \ 2
        Dim baseLineH As Integer = Math.Max(30, CInt(ClientSize.Height / 3.5R))
        Dim mouseRel As Integer = CInt((e.Y - centerY) / baseLineH + _offset)
        If mouseRel >= 0 AndAlso mouseRel < _lines.Count Then
            Dim lyr As LyricsLine = _lines(mouseRel)
            If lyr.TimeMs >= 0 Then RaiseEvent LineClicked(lyr.TimeMs)
        End If
    End Sub
#End Region

#Region "内部逻辑"
    Private Function FindActiveIndex(ms As Integer) As Integer
        ' 跳过 TimeMs 未识别(-1)的行，取时间不晚于 ms 的最后一行。
        Dim i As Integer = 0
        Dim LastIdx As Integer = -1 : Dim LastMs As Integer = -1
        ' Picks the line with the latest time not after ms. Because the comparison is strictly
        ' greater, the first of several lines sharing a timestamp wins, and list order does not
        ' need to be sorted by time.
        For i = 0 To _lines.Count - 1
            If _lines(i).TimeMs >= 0 AndAlso _lines(i).TimeMs <= ms AndAlso _lines(i).TimeMs > LastMs Then
                LastIdx = i : LastMs = _lines(i).TimeMs
            End If
        Next
        ' Before the first timed line, or when no line has a time, the first line is used.
        If LastIdx < 0 Then LastIdx = 0
        Return LastIdx
    End Function

    Private Sub OnAnimTick(sender As Object, e As EventArgs)
        Dim diff As Double = _targetIndex - _offset
        ' Within 0.005 of the target, the offset snaps to the exact index and the timer stops, so
        ' ticks do not continue forever.
        If Math.Abs(diff) < 0.005 Then
            _offset = _targetIndex
            _animTimer.Stop()
        Else
            ' Covers a quarter of the remaining distance on each tick. A one-line jump falls below
            ' 0.005 after about 19 ticks, roughly 190 ms at the 10 ms interval.
            _offset += diff * 0.25
        End If
        Invalidate()
    End Sub
#End Region

#Region "绘制"
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            InternalPaint(e.Graphics)
        Catch ex As Exception
            ' Any painting exception is drawn as a message on a dark background, so the control
            ' shows the error instead of failing on every repaint.
            Dim g As Graphics = e.Graphics
            g.Clear(Color.FromArgb(BASE_FONT_SIZE, BASE_FONT_SIZE, BASE_FONT_SIZE))
            Using f As Font = SystemFonts.DefaultFont, b As New SolidBrush(Color.FromArgb(180, 80, 80))
                g.DrawString("唱词显示异常：" & ex.Message, f, b, New RectangleF(2, 2, ClientSize.Width - 4, ClientSize.Height - 4))
            End Using
        End Try
    End Sub

    Private Sub InternalPaint(g As Graphics)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        ' 背景：清空并与宿主色一致
        Using bg As New SolidBrush(BackColor)
            g.FillRectangle(bg, ClientRectangle)
        End Using

        ' Without lyrics, the info view or hint replaces the lyric lines, and the countdown
        ' overlay is still drawn above it.
        If _lines.Count = 0 Then
            ' 无歌词：展示曲目信息
            If _infoRows.Count > 0 OrElse _infoTitle.Length > 0 Then
                DrawTrackInfo(g)
            Else
                DrawCenteredHint(g, "（暂无信息）")
            End If
            ' 定时歌单倒计时覆盖层总在最上层
            If _countdownSeconds IsNot Nothing Then
                DrawScheduleCountdown(g)
            End If
            Return
        End If
        Dim centerY As Integer = ClientSize.Height \ 2
        Dim baseLineH As Integer = Math.Max(30, CInt(ClientSize.Height / 3.5R))
        For i As Integer = 0 To _lines.Count - 1
            ' Distance from the scroll position in lines; a fractional offset mid-animation makes
            ' two neighboring lines share the emphasis.
            Dim d As Double = Math.Abs(i - _offset)
            ' A quick bound check; the alpha test below already hides lines past about 1.36 lines
            ' away.
            If d >= 3 Then Continue For
            Dim yCenter As Double = centerY + (i - _offset) * baseLineH
            Dim dSq As Double = d * d
            ' Scale falls off quadratically with a 0.55 floor: 1 at the center line, 0.75 one line
            ' away. At width 300 (window scale 0.95) that gives 19 pt and 14.25 pt.
            Dim scaleFactor As Double = Math.Max(0.55, 1.0 - 0.25 * dSq)
            Dim winScale As Double = 0.6 + 0.35 * Math.Max(0.3, ClientSize.Width / 300.0)
            Dim fontSize As Double = Math.Max(9, 20 * scaleFactor * winScale)
            ' Opacity falls by 70% per line of distance: full at the center, about 30% one line
            ' away. Past about 1.36 lines it drops below 12 and the line is skipped.
            Dim alpha As Integer = CInt(255 * Math.Max(0, 1.0 - 0.7 * d))
            If alpha < 12 Then Continue For
            ' 几乎透明的行不再绘制
            Dim fg As Color = Color.FromArgb(alpha, ForeColor.R, ForeColor.G, ForeColor.B)
            Dim fnt As Font = GetFont(fontSize)
            Using br As New SolidBrush(fg)
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    ' 不换行不省略
                    sf.Trimming = StringTrimming.None
                    sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                    ' Each line gets a band one line-height tall centered on its computed y, inset
                    ' 4 px on each side; text wider than the band is neither wrapped nor trimmed.
                    Dim rect As New RectangleF(4, CSng(yCenter - baseLineH / 2.0), CSng(ClientSize.Width - 8), CSng(baseLineH))
                    g.DrawString(_lines(i).Text, fnt, br, rect, sf)
                End Using
            End Using
        Next
        ' 定时歌单倒计时覆盖层总在最上层
        If _countdownSeconds IsNot Nothing Then
            DrawScheduleCountdown(g)
        End If
    End Sub

    ''' <summary>定时歌单倒计时大号数字覆盖渲染</summary>
    Private Sub DrawScheduleCountdown(g As Graphics)
        If _countdownSeconds Is Nothing Then Return
        Dim w As Integer = ClientSize.Width
        Dim h As Integer = ClientSize.Height
        ' 1. 覆盖黑色半透明底
        Using bg As New SolidBrush(Color.FromArgb(220, 0, 0, 0))
            g.FillRectangle(bg, ClientRectangle)
        End Using
        ' 2. 顶部提示文字“即将播放：xxx”（滚动）
        Using hintFont As New Font("微软雅黑", 14, FontStyle.Bold)
            Using hintBr As New SolidBrush(Color.FromArgb(255, 220, 120))
                Dim hintText As String = If(_countdownName.Length > 0, $"即将播放：{_countdownName}", "即将播放")
                ' The caption occupies the top 2%–30% of the height, and the number sits in the
                ' band from 28% to 92% below it.
                Dim rect As New RectangleF(8, h * 0.02F, w - 16, h * 0.28F)
                ' 与标题同样滚动处理
                If _marqueeOffset > 0F Then
                    rect.X -= _marqueeOffset
                    rect.Width += _marqueeOffset + 16F
                End If
                Using sf As New StringFormat()
                    sf.Alignment = If(_marqueeOffset > 0F, StringAlignment.Near, StringAlignment.Center)
                    sf.LineAlignment = StringAlignment.Center
                    sf.Trimming = If(_marqueeOffset > 0F, StringTrimming.None, StringTrimming.EllipsisCharacter)
                    sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                    g.DrawString(hintText, hintFont, hintBr, rect, sf)
                End Using
            End Using
        End Using
        ' 3. 大号数字
        Using bigFont As New Font("Segoe UI", Math.Max(40, Math.Min(110, h * 0.55F)), FontStyle.Bold)
            Using numBr As New SolidBrush(Color.FromArgb(120, 230, 255))
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    Dim rect As New RectangleF(0, h * 0.28F, CSng(w), h * 0.64F)
                    g.DrawString(_countdownSeconds.Value.ToString(), bigFont, numBr, rect, sf)
                End Using
            End Using
        End Using
    End Sub

    Private Sub DrawCenteredHint(g As Graphics, text As String)
        Dim f As Font = GetFont(12)
        Using br As New SolidBrush(Color.FromArgb(130, 130, 130))
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center : sf.LineAlignment = StringAlignment.Center
                Dim rect As New RectangleF(0, 0, ClientSize.Width, ClientSize.Height)
                g.DrawString(text, f, br, rect, sf)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' 曲目信息绘制：标题（悬停时跑马灯滚动）+ 分割线 + key:value 信息表。
    ''' </summary>
    Private Sub DrawTrackInfo(g As Graphics)
        Dim w As Integer = ClientSize.Width
        Dim h As Integer = ClientSize.Height
        ' 标题
        Dim titleFont As Font = Nothing
        Dim titleLineH As Single = 0
        If _infoTitle.Length > 0 Then
            ' Title size is width/20, clamped to 16–25; the mouse-enter measurement uses the same
            ' formula, so the marquee range matches the drawn text.
            titleFont = GetFont(Math.Max(16, Math.Min(25, w / 20)))
            titleLineH = titleFont.GetHeight(g) * 1.5F
        End If
        ' 信息表
        Dim infoFont As Font = Nothing
        Dim infoLineH As Single = 0
        Dim firstRowIdx As Integer = 0
        If _infoRows.Count > 0 Then
            infoFont = GetFont(Math.Max(11, Math.Min(14, w / 30)))
            infoLineH = infoFont.GetHeight(g) + 4
            ' 控件高度内能完整放下的行数
            firstRowIdx = Math.Min(_infoRows.Count, CInt(Math.Floor((h - 6) / infoLineH)))
            If firstRowIdx < 0 Then firstRowIdx = 0
        End If
        Dim gap1 As Single = 4
        Dim gap2 As Single = 8
        ' The 1 accounts for the divider line's height when rows exist.
        Dim totalH As Single = titleLineH + gap1 + (If(_infoRows.Count > 0, 1, 0)) + gap2 + firstRowIdx * infoLineH
        ' The block is centered vertically, then raised 10 px, but never placed above y = 6.
        Dim startY As Single = Math.Max(6, (h - totalH) / 2 - 10)
        ' ——绘制标题（悬停时跑马灯滚动）——
        If titleFont IsNot Nothing Then
            Dim titleFg As Color = Color.FromArgb(255, 220, 120)
            Dim titleRect As New RectangleF(8, startY, w - 16, titleLineH)
            Using br As New SolidBrush(titleFg)
                Using sf2 As New StringFormat()
                    sf2.LineAlignment = StringAlignment.Center
                    sf2.Trimming = StringTrimming.None
                    sf2.FormatFlags = sf2.FormatFlags Or StringFormatFlags.NoWrap
                    ' While scrolling, the text is left-aligned and untrimmed; when idle it is
                    ' centered and trimmed with an ellipsis when too wide.
                    If _marqueeOffset > 0 Then
                        sf2.Alignment = StringAlignment.Near
                        titleRect.X -= _marqueeOffset
                        titleRect.Width += _marqueeOffset + 16
                    Else
                        sf2.Alignment = StringAlignment.Center
                        sf2.Trimming = StringTrimming.EllipsisCharacter
                    End If
                    g.DrawString(_infoTitle, titleFont, br, titleRect, sf2)
                End Using
            End Using
        End If
        ' ——绘制分割线——
        Dim dy As Single = startY + titleLineH + gap1
        If _infoRows.Count > 0 Then
            Using pen As New Pen(Color.FromArgb(80, 80, 80))
                g.DrawLine(pen, w * 0.18F, dy, w * 0.82F, dy)
            End Using
        End If
        ' ——绘制 key:value 信息——
        If _infoRows.Count > 0 Then
            Dim rowY As Single = dy + gap2
            Dim rowBottom As Integer = h - 6
            Dim marginX As Single = 10
            ' This value becomes the gap between the key and value columns: width/20, clamped to
            ' 12–60 px.
            Dim valueMaxW As Single = Math.Max(12, Math.Min(60, w / 20.0F))
            Dim valueFg As Color = Color.FromArgb(210, 210, 210)
            Using br As New SolidBrush(valueFg)
                Using sf2 As New StringFormat()
                    sf2.Alignment = StringAlignment.Near
                    sf2.LineAlignment = StringAlignment.Near
                    sf2.Trimming = StringTrimming.Character
                    sf2.FormatFlags = sf2.FormatFlags Or StringFormatFlags.NoWrap
                    ' 测量宽度（控件极窄时保底 50）。
                    Dim wrapW As Single = Math.Max(50, w)
                    Dim maxKeyW As Single = 0
                    Dim maxValueW As Single = 0
                    For i As Integer = 0 To _infoRows.Count - 1
                        Dim kText As String = _infoRows(i).Item1
                        Dim vText As String = _infoRows(i).Item2
                        If kText.Length > 0 Then
                            Dim kW As Single = g.MeasureString(kText, infoFont, CInt(wrapW), sf2).Width
                            If kW > maxKeyW Then maxKeyW = kW
                        End If
                        If vText.Length > 0 Then
                            Dim vW As Single = g.MeasureString(vText, infoFont, CInt(wrapW), sf2).Width
                            If vW > maxValueW Then maxValueW = vW
                        End If
                    Next
                    ' Widths of the widest key and widest value plus the gap give the table width
                    ' used to center both columns as one block.
                    Dim keyGap As Single = valueMaxW
                    Dim colTotalW As Single = maxKeyW + keyGap + maxValueW
                    ' Example: width 260, widest key 60, gap 13, widest value 100 → (260 - 173) /
                    ' 2 = 43.5. A table wider than the control is pinned to the 10 px margin.
                    Dim commonStartX As Single = (w - colTotalW) / 2F
                    If commonStartX < marginX Then commonStartX = marginX
                    Dim keyX As Single = commonStartX
                    Dim valueX As Single = commonStartX + maxKeyW + keyGap
                    Dim keyWidth As Single = maxKeyW + 30
                    Dim valueWidth As Single = maxValueW + 30
                    Dim keyColor As Color = Color.FromArgb(0, 220, 220)
                    Dim typeColor As Color = Color.White
                    Dim keyValueGap As Single = 4
                    For i As Integer = 0 To _infoRows.Count - 1
                        Dim ry As Single = rowY + i * infoLineH
                        ' Rows stop at the first one whose bottom would pass h - 6, so a partly
                        ' visible row is not drawn.
                        If ry + infoLineH > rowBottom Then Exit For
                        DrawCellKeyValue(g, infoFont, sf2, _infoRows(i).Item1, keyX, keyWidth, ry, infoLineH, keyColor, typeColor, keyValueGap)
                        DrawCellKeyValue(g, infoFont, sf2, _infoRows(i).Item2, valueX, valueWidth, ry, infoLineH, keyColor, typeColor, keyValueGap)
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>单一列绘制：若单元格内含 ":" 则切分为 key 和 value，用不同颜色绘制。</summary>
    Private Sub DrawCellKeyValue(g As Graphics, infoFont As Font, sf As StringFormat,
                                  cellText As String, cellX As Single, cellWidth As Single,
                                  y As Single, lineH As Single,
                                  keyColor As Color, valueColor As Color, keyValueGap As Single)
        If String.IsNullOrEmpty(cellText) Then Return
        Dim keyPart As String, valuePart As String
        ' Splits at the first colon only; later colons stay in the value, and the colon itself is
        ' not drawn.
        Dim colonIdx As Integer = cellText.IndexOf(":"c)
        If colonIdx >= 0 Then
            keyPart = cellText.Substring(0, colonIdx)
            valuePart = cellText.Substring(colonIdx + 1).TrimStart()
        Else
            keyPart = cellText : valuePart = ""
        End If
        If keyPart.Length > 0 Then
            Using br As New SolidBrush(keyColor)
                g.DrawString(keyPart, infoFont, br, New RectangleF(cellX, y, cellWidth, lineH), sf)
            End Using
        End If
        If valuePart.Length > 0 Then
            Dim keyRenderedW As Single = 0
            ' The value is placed right after the key's measured width rather than at a fixed
            ' column, so each cell's key and value sit tight together.
            If keyPart.Length > 0 Then keyRenderedW = g.MeasureString(keyPart, infoFont, CInt(cellWidth), sf).Width
            Using br As New SolidBrush(valueColor)
                ' If the key already fills the cell, the value gets a zero-width rectangle instead
                ' of a negative one.
                Dim valueX As Single = cellX + keyRenderedW + keyValueGap
                Dim valueW As Single = Math.Max(0, cellWidth - keyRenderedW - keyValueGap)
                g.DrawString(valuePart, infoFont, br, New RectangleF(valueX, y, valueW, lineH), sf)
            End Using
        End If
    End Sub

    Private Function GetFont(size As Double) As Font
        If _fontFailed Then Return SystemFonts.DefaultFont
        SyncLock _fontCache
            ' Rounding size×4 gives quarter-point buckets; e.g. 14.25 maps to key 57 and 14.3 also
            ' maps to 57, so small size changes during animation reuse fonts.
            Dim key As Integer = CInt(size * 4) ' 缓存键 ×4，保留 0.25 精度
            If Not _fontCache.ContainsKey(key) Then
                Try
                    _fontCache(key) = New Font("微软雅黑", CSng(key / 4.0), FontStyle.Bold, GraphicsUnit.Point)
                Catch ex As Exception
                    ' Setting this flag means the cache is not retried on later paints, and the
                    ' default font is used from then on.
                    _fontFailed = True
                    Return SystemFonts.DefaultFont
                End Try
            End If
            Return _fontCache(key)
        End SyncLock
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try : _animTimer.Stop() : Catch : End Try
            Try : _animTimer.Dispose() : Catch : End Try
            Try : _marqueeTimer.Stop() : Catch : End Try
            Try : _marqueeTimer.Dispose() : Catch : End Try
            ' Cached fonts were handed to painting code without copies, so they are released here,
            ' after the timers stop, when no more paints should occur.
            SyncLock _fontCache
                For Each f As Font In _fontCache.Values
                    Try : f.Dispose() : Catch : End Try
                Next
                _fontCache.Clear()
            End SyncLock
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
