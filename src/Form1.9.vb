' Handles the sound-button grid and playback display of the main form: hover marquees for long
' button names, rubber-band selection, drag-and-drop of buttons with swapping on the grid, and the
' periodic refresh of progress, level meter and loop handling. A drag runs in three steps.
' MouseDown takes a snapshot of the selected items' grid positions and button locations. MouseMove
' moves the buttons past the system drag threshold and recolours them from the movable, invalid
' and exchange sets. MouseUp writes the new GridX/GridY values, saves the pages, then restores
' colours and clears every drag field. The playback timer reads only the first active player for
' labels, waveform and pause-button state.
Imports System.ComponentModel
Imports System.Net.Http
Imports NAudio.Wave
Imports System.Text.RegularExpressions
Imports NAudio.Wave.SampleProviders
Imports System.Web.Script.Serialization
Imports RubberbandSharp


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Opens the file only to read TotalTime. Any failure to open or read returns 0 instead of
    ''' throwing, and the reader is always disposed in Finally, with dispose errors swallowed.
    ''' </summary>
    Private Function GetAudioDuration(filePath As String) As Double
        Dim reader As AudioFileReader = Nothing
        Try
            reader = New AudioFileReader(filePath)
            Return reader.TotalTime.TotalSeconds
        Catch
            Return 0
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Dispose()
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Hover effects are skipped in drag mode so they don't overwrite the drag colouring. The
    ''' marquee starts only when the name plus the bracketed hotkey is wider than the button minus
    ''' 16 px of padding.
    ''' </summary>
    Private Sub SoundButton_MouseEnter(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing OrElse _isDragMode Then Return

        Try
            btn.FlatAppearance.BorderColor = ThemeColors.BorderActive
            btn.FlatAppearance.BorderSize = 2
            btn.Invalidate()
        Catch
        End Try

        Try
            Dim item = TryCast(btn.Tag, SoundItem)
            If item Is Nothing Then Return

            Dim usefulText = item.DisplayName()
            If Not String.IsNullOrEmpty(item.Hotkey) Then usefulText &= "  [" & item.Hotkey & "]"
            ' The +2 adds a little slack to the measured width. For example, a 120 px button
            ' leaves 104 px, so a text of 110 px starts the marquee and one of 100 px does not.
            Dim textW = TextRenderer.MeasureText(usefulText, _nameFont).Width + 2
            If textW <= btn.Width - 16 Then Return

            ' Entering a different button restarts scrolling from offset 0. Re-entering the same
            ' button keeps its current offset.
            If _marqueeBtn IsNot btn Then _marqueeBtn = btn : _marqueeOffset = 0
            _marqueeTextW = textW
            If Not _marqueeTimer.Enabled Then _marqueeTimer.Start()
        Catch
        End Try
    End Sub

    Private Sub SoundButton_MouseLeave(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing OrElse _isDragMode Then Return

        ' The keyboard-selected button keeps its active border and its marquee when the mouse
        ' leaves it.
        If _kbSelectedBtn IsNot btn Then
            Try
                btn.FlatAppearance.BorderColor = ThemeColors.BorderNormal
                btn.FlatAppearance.BorderSize = 1
                btn.Invalidate()
            Catch
            End Try

            If _marqueeBtn Is btn Then StopMarquee()
        End If
    End Sub

    ''' <summary>
    ''' One timer drives both the list overlay and the button marquee, moving each 2 px per tick.
    ''' The timer stops itself once neither is still moving.
    ''' </summary>
    Private Sub MarqueeTimer_Tick(sender As Object, e As EventArgs)
        Dim tabMoved As Boolean = False
        Dim listAnimating As Boolean = False
        Dim listMove As Single = 0

        If _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible Then
            listMove = 2
            listAnimating = _listMarqueeOverlay.Advance(listMove)
        End If

        Dim btn = _marqueeBtn
        ' Skips a button that has no handle or is hidden, so a removed button doesn't keep the
        ' offset advancing.
        If btn IsNot Nothing AndAlso btn.IsHandleCreated AndAlso btn.Visible Then
            _marqueeOffset += 2
            ' The offset is capped at the overflow width. For example, a 140 px text on a 120 px
            ' button gives max 36, which is reached after 18 ticks. The text then stays scrolled
            ' to the end until StopMarquee runs.
            Dim maxOffset = Math.Max(0, _marqueeTextW - (btn.Width - 16))
            If _marqueeOffset >= maxOffset Then
                _marqueeOffset = maxOffset
            End If
            btn.Invalidate()
            tabMoved = _marqueeOffset < maxOffset
        End If

        If Not listAnimating AndAlso Not tabMoved Then
            _marqueeTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Resets all marquee state and repaints the previous button so it draws its text unscrolled
    ''' again.
    ''' </summary>
    Private Sub StopMarquee()
        _marqueeTimer.Stop()
        Dim prev = _marqueeBtn
        _marqueeBtn = Nothing
        _marqueeTextW = 0
        _marqueeOffset = 0
        If prev IsNot Nothing Then prev.Invalidate()
    End Sub

    ''' <summary>
    ''' Keeps only selected items that belong to the current bank, in selection order. It returns an
    ''' empty list when no bank is loaded.
    ''' </summary>
    Private Function GetSelectedItems() As List(Of SoundItem)
        If _currentBank Is Nothing Then Return New List(Of SoundItem)()
        Return _selectedSoundItems.Where(Function(item) _currentBank.Items.Contains(item)).ToList()
    End Function

    ''' <summary>
    ''' Invalidates every mapped button so each one repaints with its current selection state.
    ''' </summary>
    Private Sub RefreshSelectionVisuals()
        For Each btn In _soundButtonMap.Keys
            btn.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Orders the corners so a drag in any direction gives a non-negative rectangle. For example,
    ''' start (50,80) and current (10,20) give LTRB(10,20,50,80).
    ''' </summary>
    Private Function GetSelectionRectangle() As Rectangle
        Dim x1 = Math.Min(_selectionStart.X, _selectionCurrent.X)
        Dim y1 = Math.Min(_selectionStart.Y, _selectionCurrent.Y)
        Dim x2 = Math.Max(_selectionStart.X, _selectionCurrent.X)
        Dim y2 = Math.Max(_selectionStart.Y, _selectionCurrent.Y)
        Return Rectangle.FromLTRB(x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' Rebuilds the selection from scratch on every call, so it never adds to the old one. Every
    ''' button whose bounds touch the rectangle is selected, even if it is only partly covered.
    ''' </summary>
    Private Sub UpdateSelectionBox()
        Dim rect = GetSelectionRectangle()
        _selectedSoundItems.Clear()
        For Each kv In _soundButtonMap
            If rect.IntersectsWith(kv.Key.Bounds) Then
                _selectedSoundItems.Add(kv.Value)
            End If
        Next
        RefreshSelectionVisuals()
        _canvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws the selection box as a translucent fill (alpha 60) with a 1 px outline, and only while
    ''' a box drag is in progress.
    ''' </summary>
    Private Sub ButtonCanvas_Paint(sender As Object, e As PaintEventArgs)
        If _selectionBoxActive Then
            Dim rect = GetSelectionRectangle()
            Using brush As New SolidBrush(Color.FromArgb(60, ThemeColors.DragModeGreen))
                Using pen As New Pen(ThemeColors.DragModeGreen, 1)
                    e.Graphics.FillRectangle(brush, rect)
                    e.Graphics.DrawRectangle(pen, rect)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Each wheel notch scrolls by SmallChange (at least 1), whatever the size of Delta. A positive
    ''' Delta scrolls up.
    ''' </summary>
    Private Sub ButtonArea_MouseWheel(sender As Object, e As MouseEventArgs)
        If _vScroll IsNot Nothing AndAlso _vScroll.Visible Then
            Dim step_ = Math.Max(1, _vScroll.SmallChange)
            Dim delta = If(e.Delta > 0, -step_, step_)
            ' Maximum - LargeChange + 1 is the highest Value a user can reach on a scrollbar. For
            ' example, Maximum 500 and LargeChange 100 cap the value at 401.
            Dim newVal = Math.Max(_vScroll.Minimum, Math.Min(_vScroll.Value + delta, _vScroll.Maximum - _vScroll.LargeChange + 1))
            If newVal <> _vScroll.Value Then
                _vScroll.Value = newVal
            End If
            ' The canvas is scrolled by moving it up inside the panel. Canvas Y coordinates
            ' therefore equal panel Y plus the scroll value.
            _canvas.Top = -_vScroll.Value
        End If
    End Sub

    Private Sub ButtonCanvas_MouseDown(sender As Object, e As MouseEventArgs)
        If _isDragMode AndAlso e.Button = MouseButtons.Left Then
            _selectionStart = e.Location
            _selectionCurrent = e.Location
            _selectionBoxActive = True
            _selectedSoundItems.Clear()
            ' Mouse capture keeps move and up events coming to the canvas even after the cursor
            ' leaves it.
            _canvas.Capture = True
            UpdateSelectionBox()
        End If
    End Sub

    Private Sub ButtonCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        If _selectionBoxActive Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()
        End If
    End Sub

    Private Sub ButtonCanvas_MouseUp(sender As Object, e As MouseEventArgs)
        ' Takes the final corner before ending the box, so the selection matches the release
        ' point.
        If _selectionBoxActive AndAlso e.Button = MouseButtons.Left Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()
            _selectionBoxActive = False
            _canvas.Capture = False
            _canvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Clicking an unselected button replaces the selection with that one item. Clicking an already
    ''' selected button keeps the whole group, so it can be dragged together.
    ''' </summary>
    Private Sub SoundButton_MouseDown(sender As Object, e As MouseEventArgs)
        If _isDragMode AndAlso e.Button = MouseButtons.Left Then
            Dim btn = TryCast(sender, Button)
            If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then Return

            Dim item = _soundButtonMap(btn)
            If Not _selectedSoundItems.Contains(item) Then
                _selectedSoundItems.Clear()
                _selectedSoundItems.Add(item)
                RefreshSelectionVisuals()
            End If

            ' Takes a snapshot of the original grid cells and pixel locations. All later deltas
            ' and drop targets are measured against these values, not against the live ones.
            _dragSelectionPositions.Clear()
            _dragSelectionItems.Clear()
            _dragSelectionButtonLocations.Clear()
            For Each selItem In GetSelectedItems()
                _dragSelectionItems.Add(selItem)
                _dragSelectionPositions(selItem) = New Point(selItem.GridX, selItem.GridY)
                Dim selBtn = FindButtonForItem(selItem)
                If selBtn IsNot Nothing Then _dragSelectionButtonLocations(selBtn) = selBtn.Location
            Next

            _dragSourceBtn = btn
            _dragTargetBtn = Nothing

            ' The press is only armed here. The drag becomes active in MouseMove once the cursor
            ' passes the drag threshold.
            _dragMouseDown = True
            _dragActive = False
            _dragFloating = False
            _dragStartScreen = MousePosition
            _dragSourceLocation = btn.Location
            ' The click point inside the button is kept so the button stays under the cursor at
            ' the same spot while it moves.
            _dragOffset = e.Location
        End If
    End Sub

    Private Sub SoundButton_MouseMove(sender As Object, e As MouseEventArgs)
        If _isDragMode AndAlso _dragMouseDown AndAlso _dragSourceBtn IsNot Nothing Then
            If Not _dragActive Then
                ' Until the cursor has moved at least the system drag size on either axis, the
                ' press is treated as a click.
                Dim dx = Math.Abs(MousePosition.X - _dragStartScreen.X)
                Dim dy = Math.Abs(MousePosition.Y - _dragStartScreen.Y)
                If dx < SystemInformation.DragSize.Width AndAlso dy < SystemInformation.DragSize.Height Then Return

                EnterDrag()
                _dragFloating = True
                _dragSourceBtn.BringToFront()
            End If

            ' The panel point is converted to canvas coordinates by adding the scroll offset,
            ' because the canvas sits at Top = -Value.
            Dim pCanvas = Panel1.PointToClient(MousePosition)
            If _vScroll IsNot Nothing Then pCanvas.Y += _vScroll.Value
            Dim newLocation = New Point(pCanvas.X - _dragOffset.X, pCanvas.Y - _dragOffset.Y)

            ' Only the dragged button is clamped inside the canvas. The other selected buttons
            ' follow by the same delta without clamping.
            If newLocation.X < 0 Then newLocation.X = 0
            If newLocation.Y < 0 Then newLocation.Y = 0
            Dim maxX = Math.Max(0, _canvas.ClientSize.Width - _dragSourceBtn.Width)
            Dim maxY = Math.Max(0, _canvas.ClientSize.Height - _dragSourceBtn.Height)
            If newLocation.X > maxX Then newLocation.X = maxX
            If newLocation.Y > maxY Then newLocation.Y = maxY

            ' The delta is measured from the source button's original location, so the group moves
            ' as a rigid block from its starting layout.
            Dim deltaX = newLocation.X - _dragSourceLocation.X
            Dim deltaY = newLocation.Y - _dragSourceLocation.Y

            ' Layout is suspended while several buttons move, and ResumeLayout(False) skips an
            ' immediate layout pass that could reposition them.
            _canvas.SuspendLayout()
            Try
                _dragSourceBtn.Location = newLocation
                For Each kv In _dragSelectionButtonLocations
                    If kv.Key Is _dragSourceBtn Then Continue For
                    kv.Key.Location = New Point(kv.Value.X + deltaX, kv.Value.Y + deltaY)
                Next
            Finally
                _canvas.ResumeLayout(False)
            End Try

            _dragSourceBtn.Invalidate()
            ' Update forces a synchronous repaint, so the floating button follows the cursor
            ' without waiting for the message queue.
            _dragSourceBtn.Update()

            UpdateDragVisualState()
        End If
    End Sub


    ''' <summary>
    ''' Finally snaps every button back to its grid cell and resets the drag state on every path,
    ''' including the early returns and a failing drop. A press without a real drag only re-snaps.
    ''' </summary>
    Private Sub SoundButton_MouseUp(sender As Object, e As MouseEventArgs)
        Try
            If Not _isDragMode OrElse _dragSourceBtn Is Nothing Then Return
            If Not _dragMouseDown Then Return

            If _dragActive AndAlso _dragFloating Then
                PerformDropAtCurrent()
            End If
        Finally
            SyncButtonLocationsToGrid()
            ExitDrag()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the unselected buttons that the movable items would land on, for highlighting. The
    ''' shared delta comes from the grid cell under the source button's centre minus its snapshot
    ''' cell.
    ''' </summary>
    Private Function FindExchangeTargetsAtDropGrid(movableItems As HashSet(Of SoundItem)) As HashSet(Of Button)
        Dim targets As New HashSet(Of Button)()
        If _dragSourceBtn Is Nothing OrElse _currentBank Is Nothing Then Return targets

        Dim primaryItem = _soundButtonMap(_dragSourceBtn)
        Dim pPos = _dragSelectionPositions(primaryItem)
        Dim pCenter = New Point(_dragSourceBtn.Left + _dragSourceBtn.Width \ 2,
                            _dragSourceBtn.Top + _dragSourceBtn.Height \ 2)
        Dim gDrop = PointToGrid(pCenter)
        Dim primaryDeltaX = gDrop.X - pPos.X
        Dim primaryDeltaY = gDrop.Y - pPos.Y
        If primaryDeltaX = 0 AndAlso primaryDeltaY = 0 Then Return targets

        For Each item In movableItems
            Dim pos = _dragSelectionPositions(item)
            Dim tgtGX = pos.X + primaryDeltaX
            Dim tgtGY = pos.Y + primaryDeltaY
            ' Any target off the grid (negative, or column at or past MaxGridCols) empties the
            ' whole result. Rows have no upper limit here. For example, with 6 columns, a delta of
            ' (2,0) applied to an item at column 5 gives column 7, so nothing is highlighted.
            If tgtGX < 0 OrElse tgtGY < 0 OrElse tgtGX >= MaxGridCols() Then
                targets.Clear() : Return targets
            End If
            Dim destItem = GetItemAtGrid(tgtGX, tgtGY)
            If destItem IsNot Nothing AndAlso Not _dragSelectionItems.Contains(destItem) Then
                Dim destBtn = FindButtonForItem(destItem)
                If destBtn IsNot Nothing Then targets.Add(destBtn)
            End If
        Next
        Return targets
    End Function
    ''' <summary>
    ''' Finds which selected items can shift by the delta. Items whose target is off-grid are
    ''' dropped first, then the loop repeats until no more removals happen, because each removal can
    ''' block another item. The selected items left out are returned through invalidButtons.
    ''' </summary>
    Private Function GetMovableItems(deltaX As Integer, deltaY As Integer, ByRef invalidButtons As HashSet(Of Button)) As HashSet(Of SoundItem)
        Dim selectedItems = _dragSelectionItems
        Dim movableItems As New HashSet(Of SoundItem)(selectedItems)
        invalidButtons = New HashSet(Of Button)()

        For Each item In selectedItems
            Dim pPos = _dragSelectionPositions(item)
            Dim tgtGX = pPos.X + deltaX
            Dim tgtGY = pPos.Y + deltaY
            If tgtGX < 0 OrElse tgtGY < 0 OrElse tgtGX >= MaxGridCols() Then
                movableItems.Remove(item)
            End If
        Next

        Dim changed As Boolean
        Do
            changed = False
            ' These are the target cells of the still-movable items, stored as "x,y" strings,
            ' rebuilt on each pass from the current movable set.
            Dim remainingSet = New HashSet(Of String)(movableItems.Select(Function(m)
                                                                              Dim pPos = _dragSelectionPositions(m)
                                                                              Return (pPos.X + deltaX) & "," & (pPos.Y + deltaY)
                                                                          End Function))
            For Each item In movableItems.ToList()
                Dim pPos = _dragSelectionPositions(item)
                Dim targetItem = GetItemAtGrid(pPos.X + deltaX, pPos.Y + deltaY)

                If targetItem IsNot Nothing Then
                    ' An item whose target holds a selected item that cannot move would collide
                    ' with it, so the item is dropped.
                    If selectedItems.Contains(targetItem) AndAlso Not movableItems.Contains(targetItem) Then
                        movableItems.Remove(item) : changed = True
                    ElseIf Not selectedItems.Contains(targetItem) AndAlso
                       remainingSet.Contains(pPos.X & "," & pPos.Y) Then
                        movableItems.Remove(item) : changed = True
                    End If
                End If
            Next
        Loop While changed

        For Each item In selectedItems
            If Not movableItems.Contains(item) Then
                Dim btn = FindButtonForItem(item)
                If btn IsNot Nothing Then invalidButtons.Add(btn)
            End If
        Next
        Return movableItems
    End Function

    ''' <summary>
    ''' Applies the drop using the same delta rule as the preview. Unlike the preview, which shows
    ''' swap targets only when no item is invalid, it moves whatever subset is movable.
    ''' </summary>
    Private Sub PerformDropAtCurrent()
        If _currentBank Is Nothing OrElse _dragSourceBtn Is Nothing Then Return
        Dim primaryItem = _soundButtonMap(_dragSourceBtn)
        If primaryItem Is Nothing Then Return

        Dim selectedItems As List(Of SoundItem) = _dragSelectionItems
        If selectedItems.Count = 0 Then Return

        Dim pLeft = _dragSourceBtn.Left
        Dim pTop = _dragSourceBtn.Top
        Dim pCenter = New Point(pLeft + _dragSourceBtn.Width \ 2, pTop + _dragSourceBtn.Height \ 2)
        Dim gDrop = PointToGrid(pCenter)
        Dim pPos = _dragSelectionPositions(primaryItem)
        Dim deltaX = gDrop.X - pPos.X
        Dim deltaY = gDrop.Y - pPos.Y
        ' With no change of cell, the buttons are only snapped back and nothing is saved.
        If deltaX = 0 AndAlso deltaY = 0 Then
            SyncButtonLocationsToGrid()
            Return
        End If

        Dim invalidButtons As HashSet(Of Button) = Nothing
        Dim movableItems As HashSet(Of SoundItem) = GetMovableItems(deltaX, deltaY, invalidButtons)
        If movableItems.Count = 0 Then
            SyncButtonLocationsToGrid()
            Label5.Text = "没有可移动的音频"
            Return
        End If

        ' Swap partners are collected before any GridX/GridY changes, so every GetItemAtGrid
        ' lookup sees the original layout.
        Dim exchanges = New Dictionary(Of SoundItem, SoundItem)()
        For Each item In movableItems
            Dim pos = _dragSelectionPositions(item)
            Dim targetItem = GetItemAtGrid(pos.X + deltaX, pos.Y + deltaY)
            If targetItem IsNot Nothing AndAlso Not selectedItems.Contains(targetItem) Then
                exchanges(item) = targetItem
            End If
        Next
        ' Each displaced unselected item takes the original cell of the item moving onto it, so
        ' swapped items trade places.
        For Each kv In exchanges
            Dim newPos = _dragSelectionPositions(kv.Key)
            kv.Value.GridX = newPos.X
            kv.Value.GridY = newPos.Y
        Next

        For Each item In movableItems
            Dim pos = _dragSelectionPositions(item)
            item.GridX = pos.X + deltaX
            item.GridY = pos.Y + deltaY
        Next

        SyncButtonLocationsToGrid()

        UpdateButtonViewport()

        RefreshSelectionVisuals()
        ' All pages are saved after each successful move. The status line counts movers and
        ' distinct swapped items.
        BankManager.SavePages(_pages)
        Label5.Text = "已移动 " & movableItems.Count & " 个音频" & If(exchanges.Count > 0, "，并交换 " & (exchanges.Values.Distinct().Count() & " 个音频"), "")
    End Sub

    ''' <summary>
    ''' Records each canvas button's original BackColor. The drag recolouring can then be undone in
    ''' UpdateDragTargets and ExitDrag.
    ''' </summary>
    Private Sub EnterDrag()
        _dragActive = True

        _dragOriginalColor.Clear()
        For Each ctrl In _canvas.Controls
            Dim b = TryCast(ctrl, Button)
            If b IsNot Nothing Then _dragOriginalColor(b) = b.BackColor
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the preview sets from the live position of the source button. Swap targets are
    ''' looked up only when every selected item can move. With no change of cell all sets stay
    ''' empty, which clears the highlighting.
    ''' </summary>
    Private Sub UpdateDragVisualState()
        Dim invalidButtons As New HashSet(Of Button)()
        Dim movableItems As HashSet(Of SoundItem) = Nothing
        Dim exchangeTargets As New HashSet(Of Button)()

        If _dragSourceBtn IsNot Nothing Then
            Dim primaryItem = _soundButtonMap(_dragSourceBtn)
            Dim primaryPos = _dragSelectionPositions(primaryItem)
            Dim primaryCenter = New Point(_dragSourceBtn.Left + _dragSourceBtn.Width \ 2,
                                         _dragSourceBtn.Top + _dragSourceBtn.Height \ 2)
            Dim gCur = PointToGrid(primaryCenter)
            Dim deltaX = gCur.X - primaryPos.X
            Dim deltaY = gCur.Y - primaryPos.Y

            If deltaX <> 0 OrElse deltaY <> 0 Then
                movableItems = GetMovableItems(deltaX, deltaY, invalidButtons)
                If invalidButtons.Count = 0 Then
                    exchangeTargets = FindExchangeTargetsAtDropGrid(movableItems)
                End If
            End If
        End If

        UpdateDragTargets(exchangeTargets, invalidButtons, movableItems)
    End Sub

    ''' <summary>
    ''' Recolours only when one of the three sets differs from the last call, which avoids
    ''' recolouring on every mouse move.
    ''' </summary>
    Private Sub UpdateDragTargets(newTargets As HashSet(Of Button), invalidButtons As HashSet(Of Button), movableItems As HashSet(Of SoundItem))
        Dim newSourceButtons As New HashSet(Of Button)()
        ' Movers get the source colour only when there is at least one swap target.
        If movableItems IsNot Nothing AndAlso newTargets.Count > 0 Then
            For Each originalItem In movableItems
                Dim btn = FindButtonForItem(originalItem)
                If btn IsNot Nothing Then newSourceButtons.Add(btn)
            Next
        End If

        If Not _dragTargetButtons.SetEquals(newTargets) OrElse
           Not _dragSourceButtons.SetEquals(newSourceButtons) OrElse
           Not _dragInvalidButtons.SetEquals(invalidButtons) Then

            ' Old targets, old invalid buttons and every selected button are first restored to
            ' their recorded colours, so nothing from the previous state is left behind.
            For Each btn In _dragTargetButtons.Concat(_dragInvalidButtons).Distinct()
                If _dragOriginalColor.ContainsKey(btn) Then
                    btn.BackColor = _dragOriginalColor(btn)
                    btn.Invalidate()
                End If
            Next
            For Each btn In _dragSelectionButtonLocations.Keys
                If _dragOriginalColor.ContainsKey(btn) Then
                    btn.BackColor = _dragOriginalColor(btn)
                    btn.Invalidate()
                End If
            Next

            _dragTargetButtons = newTargets
            _dragSourceButtons = newSourceButtons
            _dragInvalidButtons = invalidButtons
            ' The single target field takes whichever element the set enumerates first.
            _dragTargetBtn = If(_dragTargetButtons.Count > 0, _dragTargetButtons.First(), Nothing)

            ' Invalid buttons turn red even when there are no targets. Source and target colours
            ' are applied only together.
            For Each btn In _dragInvalidButtons
                btn.BackColor = Color.Red
                btn.Invalidate()
            Next
            If _dragTargetButtons.Count <> 0 Then
                For Each btn In _dragSourceButtons
                    btn.BackColor = _dragSourceColor
                    btn.Invalidate()
                Next
                For Each btn In _dragTargetButtons
                    btn.BackColor = _dragTargetColor
                    btn.Invalidate()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores recorded colours while skipping disposed buttons, and ignores paint errors. It then
    ''' clears every drag collection and flag and rebuilds the viewport if the form and bank still
    ''' exist.
    ''' </summary>
    Private Sub ExitDrag()
        For Each kvp In _dragOriginalColor
            Try
                If kvp.Key IsNot Nothing AndAlso Not kvp.Key.IsDisposed Then
                    kvp.Key.BackColor = kvp.Value
                    kvp.Key.Invalidate()
                End If
            Catch
            End Try
        Next
        _dragOriginalColor.Clear()

        _dragTargetButtons.Clear()
        _dragSourceButtons.Clear()
        _dragInvalidButtons.Clear()

        _dragSelectionPositions.Clear()
        _dragSelectionItems.Clear()
        _dragSelectionButtonLocations.Clear()

        _dragSourceBtn = Nothing
        _dragTargetBtn = Nothing
        _dragActive = False
        _dragMouseDown = False
        _dragFloating = False

        If _currentBank IsNot Nothing AndAlso Not Me.IsDisposed Then
            UpdateButtonViewport()
            RefreshSelectionVisuals()
        End If
    End Sub

    ''' <summary>
    ''' Handles the same rubber band when it starts on the panel background. It also refreshes the
    ''' drag preview while the cursor is over the panel instead of a button.
    ''' </summary>
    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs)
        If _selectionBoxActive Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()
            Return
        End If

        If _isDragMode AndAlso _dragActive AndAlso _dragSourceBtn IsNot Nothing Then
            UpdateDragVisualState()
        End If
    End Sub


    ''' <summary>
    ''' Mirrors the canvas and button mouse-up paths for presses captured by Panel1. It releases
    ''' Panel1's capture and runs the same drop-then-cleanup sequence.
    ''' </summary>
    Private Sub Panel1_MouseUp(sender As Object, e As MouseEventArgs)
        If _selectionBoxActive Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()
            _selectionBoxActive = False
            Panel1.Capture = False
            _canvas.Invalidate()
            Return
        End If

        If _isDragMode AndAlso _dragMouseDown Then
            Try
                If _dragActive AndAlso _dragFloating Then
                    PerformDropAtCurrent()
                End If
            Finally
                SyncButtonLocationsToGrid()
                ExitDrag()
            End Try
        End If
    End Sub

    Private Sub Panel1_MouseDown(sender As Object, e As MouseEventArgs)
        If _isDragMode AndAlso e.Button = MouseButtons.Left Then
            _selectionStart = e.Location
            _selectionCurrent = e.Location
            _selectionBoxActive = True
            _selectedSoundItems.Clear()
            Panel1.Capture = True
            UpdateSelectionBox()
            Return
        End If

        ' A right click records the point in panel client coordinates. The context menu handler
        ' may replace it with a canvas-space point.
        If e.Button = MouseButtons.Right Then
            _panelRightClickPoint = e.Location
        End If
    End Sub

    Private Sub CmsPanel_Opening(sender As Object, e As CancelEventArgs) Handles cmsPanel.Opening
        ' The point is recomputed from the cursor and shifted by the scroll value into canvas
        ' coordinates. When the menu opens with the cursor outside the panel, the previous point
        ' is kept.
        Dim panelPt = Panel1.PointToClient(MousePosition)
        If Panel1.ClientRectangle.Contains(panelPt) Then
            _panelRightClickPoint = New Point(panelPt.X, panelPt.Y + If(_vScroll Is Nothing, 0, _vScroll.Value))
        End If
    End Sub

    ''' <summary>
    ''' The new volume is applied to every player at once. State is not saved while saved UI state
    ''' is being restored, so restoring does not write back the values it is loading.
    ''' </summary>
    Private Sub VolumeSlider1_ValueChanged(value As Integer) Handles VolumeSlider1.ValueChanged
        If VolumeSlider1 IsNot Nothing Then
            lblVolumeValue.Text = value.ToString()
            ApplyVolumeToAll()
            If Not _restoringUiState Then
                SaveCurrentUiState()
            End If
        End If
    End Sub

    Private Sub UpdateVolumeLabel()
        If VolumeSlider1 IsNot Nothing Then
            lblVolumeValue.Text = VolumeSlider1.Value.ToString()
        End If
    End Sub


    ''' <summary>
    ''' Only the first active player drives the labels. With no player, or no reader, all three show
    ''' zero.
    ''' </summary>
    Private Sub RefreshTimeLabels()
        If _activePlayers.Count = 0 Then
            Label1.Text = "总长 00:00.00"
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            Return
        End If

        Dim p = _activePlayers(0)
        If p Is Nothing OrElse p.Reader Is Nothing Then
            Label1.Text = "总长 00:00.00"
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            Return
        End If

        Dim total As Double = p.Reader.TotalTime.TotalSeconds
        Dim elapsed As Double
        If p.IsPaused OrElse p.IsStopped OrElse p.WaveOut.PlaybackState = PlaybackState.Paused Then
            ' When paused or stopped, time comes from the byte position PausedAt. For example,
            ' 882000 bytes at 176400 bytes per second gives 5 s. Max(1, …) guards against a zero
            ' rate.
            elapsed = p.PausedAt / Math.Max(1, p.Reader.WaveFormat.AverageBytesPerSecond)
        Else
            elapsed = GetSmoothPos(p)
        End If

        Label1.Text = "总长 " & FormatTime(total)
        Label2.Text = "已播 " & FormatTime(elapsed)
        Label3.Text = "剩余 " & FormatTime(Math.Max(0, total - elapsed))
    End Sub

    ' ══════════ 重建播放输出（支持输出设备 + 延时变更）══════════

    ''' <param name="playbackMode">
    ''' 0 = 强制暂停
    ''' 1 = 强制播放
    ''' -1（默认）= 跟随当前状态
    ''' </param>
    Private Sub RecreatePlayerOutput(p As PlayerInfo, Optional playbackMode As Integer = -1)
        ' Paused state and position are read before the output is torn down, because both are
        ' needed to restore playback afterwards.
        If p Is Nothing OrElse p.Spectrum Is Nothing Then Return
        Dim wasPaused = p.IsPaused
        Dim savedPos = p.Reader.CurrentTime.TotalSeconds

        ' 立即作废旧回调
        p.WaveOutGeneration += 1

        ' 静默重建：解绑 Stopped 回调以防止 Stop()/Dispose() 误触发
        DetachWaveOutHandler(p)

        ' Stop and dispose errors are ignored, so the rebuild still goes ahead when the old device
        ' is already gone.
        Try
            p.WaveOut.Stop()
        Catch
        End Try
        Try
            p.WaveOut.Dispose()
        Catch
        End Try

        ' 将读取器重置到保存的位置
        If p.Reader IsNot Nothing Then
            Try
                p.Reader.CurrentTime = TimeSpan.FromSeconds(savedPos)
                ' Resetting the pitch shifter discards samples buffered from before the rebuild.
                ' The smoothing clock is reset to the same saved position.
                If p.PitchShifter IsNot Nothing Then p.PitchShifter.Reset()
                ResetSmoothPos(p, savedPos)
            Catch
            End Try
        End If

        ' 无输出设备时不创建输出
        If _currentOutputDeviceId < 0 Then
            p.WaveOut = Nothing
            Return
        End If

        ' The new output reads from the Spectrum provider chain and uses the spectrum delay as its
        ' buffer latency.
        p.WaveOut = New WaveOutEvent() With {
            .DeviceNumber = _currentOutputDeviceId,
            .DesiredLatency = _spectrumDelayMs
        }
        p.WaveOut.Init(p.Spectrum)
        AttachWaveOutHandler(p)

        ' 恢复播放状态
        If playbackMode = 1 OrElse (playbackMode < 0 AndAlso Not wasPaused) Then
            ' Mode 1 always plays, mode 0 never does, and -1 plays only if the player was not
            ' paused. For example, -1 with wasPaused False resumes playback.
            p.WaveOut.Play()
        End If
    End Sub

    ' ══════════ Stopped 事件绑定（避免重复订阅 + 作废过期回调）══════════════════

    Private Sub AttachWaveOutHandler(pi As PlayerInfo)
        ' Called after every rebuild as well. Together with the increment in RecreatePlayerOutput,
        ' the generation rises by two per rebuild, and only equality with the captured value
        ' matters.
        If pi Is Nothing OrElse pi.WaveOut Is Nothing Then Return
        ' 每次重建时递增代次号，使所有旧的挂起回调全部失效
        pi.WaveOutGeneration += 1
        Dim myGeneration As Integer = pi.WaveOutGeneration
        ' 保存 handler 引用以便后续解绑
        pi.WaveOutHandler = Sub(sender, e)
                                ' 忽略作废代次的旧回调（来自旧 WaveOut 的 Stop/Dispose 残留）
                                If myGeneration <> pi.WaveOutGeneration Then Return
                                ' The captured generation is passed on so OnPlaybackStopped
                                ' receives the generation this output was created with.
                                OnPlaybackStopped(pi, myGeneration)
                            End Sub
        AddHandler pi.WaveOut.PlaybackStopped, pi.WaveOutHandler
    End Sub

    ''' <summary>
    ''' Clearing the stored handler makes a second detach a no-op. RemoveHandler needs the same
    ''' delegate instance that was added.
    ''' </summary>
    Private Sub DetachWaveOutHandler(pi As PlayerInfo)
        If pi Is Nothing OrElse pi.WaveOut Is Nothing OrElse pi.WaveOutHandler Is Nothing Then Return
        Try
            RemoveHandler pi.WaveOut.PlaybackStopped, pi.WaveOutHandler
        Catch
        End Try
        pi.WaveOutHandler = Nothing
    End Sub

    ' ===== 可视化定时器 Tick => 更新进度和频谱 =====
    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ' Stop and pause buttons are restyled only when active players appear or disappear, which
        ' avoids repainting them on every tick.
        Dim hasActivePlayer = _activePlayers.Count > 0
        If Button13.Enabled <> hasActivePlayer Then
            Button13.Enabled = hasActivePlayer
            If hasActivePlayer Then
                Button13.BackColor = ThemeColors.StopRed
                Button13.ForeColor = ThemeColors.TextWhite
            Else
                Button13.BackColor = ThemeColors.DisabledGray
                Button13.ForeColor = ThemeColors.DisabledText
            End If
        End If

        If btnPause.Enabled <> hasActivePlayer Then
            btnPause.Enabled = hasActivePlayer
            If hasActivePlayer Then
                btnPause.BackColor = ThemeColors.PauseGreen
                btnPause.ForeColor = ThemeColors.TextWhite
                btnPause.Text = "暂停"
            Else
                btnPause.BackColor = ThemeColors.DisabledGray
                btnPause.ForeColor = ThemeColors.DisabledText
                btnPause.Text = "暂停"
            End If
            btnPause.Refresh()
        End If

        ' 重绘首个活跃播放器的按钮进度，并按其状态同步暂停按钮
        If hasActivePlayer Then
            ' Repaints the first player's button for its progress. The pause caption is rewritten
            ' only when it differs, so Refresh is not called every tick.
            Dim actP = _activePlayers(0)
            If actP.Button IsNot Nothing Then actP.Button.Invalidate()

            If actP.IsStopped Then
                If btnPause.Text <> "播放" OrElse btnPause.BackColor <> ThemeColors.ContinueGold Then
                    btnPause.Text = "播放"
                    btnPause.BackColor = ThemeColors.ContinueGold
                    btnPause.Refresh()
                End If
            ElseIf actP.IsPaused Then
                If btnPause.Text <> "继续" OrElse btnPause.BackColor <> ThemeColors.ContinueGold Then
                    btnPause.Text = "继续"
                    btnPause.BackColor = ThemeColors.ContinueGold
                    btnPause.Refresh()
                End If
            Else
                If btnPause.Text <> "暂停" OrElse btnPause.BackColor <> ThemeColors.PauseGreen Then
                    btnPause.Text = "暂停"
                    btnPause.BackColor = ThemeColors.PauseGreen
                    btnPause.Refresh()
                End If
            End If
        End If

        ' ===== 电平表更新 =====
        UpdateLevelMeter()

        ' 拖动进度条时只更新 UI，跳过 Audio 调用避免卡顿
        If Not _isSeeking Then
            RefreshTimeLabels()
        End If

        If _isSeeking Then
            CleanupFinishedPlayers()
            Return
        End If

        If _activePlayers.Count > 0 Then
            Try
                Dim p = _activePlayers(0)
                If p IsNot Nothing AndAlso p.Reader IsNot Nothing Then
                    Dim total As Double = p.Reader.TotalTime.TotalSeconds
                    Dim elapsedSec As Double
                    If p.IsPaused OrElse p.IsStopped OrElse p.WaveOut.PlaybackState = PlaybackState.Paused Then
                        elapsedSec = p.PausedAt / Math.Max(1, p.Reader.WaveFormat.AverageBytesPerSecond)
                        ' 暂停/停止时重置平滑计时器，防止恢复播放瞬间跳变
                        ResetSmoothPos(p, elapsedSec)
                    Else
                        elapsedSec = GetSmoothPos(p)
                    End If

                    ' 检查是否到达终点
                    If p.EndSec > 0 AndAlso elapsedSec >= p.EndSec AndAlso p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        If p.Item IsNot Nothing AndAlso p.Item.SingleLoop OrElse _loopOne Then
                            SeekTo(p, p.StartSec)
                        Else
                            If _loopAll Then
                                ' In loop-all mode this tick only stops the output.
                                Try : p.WaveOut.Stop() : Catch : End Try
                            Else
                                ' 实际停止播放（SeekTo 只跳转不停止）
                                Try : p.WaveOut.Stop() : Catch : End Try
                                Try
                                    ' The rewind point is stored as a byte offset. For example,
                                    ' StartSec 2.5 at 176400 bytes per second gives 441000.
                                    Dim bytePos As Integer = CInt(p.StartSec * p.Reader.WaveFormat.AverageBytesPerSecond)
                                    p.PausedAt = bytePos
                                Catch : End Try

                                If p.Button IsNot Nothing Then HighlightButton(p.Button, False)
                                Label2.Text = "已播 " & FormatTime(p.StartSec)
                                Label3.Text = "剩余 " & FormatTime(p.EndSec)
                            End If
                        End If
                        ' Returning here skips MTC, waveform, lyrics and cleanup for this tick.
                        Return
                    End If

                    ' --- MTC 同步 ---
                    If Not p.IsPaused AndAlso Not p.IsStopped AndAlso p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        SendMtc(p, elapsedSec)
                    End If

                    ' --- 轨道条 (WaveformControl1) 位置 ---
                    If total > 0 Then
                        ' The waveform position is the played fraction of the whole file, from 0
                        ' to 1.
                        WaveformControl1.SetPosition(elapsedSec / total)
                        WaveformControl1.Invalidate()
                    End If

                    ' --- 歌词同步 ---
                    If _lyricsAutoPlayEnabled Then
                        UpdateLyricsPosition(elapsedSec)
                    End If

                End If

            Catch
            End Try
        Else
            Label2.Text = "已播 00:00.00"
            Label3.Text = "剩余 00:00.00"
            WaveformControl1.SetPosition(0)
        End If

        CleanupFinishedPlayers()
    End Sub

    ' ══════════════════════════════════════
    '   电平表更新
    ' ══════════════════════════════════════
    Private Sub UpdateLevelMeter()
        Dim hasActive As Boolean = False
        For Each p In _activePlayers
            If p.WaveOut.PlaybackState = PlaybackState.Playing Then
                hasActive = True
                Exit For
            End If
        Next

        Dim rawLeft As Single = 0.0F
        Dim rawRight As Single = 0.0F
        If hasActive Then
            For Each p In _activePlayers
                Try
                    If p.WaveOut.PlaybackState = PlaybackState.Playing Then
                        If p.ChannelCount >= 1 Then
                            rawLeft = Math.Max(rawLeft, p.LeftPeak)
                        End If
                        If p.ChannelCount >= 2 Then
                            rawRight = Math.Max(rawRight, p.RightPeak)
                        End If
                    End If
                Catch
                End Try
            Next

            ' 按音量缩放峰值
            Dim volFactor As Single = 1.0F
            If VolumeSlider1 IsNot Nothing Then
                ' Peaks are scaled by volume, capped at 1 and square-rooted to lift quiet levels.
                ' For example, a peak of 0.25 at volume 100 gives 50, and at volume 50 gives about
                ' 35.4.
                volFactor = Math.Max(0.0F, Math.Min(1.0F, VolumeSlider1.Value / 100.0F))
            End If
            rawLeft = CSng(Math.Sqrt(Math.Min(1.0F, rawLeft * volFactor)) * 100)
            rawRight = CSng(Math.Sqrt(Math.Min(1.0F, rawRight * volFactor)) * 100)

            ' Rises follow instantly, while falls blend 35% old with 65% new. For example, last 80
            ' and new 20 give 41.
            If rawLeft > _lastLeft Then
                _lastLeft = rawLeft
            Else
                _lastLeft = _lastLeft * 0.35F + rawLeft * 0.65F
            End If

            If rawRight > _lastRight Then
                _lastRight = rawRight
            Else
                _lastRight = _lastRight * 0.35F + rawRight * 0.65F
            End If

            LevelMeter1.LeftLevel = _lastLeft
            LevelMeter1.RightLevel = _lastRight
            LevelMeter1.IsActive = True
        Else
            ' When idle, the level shrinks by 0.25 each tick and is snapped to 0 below 0.5. From
            ' 80 it reaches 0 on the fourth tick, and the meter then turns inactive.
            _lastLeft *= 0.25F
            _lastRight *= 0.25F
            If _lastLeft < 0.5F Then _lastLeft = 0.0F
            If _lastRight < 0.5F Then _lastRight = 0.0F
            LevelMeter1.LeftLevel = _lastLeft
            LevelMeter1.RightLevel = _lastRight
            If _lastLeft = 0.0F AndAlso _lastRight = 0.0F Then LevelMeter1.IsActive = False
        End If
    End Sub

    ' ══════════════════════════════════════
    '   热键
    ' ══════════════════════════════════════
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Hotkeys are compared case-insensitively in bank order. The first matching item that has
        ' a button is clicked, and a match without a button lets the search go on.
        If _currentBank Is Nothing Then Return
        Dim keyStr As String = KeyDataToString(e.KeyData)
        For Each item In _currentBank.Items
            If String.IsNullOrEmpty(item.Hotkey) Then Continue For
            If String.Equals(item.Hotkey, keyStr, StringComparison.OrdinalIgnoreCase) Then
                For Each kv In _soundButtonMap
                    If kv.Value Is item Then
                        SoundButton_Click(kv.Key, EventArgs.Empty, True)
                        e.Handled = True
                        Return
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the hotkey text with modifiers in the fixed order Ctrl, Alt, Shift, followed by the
    ''' key name. For example, Ctrl+Shift+F5 gives "Ctrl+Shift+F5".
    ''' </summary>
    Private Function KeyDataToString(kd As Keys) As String
        Dim parts As New List(Of String)
        If (kd And Keys.Control) = Keys.Control Then parts.Add("Ctrl")
        If (kd And Keys.Alt) = Keys.Alt Then parts.Add("Alt")
        If (kd And Keys.Shift) = Keys.Shift Then parts.Add("Shift")
        Dim code = kd And Keys.KeyCode
        Select Case code
            ' A lone modifier press adds no key name, so pressing only Ctrl gives "Ctrl".
            ' Keys.Menu is the Alt key.
            Case Keys.None, Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                ' 跳过单独的修饰键
            Case Else
                parts.Add(code.ToString())
        End Select
        Return String.Join("+", parts)
    End Function

    ''' <summary>
    ''' NaN, infinite and negative values show as zero. Milliseconds are floored and shown as
    ''' truncated hundredths, and the hour field appears only from one hour up.
    ''' </summary>
    Private Function FormatTime(sec As Double) As String
        If Double.IsNaN(sec) OrElse Double.IsInfinity(sec) OrElse sec < 0 Then sec = 0
        Dim totalMs = CInt(Math.Floor(sec * 1000))
        If totalMs < 0 Then totalMs = 0
        Dim h = totalMs \ 3600000
        Dim m = (totalMs \ 60000) Mod 60
        Dim s = (totalMs \ 1000) Mod 60
        Dim ms = totalMs Mod 1000
        ' For example, 3725.678 s gives 3725678 ms, which formats as "1:02:05.67". A value of 65.4
        ' s formats as "01:05.40".
        If h >= 1 Then Return h.ToString() & ":" & m.ToString("00") & ":" & s.ToString("00") & "." & (ms \ 10).ToString("00")
        Return m.ToString("00") & ":" & s.ToString("00") & "." & (ms \ 10).ToString("00")
    End Function

    ' ══════════════════════════════════════
    '   辅助：弹窗输入
    ' ══════════════════════════════════════
    Private Function PromptForInput(title As String, prompt As String, defaultValue As String) As String
        Using dlg As New Form()
            dlg.Text = title
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(380, 130)
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.BackColor = ThemeColors.BgDark
            dlg.ForeColor = ThemeColors.TextWhite

            Dim lbl As New Label()
            lbl.Text = prompt
            lbl.Location = New Point(12, 12)
            lbl.AutoSize = True
            dlg.Controls.Add(lbl)

            Dim txt As New TextBox()
            txt.Location = New Point(12, 38)
            txt.Size = New Size(356, 24)
            txt.Text = defaultValue
            txt.BackColor = ThemeColors.ModeInactive
            txt.ForeColor = ThemeColors.TextWhite
            txt.BorderStyle = BorderStyle.FixedSingle
            txt.Font = New Font("微软雅黑", 10.0F)
            dlg.Controls.Add(txt)

            dlg.AcceptButton = Nothing

            Dim btnOK As New Button()
            btnOK.Text = "确定"
            btnOK.Location = New Point(212, 80)
            btnOK.Size = New Size(75, 30)
            btnOK.FlatStyle = FlatStyle.Flat
            btnOK.BackColor = ThemeColors.ModeActiveBlue
            btnOK.ForeColor = ThemeColors.TextWhite
            AddHandler btnOK.Click, Sub()
                                        dlg.DialogResult = DialogResult.OK
                                        dlg.Close()
                                    End Sub
            dlg.Controls.Add(btnOK)
            ' Enter triggers OK through AcceptButton and Esc triggers Cancel through CancelButton.
            dlg.AcceptButton = btnOK

            Dim btnCancel As New Button()
            btnCancel.Text = "取消"
            btnCancel.Location = New Point(293, 80)
            btnCancel.Size = New Size(75, 30)
            btnCancel.FlatStyle = FlatStyle.Flat
            btnCancel.BackColor = ThemeColors.ModeInactive
            btnCancel.ForeColor = ThemeColors.TextWhite
            AddHandler btnCancel.Click, Sub()
                                            dlg.DialogResult = DialogResult.Cancel
                                            dlg.Close()
                                        End Sub
            dlg.Controls.Add(btnCancel)
            dlg.CancelButton = btnCancel

            ' The text box gets focus with its default text selected, so typing replaces it.
            dlg.ActiveControl = txt
            txt.SelectAll()

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Return txt.Text
            End If
            Return Nothing
        End Using
    End Function

    ' ══════════════════════════════════════
    '   窗口事件
    ' ══════════════════════════════════════
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The label font size follows window width, as width divided by 70, clamped between 16 and
        ' 28. For example, a width of 1400 gives 20 pt and 700 gives 16 pt.
        Dim newSize = Math.Max(16.0F, Math.Min(28.0F, Me.ClientSize.Width / 70.0F))
        Label2.Font = New Font("微软雅黑", newSize, FontStyle.Bold)
        ' The three time labels share the same Font instance.
        Label3.Font = Label2.Font
        Label1.Font = Label2.Font
        Label4.Font = New Font("微软雅黑", 14.0F, FontStyle.Bold)
    End Sub

End Class
