' Draws a 32-point audio spectrum as a gradient-filled curve, with bouncing peak dots and
' frequency labels beneath it. Callers push levels through Update, which clamps them into _levels
' and requests a repaint. Each paint then advances the peak physics once and draws the background,
' curve, dots and labels in that order. Peak motion therefore advances one step per repaint, so
' the dots move only while something keeps invalidating the control.
Imports System.Drawing.Drawing2D

<System.ComponentModel.ToolboxItem(True)>
Public Class SpectrumControl
    Inherits UserControl

    ''' <summary>
    ''' Per-bar peak marker. Y is a pixel position in control coordinates and Velocity is pixels per
    ''' paint, both positive downward.
    ''' </summary>
    Private Class PeakBall
        Public Y As Single
        Public Velocity As Single
        Public TargetY As Single
        Public Radius As Integer = 4
    End Class

    Private _levels() As Single
    Private _peakBalls() As PeakBall

    Private Const BAR_COUNT As Integer = 32
    ''' <summary>
    ''' GRAVITY is added to each ball's velocity every paint. BOUNCE_DAMPING is the share of landing
    ''' speed kept as upward rebound. PUSH_FACTOR scales the kick when a level rises and is also the
    ''' speed below which a rebound is stopped.
    ''' </summary>
    Private Const GRAVITY As Single = 0.45F
    Private Const BOUNCE_DAMPING As Single = 0.35F
    Private Const PUSH_FACTOR As Single = 0.3F

    Private Shared ReadOnly _waveColors() As Color = {
        Color.FromArgb(0, 40, 120),
        Color.FromArgb(24, 88, 210),
        Color.FromArgb(0, 200, 160),
        Color.FromArgb(200, 220, 60)
    }

    Public Sub New()
        ' ResizeRedraw is needed because every layout measure derives from the current size, and
        ' the double-buffer styles keep that full repaint from flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        DoubleBuffered = True
        BackColor = Color.Black

        ReDim _levels(BAR_COUNT - 1)
        ReDim _peakBalls(BAR_COUNT - 1)
        For i As Integer = 0 To BAR_COUNT - 1
            _peakBalls(i) = New PeakBall()
        Next

        Size = New Size(800, 60)
    End Sub

    ''' <summary>
    ''' Levels are expected in 0..100 and clamped to that range. A shorter array zero-fills the
    ''' remaining bars, extra values are ignored, and Nothing leaves both state and display
    ''' untouched.
    ''' </summary>
    Public Sub Update(levels() As Single)
        If levels Is Nothing Then Return
        Dim copyCount As Integer = Math.Min(BAR_COUNT, levels.Length)
        For i As Integer = 0 To copyCount - 1
            Dim value As Single = levels(i)
            If value < 0 Then value = 0
            If value > 100 Then value = 100
            _levels(i) = value
        Next
        For i As Integer = copyCount To BAR_COUNT - 1
            _levels(i) = 0
        Next
        Invalidate()
    End Sub

    Public Sub Reset()
        For i As Integer = 0 To BAR_COUNT - 1
            _levels(i) = 0
            ' A Y of 0 lies above the bar area, so on the next paint each ball is clamped to the
            ' area's top and then falls under gravity. New balls start the same way.
            _peakBalls(i).Y = 0
            _peakBalls(i).Velocity = 0
        Next
        Invalidate()
    End Sub

    Private Sub UpdatePeakPhysics(barAreaTop As Single, barAreaHeight As Single)
        For i As Integer = 0 To BAR_COUNT - 1
            Dim ball = _peakBalls(i)

            Dim ratio As Single = _levels(i) / 100.0F
            If ratio < 0 Then ratio = 0
            If ratio > 1 Then ratio = 1
            ball.TargetY = barAreaTop + barAreaHeight * (1.0F - ratio)

            ' When the level rises above the ball, for example Y 50 and TargetY 20, velocity
            ' becomes 9, then 9.45 after gravity. Because it is positive, the landing check below
            ' snaps the ball to 20 and turns the velocity into an upward bounce of about -3.31, so
            ' the dot overshoots and then settles back.
            If ball.TargetY < ball.Y Then
                ball.Velocity = (ball.Y - ball.TargetY) * PUSH_FACTOR
            End If

            ball.Velocity += GRAVITY
            ball.Y += ball.Velocity

            If ball.Velocity > 0 AndAlso ball.Y >= ball.TargetY Then
                ball.Y = ball.TargetY
                ball.Velocity = -ball.Velocity * BOUNCE_DAMPING
                ' Stops tiny rebounds: a ball resting on its target gains 0.45, lands, rebounds at
                ' about 0.16 and is zeroed, so it stays still.
                If Math.Abs(ball.Velocity) < PUSH_FACTOR Then
                    ball.Velocity = 0
                End If
            End If

            Dim maxY As Single = barAreaTop + barAreaHeight
            If ball.Y > maxY Then
                ball.Y = maxY
                ball.Velocity = 0
            End If

            If ball.Y < barAreaTop Then
                ball.Y = barAreaTop
                ball.Velocity = 0
            End If
        Next
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Try
            OnPaintCore(e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnPaintCore(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.HighQuality

        ' When the control is too small to lay out, nothing is drawn and the peak physics do not
        ' advance.
        If Me.Width < 8 OrElse Me.Height < 20 Then Return

        Dim labelAreaHeight As Integer = 16
        ' With a 60-pixel height, the bar area spans 40 pixels from y 2 to 42, and the label strip
        ' starts at y 43.
        Dim barAreaHeight As Integer = Me.Height - 4 - labelAreaHeight
        If barAreaHeight < 8 Then barAreaHeight = 8

        Dim barLeft As Single = 2.0F
        Dim barTop As Single = 2.0F
        Dim barWidth As Single = Me.Width - 4

        DrawLineBackground(g, barLeft, barTop, barWidth, barAreaHeight)
        UpdatePeakPhysics(barTop, barAreaHeight)
        DrawWaveSpectrum(g, barLeft, barTop, barWidth, barAreaHeight)
        DrawPeakBalls(g, barLeft, barTop, barWidth, barAreaHeight)

        Using blackBrush = New SolidBrush(Color.Black)
            g.FillRectangle(blackBrush, 0, CInt(2 + barAreaHeight + 1), Me.Width, labelAreaHeight + 1)
        End Using

        Using borderPen = New Pen(Color.FromArgb(45, 45, 45), 1.0F)
            g.DrawRectangle(borderPen, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
        DrawFreqLabels(g, 2, barAreaHeight, 16)
    End Sub

    Private Sub DrawLineBackground(g As Graphics, left As Single, top As Single, width As Single, height As Single)
        Using faintBrush = New SolidBrush(Color.Black)
            g.FillRectangle(faintBrush, left, top, width, height)
        End Using

        ' CInt rounds, so a 40-pixel area gives 2, which is raised to 4 lines at 10, 20, 30 and 40
        ' pixels down. The last line sits on the bottom edge and none sits on the top.
        Dim markerCount As Integer = Math.Max(4, CInt(height / 18.0F))
        Using gridPen = New Pen(Color.FromArgb(28, 40, 58), 1.0F)
            For i As Integer = 1 To markerCount
                Dim y As Single = top + CSng(i * (height / markerCount))
                g.DrawLine(gridPen, left, y, left + width, y)
            Next
        End Using
    End Sub

    Private Sub DrawWaveSpectrum(g As Graphics, left As Single, top As Single,
                                 width As Single, height As Single)
        Dim pts(BAR_COUNT - 1) As PointF
        ' Spacing over BAR_COUNT - 1 puts the first point on the left edge and the last on the
        ' right; a width of 796 gives about 25.7 pixels.
        Dim dx As Single = width / CSng(BAR_COUNT - 1)

        For i As Integer = 0 To BAR_COUNT - 1
            Dim ratio As Single = _levels(i) / 100.0F
            If ratio < 0 Then ratio = 0
            If ratio > 1 Then ratio = 1
            pts(i) = New PointF(left + CSng(i) * dx, top + height * (1.0F - ratio))
        Next

        ' The closed path runs from the bottom-left corner up to the first point, along a cardinal
        ' spline with tension 0.5 through all points, then down to the bottom-right corner.
        Using path = New GraphicsPath()
            path.StartFigure()
            path.AddLine(left, top + height, left, pts(0).Y)
            path.AddCurve(pts, 0.5F)
            path.AddLine(pts(BAR_COUNT - 1).X, pts(BAR_COUNT - 1).Y, left + width, top + height)
            path.CloseFigure()

            Dim colorBlend As New ColorBlend With {
                .Colors = New Color() {_waveColors(0), _waveColors(1), _waveColors(2), _waveColors(3)},
                .Positions = New Single() {0.0F, 0.2F, 0.5F, 1.0F}
            }

            Using br = New LinearGradientBrush(New PointF(left, top + height), New PointF(left, top),
                                               Color.Black, Color.White)
                br.InterpolationColors = colorBlend

                ' The spline can overshoot past the top or bottom of the bar area, so filling is
                ' clipped to it and the previous clip is restored afterwards.
                Dim oldClip = g.Clip
                g.SetClip(New RectangleF(left, top, width, height))
                Try
                    g.FillPath(br, path)
                Finally
                    g.Clip = oldClip
                End Try
            End Using
        End Using
    End Sub

    Private Sub DrawPeakBalls(g As Graphics, left As Single, top As Single,
                              width As Single, height As Single)
        Dim dx As Single = width / CSng(BAR_COUNT - 1)

        For i As Integer = 0 To BAR_COUNT - 1
            Dim ball = _peakBalls(i)
            ' Balls resting within a pixel of the bottom, as for silent bars, are not drawn.
            If ball.Y >= top + height - 1 Then Continue For

            Dim cx As Single = left + CSng(i) * dx

            Using haloBrush = New SolidBrush(Color.FromArgb(60, 100, 200, 255))
                g.FillEllipse(haloBrush, cx - 4, ball.Y - 4, 8, 8)
            End Using
            Using softBrush = New SolidBrush(Color.FromArgb(160, 200, 230, 255))
                g.FillEllipse(softBrush, cx - 2.4F, ball.Y - 2.4F, 4.8F, 4.8F)
            End Using
            Using coreBrush = New SolidBrush(Color.White)
                g.FillEllipse(coreBrush, cx - 2.0F, ball.Y - 2.0F, 4.0F, 4.0F)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Labels are placed on a 32-slot layout with gaps, not on the curve's point spacing. Each
    ''' freqBarIdx entry must pair with a label and be below 32. Bar i holds the FFT bins from
    ''' 2^(i/4) to 2^((i+1)/4), about 86 Hz each at 44.1 kHz, so each label sits on the bar that
    ''' holds its frequency, and nothing below 86 Hz is shown.
    ''' </summary>
    Private Sub DrawFreqLabels(g As Graphics, gap As Integer, barAreaHeight As Single, labelAreaHeight As Integer)
        Dim freqLabels() As String = {"80", "160", "315", "630", "1k", "2k", "5k", "20k"}
        Dim freqBarIdx() As Integer = {0, 4, 7, 11, 14, 18, 23, 31}

        ' With a width of 800 and a gap of 2, each slot is (800 - 66) / 32 ≈ 22.9 pixels wide, and
        ' slot 31 centres near x 786.5.
        Dim barWidth As Double = (Me.Width - gap * 33) / 32.0
        If barWidth < 1 Then barWidth = 1

        Using labelFont = New Font("Segoe UI", 8, FontStyle.Bold),
              labelBrush = New SolidBrush(Color.FromArgb(100, 220, 220, 220))

            For i As Integer = 0 To freqLabels.Length - 1
                Dim barIdx As Integer = freqBarIdx(i)
                Dim centerX As Double = gap + barIdx * (barWidth + gap) + barWidth / 2.0

                Dim s = freqLabels(i)
                Dim sf = g.MeasureString(s, labelFont)
                Dim x As Single = CSng(centerX - sf.Width / 2)
                ' Clamping keeps edge labels such as "20k" inside the control instead of spilling
                ' past the right border.
                x = CSng(Math.Min(Math.Max(x, gap), Me.Width - gap - sf.Width))

                Dim y As Single = gap + barAreaHeight + 1
                g.DrawString(s, labelFont, labelBrush, x, y)
            Next
        End Using
    End Sub

End Class
