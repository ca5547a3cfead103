' Draws a two-channel (left and right) vertical segment meter that a caller drives by setting
' LeftLevel and RightLevel on a 0 to 100 scale. Each setter clamps the value, advances that
' channel's peak marker through UpdatePeak, and invalidates, so every level assignment also counts
' as one tick of peak hold and decay. OnPaint splits the client area into two equal columns.
' DrawColumn fills stacked segments bottom-up, coloured by the green and yellow ratio thresholds,
' and overlays the peak segment in white. DrawTopLabel then writes L or R in a strip reserved at
' the top of each column. Reset zeroes levels, peaks and hold counters together.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

<ToolboxItem(True)>
Public Class LevelMeter
    Inherits UserControl

    Private _leftLevel As Single = 0.0F
    Private _rightLevel As Single = 0.0F
    Private _leftPeak As Single = 0.0F
    Private _rightPeak As Single = 0.0F

    ''' <summary>
    ''' Remaining ticks the peak stays frozen before it starts falling. A tick is one assignment to
    ''' the matching level property, not a timer.
    ''' </summary>
    Private _leftPeakHold As Integer = 0
    Private _rightPeakHold As Integer = 0
    Private Const PEAK_HOLD_TICKS As Integer = 5
    ''' <summary>
    ''' Percentage points the peak drops per tick once its hold has run out.
    ''' </summary>
    Private Const PEAK_FALL_SPEED As Single = 6.0F

    Public Property IsActive As Boolean = False

    Public Property LeftLevel As Single
        Get
            Return _leftLevel
        End Get
        Set(v As Single)
            _leftLevel = Clamp(v, 0.0F, 100.0F)
            UpdatePeak(_leftPeak, _leftPeakHold, _leftLevel)
            Invalidate()
        End Set
    End Property

    Public Property RightLevel As Single
        Get
            Return _rightLevel
        End Get
        Set(v As Single)
            _rightLevel = Clamp(v, 0.0F, 100.0F)
            UpdatePeak(_rightPeak, _rightPeakHold, _rightLevel)
            Invalidate()
        End Set
    End Property

    Public Sub Reset()
        _leftLevel = 0.0F
        _rightLevel = 0.0F
        _leftPeak = 0.0F
        _rightPeak = 0.0F
        _leftPeakHold = 0
        _rightPeakHold = 0
        Invalidate()
    End Sub

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        DoubleBuffered = True
        BackColor = Color.FromArgb(30, 30, 30)
        MinimumSize = New Size(20, 36)
    End Sub


    ''' <summary>
    ''' One segment slot is given up to the label strip, so only SegmentCount minus one cells are
    ''' drawn; the two ratios are fractions of those drawn cells.
    ''' </summary>
    Public Property SegmentCount As Integer = 24
    Public Property GreenRatio As Single = 0.7F
    Public Property YellowRatio As Single = 0.9F

    Private ReadOnly _colOff As Color = Color.FromArgb(35, 35, 35)
    Private ReadOnly _colGreenOn As Color = Color.FromArgb(60, 220, 90)
    Private ReadOnly _colYellowOn As Color = Color.FromArgb(245, 200, 50)
    Private ReadOnly _colRedOn As Color = Color.FromArgb(240, 70, 70)
    Private ReadOnly _colPeak As Color = Color.White
    Private ReadOnly _colFrame As Color = Color.FromArgb(60, 60, 60)
    Private ReadOnly _colLabel As Color = Color.FromArgb(140, 140, 140)

    ''' <summary>
    ''' Pixel height of the strip at the top of each column that holds the channel label; cells
    ''' start below it.
    ''' </summary>
    Private Const TOP_CELL_HEIGHT As Integer = 13

    ''' <summary>
    ''' A level at or above the peak captures it and rearms the hold. Otherwise the hold counts down
    ''' by one per call, and only once it reaches zero does the peak fall by PEAK_FALL_SPEED,
    ''' floored at 0. Example: peak 80 followed by levels of 50: five calls only take the hold from
    ''' 5 to 0, the sixth drops the peak to 74 and the seventh to 68. ByRef lets one routine serve
    ''' both channels.
    ''' </summary>
    Private Sub UpdatePeak(ByRef peak As Single, ByRef hold As Integer, current As Single)
        If current >= peak Then
            peak = current
            hold = PEAK_HOLD_TICKS
        Else
            If hold > 0 Then
                hold -= 1
            Else
                peak = Math.Max(0.0F, peak - PEAK_FALL_SPEED)
            End If
        End If
    End Sub

    Private Function Clamp(v As Single, lo As Single, hi As Single) As Single
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim margin As Integer = 8
        Dim gap As Integer = 6
        ' The width left after both margins and the centre gap is split evenly; with Width 60 each
        ' column is (60-16-6)\2 = 19 px.
        Dim colW = (Width - margin * 2 - gap) \ 2
        Dim colH = Height - margin * 2
        ' Too small an area draws no columns or labels at all.
        If colW < 8 OrElse colH < 30 Then Return

        DrawColumn(g, margin, margin, colW, colH, _leftLevel, _leftPeak)
        DrawColumn(g, margin + colW + gap, margin, colW, colH, _rightLevel, _rightPeak)

        DrawTopLabel(g, margin, margin, colW, colH, "L")
        DrawTopLabel(g, margin + colW + gap, margin, colW, colH, "R")
    End Sub

    Private Sub DrawTopLabel(g As Graphics, x As Integer, y As Integer, w As Integer, h As Integer, text As String)

        Using f As New Font("Segoe UI", 9, FontStyle.Regular)
            Using b As New SolidBrush(_colLabel)
                Using sf As StringFormat = StringFormat.GenericTypographic
                    Dim sz As SizeF = g.MeasureString(text, f, New PointF(0, 0), sf)
                    Dim dx As Integer = x + 1 + CInt((w - 2 - sz.Width) / 2.0F)
                    Dim dy As Integer = y + 1 + CInt((TOP_CELL_HEIGHT - sz.Height) / 2.0F)
                    If dx < x + 1 Then dx = x + 1
                    g.DrawString(text, f, b, New PointF(dx, dy), sf)
                End Using
            End Using
        End Using
    End Sub

    Private Sub DrawColumn(g As Graphics, x As Integer, y As Integer,
                           w As Integer, h As Integer,
                           level As Single, peak As Single)


        Using bgBrush As New SolidBrush(Color.FromArgb(20, 20, 20))
            g.FillRectangle(bgBrush, x, y, w, h)
        End Using
        Using pen As New Pen(_colFrame, 1)
            g.DrawRectangle(pen, x, y, w - 1, h - 1)
        End Using

        ' cellN is the number of drawn cells. With SegmentCount 1 or less it is 0, so no cells are
        ' drawn and the peak index ends at -1, which the litCount test rejects.
        Dim segN As Integer = Math.Max(1, SegmentCount)
        Dim hGap As Integer = 1
        Dim cw As Integer = w - 2
        If cw < 1 Then cw = 1
        Dim cellN As Integer = segN - 1
        Dim cy As Integer = y + 1 + TOP_CELL_HEIGHT + hGap
        Dim ch As Integer = y + h - 1 - cy

        Dim cellH As Single = 0.0F
        ' cellH is the pitch of one cell plus its gap; adding hGap lets the last cell's gap fall
        ' outside the area. Example: y 8, h 100 gives cy 23 and ch 84, so 23 cells have a pitch of
        ' 85/23, about 3.70 px.
        If cellN > 0 Then cellH = CSng(ch + hGap) / CSng(cellN)

        ' Math.Round rounds halves to even: level 50 with 23 cells gives 11.5, which becomes 12
        ' lit cells.
        Dim litCount As Integer = CInt(Math.Round(level / 100.0F * cellN))
        If litCount > cellN Then litCount = cellN
        If litCount < 0 Then litCount = 0

        ' With the defaults and 23 cells, greenMax is round(16.1) = 16 and yellowMax is
        ' round(20.7) = 21, so cells 0-15 are green, 16-20 yellow and 21-22 red. The guards keep
        ' at least one green cell and push yellow above green, but the cap can still leave no
        ' yellow on very short meters.
        Dim greenMax As Integer = CInt(Math.Round(cellN * GreenRatio))
        Dim yellowMax As Integer = CInt(Math.Round(cellN * YellowRatio))
        If greenMax < 1 Then greenMax = 1
        If yellowMax <= greenMax Then yellowMax = greenMax + 1
        If yellowMax > cellN Then yellowMax = cellN

        For i As Integer = 0 To cellN - 1
            Dim bx As Integer = x + 1
            ' i counts from the bottom, and seg flips it to a top-down slot so cell 0 is drawn
            ' lowest. Each top is computed in float from cy and then rounded, so rounding error
            ' does not accumulate down the column.
            Dim seg As Integer = cellN - 1 - i
            Dim topF As Single = cy + seg * cellH
            Dim topI As Integer = CInt(Math.Round(topF))
            Dim botI As Integer = CInt(Math.Round(topF + cellH - hGap))
            Dim segH As Integer = botI - topI
            If segH < 1 Then segH = 1

            Dim c As Color
            If i < litCount Then
                If i < greenMax Then
                    c = _colGreenOn
                ElseIf i < yellowMax Then
                    c = _colYellowOn
                Else
                    c = _colRedOn
                End If
            Else
                c = _colOff
            End If
            Using b As New SolidBrush(c)
                g.FillRectangle(b, bx, topI, cw, segH)
            End Using
        Next

        If peak > 0.0F Then
            ' Uses the same rounding as litCount minus one, so it names the highest cell a level
            ' equal to the peak would light; peak 50 with 23 cells gives index 11.
            Dim peakIdx As Integer = CInt(Math.Round(peak / 100.0F * cellN)) - 1
            If peakIdx < 0 Then peakIdx = 0
            If peakIdx >= cellN Then peakIdx = cellN - 1

            ' Just after a peak is captured, peakIdx equals litCount minus one, so the marker
            ' stays hidden until the level drops below the peak.
            If peakIdx >= litCount Then
                Dim bx As Integer = x + 1
                Dim seg As Integer = cellN - 1 - peakIdx
                Dim topF As Single = cy + seg * cellH
                Dim topI As Integer = CInt(Math.Round(topF))
                Dim botI As Integer = CInt(Math.Round(topF + cellH - hGap))
                Dim segH As Integer = botI - topI
                If segH < 1 Then segH = 1
                Using b As New SolidBrush(_colPeak)
                    g.FillRectangle(b, bx, topI, cw, segH)
                End Using
            End If
        End If
    End Sub
End Class
