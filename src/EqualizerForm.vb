''' <summary>
''' Edits 32 equalizer band gains in the range -12 to +12 dB, which are loaded from BankManager on
''' Load and written back once on closing. Slider controls are built in code, and each one reports
''' to HandleBandGain. HandleBandGain updates the band's gain, moves neighbouring bands by a share
''' of the change (how many depends on TrackBar1), and forwards the new values to the optional live
''' equalizer. The _linking flag makes the handler ignore slider events raised while the code itself
''' sets slider values. The bypass checkbox dims and disables the sliders but keeps their gains.
''' </summary>
Public Class EqualizerForm
    ' 外部注入的实时均衡器实例(可选).
    Private ReadOnly _liveEq As EqualizerSampleProvider

    ''' <summary>
    ''' Gain in dB per band, indexed 0 to 31 to match EqualizerSampleProvider.BandFreqs;
    ''' BuildSliders reallocates the three control arrays at the same size.
    ''' </summary>
    Private _gains As Single() = New Single(31) {}
    Private _sliders As EqSlider() = New EqSlider(31) {}
    Private _labels As Label() = New Label(31) {}
    Private _valueLabels As Label() = New Label(31) {}
    ''' <summary>
    ''' Makes sure only the first FormClosing writes the settings.
    ''' </summary>
    Private _saved As Boolean = False
    ' 防止联动重入(联动设值会触发 ValueChanged).
    Private _linking As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ' 带实时均衡器的构造函数(运行时使用).
    Public Sub New(liveEq As EqualizerSampleProvider)
        Me.New()
        _liveEq = liveEq
    End Sub

    Private Sub EqualizerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 样式初始化(按主窗体按钮模式)
        For Each btn As Button In New Button() {btnReset}
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = Color.FromArgb(&H3C, &H3C, &H3C)
            btn.ForeColor = Color.White
        Next

        ' 加载保存值
        Dim p = BankManager.GetEqSettings()
        ' Saved gains are used only when there are exactly 32 of them; otherwise every band starts
        ' at 0 dB.
        If p.Gains IsNot Nothing AndAlso p.Gains.Length = _gains.Length Then
            Array.Copy(p.Gains, _gains, _gains.Length)
        Else
            Array.Clear(_gains, 0, _gains.Length)
        End If
        chkBypass.Checked = p.Bypassed
        ' The saved width is clamped into the trackbar's range, because setting TrackBar.Value
        ' outside Minimum..Maximum throws.
        TrackBar1.Value = Math.Max(TrackBar1.Minimum, Math.Min(TrackBar1.Maximum, p.WaveWidth))
        Label4.Text = TrackBar1.Value.ToString()

        ' The gains must be loaded before the sliders are built, since the value labels are
        ' created from _gains. The bypass visuals come last so that the new sliders are disabled
        ' when bypass is on.
        BuildSliders()
        ApplyGainsToSliders()
        UpdateBypassVisual()
    End Sub

    Private Sub BuildSliders()
        pnlSliders.Controls.Clear()
        Dim cnt As Integer = 32

        ReDim _sliders(cnt - 1)
        ReDim _labels(cnt - 1)
        ReDim _valueLabels(cnt - 1)

        ' Band i sits at x = 8 + i * 37.3, so band 31 lands at 1164.3, which rounds to 1164. Value
        ' labels are CInt(37.3) = 37 px wide.
        Dim spacingPx As Double = 37.3
        Dim leftMargin As Double = 8
        Dim sliderW As Integer = 38                 ' 滑杆自身宽度保持不变
        Dim labelW As Integer = CInt(spacingPx)     ' valLbl 宽度跟随间距

        For i As Integer = 0 To cnt - 1
            Dim x As Double = leftMargin + i * spacingPx

            ' 数值标签 (+x.x dB)
            Dim valLbl As New Label() With {
                .Location = New Point(CInt(x + 2), 12),
                .Size = New Size(labelW, 18),
                .Text = FormatDb(_gains(i)),
                .ForeColor = Color.FromArgb(&H78, &HE6, &HFF),
                .Font = New Font("微软雅黑", 8.2F),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            _valueLabels(i) = valLbl
            pnlSliders.Controls.Add(valLbl)

            Dim s As New EqSlider() With {
                .Location = New Point(CInt(x), 26),
                .Size = New Size(sliderW, 260),
                .Tag = i
            }
            ' The local copy gives each handler a fixed band index instead of the loop variable.
            Dim band As Integer = i
            AddHandler s.ValueChanged, Sub(v) HandleBandGain(band, v)
            _sliders(i) = s
            pnlSliders.Controls.Add(s)

            ' 频率标签
            Dim freqLbl As New Label() With {
                .Location = New Point(CInt(x), 290),
                .Size = New Size(CInt(spacingPx + 5), 18),
                .Text = FormatFreq(EqualizerSampleProvider.BandFreqs(i)),
                .ForeColor = Color.FromArgb(&HDC, &HDC, &HDC),
                .Font = New Font("微软雅黑", 8.5F),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            _labels(i) = freqLbl
            pnlSliders.Controls.Add(freqLbl)
        Next
    End Sub

    Private Function FormatDb(g As Single) As String
        ' Magnitudes under 0.05 print as plain "0.0". Other values get an explicit sign: 3.4
        ' prints "+3.4" and -1 prints "-1.0".
        If Math.Abs(g) < 0.05F Then Return "0.0"
        Return g.ToString("+0.0;-0.0;0.0")
    End Function

    Private Function FormatFreq(f As Single) As String
        ' For example, 16000 prints "16k", 2000 prints "2k", 125 prints "125" and 31.5 prints
        ' "31.5".
        If f >= 1000 Then Return (f / 1000).ToString("0.#") & "k"
        Return f.ToString("0.#")
    End Function

    Private Sub ApplyGainsToSliders()
        ' Raising _linking makes HandleBandGain ignore the ValueChanged events caused by these
        ' assignments, and Finally clears it even on error. Under the 10-per-dB mapping, -12 dB
        ' maps to 0, 0 dB to 120 and +12 dB to 240.
        _linking = True
        Try
            For i As Integer = 0 To _sliders.Length - 1
                ' 映射 [-12, +12] dB -> [0, 240] (10px/dB)
                _sliders(i).Value = CInt((_gains(i) + 12.0F) * 10.0F)
                _valueLabels(i).Text = FormatDb(_gains(i))
            Next
        Finally
            _linking = False
        End Try
    End Sub

    ' 单一的增益变更处理函数.
    ' 功能: 实时更新目标频段的增益标签, 并联动邻带(可配置宽度), 所有修改经 SetBandGain 送入实时均衡器.
    Private Sub HandleBandGain(b As Integer, value As Integer)
        ' 防止重入(联动设置增益时会再次触发事件).
        If _linking Then Return
        ' The previous gain is kept so that the change (delta) can be spread to the neighbours.
        Dim oldGain As Single = _gains(b)
        ' This inverts the slider mapping, so a slider value of 150 gives 150 / 10 - 12 = 3.0 dB.
        _gains(b) = value / 10.0F - 12.0F
        _valueLabels(b).Text = FormatDb(_gains(b))

        ' TrackBar1.Value is how many bands on each side follow the moved band; 0 turns linking
        ' off.
        If TrackBar1.Value > 0 Then
            Dim delta As Single = _gains(b) - oldGain
            ' Without the flag, each SetLinkedBand slider write would re-enter this handler and
            ' cascade.
            _linking = True
            Try
                For i As Integer = 1 To TrackBar1.Value
                    Dim ratio As Double = i / (TrackBar1.Value + 1)
                    ' The falloff is quadratic. With a width of 3, the factors are 0.5625, 0.25
                    ' and 0.0625, so a +4 dB move adds 2.25, 1.0 and 0.25 dB to the bands 1, 2 and
                    ' 3 away.
                    Dim factor As Single = CSng((1.0 - ratio) * (1.0 - ratio))

                    ' This depends only on delta, so a negligible change exits on the first pass
                    ' and no neighbour moves.
                    If Math.Abs(delta) < 0.01F Then Exit For
                    ' Neighbours outside 0..31 are skipped. The delta is added to each neighbour's
                    ' own gain, so their existing shape is kept.
                    If b - i >= 0 Then SetLinkedBand(b - i, _gains(b - i) + delta * factor)
                    If b + i <= _gains.Length - 1 Then SetLinkedBand(b + i, _gains(b + i) + delta * factor)
                Next
            Finally
                _linking = False
            End Try
        End If

        ' The live equalizer gets the moved band and the same neighbour range the linking loop
        ' covers, and the bypass state is resent each time.
        If _liveEq IsNot Nothing Then
            _liveEq.IsBypassed = chkBypass.Checked
            _liveEq.SetBandGain(b, _gains(b))
            If TrackBar1.Value > 0 Then
                For i As Integer = 1 To TrackBar1.Value
                    If b - i >= 0 Then _liveEq.SetBandGain(b - i, _gains(b - i))
                    If b + i <= _gains.Length - 1 Then _liveEq.SetBandGain(b + i, _gains(b + i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clamping keeps the gain within ±12 dB and the slider value within 0..240. The label is
    ''' rewritten only when its text actually changes.
    ''' </summary>
    Private Sub SetLinkedBand(band As Integer, g As Single)
        If g > 12.0F Then g = 12.0F
        If g < -12.0F Then g = -12.0F
        _gains(band) = g
        _sliders(band).Value = CInt((g + 12.0F) * 10.0F)
        Dim newText = FormatDb(g)
        If _valueLabels(band).Text <> newText Then _valueLabels(band).Text = newText
    End Sub

    Private Sub TrackBar1_ValueChanged(sender As Object, e As EventArgs) Handles TrackBar1.ValueChanged
        Label4.Text = TrackBar1.Value.ToString()
    End Sub

    ' 旁路切换: 整体关闭均衡器(直通), 同时调暗 UI, 保留增益数值.
    Private Sub ChkBypass_CheckedChanged(sender As Object, e As EventArgs) Handles chkBypass.CheckedChanged
        ' This also runs during Load, when chkBypass.Checked is assigned before BuildSliders.
        UpdateBypassVisual()
        If _liveEq IsNot Nothing Then _liveEq.IsBypassed = chkBypass.Checked
    End Sub

    ' 根据旁路状态更新 UI.
    Private Sub UpdateBypassVisual()
        ' 旁路按钮深红色
        chkBypass.BackColor = If(chkBypass.Checked, Color.FromArgb(&H8C, &H0, &H0), Color.FromArgb(&H3C, &H3C, &H3C))

        ' Before BuildSliders the array exists but its entries are Nothing, which is why each
        ' slider is also checked individually.
        If _sliders Is Nothing Then
            Return
        End If

        For Each sl In _sliders
            If sl IsNot Nothing Then
                sl.Bypassed = chkBypass.Checked
                sl.Enabled = Not chkBypass.Checked
            End If
        Next
    End Sub

    Private Sub BtnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        ' Reset goes through ApplyGainsToSliders under _linking, so no linking or per-band
        ' SetBandGain happens. The live equalizer is zeroed with ResetAll instead, and its bypass
        ' state is reapplied.
        Array.Clear(_gains, 0, _gains.Length)
        ApplyGainsToSliders()
        If _liveEq IsNot Nothing Then
            _liveEq.ResetAll()
            _liveEq.IsBypassed = chkBypass.Checked
        End If
    End Sub

    Private Sub EqualizerForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' The gains, bypass state and link width are saved together.
        If Not _saved Then
            _saved = True
            BankManager.SetEqSettings(_gains, chkBypass.Checked, TrackBar1.Value)
        End If
    End Sub

    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        ' The Integer is converted implicitly to the label's string, the same text the
        ' ValueChanged handler sets.
        Label4.Text = TrackBar1.Value
    End Sub
End Class
