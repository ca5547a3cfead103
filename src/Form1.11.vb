' Nests a button subclass in the form that never takes focus, by click or by Tab, and paints
' double-buffered.
Partial Class Form1
    Inherits System.Windows.Forms.Form

    ' 私有嵌套类（SoundButtonControl）保留在此
    Private Class SoundButtonControl
        Inherits Button

        Public Sub New()
            ' Clearing Selectable keeps focus on the previously focused control when this button
            ' is clicked.
            Me.SetStyle(ControlStyles.Selectable, False)
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Me.DoubleBuffered = True
            Me.TabStop = False ' 禁止 Tab 键聚焦
        End Sub
    End Class

End Class
