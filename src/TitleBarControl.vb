' Paints a custom caption strip and lets it move, minimize, maximize or restore, and close the
' form that contains it. Three button rectangles are laid out from the right edge on each resize
' and shared by painting and hit testing. The mouse handlers keep the hovered button and the
' pressed button in two fields and invalidate, so OnPaint redraws their highlights. A left press
' outside the buttons starts a drag that OnMouseMove applies to the form location until release. A
' press on a button acts only if the release lands on that same button. OnPaint draws the title,
' then a grey status text cut to fit before the minimize button.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class TitleBarControl
    Inherits UserControl

    Private Enum TitleBarButton
        None = 0
        Close
        Maximize
        Minimize
    End Enum

    Private _titleText As String = ""
    Private _statusText As String = ""

    ''' <summary>
    ''' _hoverBtn follows the pointer; _mouseDownBtn holds the button under the last left press
    ''' until the release.
    ''' </summary>
    Private _hoverBtn As TitleBarButton = TitleBarButton.None
    Private _mouseDownBtn As TitleBarButton = TitleBarButton.None

    ''' <summary>
    ''' These stay empty until the first OnResize; the drawing methods skip empty rectangles.
    ''' </summary>
    Private _closeRect As Rectangle
    Private _maxRect As Rectangle
    Private _minRect As Rectangle

    Private Const BTN_W As Integer = 32
    Private Const BTN_H As Integer = 32

    Private _dragging As Boolean = False
    ''' <summary>
    ''' The press point in this control's coordinates; OnMouseMove subtracts it from the cursor's
    ''' screen position to get the new form location.
    ''' </summary>
    Private _dragOffset As Point

    Public Property TitleText As String
        Get
            Return _titleText
        End Get
        Set(v As String)
            _titleText = v
            Invalidate()
        End Set
    End Property

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(v As String)
            _statusText = v
            Invalidate()
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        DoubleBuffered = True
        Height = 32
        BackColor = Color.FromArgb(45, 45, 45)
        Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        LayoutButtons()
    End Sub

    Private Sub LayoutButtons()
        ' Buttons are centred vertically (top 0 at the default height of 32) and packed right to
        ' left. With Width 400, close starts at x 368, maximize at 336 and minimize at 304.
        Dim top = (Height - BTN_H) \ 2

        _closeRect = New Rectangle(Width - BTN_W, top, BTN_W, BTN_H)
        _maxRect = New Rectangle(_closeRect.Left - BTN_W, top, BTN_W, BTN_H)
        _minRect = New Rectangle(_maxRect.Left - BTN_W, top, BTN_W, BTN_H)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Using br As New SolidBrush(BackColor)
            g.FillRectangle(br, 0, 0, Width, Height)
        End Using

        Using pen As New Pen(Color.FromArgb(30, 30, 30), 1)
            g.DrawLine(pen, 0, Height - 1, Width, Height - 1)
        End Using

        Dim textX As Single = 12.0F
        ' The fonts are created on every paint and disposed in the Finally blocks, so nothing is
        ' held between paints.
        Dim mainFont As New Font("微软雅黑", 10, FontStyle.Regular, GraphicsUnit.Point)
        Try
            Dim sfMain As New StringFormat() With {
                .Alignment = StringAlignment.Near,
                .LineAlignment = StringAlignment.Center
            }
            Using br As New SolidBrush(Color.FromArgb(200, 200, 200))
                ' With LineAlignment Center, drawing at Height \ 2 centres the text vertically in
                ' the strip.
                g.DrawString(_titleText, mainFont, br, textX, Height \ 2, sfMain)

                If _statusText.Length > 0 Then
                    Dim titleW As Single = g.MeasureString(_titleText, mainFont).Width

                    Dim subFont As New Font("微软雅黑", 10, FontStyle.Regular, GraphicsUnit.Point)
                    Try
                        Using br2 As New SolidBrush(Color.FromArgb(130, 130, 130))
                            ' The status starts 18 px after the measured title and must end 8 px
                            ' before the minimize button. A title 100 px wide puts it at x 130,
                            ' and with minimize at 304 that leaves 166 px.
                            Dim subX As Single = textX + titleW + 18.0F
                            Dim btnStartX As Single = _minRect.Left
                            Dim maxSubW As Single = Math.Max(0.0F, btnStartX - subX - 8.0F)

                            If maxSubW > 0 Then
                                ' Characters are appended while the measured width still fits,
                                ' stopping at the first one that would overflow; no ellipsis is
                                ' added. Each character costs one MeasureString call per paint.
                                Dim sb As New System.Text.StringBuilder()
                                For Each ch In _statusText
                                    Dim w = g.MeasureString(sb.ToString() & ch, subFont).Width
                                    If w > maxSubW Then Exit For
                                    sb.Append(ch)
                                Next

                                g.DrawString(sb.ToString(), subFont, br2, subX, Height \ 2, sfMain)
                            End If
                        End Using
                    Finally
                        subFont.Dispose()
                    End Try
                End If
            End Using
        Finally
            mainFont.Dispose()
        End Try

        ' Highlights are painted first and the icons afterwards, so the glyphs sit on top of the
        ' hover or pressed fill.
        DrawButton(g, _minRect, TitleBarButton.Minimize)
        DrawButton(g, _maxRect, TitleBarButton.Maximize)
        DrawButton(g, _closeRect, TitleBarButton.Close)

        DrawCloseIcon(g)
        DrawMaxIcon(g)
        DrawMinIcon(g)
    End Sub

    Private Sub DrawButton(g As Graphics, rect As Rectangle, btn As TitleBarButton)
        If rect.IsEmpty Then Return

        Dim isHover = (_hoverBtn = btn)
        Dim isDown = (_mouseDownBtn = btn)

        ' Close uses a red fill (brighter red while pressed) and returns early, so it never gets
        ' the grey fill used by the other two. No button is filled while idle.
        If btn = TitleBarButton.Close Then
            If isHover OrElse isDown Then
                Using b As New SolidBrush(If(isDown, Color.FromArgb(220, 20, 20), Color.FromArgb(200, 40, 40)))
                    g.FillRectangle(b, rect)
                End Using
            End If
            Return
        End If

        If isHover OrElse isDown Then
            Using b As New SolidBrush(If(isDown, Color.FromArgb(80, 80, 80), Color.FromArgb(70, 70, 70)))
                g.FillRectangle(b, rect)
            End Using
        End If
    End Sub

    Private Sub DrawCloseIcon(g As Graphics)
        Dim r = _closeRect
        If r.IsEmpty Then Return

        Dim pad = 12
        Dim cx = r.Left + r.Width \ 2
        Dim cy = r.Top + r.Height \ 2
        ' With the 32 px button, (32-24)\2 = 4, so each stroke of the X runs from -4 to +4 around
        ' the centre.
        Dim size = (r.Width - pad * 2) \ 2
        If size < 4 Then size = 4

        Dim col = If(_hoverBtn = TitleBarButton.Close, Color.White, Color.FromArgb(180, 180, 180))
        Using p As New Pen(col, 2)
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            g.DrawLine(p, cx - size, cy - size, cx + size, cy + size)
            g.DrawLine(p, cx + size, cy - size, cx - size, cy + size)
        End Using
    End Sub

    Private Sub DrawMaxIcon(g As Graphics)
        Dim r = _maxRect
        If r.IsEmpty Then Return

        Dim pad = 11
        Dim x = r.Left + pad
        Dim y = r.Top + pad
        ' A 10 px square at offset 11 drawn with a 2 px pen, plus a 1 px inner rectangle that
        ' thickens the outline.
        Dim size = r.Width - pad * 2
        If size < 6 Then size = 6

        Dim col = If(_hoverBtn = TitleBarButton.Maximize, Color.White, Color.FromArgb(180, 180, 180))
        Using p As New Pen(col, 2)
            g.DrawRectangle(p, x, y, size, size)
        End Using

        Using p2 As New Pen(col, 1)
            g.DrawRectangle(p2, x + 1, y + 1, size - 2, size - 2)
        End Using
    End Sub

    Private Sub DrawMinIcon(g As Graphics)
        Dim r = _minRect
        If r.IsEmpty Then Return

        Dim pad = 12
        Dim x = r.Left + pad
        Dim y = r.Top + r.Height \ 2
        ' Gives an 8 px horizontal line across the vertical centre of the button.
        Dim size = r.Width - pad * 2
        If size < 6 Then size = 6

        Dim col = If(_hoverBtn = TitleBarButton.Minimize, Color.White, Color.FromArgb(180, 180, 180))
        Using p As New Pen(col, 2)
            g.DrawLine(p, x, y, x + size, y)
        End Using
    End Sub

    Private Function HitTestButton(pt As Point) As TitleBarButton
        ' Rectangle.Contains excludes the right and bottom edges, so adjacent buttons never both
        ' match a point.
        If _closeRect.Contains(pt) Then Return TitleBarButton.Close
        If _maxRect.Contains(pt) Then Return TitleBarButton.Maximize
        If _minRect.Contains(pt) Then Return TitleBarButton.Minimize

        Return TitleBarButton.None
    End Function

    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim h = HitTestButton(e.Location)
        ' Repaints only when the hovered button changes, not on every mouse move.
        If h <> _hoverBtn Then
            _hoverBtn = h
            Invalidate()
        End If

        If _dragging AndAlso FindForm() IsNot Nothing Then
            Dim screenPos = PointToScreen(e.Location)
            FindForm().Location = New Point(screenPos.X - _dragOffset.X, screenPos.Y - _dragOffset.Y)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Presses with other mouse buttons neither arm a button nor start a drag.
        If e.Button <> MouseButtons.Left Then Return

        _mouseDownBtn = HitTestButton(e.Location)
        If _mouseDownBtn <> TitleBarButton.None Then
            Invalidate()
        Else
            _dragging = True
            _dragOffset = New Point(e.X, e.Y)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button <> MouseButtons.Left Then Return

        ' Any left release ends a drag, whether or not it started on a button.
        _dragging = False

        Dim pressed = _mouseDownBtn
        _mouseDownBtn = TitleBarButton.None
        Invalidate()

        ' Moving off the pressed button before release cancels the action. Because the control
        ' that got the mouse-down also gets the mouse-up, the pressed state is cleared even when
        ' the release happens elsewhere.
        If pressed <> TitleBarButton.None Then
            Dim hBtn = HitTestButton(e.Location)
            If hBtn = pressed Then
                Dim form = FindForm()
                If form IsNot Nothing Then
                    Select Case pressed
                        Case TitleBarButton.Close
                            form.Close()
                        Case TitleBarButton.Minimize
                            form.WindowState = FormWindowState.Minimized
                        Case TitleBarButton.Maximize
                            ' Maximize toggles: a maximized form returns to Normal, and any other
                            ' state becomes Maximized.
                            If form.WindowState = FormWindowState.Maximized Then
                                form.WindowState = FormWindowState.Normal
                            Else
                                form.WindowState = FormWindowState.Maximized
                            End If
                    End Select
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _hoverBtn <> TitleBarButton.None Then
            _hoverBtn = TitleBarButton.None
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' EventArgs carries no position here, so the current cursor position is converted to client
    ''' coordinates for the hit test. Like the maximize button, a double-click on the free area
    ''' toggles between Maximized and Normal.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(e As EventArgs)
        MyBase.OnDoubleClick(e)

        ' A double-click on one of the buttons is handled by the button itself.
        If HitTestButton(PointToClient(Control.MousePosition)) <> TitleBarButton.None Then Return

        Dim form = FindForm()
        If form Is Nothing Then Return

        If form.WindowState = FormWindowState.Maximized Then
            form.WindowState = FormWindowState.Normal
        Else
            form.WindowState = FormWindowState.Maximized
        End If
    End Sub
End Class
