' Draws a vertical volume slider that holds an integer percentage from 0 to 100 and is filled from
' the bottom of the track up to a round knob. Pressing and dragging with the left button set the
' value directly at the pointer's row, through YToValue and the Value setter. The wheel moves the
' value five points per notch. Track and fill are drawn as rounded shapes through DrawRoundedRect
' and GetRoundedPath, and each change raises ValueChanged.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class VolumeSlider
    Inherits Control

    ''' <summary>
    ''' Starts at full volume.
    ''' </summary>
    Private _value As Integer = 100

    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            ' Clamps out-of-range input. The event fires only on a real change, and it is raised
            ' before the repaint is requested.
            If value < 0 Then value = 0
            If value > 100 Then value = 100
            If (_value <> value) Then
                _value = value
                OnValueChanged()
                Invalidate()
            End If
        End Set
    End Property

    Private _dragging As Boolean = False
    ''' <summary>
    ''' Only affects the knob size.
    ''' </summary>
    Private _hover As Boolean = False

    Public Event ValueChanged(value As Integer)

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.BackColor = System.Drawing.Color.FromArgb(35, 35, 35)
        Me.Size = New System.Drawing.Size(40, 180)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim w As Integer = Me.Width
        Dim h As Integer = Me.Height
        Dim cx As Integer = w \ 2
        Dim padY As Integer = 14
        Dim trackW As Integer = 7
        ' With 14 px of padding at the top and bottom, a height of 180 gives a 152-pixel track.
        Dim trackH As Integer = h - padY * 2

        Dim trackRect As New Rectangle(cx - trackW \ 2, padY, trackW, trackH)
        Dim radius As Integer = trackW \ 2

        Using trackBrush As New SolidBrush(System.Drawing.Color.FromArgb(60, 60, 60))
            DrawRoundedRect(g, trackRect, radius, trackBrush, Nothing)
        End Using

        ' Fill height is proportional to the value. Value 25 at a height of 180 gives CInt(0.25 *
        ' 152) = 38 px.
        Dim fillH As Integer = CInt(Me._value / 100.0F * trackH)
        If fillH > 0 Then
            Dim fillRect As New Rectangle(cx - trackW \ 2, h - padY - fillH, trackW, fillH)
            ' The gradient is built over the fill rectangle only, so the full green-to-cyan range
            ' is compressed into whatever height is filled. A new brush is made on each paint and
            ' disposed by Using.
            Using fillBrush As LinearGradientBrush = New LinearGradientBrush(fillRect,
                System.Drawing.Color.FromArgb(80, 240, 120), System.Drawing.Color.FromArgb(0, 200, 230),
                LinearGradientMode.Vertical)
                DrawRoundedRect(g, fillRect, radius, fillBrush, Nothing)
            End Using
        End If

        ' The knob centre sits at the top edge of the fill. For the 25 example that is 180 - 14 -
        ' 38 = 128, and at value 0 it is the bottom of the track.
        Dim ptY As Integer = h - padY - fillH
        Dim ptR As Integer = If(_hover OrElse _dragging, 10, 8)
        Using fillOrb As New SolidBrush(System.Drawing.Color.White)
            g.FillEllipse(fillOrb, cx - ptR, ptY - ptR, ptR * 2, ptR * 2)
        End Using
        Using edgeOrb As New Pen(System.Drawing.Color.FromArgb(0, 150, 200), 2.0F)
            g.DrawEllipse(edgeOrb, cx - ptR, ptY - ptR, ptR * 2, ptR * 2)
        End Using
    End Sub

    ''' <summary>
    ''' Either the brush or the pen may be Nothing to skip that part. The path is disposed after
    ''' drawing.
    ''' </summary>
    Private Sub DrawRoundedRect(ByVal g As Graphics, ByVal rect As Rectangle, ByVal radius As Integer, ByVal fillBrush As System.Drawing.Brush, ByVal borderPen As System.Drawing.Pen)
        Using path As GraphicsPath = GetRoundedPath(rect, radius)
            If fillBrush IsNot Nothing Then
                g.FillPath(fillBrush, path)
            End If
            If borderPen IsNot Nothing Then
                g.DrawPath(borderPen, path)
            End If
        End Using
    End Sub

    Private Function GetRoundedPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The corner radius is capped at half the smaller side. The 7-pixel track gets radius 3,
        ' and a fill only 4 px tall gets 2. Below 1 a plain rectangle is used, so even a tiny fill
        ' is still drawn.
        Dim r As Integer = Math.Min(radius, Math.Min(rect.Width \ 2, rect.Height \ 2))
        If r < 1 Then
            path.AddRectangle(rect)
        Else
            ' Adds four quarter arcs clockwise from the top-left corner. GraphicsPath joins
            ' consecutive arcs with straight edges, and CloseFigure connects the last arc back to
            ' the first.
            path.AddArc(rect.X, rect.Y, r * 2, r * 2, 180, 90)
            path.AddArc(rect.Right - r * 2, rect.Y, r * 2, r * 2, 270, 90)
            path.AddArc(rect.Right - r * 2, rect.Bottom - r * 2, r * 2, r * 2, 0, 90)
            path.AddArc(rect.X, rect.Bottom - r * 2, r * 2, r * 2, 90, 90)
        End If
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Inverts the mapping used in OnPaint: the top of the track gives 100 and the bottom gives 0.
    ''' </summary>
    Private Function YToValue(ByVal y As Integer) As Integer
        Dim padY As Integer = 14
        Dim trackH As Integer = Me.Height - padY * 2
        If trackH <= 0 Then Return 0
        ' For a height of 180, the track is 152 px, and y = 90 gives ratio 0.5 and value 50.
        ' Points above or below the track clamp to 100 or 0.
        Dim ratio As Double = CDbl(y - padY) / trackH
        Dim clamped As Double = Math.Max(0, Math.Min(1, ratio))
        Return CInt((1.0# - clamped) * 100)
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _dragging = True
            ' Positioning is absolute, so the knob jumps to the clicked row at once and then
            ' follows the pointer.
            Me.Value = YToValue(e.Y)
            Me.Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then
            Me.Value = YToValue(e.Y)
        Else
            _hover = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _dragging Then
            _dragging = False
            Me.Capture = False
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = False
        ' Leaving the control ends both hover and drag, and the knob returns to its small size.
        _dragging = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each notch is worth five points and the result is clamped, so 98 plus one forward notch
        ' gives 100.
        Dim delta As Integer = e.Delta \ SystemInformation.MouseWheelScrollDelta
        Dim newVal As Integer = Math.Max(0, Math.Min(100, _value + delta * 5))
        If newVal <> _value Then
            ' Sets the field directly but repaints and raises the same event as the Value setter.
            _value = newVal
            Me.Invalidate()
            RaiseEvent ValueChanged(_value)
        End If
    End Sub

    Protected Sub OnValueChanged()
        RaiseEvent ValueChanged(_value)
    End Sub
End Class
