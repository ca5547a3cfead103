' Declares interop structures matching the Win32 device-broadcast header layouts, and a
' non-interactive overlay that paints one list entry's text and scrolls it sideways. SetText
' splits the entry into a bold name and a smaller trailing "(...)" count, and measures both parts
' once. The caller then calls Advance repeatedly to move the text left until its end is visible.
' OnPaint draws both parts at the current offset. Because WndProc makes the control transparent to
' hit-testing, mouse input reaches the list underneath.
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Field order follows the Win32 layout; dbcc_name as a Short holds only the first character of
    ''' the variable-length name that follows.
    ''' </summary>
    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As UInteger
        Public dbcc_devicetype As UInteger
        Public dbcc_reserved As UInteger
        Public dbcc_classguid As Guid
        Public dbcc_name As Short
    End Structure

    Private Structure DEV_BROADCAST_HDR
        Public dbch_size As UInteger
        Public dbch_devicetype As UInteger
        Public dbch_reserved As UInteger
    End Structure

End Class

Public Class ListMarqueeOverlayControl
    Inherits Control

    Private ReadOnly _list As ListBox
    Private _text As String = ""
    Private _nameText As String = ""
    Private _countText As String = ""
    Private _selected As Boolean
    Private _background As Color
    Private _offset As Single
    Private _textWidth As Integer
    Private _nameWidth As Integer

    Public Sub New(ByVal list As ListBox)
        _list = list
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' Being disabled and hit-transparent keeps the overlay from taking focus or clicks away
        ' from the list.
        Enabled = False
    End Sub

    Public Sub SetText(ByVal value As String, ByVal selected As Boolean, ByVal background As Color)
        _text = value
        _selected = selected
        _background = background
        _offset = 0.0F
        ' The split happens at the last "(" and only when the text ends with ")": "Songs (12)"
        ' becomes "Songs " and "(12)", and "A (b) (3)" splits before "(3)".
        Dim idx As Integer = _text.LastIndexOf("("c)
        If idx >= 0 AndAlso _text.EndsWith(")") Then
            _nameText = _text.Substring(0, idx)
            _countText = _text.Substring(idx)
        Else
            _nameText = _text
            _countText = ""
        End If
        ' These fonts must match the ones in OnPaint, or the measured widths will not line up with
        ' the drawn text.
        Using name_font As New Font(_list.Font, FontStyle.Bold),
             count_font As New Font(_list.Font.FontFamily, Math.Max(8.0F, _list.Font.Size - 1.0F), FontStyle.Regular)
            _nameWidth = TextRenderer.MeasureText(_nameText, name_font).Width
            _textWidth = _nameWidth + If(_countText.Length > 0,
                                         TextRenderer.MeasureText(_countText, count_font).Width, 0)
        End Using
        Invalidate()
    End Sub

    Public Sub SetSelected(ByVal selected As Boolean, ByVal background As Color)
        _selected = selected
        _background = background
        Invalidate()
    End Sub

    Public Function Advance(ByVal stepSize As Single) As Boolean
        Dim visible_width As Integer = Math.Max(0, Width)
        ' With text 300 px wide and a control 200 px wide, max_offset is 100, so steps of 40 give
        ' offsets 40, 80 and 100, and the last call returns False; text that fits returns False at
        ' once.
        Dim max_offset As Integer = Math.Max(0, _textWidth - visible_width)
        _offset = Math.Min(_offset + stepSize, max_offset)
        Invalidate()
        Return _offset < max_offset
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using back_brush As New SolidBrush(_background)
            e.Graphics.FillRectangle(back_brush, ClientRectangle)
        End Using
        Using name_font As New Font(_list.Font, FontStyle.Bold),
             count_font As New Font(_list.Font.FontFamily, Math.Max(8.0F, _list.Font.Size - 1.0F), FontStyle.Regular)
            Dim name_color As Color = If(_selected,
                                         Color.White, Color.FromArgb(220, 220, 220))
            Dim visible_width As Integer = Math.Max(Width, 1)
            Dim state As Drawing2D.GraphicsState = e.Graphics.Save()
            e.Graphics.SetClip(New Rectangle(0, 0, visible_width, Height))
            Dim drawX As Integer = -CInt(_offset)
            TextRenderer.DrawText(e.Graphics, _nameText, name_font,
                                         New Rectangle(drawX, 0, Math.Max(_nameWidth + 4, visible_width), Height),
                                         name_color, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            If _countText.Length > 0 Then
                TextRenderer.DrawText(e.Graphics,
                                             _countText, count_font, New Rectangle(drawX + _nameWidth - 2, 0,
                                             Math.Max(visible_width, 1), Height), ThemeColors.TextCountBadge,
                                             TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            e.Graphics.Restore(state)
        End Using
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message 132 is WM_NCHITTEST, and -1 is HTTRANSPARENT, so the list window receives mouse
        ' events over the overlay.
        If m.Msg = 132 Then
            m.Result = New IntPtr(-1)
        Else
            MyBase.WndProc(m)
        End If
    End Sub
End Class
