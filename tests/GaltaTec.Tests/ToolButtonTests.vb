''' <summary>
''' Drives the main form's tool buttons through AppFixture and checks their effects on private
''' fields, the saved data file, sound buttons and secondary forms. Each test builds its own bank
''' with NewBankWith and MakeWave, triggers buttons by PerformClick or a simulated mouse click, and
''' reads private state with App.Field. WithDialog opens a dialog with its first lambda and hands
''' the dialog to the second to edit and close. Because the form is shared across the collection,
''' the settings test puts its values back in a Finally block, and the play tests end with StopAll.
''' </summary>
<Collection("app")>
Public Class ToolButtonTests
    Private ReadOnly App As AppFixture

    Public Sub New(app As AppFixture)
        Me.App = app
    End Sub

    ''' <summary>
    ''' Short accessor so lambdas can reach the shared form as F.
    ''' </summary>
    Private Function F() As GaltaTec.Form1
        Return App.Form
    End Function

    <Fact>
    Public Sub GlobalSettingsButtonAppliesAndSavesEachSetting()
        Dim bank = App.NewBankWith("尺寸", App.MakeWave("s1", 1))
        ' Filled inside the Finally dialog, so the scale the reopened dialog loaded can be
        ' asserted after the restore.
        Dim reopenedScale = 0
        Try
            App.WithDialog(Sub() F.Button9.PerformClick(),
                           Sub(d)
                               Dim dlg = DirectCast(d, GaltaTec.DeviceSettingsForm)
                               ' Each control maps to one check below: CheckBox1 to TopMost,
                               ' CheckBox2 to _spectrumEnabled, cmbMidiCenter index 2 to note 72,
                               ' cmbMidiOutput index 0 to no MIDI output, and TrackBar1 value 3 to
                               ' the button size and the saved scale.
                               dlg.CheckBox1.Checked = True
                               dlg.CheckBox2.Checked = False
                               dlg.cmbMidiCenter.SelectedIndex = 2
                               dlg.cmbMidiOutput.SelectedIndex = 0
                               dlg.TrackBar1.Value = 3
                               ' Settings are applied and saved when the dialog closes, which is
                               ' why every assertion follows the close.
                               dlg.Close()
                           End Sub)
            Assert.True(App.UI(Function() F.TopMost))
            Assert.False(App.Field(Of Boolean)("_spectrumEnabled"))
            Assert.Equal(72, App.Field(Of Integer)("_midiCenterNote"))
            Assert.Null(App.Field(Of Object)("_midiOut"))
            ' Settings are written to the same data file that BankManager uses for banks.
            Dim xml = File.ReadAllText(GaltaTec.BankManager.GetDataFilePath())
            Assert.Contains("<MidiCenterNote>72</MidiCenterNote>", xml)
            ' A sound button at scale 3 measures 195 by 108.
            Assert.Equal(New Size(195, 108), App.UI(Function() App.ButtonOf(bank.Items(0)).Size))
            Assert.Contains("<SoundButtonScale>3</SoundButtonScale>", xml)
        Finally
            ' Runs even when an assertion fails, reopening the dialog to put scale 1, TopMost off,
            ' spectrum on, centre index 1 and output index 1 back on the shared form.
            App.WithDialog(Sub() F.Button9.PerformClick(),
                           Sub(d)
                               Dim dlg = DirectCast(d, GaltaTec.DeviceSettingsForm)
                               ' Read before being overwritten, so it shows the scale loaded from
                               ' the saved file.
                               reopenedScale = dlg.TrackBar1.Value
                               dlg.TrackBar1.Value = 1
                               dlg.CheckBox1.Checked = False
                               dlg.CheckBox2.Checked = True
                               dlg.cmbMidiCenter.SelectedIndex = 1
                               dlg.cmbMidiOutput.SelectedIndex = 1
                               dlg.Close()
                           End Sub)
        End Try
        ' Output index 1 creates a MIDI output object again.
        Assert.NotNull(App.Field(Of Object)("_midiOut"))
        Assert.Equal(3, reopenedScale)
    End Sub

    <Fact>
    Public Sub SearchButtonFindsLocatesAndPlays()
        ' The keyword "找我" is a prefix of this sound's name, so exactly one row should match.
        Dim bank = App.NewBankWith("搜索合集", App.MakeWave("找我的歌", 3))
        App.UI(Sub() F.Button2.PerformClick())
        App.UI(Sub() F.Button16.PerformClick())
        ' Button16 opens a non-modal Search form, and Single fails if none or more than one is
        ' open.
        Dim search = App.UI(Function() Application.OpenForms.OfType(Of GaltaTec.Search)().Single())
        AppFixture.OnUi(search, Sub() search.txtKeyword.Text = "找我")
        ' Results can appear after a delay, so the test waits up to 3 s for exactly one row.
        Assert.True(AppFixture.WaitFor(Function() AppFixture.OnUi(search, Function() search.dgvResult.Rows.Count = 1), 3000))
        AppFixture.OnUi(search, Sub() search.txtKeyword.Focus())
        ' OnCellClick is protected, so it is invoked by reflection to raise CellClick for column
        ' 2, row 0 without real mouse input.
        Dim onCell = GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        AppFixture.OnUi(search, Sub() onCell.Invoke(search.dgvResult, {New DataGridViewCellEventArgs(2, 0)}))
        ' A single click switches to the sound's bank and selects its button.
        Assert.Same(bank, App.Field(Of GaltaTec.SoundBank)("_currentBank"))
        Assert.Same(App.ButtonOf(bank.Items(0)), App.Field(Of Button)("_kbSelectedBtn"))
        Dim onDouble = GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' A double click plays the sound, leaving exactly one player for that item.
        AppFixture.OnUi(search, Sub() onDouble.Invoke(search.dgvResult, {New DataGridViewCellEventArgs(2, 0)}))
        Assert.Same(bank.Items(0), App.Players().Single().Item)
        AppFixture.OnUi(search, Sub() search.Close())
        App.StopAll()
    End Sub

    <Fact>
    Public Sub ColourResetButtonClearsPlayedMarks()
        Dim bank = App.NewBankWith("颜色", App.MakeWave("k1", 2), App.MakeWave("k2", 2))
        ' Playing item 1 marks it as played, and StopAll ends the playback before the check.
        App.MouseClick(App.ButtonOf(bank.Items(1)))
        App.StopAll()
        Assert.True(bank.Items(1).HasPlayed)
        ' Button17 resets the played marks of the current bank and reports this in Label5.
        App.UI(Sub() F.Button17.PerformClick())
        Assert.False(bank.Items(1).HasPlayed)
        Assert.Equal("已恢复当前合集所有按钮颜色", App.UI(Function() F.Label5.Text))
    End Sub

    <Fact>
    Public Sub TimelineButtonOpensLyricSyncWithTheCurrentSound()
        Dim bank = App.NewBankWith("时间轨", App.MakeWave("lyric-song", 3))
        ' Playing the sound makes it current, so the timeline dialog opens with it as the audio
        ' source.
        App.MouseClick(App.ButtonOf(bank.Items(0)))
        App.StopAll()
        App.WithDialog(Sub() F.Button8.PerformClick(),
                       Sub(d)
                           Assert.IsType(Of GaltaTec.LyricSyncForm)(d)
                           Assert.Contains("lyric-song", DirectCast(d, GaltaTec.LyricSyncForm).lblAudioSource.Text)
                           d.Close()
                       End Sub)
    End Sub
End Class
