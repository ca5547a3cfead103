' Draws a vertical slider for one point of a MIDI EQ and lets the user change its value by
' dragging or with the mouse wheel. The value is an integer from 0 to 240, and 120 is the centre.
' OnPaint converts the value to a pixel row with ValueToY and fills the track between the middle
' row and the knob. It picks one of two cached gradient brushes, depending on whether the knob is
' above or below the middle. Mouse down records the grab row and value, mouse move applies the
' scaled offset through the Value setter, and mouse up releases capture.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Slider vertical para um ponto do EQ MIDI.
''' Valor interno: 0-240 (120 = centro).
''' Cor: gradiente verde/ciano (acima do centro) e ciano/laranja (abaixo do centro).
''' Arraste vertical + scroll.
''' </summary>
Public Class EqSlider
    Inherits Control

    Public Const MinRaw  As Integer = 0
    Public Const MaxRaw  As Integer = 240
    Public Const CenterRaw As Integer = 120

    ''' <summary>
    ''' Starts at the centre, so a new slider sits on the middle line.
    ''' </summary>
    Private _value As Integer = CenterRaw

    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            ' Out-of-range input is clamped rather than rejected, and ValueChanged fires only when
            ' the clamped value differs from the stored one, so setting the same value twice
            ' raises it once.
            If value < MinRaw Then value = MinRaw
            If value > MaxRaw Then value = MaxRaw
            If (_value <> value) Then
                _value = value
                Invalidate()
                RaiseEvent ValueChanged(_value)
            End If
        End Set
    End Property

    Private _dragging  As Boolean = False
    Private _grabY     As Integer = 0
    Private _grabValue As Integer = 0
    Private _hover     As Boolean = False
    ''' <summary>
    ''' When set, the slider is drawn grey and without the coloured fill, but the mouse handlers
    ''' still change the value.
    ''' </summary>
    Private _bypassed  As Boolean = False

    Public Property Bypassed As Boolean
        Get
            Return _bypassed
        End Get
        Set(value As Boolean)
            If _bypassed <> value Then
                _bypassed = value
                Invalidate()
            End If
        End Set
    End Property

    Public Event ValueChanged(value As Integer)

    Private _brushUp   As LinearGradientBrush = Nothing
    Private _brushDown As LinearGradientBrush = Nothing

    ''' <summary>
    ''' Both brushes span the whole track area, not just the filled part, so the colour at a given
    ''' row depends on its position in the track. A brush is rebuilt only when a size change alters
    ''' that rectangle, and the old brush is disposed first.
    ''' </summary>
    Private Function GetGradientBrush(up As Boolean) As LinearGradientBrush
        Dim topY  As Integer = 14
        Dim botY  As Integer = Me.Height - 14
        Dim trackH As Integer = Math.Max(1, botY - topY)

        Dim rect As New Rectangle(0, topY, Me.Width, trackH)

        If up Then
            If _brushUp Is Nothing OrElse _brushUp.Rectangle <> rect Then
                _brushUp?.Dispose()
                _brushUp = New LinearGradientBrush(rect,
                    Color.FromArgb(80, 240, 120), Color.FromArgb(0, 200, 230),
                    LinearGradientMode.Vertical)
                ' Mirrors the gradient rather than restarting it for any pixel drawn outside the
                ' brush rectangle.
                _brushUp.WrapMode = WrapMode.TileFlipXY
            End If
            Return _brushUp
        Else
            If _brushDown Is Nothing OrElse _brushDown.Rectangle <> rect Then
                _brushDown?.Dispose()
                _brushDown = New LinearGradientBrush(rect,
                    Color.FromArgb(0, 200, 230), Color.FromArgb(MaxRaw, 150, 60),
                    LinearGradientMode.Vertical)
                _brushDown.WrapMode = WrapMode.TileFlipXY
            End If
            Return _brushDown
        End If
    End Function

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.BackColor = Color.FromArgb(30, 30, 30)
        Me.Size = New Size(34, 260)
    End Sub

    ''' <summary>
    ''' Releases the cached gradient brushes together with the control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _brushUp?.Dispose()
            _brushDown?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim w As Integer = Me.Width
        Dim h As Integer = Me.Height
        Dim cx As Integer = w \ 2

        Dim padY As Integer = 14
        Dim trackW As Integer = 7

        Dim trackTop As Integer = padY
        Dim trackBot As Integer = h - padY
        Dim trackH As Integer = trackBot - trackTop

        Dim trackRect As New Rectangle(cx - trackW \ 2, trackTop, trackW, trackH)
        Using trackBrush As New SolidBrush(If(_bypassed, Color.FromArgb(55, 55, 55), Color.FromArgb(70, 70, 70)))
            g.FillRectangle(trackBrush, trackRect)
        End Using

        Using linePen As New Pen(Color.FromArgb(90, 90, 90), 1.0F)
            ' The centre line at h \ 2 is the row that ValueToY gives for CenterRaw; for a height
            ' of 260 that is 14 + 0.5 * 232 = 130.
            g.DrawLine(linePen, cx - trackW, h \ 2, cx + trackW + 1, h \ 2)
        End Using

        Dim rawVal As Integer = ValueToY(_value)

        ' The fill runs from the centre line to the knob. It is at least 2 px tall so that a value
        ' one step off centre still shows.
        If Not _bypassed AndAlso rawVal <> (h \ 2) Then
            Dim fillTopY As Integer = Math.Min(rawVal, h \ 2)
            Dim fillH As Integer = Math.Abs(rawVal - (h \ 2))
            If fillH < 2 Then fillH = 2
            Dim isUp As Boolean = rawVal < (h \ 2)
            Dim fillRect As New Rectangle(cx - trackW \ 2, fillTopY, trackW, fillH)
            g.FillRectangle(GetGradientBrush(isUp), fillRect)
        End If

        ' The knob grows while it is being dragged.
        Dim ptR As Integer = If(_dragging, 10, 8)
        Dim fillColor As Color = If(_bypassed, Color.FromArgb(120, 120, 120), Color.White)
        Dim edgeColor As Color = If(_bypassed, Color.FromArgb(90, 90, 90), Color.FromArgb(0, 150, 200))
        Using fillBrush As New SolidBrush(fillColor)
            g.FillEllipse(fillBrush, cx - ptR, rawVal - ptR, ptR * 2, ptR * 2)
        End Using
        Using edgePen As New Pen(edgeColor, 2.0F)
            g.DrawEllipse(edgePen, cx - ptR, rawVal - ptR, ptR * 2, ptR * 2)
        End Using

    End Sub

    ''' <summary>
    ''' Value 240 maps to the top of the track (row 14) and 0 to the bottom (Height - 14). For a
    ''' height of 260, value 180 gives ratio 0.75 and row 14 + 0.25 * 232 = 72.
    ''' </summary>
    Private Function ValueToY(v As Integer) As Integer
        Dim topY   As Integer = 14
        Dim trackH As Integer = Me.Height - topY * 2
        Dim ratio  As Double  = CDbl(v - MinRaw) / (MaxRaw - MinRaw)
        Return CInt(topY + (1.0 - ratio) * trackH)
    End Function

    Private Function YToValue(y As Integer) As Integer
        Dim topY   As Integer = 14
        Dim trackH As Integer = Me.Height - topY * 2
        If trackH <= 0 Then Return CenterRaw
        Dim ratio  As Double  = CDbl(Math.Max(0, Math.Min(trackH, y - topY))) / trackH
        Return CInt(MinRaw + (1.0 - ratio) * (MaxRaw - MinRaw))
    End Function

    ''' <summary>
    ''' Dragging is relative: the value follows the pointer's movement from the grab row, so
    ''' pressing on the track does not make the knob jump. Capture keeps mouse moves arriving after
    ''' the pointer leaves the control.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _dragging  = True
            _grabY     = e.Y
            _grabValue = _value
            Me.Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then
            Dim topY   As Integer = 14
            Dim trackH As Integer = Me.Height - topY * 2
            If trackH > 0 Then
                ' Moving up lowers Y and raises the value, and one full track height equals the
                ' whole 240 range. With a height of 260 (track 232), dragging up 29 px gives -29 *
                ' 240 \ 232 = -30, so the value rises by 30. Integer division truncates toward
                ' zero.
                Dim newVal As Integer = _grabValue - (e.Y - _grabY) * MaxRaw \ trackH
                ' The Value setter clamps, repaints and raises ValueChanged.
                Me.Value = Math.Max(MinRaw, Math.Min(MaxRaw, newVal))
            End If
        Else
            _hover = True
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _dragging Then
            _dragging  = False
            Me.Capture = False
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover    = False
        ' While the mouse is captured, leaving the control does not end the drag.
        If Not Me.Capture Then _dragging = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each wheel notch moves the value by one step, upward for forward rotation. A delta
        ' smaller than one notch gives zero steps and no change.
        Dim steps As Integer = e.Delta \ SystemInformation.MouseWheelScrollDelta
        Dim newVal As Integer = Math.Max(MinRaw, Math.Min(MaxRaw, _value + steps))
        If newVal <> _value Then
            ' Sets the field directly, with the same clamp, repaint and event as the Value setter.
            _value = newVal
            Me.Invalidate()
            RaiseEvent ValueChanged(_value)
        End If
    End Sub

End Class
