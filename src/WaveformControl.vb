''' <summary>
''' Waveform view: draws the peaks it is given (incrementally while they load), the play position
''' as a yellow line and, when ShowRangeMarkers is on, the start/end range markers. A click or drag
''' seeks (SeekDragStarted, SeekRequested with the fraction 0-1, SeekDragEnded); dragging a marker
''' moves it and raises RangeChanged when the mouse is released.
''' </summary>
<System.ComponentModel.ToolboxItem(True)>
Public Class WaveformControl
    Inherits Control

    ''' <summary>
    ''' Milliseconds worked out on mouse-up as each marker fraction times the total length; with no
    ''' total set, all three are 0.
    ''' </summary>
    Public Class RangeEventArgs
        Inherits EventArgs
        Public ReadOnly Property StartMs As Integer
        Public ReadOnly Property EndMs As Integer
        Public ReadOnly Property TotalMs As Integer
        Public Sub New(startMs As Integer, endMs As Integer, totalMs As Integer)
            Me.StartMs = startMs
            Me.EndMs = endMs
            Me.TotalMs = totalMs
        End Sub
    End Class

    Public Event RangeChanged As EventHandler(Of RangeEventArgs)
    Public Event SeekDragStarted As EventHandler
    Public Event SeekDragEnded As EventHandler
    ''' <summary>
    ''' Raised on the press and on each move while seeking; the yellow line moves only when a
    ''' handler calls SetPosition.
    ''' </summary>
    Public Event SeekRequested As EventHandler(Of Double)

    ''' <summary>
    ''' Pixels either side of a marker within which a press grabs that marker instead of seeking.
    ''' </summary>
    Private Const MARKER_GRAB_PX As Integer = 5

    Private _peaks As Single() = New Single() {}
    ''' <summary>
    ''' One past the highest peak index written so far; painting stops there, so columns not yet
    ''' loaded stay empty.
    ''' </summary>
    Private _peaksFilled As Integer = 0
    Private _loading As Boolean = False
    ''' <summary>
    ''' Fractions 0-1 of the whole length; SetRange and DragTo keep the start at or before the end.
    ''' </summary>
    Private _position As Double = 0
    Private _totalMs As Integer = 0
    Private _rangeStart As Double = 0
    Private _rangeEnd As Double = 1
    ''' <summary>0 = none, 1 = seeking, 2 = start marker, 3 = end marker.</summary>
    Private _dragKind As Integer = 0

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CurrentItem As SoundItem
    Public Property ShowRangeMarkers As Boolean = True

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.Black
    End Sub

    Public Sub Reset()
        _peaks = New Single() {}
        _peaksFilled = 0
        _loading = False
        _position = 0
        _totalMs = 0
        _rangeStart = 0
        _rangeEnd = 1
        Invalidate()
    End Sub

    Public Sub SetLoading(loading As Boolean)
        _loading = loading
        Invalidate()
    End Sub

    Public Sub SetTotalDuration(seconds As Double)
        ' Negative seconds count as 0; 12.3456 s becomes 12346 ms.
        _totalMs = CInt(Math.Max(0, seconds) * 1000)
        Invalidate()
    End Sub

    ''' <summary>Position as a fraction 0-1 of the whole length.</summary>
    Public Sub SetPosition(fraction As Double)
        ' NaN is dropped, since Math.Min and Math.Max would pass it through rather than clamp it.
        If Double.IsNaN(fraction) Then Return
        _position = Math.Max(0, Math.Min(1, fraction))
        Invalidate()
    End Sub

    Public Sub SetRange(startFrac As Double, endFrac As Double)
        _rangeStart = Math.Max(0, Math.Min(1, startFrac))
        ' SetRange(0.8, 0.3) gives a zero-width range at 0.8.
        _rangeEnd = Math.Max(_rangeStart, Math.Min(1, endFrac))
        Invalidate()
    End Sub

    Public Sub SetRangeByMs(startMs As Integer, endMs As Integer, totalMs As Integer)
        ' A zero or negative total is ignored, which avoids a division by zero; 1500 and 4500 of
        ' 6000 ms give 0.25 and 0.75.
        If totalMs <= 0 Then Return
        _totalMs = totalMs
        SetRange(startMs / totalMs, endMs / totalMs)
    End Sub

    Public Sub BeginIncrementalPeaks(peakCount As Integer, filePath As String)
        ' Math.Max keeps the upper bound at -1 or more, so a zero or negative count gives an empty
        ' array.
        _peaks = New Single(Math.Max(0, peakCount) - 1) {}
        _peaksFilled = 0
        Invalidate()
    End Sub

    Public Sub AppendPeaks(startIndex As Integer, values As Single())
        If values Is Nothing Then Return
        ' With 100 peaks, startIndex 90 and 20 values, n is 10; a start at or past the end copies
        ' nothing.
        Dim n As Integer = Math.Min(values.Length, _peaks.Length - startIndex)
        If startIndex < 0 OrElse n <= 0 Then Return
        Array.Copy(values, 0, _peaks, startIndex, n)
        _peaksFilled = Math.Max(_peaksFilled, startIndex + n)
        Invalidate()
    End Sub

    Public Sub FinishIncrementalPeaks()
        _loading = False
        Invalidate()
    End Sub

    ''' <summary>Ends a scan; the peaks are kept on CurrentItem when it is the scanned file.</summary>
    Public Sub EndIncrementalPeaks(filePath As String)
        ' The path is compared ignoring case; if another item became current during the scan, that
        ' item's peaks are left untouched.
        If CurrentItem IsNot Nothing AndAlso String.Equals(CurrentItem.FilePath, filePath, StringComparison.OrdinalIgnoreCase) Then
            CurrentItem.WaveformPeaks = _peaks
        End If
        FinishIncrementalPeaks()
    End Sub

    Private Function XOf(fraction As Double) As Integer
        ' At width 401, 0.5 maps to pixel 200; Math.Max keeps the span at least 1 for tiny widths.
        Return CInt(fraction * Math.Max(1, Width - 1))
    End Function

    Private Function FractionAt(x As Integer) As Double
        Return Math.Max(0, Math.Min(1, x / Math.Max(1, Width - 1)))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        ' Capture keeps moves and the release coming here while the pointer is outside the
        ' control, so a drag that leaves it still ends in OnMouseUp.
        Capture = True
        ' The start marker is tested first, so it wins when both are in reach; with markers
        ' hidden, every press seeks.
        If ShowRangeMarkers AndAlso Math.Abs(e.X - XOf(_rangeStart)) <= MARKER_GRAB_PX Then
            _dragKind = 2
        ElseIf ShowRangeMarkers AndAlso Math.Abs(e.X - XOf(_rangeEnd)) <= MARKER_GRAB_PX Then
            _dragKind = 3
        Else
            _dragKind = 1
            RaiseEvent SeekDragStarted(Me, EventArgs.Empty)
        End If
        DragTo(e.X)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragKind <> 0 Then
            DragTo(e.X)
        ElseIf ShowRangeMarkers Then
            Dim nearMarker = Math.Abs(e.X - XOf(_rangeStart)) <= MARKER_GRAB_PX OrElse Math.Abs(e.X - XOf(_rangeEnd)) <= MARKER_GRAB_PX
            Cursor = If(nearMarker, Cursors.SizeWE, Cursors.Default)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' The kind is cleared before any event is raised, so handlers see the control out of drag
        ' mode; the release of any button ends a drag.
        Dim kind = _dragKind
        _dragKind = 0
        Capture = False
        If kind = 1 Then
            RaiseEvent SeekDragEnded(Me, EventArgs.Empty)
        ElseIf kind <> 0 Then
            ' Fractions 0.25 and 0.75 of 6000 ms give 1500 and 4500.
            RaiseEvent RangeChanged(Me, New RangeEventArgs(CInt(_rangeStart * _totalMs), CInt(_rangeEnd * _totalMs), _totalMs))
        End If
    End Sub

    Private Sub DragTo(x As Integer)
        Dim f = FractionAt(x)
        Select Case _dragKind
            Case 1
                RaiseEvent SeekRequested(Me, f)
            Case 2
                ' Each marker stops at the other, so the start never passes the end.
                _rangeStart = Math.Min(f, _rangeEnd)
            Case 3
                _rangeEnd = Math.Max(f, _rangeStart)
        End Select
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        Dim mid As Integer = Height \ 2
        Dim posX As Integer = XOf(_position)
        If _peaks.Length > 0 Then
            Using played As New Pen(Color.FromArgb(0, 200, 160)), rest As New Pen(Color.FromArgb(24, 88, 210))
                For x As Integer = 0 To Width - 1
                    ' 1000 peaks over 500 px take every second peak; CLng keeps x times Length
                    ' from overflowing Integer.
                    Dim i As Integer = CInt(CLng(x) * _peaks.Length \ Math.Max(1, Width))
                    ' The index grows with x, so every column after this one would also fall in
                    ' the unfilled part.
                    If i >= _peaksFilled Then Exit For
                    ' Peaks above 1 are capped; at height 102, a peak of 0.5 gives h 25, a line
                    ' from y 26 to 76.
                    Dim h As Integer = CInt(Math.Min(1.0F, _peaks(i)) * (mid - 1))
                    g.DrawLine(If(x <= posX, played, rest), x, mid - h, x, mid + h)
                Next
            End Using
        End If
        Using axis As New Pen(Color.FromArgb(60, 60, 60))
            g.DrawLine(axis, 0, mid, Width, mid)
        End Using
        If ShowRangeMarkers Then
            Using shade As New SolidBrush(Color.FromArgb(120, 0, 0, 0)), marker As New Pen(Color.FromArgb(255, 60, 0), 2)
                g.FillRectangle(shade, 0, 0, XOf(_rangeStart), Height)
                g.FillRectangle(shade, XOf(_rangeEnd), 0, Width - XOf(_rangeEnd), Height)
                g.DrawLine(marker, XOf(_rangeStart), 0, XOf(_rangeStart), Height)
                g.DrawLine(marker, XOf(_rangeEnd), 0, XOf(_rangeEnd), Height)
            End Using
        End If
        ' Drawn last, so the play line stays above the shade and markers.
        Using posPen As New Pen(Color.Yellow, 1)
            g.DrawLine(posPen, posX, 0, posX, Height)
        End Using
        If _loading Then
            TextRenderer.DrawText(g, "波形加载中…", Font, New Point(6, 4), Color.Gray)
        End If
    End Sub
End Class
