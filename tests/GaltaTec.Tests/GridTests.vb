Imports System.Reflection

''' <summary>
''' Tests Form1's sound-button grid: dragging in sort mode, box selection, keyboard movement,
''' marking of missing files, and wheel scrolling. Button10 switches sort mode on and off, and each
''' test that enters it clicks it again in Finally so the shared form is left out of sort mode.
''' Mouse input is made by calling Control's protected OnMouse* methods through reflection, and keys
''' go through Form1's ProcessCmdKey. Each test builds its own bank of fresh wave files with
''' NewBankWith.
''' </summary>
<Collection("app")>
Public Class GridTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    ''' <summary>
    ''' Raises the protected handler directly with the left button and one click, without real
    ''' input.
    ''' </summary>
    Private Shared Sub Mouse(c As Control, name As String, x As Integer, y As Integer)
        GetType(Control).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>Drags the button by a number of pixels with the left mouse button.</summary>
    Private Sub DragBy(btn As Button, dx As Integer, dy As Integer)
        App.UI(Sub()
                   ' Both the screen cursor and the event coordinates are moved, so the drag is
                   ' seen whichever of the two the form reads.
                   Cursor.Position = btn.PointToScreen(New Point(10, 10))
                   Mouse(btn, "OnMouseDown", 10, 10)
                   Cursor.Position = btn.PointToScreen(New Point(10 + dx, 10 + dy))
                   Mouse(btn, "OnMouseMove", 10 + dx, 10 + dy)
                   Mouse(btn, "OnMouseUp", 10 + dx, 10 + dy)
               End Sub)
    End Sub

    ''' <summary>
    ''' Sends the key through Form1's ProcessCmdKey with an empty Message. True means the form
    ''' handled the key.
    ''' </summary>
    Private Function Key(k As Keys) As Boolean
        Dim msg As New Message()
        Return CBool(App.Ask("ProcessCmdKey", msg, k))
    End Function

    <Fact>
    Public Sub SortModeDragMovesAButtonToAnotherCellAndResetRestoresTheGrid()
        ' New items fill the grid from (0,0) along the row: d1 takes (0,0) and d2 takes (1,0).
        Dim bank = App.NewBankWith("排序", App.MakeWave("d1", 1), App.MakeWave("d2", 1))
        Dim a = bank.Items(0)
        Assert.Equal(New Point(0, 0), New Point(a.GridX, a.GridY))
        App.UI(Sub() F.Button10.PerformClick())
        Try
            Dim btn = App.ButtonOf(a)
            ' Two cells down, three to the right.
            DragBy(btn, 3 * 160, 2 * 94)
            ' The drag of 480 by 188 pixels moves d1 from (0,0) to (3,2), which gives a cell pitch
            ' of 160 by 94.
            Assert.Equal(New Point(3, 2), New Point(a.GridX, a.GridY))
            ' Dropped on an occupied cell, the two buttons change places.
            DragBy(App.ButtonOf(bank.Items(1)), 2 * 160, 2 * 94)
            ' d2, dragged from (1,0) by two cells each way, lands on (3,2) where d1 sits, and d1
            ' takes d2's old cell (1,0).
            Assert.Equal({New Point(1, 0), New Point(3, 2)}, bank.Items.Select(Function(i) New Point(i.GridX, i.GridY)).ToArray())
            ' Clicks in sort mode do not play.
            App.MouseClick(btn)
            ' No player was started, so the click in sort mode played nothing.
            Assert.Empty(App.Players())
        Finally
            App.UI(Sub() F.Button10.PerformClick())
        End Try
        ' Reset puts the items back in order: d1 at (0,0) and d2 at (1,0).
        App.UI(Sub() F.重置按钮位置ToolStripMenuItem.PerformClick())
        Assert.Equal(New Point(0, 0), New Point(a.GridX, a.GridY))
        Assert.Equal(New Point(1, 0), New Point(bank.Items(1).GridX, bank.Items(1).GridY))
    End Sub

    <Fact>
    Public Sub SortModeBoxSelectsSeveralButtonsAndDragsThemTogether()
        Dim bank = App.NewBankWith("多选", App.MakeWave("m1", 0.2), App.MakeWave("m2", 0.2), App.MakeWave("m3", 0.2))
        Dim a = bank.Items(0), b = bank.Items(1)
        App.UI(Sub() F.Button10.PerformClick())
        Try
            ' A box from the canvas corner over the first two cells selects their items.
            App.UI(Sub()
                       ' The box from (2,2) to (300,60) reaches into column 1 but stops short of
                       ' column 2, which starts at 320. It therefore covers m1 and m2 and leaves
                       ' out m3.
                       Mouse(F.ButtonCanvas, "OnMouseDown", 2, 2)
                       Mouse(F.ButtonCanvas, "OnMouseMove", 300, 60)
                       Mouse(F.ButtonCanvas, "OnMouseUp", 300, 60)
                   End Sub)
            Dim selected = App.Field(Of HashSet(Of GaltaTec.SoundItem))("_selectedSoundItems")
            Assert.True(App.UI(Function() selected.SetEquals({a, b})))
            ' Dragging one selected button two rows down moves both: (0,0) goes to (0,2) and (1,0)
            ' goes to (1,2), while m3 stays at (2,0).
            DragBy(App.ButtonOf(a), 0, 2 * 94)
            Assert.Equal({New Point(0, 2), New Point(1, 2), New Point(2, 0)}, bank.Items.Select(Function(i) New Point(i.GridX, i.GridY)).ToArray())
        Finally
            App.UI(Sub() F.Button10.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub ArrowKeysMoveTheSelectionAndSpacePlaysIt()
        Dim bank = App.NewBankWith("键盘", App.MakeWave("k1", 3), App.MakeWave("k2", 3), App.MakeWave("k3", 3))
        ' With nothing selected, the first Right selects k1. The next two Rights step to k2 and
        ' k3, and Left returns to k2.
        Assert.True(Key(Keys.Right))
        Assert.Same(App.ButtonOf(bank.Items(0)), App.Field(Of Button)("_kbSelectedBtn"))
        Key(Keys.Right)
        Key(Keys.Right)
        Key(Keys.Left)
        Assert.Same(App.ButtonOf(bank.Items(1)), App.Field(Of Button)("_kbSelectedBtn"))
        Assert.True(Key(Keys.Space))
        ' Space starts exactly one player, the one for the selected k2.
        Assert.Same(bank.Items(1), App.Players().Single().Item)
        App.StopAll()
        ' Down keeps the column: from k2 at (1,0) it goes to k3 at (1,1), not to k1 at (0,1).
        App.UI(Sub()
                   ' The new layout puts k1 at (0,1), k2 at (1,0) and k3 at (1,1).
                   bank.Items(0).GridY = 1
                   bank.Items(2).GridX = 1 : bank.Items(2).GridY = 1
               End Sub)
        ' Refreshing the buttons makes them follow the changed grid fields before the keys are
        ' sent.
        App.Ask("RefreshSoundButtons")
        Key(Keys.Right)
        Key(Keys.Down)
        Assert.Same(App.ButtonOf(bank.Items(2)), App.Field(Of Button)("_kbSelectedBtn"))
    End Sub

    <Fact>
    Public Sub MissingAudioFileIsMarkedByTheTimer()
        ' The wave is deleted after the bank is made, so the item remains but its file is gone.
        Dim path = App.MakeWave("gone", 1)
        Dim bank = App.NewBankWith("丢失", path)
        File.Delete(path)
        ' Waits up to 8 seconds for the form's timer to flag the item. A click after that starts
        ' no player and only sets the status label.
        Assert.True(AppFixture.WaitFor(Function() bank.Items(0).HasAudioFileError, 8000))
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        Assert.Empty(App.Players())
        Assert.Equal("无法播放，音频文件不存在", App.UI(Function() F.Label5.Text))
    End Sub

    <Fact>
    Public Sub MouseWheelScrollsAGridTallerThanThePanel()
        ' Sixty very short waves give more rows than the panel can show, so the vertical scroll
        ' bar appears.
        Dim files = Enumerable.Range(1, 60).Select(Function(i) App.MakeWave("w" & i, 0.05)).ToArray()
        App.NewBankWith("滚动", files)
        Dim scroll = App.Field(Of VScrollBar)("_vScroll")
        Assert.True(App.UI(Function() scroll.Visible))
        ' A delta of -120 is one wheel notch toward the user. It scrolls down, and the canvas
        ' moves up so that its Top equals minus the scroll value.
        App.UI(Sub() App.Ask("ButtonArea_MouseWheel", F.ButtonCanvas, New MouseEventArgs(MouseButtons.None, 0, 5, 5, -120)))
        Assert.True(App.UI(Function() scroll.Value > 0 AndAlso F.ButtonCanvas.Top = -scroll.Value))
    End Sub
End Class
