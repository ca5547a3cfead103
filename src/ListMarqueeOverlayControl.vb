''' <summary>
''' Draws one list entry's text over a ListBox as a horizontally scrolling strip: a bold name
''' followed by a smaller trailing count. SetText splits and measures the text and resets the
''' scroll. A caller then calls Advance repeatedly to shift the text left until its end shows, while
''' SetSelected changes only the colors. OnPaint relies on the widths SetText measured, so both must
''' build the same fonts from the list's font.
''' </summary>
Public Class ListMarqueeOverlayControl
    Inherits Control

    Private ReadOnly _list As ListBox
    Private _text As String = ""
    Private _nameText As String = ""
    Private _countText As String = ""
    Private _selected As Boolean
    Private _background As Color
    ''' <summary>
    ''' Pixels the text is shifted left, reset to 0 by SetText and capped by Advance at the overflow
    ''' width.
    ''' </summary>
    Private _offset As Single
    Private _textWidth As Integer
    Private _nameWidth As Integer

    Public Sub New(list As ListBox)
        _list = list
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Enabled = False
    End Sub

    Public Sub SetText(value As String, selected As Boolean, background As Color)
        _text = value
        _selected = selected
        _background = background
        _offset = 0F

        ' Only a parenthesized suffix at the very end is split off: "Music (12)" gives name "Music
        ' " and count "(12)", while "a (b) c" stays whole.
        Dim openParen = _text.LastIndexOf("("c)
        If openParen >= 0 AndAlso _text.EndsWith(")") Then
            _nameText = _text.Substring(0, openParen)
            _countText = _text.Substring(openParen)
        Else
            _nameText = _text
            _countText = ""
        End If

        ' These fonts must match OnPaint's, or the scroll limit won't fit the drawn text; the
        ' count font is one point smaller but never under 8.
        Using nameFont = New Font(_list.Font, FontStyle.Bold)
            Using countFont = New Font(_list.Font.FontFamily, Math.Max(8F, _list.Font.Size - 1F), FontStyle.Regular)
                _nameWidth = TextRenderer.MeasureText(_nameText, nameFont).Width
                _textWidth = _nameWidth + If(_countText.Length > 0, TextRenderer.MeasureText(_countText, countFont).Width, 0)
            End Using
        End Using

        Invalidate()
    End Sub

    Public Sub SetSelected(selected As Boolean, background As Color)
        _selected = selected
        _background = background
        Invalidate()
    End Sub

    Public Function Advance(stepSize As Single) As Boolean
        Dim visibleWidth = Math.Max(0, Width)
        ' Example: 300 px of text in a 200 px control gives maxOffset 100; from offset 90 a step
        ' of 20 is clamped to 100 and returns False, as does text that already fits.
        Dim maxOffset = Math.Max(0, _textWidth - visibleWidth)
        _offset = Math.Min(_offset + stepSize, CSng(maxOffset))
        Invalidate()
        Return _offset < maxOffset
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using backgroundBrush As New SolidBrush(_background)
            e.Graphics.FillRectangle(backgroundBrush, ClientRectangle)
        End Using

        Using nameFont = New Font(_list.Font, FontStyle.Bold)
            Using countFont = New Font(_list.Font.FontFamily, Math.Max(8F, _list.Font.Size - 1F), FontStyle.Regular)
                Dim nameColor = If(_selected, Color.White, Color.FromArgb(220, 220, 220))
                Dim visibleWidth = Math.Max(Width, 1)
                Dim state = e.Graphics.Save()
                e.Graphics.SetClip(New Rectangle(0, 0, visibleWidth, Height))
                Dim drawLeft = -CInt(_offset)

                TextRenderer.DrawText(e.Graphics, _nameText, nameFont, New Rectangle(drawLeft, 0, Math.Max(_nameWidth + 4, visibleWidth), Height), nameColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

                If _countText.Length > 0 Then
                    ' The count starts 2 px before the name's measured end so it sits snug against
                    ' it.
                    TextRenderer.DrawText(e.Graphics, _countText, countFont, New Rectangle(drawLeft + _nameWidth - 2, 0, Math.Max(visibleWidth, 1), Height), Color.FromArgb(200, 200, 200), TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                End If

                e.Graphics.Restore(state)
            End Using
        End Using
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Answers WM_NCHITTEST with HTTRANSPARENT, so mouse input falls through to the window
        ' beneath.
        If m.Msg = &H84 Then
            m.Result = New IntPtr(-1)
        Else
            MyBase.WndProc(m)
        End If
    End Sub
End Class
