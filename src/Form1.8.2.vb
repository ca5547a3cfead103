' Handles mouse interaction on the sound-button grid: rubber-band selection on the panel, and
' dragging one or more selected buttons to new grid cells. MouseDown records each selected item's
' grid cell and button location. The drag turns active only after the pointer passes the system
' drag threshold, and MouseMove then moves the whole group and recolours buttons to preview
' movable, blocked and swapped items. On release, PerformDropAtCurrent rewrites GridX/GridY and
' saves the order, and ExitDrag restores colours and clears the recorded state. Every step reads
' those recorded values, so they must stay filled until ExitDrag runs.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Linq
Imports System.Runtime.InteropServices
Imports MetaDataBase_ManagementModules
Imports M2Mqtt
Imports M2Mqtt.Messages
Imports NAudio.CoreAudioApi
Imports NAudio.Midi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Wav_Parameters_Adjust_Processing

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Finishes a selection box on the canvas. The final point is applied before the flag is
    ''' cleared so UpdateSelectionBox sees the box's last extent. Capture is then released and the
    ''' canvas repainted to remove the box.
    ''' </summary>
    Private Sub ButtonCanvas_MouseUp(sender As Object, e As MouseEventArgs)
        If _selectionBoxActive AndAlso e.Button = MouseButtons.Left Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()   ' already in canvas coords, no scroll needed
            _selectionBoxActive = False
            _canvas.Capture = False
            _canvas.Invalidate()
        End If
    End Sub
    '鼠标按下 - 拖拽开始
    Private Sub SoundButton_MouseDown(sender As Object, e As MouseEventArgs)
        ' A drag can start only in drag mode, with the left button, from a button registered in
        ' _soundButtonMap.
        If Not _isDragMode OrElse e.Button <> MouseButtons.Left Then Return
        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing OrElse Not _soundButtonMap.ContainsKey(btn) Then Return

        Dim item = _soundButtonMap(btn)
        ' Pressing an unselected button replaces the selection with that single item. Pressing an
        ' already selected button keeps the group so the whole selection drags together.
        If Not _selectedSoundItems.Contains(item) Then
            _selectedSoundItems.Clear()
            _selectedSoundItems.Add(item)
            RefreshSelectionVisuals()
        End If

        ' Records the start state before anything moves. The drop and the preview compute grid
        ' offsets from these original cells, and MouseMove places the other buttons relative to
        ' their stored pixel locations.
        _dragSelectionPositions.Clear()
        _dragSelectionItems.Clear()
        _dragSelectionButtonLocations.Clear()

        For Each selectedItem In GetSelectedItems()
            _dragSelectionItems.Add(selectedItem)
            _dragSelectionPositions(selectedItem) = New Point(selectedItem.GridX, selectedItem.GridY)
            Dim selectedButton As Button = FindButtonForItem(selectedItem)
            If selectedButton IsNot Nothing Then
                _dragSelectionButtonLocations(selectedButton) = selectedButton.Location
            End If
        Next

        ' Arms the drag without activating it, so a plain click never moves anything. _dragOffset
        ' keeps the grab point inside the button so the button doesn't jump under the cursor.
        _dragSourceBtn = btn
        _dragTargetBtn = Nothing
        _dragMouseDown = True
        _dragActive = False
        _dragFloating = False
        _dragStartScreen = MousePosition
        _dragSourceLocation = btn.Location
        _dragOffset = e.Location
    End Sub

    '鼠标移动 - 拖拽更新
    Private Sub SoundButton_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _isDragMode OrElse Not _dragMouseDown OrElse _dragSourceBtn Is Nothing Then Return

        ' The drag activates only when the pointer leaves the DragSize rectangle on at least one
        ' axis. With a 4 by 4 size, a move of 3 px across and 2 px down returns here, while a move
        ' of 4 px across starts the drag.
        If Not _dragActive Then
            Dim diagX As Integer = Math.Abs(MousePosition.X - _dragStartScreen.X)
            Dim diagY As Integer = Math.Abs(MousePosition.Y - _dragStartScreen.Y)
            If diagX < SystemInformation.DragSize.Width AndAlso diagY < SystemInformation.DragSize.Height Then Return
            ' EnterDrag records every canvas button's current colour so preview recolouring can be
            ' undone later.
            EnterDrag()
            _dragFloating = True
            _dragSourceBtn.BringToFront()
        End If

        ' Converts the screen cursor to Panel1 client coordinates and adds the vertical scroll
        ' value to get canvas coordinates. Subtracting the grab offset then gives the dragged
        ' button's top-left corner.
        Dim canvasPos As Point = Panel1.PointToClient(MousePosition)
        ' 加上 Panel 的滚动偏移量
        If _vScroll IsNot Nothing Then
            canvasPos.Y += _vScroll.Value
        End If
        Dim proposedLocation As New Point(canvasPos.X - _dragOffset.X, canvasPos.Y - _dragOffset.Y)

        ' Keeps the dragged button inside the canvas. For example, with a canvas 800 wide and a
        ' button 100 wide, maxX is 700, so a proposed X of 750 becomes 700. Math.Max keeps the
        ' limit at 0 or above when the button is larger than the canvas.
        If proposedLocation.X < 0 Then proposedLocation.X = 0
        If proposedLocation.Y < 0 Then proposedLocation.Y = 0

        Dim maxX As Integer = Math.Max(0, _canvas.ClientSize.Width - _dragSourceBtn.Width)
        Dim maxY As Integer = Math.Max(0, _canvas.ClientSize.Height - _dragSourceBtn.Height)
        If proposedLocation.X > maxX Then proposedLocation.X = maxX
        If proposedLocation.Y > maxY Then proposedLocation.Y = maxY

        ' The pixel delta from the source's start location is added to each other button's stored
        ' start location, so the group keeps its shape. Only the source button is clamped.
        Dim deltaX As Integer = proposedLocation.X - _dragSourceLocation.X
        Dim deltaY As Integer = proposedLocation.Y - _dragSourceLocation.Y

        ' ✅ 悬浮时挂起布局，一次性批量更新所有按钮位置，消除重绘
        _canvas.SuspendLayout()
        Try
            _dragSourceBtn.Location = proposedLocation
            For Each kvp In _dragSelectionButtonLocations
                If kvp.Key Is _dragSourceBtn Then Continue For
                kvp.Key.Location = New Point(kvp.Value.X + deltaX, kvp.Value.Y + deltaY)
            Next
        Finally
            ' ResumeLayout sits in Finally so layout is resumed even if setting a location throws.
            ' Passing False skips an immediate layout pass.
            _canvas.ResumeLayout(False)
        End Try
        ' The colour preview is recomputed after every move.
        UpdateDragVisualState()
    End Sub

    '鼠标释放 - 拖拽结束
    Private Sub SoundButton_MouseUp(sender As Object, e As MouseEventArgs)
        Try
            If Not _isDragMode OrElse _dragSourceBtn Is Nothing OrElse Not _dragMouseDown Then Return

            ' A release that never crossed the drag threshold performs no drop.
            If _dragActive AndAlso _dragFloating Then
                PerformDropAtCurrent()
            End If
        Finally
            ' Runs even if the drop throws: buttons snap back to their grid positions and all drag
            ' state is cleared.
            SyncButtonLocationsToGrid()
            ExitDrag()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the buttons of unselected items sitting on the cells where the movable items would
    ''' land, which are the items that would be swapped. If any landing cell is left of column 0,
    ''' above row 0 or past the last column, the result is emptied. Rows have no upper limit here.
    ''' </summary>
    Private Function FindExchangeTargetsAtDropGrid(movableItems As HashSet(Of SoundItem)) As HashSet(Of Button)
        Dim result As New HashSet(Of Button)()
        If _dragSourceBtn Is Nothing OrElse _currentBank Is Nothing Then Return result

        Dim draggedItem As SoundItem = _soundButtonMap(_dragSourceBtn)
        Dim draggedGridPos As Point = _dragSelectionPositions(draggedItem)

        ' The grid delta comes from the cell under the dragged button's centre, not the raw
        ' cursor. If the dragged item started at (2,1) and its centre is now in cell (4,1), the
        ' delta is (2,0) and every selected item shifts two columns right.
        Dim cursorPos As Point = New Point(
        _dragSourceBtn.Left + _dragSourceBtn.Width \ 2,
        _dragSourceBtn.Top + _dragSourceBtn.Height \ 2)
        Dim cursorGridPos As Point = PointToGrid(cursorPos)

        Dim deltaX As Integer = cursorGridPos.X - draggedGridPos.X
        Dim deltaY As Integer = cursorGridPos.Y - draggedGridPos.Y
        If deltaX = 0 AndAlso deltaY = 0 Then Return result

        For Each movable In movableItems
            Dim pos As Point = _dragSelectionPositions(movable)
            Dim newGridX As Integer = pos.X + deltaX
            Dim newGridY As Integer = pos.Y + deltaY

            If newGridX < 0 OrElse newGridY < 0 OrElse newGridX >= MaxGridCols() Then
                result.Clear()
                Return result
            End If

            Dim targetItem As SoundItem = GetItemAtGrid(newGridX, newGridY)
            If targetItem IsNot Nothing AndAlso Not _dragSelectionItems.Contains(targetItem) Then
                Dim btn As Button = FindButtonForItem(targetItem)
                If btn IsNot Nothing Then
                    result.Add(btn)
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Pass one drops items whose new cell is out of range. Pass two repeats until nothing changes
    ''' and drops an item in either of two cases. In the first case its target cell holds a selected
    ''' item that itself cannot move. In the second it lands on an unselected item while another
    ''' still-movable item sits one delta behind it. That other item would then arrive at this
    ''' item's old cell, which is exactly where the displaced item is sent.
    ''' </summary>
    Private Function GetMovableItems(deltaX As Integer, deltaY As Integer, ByRef invalidButtons As HashSet(Of Button)) As HashSet(Of SoundItem)
        Dim movable As New HashSet(Of SoundItem)(_dragSelectionItems)
        invalidButtons = New HashSet(Of Button)()
        ' 第一轮：检查是否有越界项
        For Each item In _dragSelectionItems
            Dim pos As Point = _dragSelectionPositions(item)
            Dim newGridX As Integer = pos.X + deltaX
            Dim newGridY As Integer = pos.Y + deltaY

            ' 检查是否越界
            If newGridX < 0 OrElse newGridY < 0 OrElse newGridX >= MaxGridCols() Then
                movable.Remove(item)
            End If
        Next

        ' 第二轮：迭代检查依赖关系
        Dim changed As Boolean
        Do
            changed = False

            ' Rebuilt on every pass because items removed in the previous pass no longer occupy a
            ' moving position.
            Dim remainingPositions As HashSet(Of String) = New HashSet(Of String)(
            movable.Select(Function(i) $"{_dragSelectionPositions(i).X},{_dragSelectionPositions(i).Y}")
        )

            For Each item In movable.ToList()
                Dim pos As Point = _dragSelectionPositions(item)
                Dim newGridX As Integer = pos.X + deltaX
                Dim newGridY As Integer = pos.Y + deltaY

                Dim targetItem As SoundItem = GetItemAtGrid(newGridX, newGridY)

                If targetItem IsNot Nothing AndAlso _dragSelectionItems.Contains(targetItem) AndAlso Not movable.Contains(targetItem) Then
                    movable.Remove(item)
                    changed = True
                ElseIf targetItem IsNot Nothing AndAlso Not _dragSelectionItems.Contains(targetItem) Then
                    ' Example: delta (1,0), selected items at (0,0) and (1,0), and an unselected
                    ' item at (2,0). The item at (1,0) hits the unselected item, and key (0,0) is
                    ' still present, so that item is dropped. The item at (0,0) is then blocked by
                    ' a selected item that can no longer move, so nothing moves.
                    Dim targetPosKey As String = (pos.X - deltaX) & "," & (pos.Y - deltaY)
                    If remainingPositions.Contains(targetPosKey) Then
                        movable.Remove(item)
                        changed = True
                    End If
                End If
            Next
        Loop While changed
        ' Every selected item left unmovable contributes its button to invalidButtons, which the
        ' preview paints red.
        For Each item In _dragSelectionItems
            If Not movable.Contains(item) Then
                Dim btn As Button = FindButtonForItem(item)
                If btn IsNot Nothing Then
                    invalidButtons.Add(btn)
                End If
            End If
        Next
        Return movable
    End Function
    ''' <summary>
    ''' Commits the drop. A zero delta or an empty movable set only snaps the buttons back, and the
    ''' empty case also shows a status message. Blocked items keep their original cells.
    ''' </summary>
    Private Sub PerformDropAtCurrent()
        If _currentBank Is Nothing OrElse _dragSourceBtn Is Nothing Then Return
        Dim draggedItem As SoundItem = _soundButtonMap(_dragSourceBtn)
        If draggedItem Is Nothing Then Return

        Dim items = _dragSelectionItems
        If items.Count = 0 Then Return
        Dim cursorPos As Point = New Point(
        _dragSourceBtn.Left + _dragSourceBtn.Width \ 2,
        _dragSourceBtn.Top + _dragSourceBtn.Height \ 2)
        Dim cursorGridPos As Point = PointToGrid(cursorPos)

        Dim draggedGridPos As Point = _dragSelectionPositions(draggedItem)
        Dim deltaX As Integer = cursorGridPos.X - draggedGridPos.X
        Dim deltaY As Integer = cursorGridPos.Y - draggedGridPos.Y

        If deltaX = 0 AndAlso deltaY = 0 Then
            SyncButtonLocationsToGrid()
            Return
        End If

        Dim invalidbuttons As HashSet(Of Button) = Nothing
        Dim movableItems = GetMovableItems(deltaX, deltaY, invalidbuttons)
        If movableItems.Count = 0 Then
            SyncButtonLocationsToGrid()
            Label5.Text = "没有可移动的音频"
            Return
        End If

        ' Pairs are collected before any GridX/GridY changes, because GetItemAtGrid looks items up
        ' by their current cells and would otherwise find items that have already moved.
        Dim exchangePairs As New Dictionary(Of SoundItem, SoundItem)()

        For Each movable In movableItems
            Dim pos As Point = _dragSelectionPositions(movable)
            Dim targetItem As SoundItem = GetItemAtGrid(pos.X + deltaX, pos.Y + deltaY)
            If targetItem IsNot Nothing AndAlso Not items.Contains(targetItem) Then
                exchangePairs(movable) = targetItem
            End If
        Next

        ' Each displaced item takes its mover's original cell. For example, if a mover goes from
        ' (1,0) to (3,0), the item at (3,0) moves to (1,0). The movers are placed afterwards.
        For Each pair In exchangePairs
            Dim newPos As Point = _dragSelectionPositions(pair.Key)
            pair.Value.GridX = newPos.X
            pair.Value.GridY = newPos.Y
        Next

        For Each item In movableItems
            Dim oldPos As Point = _dragSelectionPositions(item)
            item.GridX = oldPos.X + deltaX
            item.GridY = oldPos.Y + deltaY
        Next

        ' Buttons are repositioned from the new grid values before the viewport and selection
        ' refresh. The order is then saved: in the background in online mode, or through
        ' BankManager.SavePages otherwise.
        SyncButtonLocationsToGrid()
        UpdateButtonViewport()
        RefreshSelectionVisuals()
        MarkOnlineTrackOrderDirty()
        If _onlineMode Then
            SaveOnlineTrackOrderInBackground()
        Else
            BankManager.SavePages(_pages)
        End If
        ' Distinct counts each displaced item only once in the status text.
        Label5.Text = "已移动 " & movableItems.Count & " 个音频" & If(exchangePairs.Count > 0, "，并交换 " & exchangePairs.Values.Distinct().Count() & " 个音频", "")
    End Sub

    Private Sub EnterDrag()
        _dragActive = True
        _dragOriginalColor.Clear()
        For Each ctrl In _canvas.Controls
            Dim b As Button = TryCast(ctrl, Button)
            If b IsNot Nothing Then
                _dragOriginalColor(b) = b.BackColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the preview for the current drag position. Swap targets are searched only when no
    ''' selected item is blocked, so any red button suppresses the swap highlight. movableItems
    ''' stays Nothing when the delta is zero.
    ''' </summary>
    Private Sub UpdateDragVisualState()
        Dim _invalidButtons As New HashSet(Of Button)()
        Dim movableItems As HashSet(Of SoundItem) = Nothing
        Dim newExchangeTargets As New HashSet(Of Button)()
        If _dragSourceBtn IsNot Nothing Then
            Dim draggedItem As SoundItem = _soundButtonMap(_dragSourceBtn)
            Dim draggedGridPos As Point = _dragSelectionPositions(draggedItem)

            Dim cursorPos As Point = New Point(
              _dragSourceBtn.Left + _dragSourceBtn.Width \ 2,
              _dragSourceBtn.Top + _dragSourceBtn.Height \ 2)
            Dim cursorGridPos As Point = PointToGrid(cursorPos)

            Dim deltaX As Integer = cursorGridPos.X - draggedGridPos.X
            Dim deltaY As Integer = cursorGridPos.Y - draggedGridPos.Y

            If deltaX <> 0 OrElse deltaY <> 0 Then
                movableItems = GetMovableItems(deltaX, deltaY, _invalidButtons)
                If _invalidButtons.Count = 0 Then
                    newExchangeTargets = FindExchangeTargetsAtDropGrid(movableItems)
                End If
            End If
        End If

        UpdateDragTargets(newExchangeTargets, _invalidButtons, movableItems)

    End Sub

    ''' <summary>
    ''' Repaints only when the target, source or invalid set differs from the last one applied, so
    ''' repeated mouse moves over the same cell don't invalidate buttons again.
    ''' </summary>
    Private Sub UpdateDragTargets(newTargets As HashSet(Of Button), invalidButtons As HashSet(Of Button), movableItems As HashSet(Of SoundItem))
        Dim sourceTargets As New HashSet(Of Button)()
        If movableItems IsNot Nothing AndAlso newTargets.Count > 0 Then
            For Each mi In movableItems
                Dim btn As Button = FindButtonForItem(mi)
                If btn IsNot Nothing Then sourceTargets.Add(btn)
            Next
        End If

        If Not _dragTargetButtons.SetEquals(newTargets) OrElse
       Not _dragSourceButtons.SetEquals(sourceTargets) OrElse
       Not _dragInvalidButtons.SetEquals(invalidButtons) Then

            ' First restores the recorded colours of the previous targets, the previous invalid
            ' buttons and every selected button. The new sets are then painted on a clean base.
            For Each btn In _dragTargetButtons.Concat(_dragInvalidButtons).Distinct()
                If _dragOriginalColor.ContainsKey(btn) Then
                    btn.BackColor = _dragOriginalColor(btn)
                    btn.Invalidate()
                End If
            Next
            For Each kvp In _dragSelectionButtonLocations.Keys
                If _dragOriginalColor.ContainsKey(kvp) Then
                    kvp.BackColor = _dragOriginalColor(kvp)
                    kvp.Invalidate()
                End If

            Next
            _dragTargetButtons = newTargets
            _dragSourceButtons = sourceTargets
            _dragInvalidButtons = invalidButtons
            _dragTargetBtn = If(_dragTargetButtons.Count > 0, _dragTargetButtons.First(), Nothing)

            For Each btn In _dragInvalidButtons
                btn.BackColor = Color.Red
                btn.Invalidate()
            Next

            ' Without swap targets, the movers keep their original colours and only blocked
            ' buttons show red.
            If _dragTargetButtons.Count = 0 Then Return

            For Each btn In _dragSourceButtons
                btn.BackColor = _dragSourceColor
                btn.Invalidate()
            Next

            For Each btn In _dragTargetButtons
                btn.BackColor = _dragTargetColor
                btn.Invalidate()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Restores every recorded colour, skipping disposed buttons and swallowing errors so that
    ''' cleanup always completes. It then clears all recorded collections and flags so the next
    ''' MouseDown starts fresh.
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
        ' The view is refreshed only while a bank is loaded and the form still exists.
        If _currentBank IsNot Nothing AndAlso Not Me.IsDisposed Then
            UpdateButtonViewport()
            RefreshSelectionVisuals()
        End If
    End Sub
    ''' <summary>
    ''' The buttons themselves are moved by SoundButton_MouseMove. Here the panel only tracks the
    ''' selection box or refreshes the drag preview.
    ''' </summary>
    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs)
        ' —— 框选优先 ——
        If _selectionBoxActive Then
            _selectionCurrent = e.Location
            UpdateSelectionBox()
            Return
        End If

        ' —— 按钮拖拽 ——
        If _isDragMode AndAlso _dragActive AndAlso _dragSourceBtn IsNot Nothing Then
            UpdateDragVisualState()
        End If
    End Sub

    '在 Panel 或 Canvas 的 MouseUp 处理“框选结束”，并兜底结束拖拽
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
        ' In drag mode, a left press on the panel starts a new box and clears the old selection.
        ' Capturing the mouse keeps box updates coming while the pointer is outside the panel.
        If _isDragMode AndAlso e.Button = MouseButtons.Left Then
            _selectionStart = e.Location
            _selectionCurrent = e.Location
            _selectionBoxActive = True
            _selectedSoundItems.Clear()
            Panel1.Capture = True
            UpdateSelectionBox()
            Return
        End If
        ' existing right-click tracking
        If e.Button = MouseButtons.Right Then
            _panelRightClickPoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the context-menu point from the current cursor and adds the scroll offset to
    ''' place it in canvas coordinates. When the cursor is outside the panel, the earlier point is
    ''' kept.
    ''' </summary>
    Private Sub cmsPanel_Opening(sender As Object, e As CancelEventArgs) Handles cmsPanel.Opening
        Dim mp As Point = Panel1.PointToClient(MousePosition)
        If Panel1.ClientRectangle.Contains(mp) Then
            _panelRightClickPoint = New Point(mp.X, mp.Y + If(_vScroll Is Nothing, 0, _vScroll.Value))
        End If
    End Sub
    Private Sub VolumeSlider1_ValueChanged(ByVal value As Integer) Handles VolumeSlider1.ValueChanged
        If VolumeSlider1 IsNot Nothing Then
            lblVolumeValue.Text = value.ToString()
            ApplyVolumeToAll()
            ' State is not saved while _restoringUiState is set, so applying saved values does not
            ' write them straight back.
            If Not _restoringUiState Then SaveCurrentUiState()
        End If
    End Sub
    ''' <summary>
    ''' Syncs the label with the slider without applying volume or saving state.
    ''' </summary>
    Private Sub UpdateVolumeLabel()
        If VolumeSlider1 IsNot Nothing Then
            lblVolumeValue.Text = VolumeSlider1.Value.ToString()
        End If
    End Sub

End Class
