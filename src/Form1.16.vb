' Signs in to the online music service and loads the list of pages, then the collections on the
' selected page and the tracks of one collection. It turns those tracks into a sound bank and
' sends the bank's button layout back to the server. After login, `_onlinePages` is filled and
' `ComboBox2` is shown. A selection in `ComboBox2` fills `ListBox1` with collections,
' `LoadOnlineTracksAsync` builds `_onlineBank` from one of them, and `SaveOnlineTrackOrderAsync`
' writes the grid positions of `_currentBank`. The shared counter `_onlineRequestVersion` and the
' `_onlineLoggedIn`/`_onlineMode` flags are checked again after each await, so replies that arrive
' after a newer selection or a logout are dropped.
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.IO
Imports System.Security.Cryptography
Imports NAudio.Dmo
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports M2Mqtt
Imports M2Mqtt.Messages
Imports System.Media
Imports NAudio.Midi
Imports NAudio.Utils
Imports System.Web

Partial Public Class Form1
    Inherits Form

    Private Async Function PerformLoginAsync() As Task
        ' Both fields must be non-blank before any network call; the username is trimmed but the
        ' password is sent exactly as typed.
        If String.IsNullOrWhiteSpace(TextBox1.Text) OrElse String.IsNullOrWhiteSpace(TextBox2.Text) Then
            Label5.Text = "请输入用户名和密码"
            Return
        End If
        ' The login button stays disabled during the awaits so a second login cannot start, and
        ' `Finally` re-enables it on success, wrong credentials and exceptions alike.
        Button12.Enabled = False
        Try
            Dim username As String = TextBox1.Text.Trim()
            Dim success = Await _onlineApi.LoginAsync(username, TextBox2.Text)
            If success Then
                _onlineLoggedIn = True
                _onlineMode = True
                _onlineUsername = username
                ' If fetching pages throws after a successful login, the `Catch` resets both
                ' flags, so a half-finished login never leaves online mode switched on.
                _onlinePages = Await _onlineApi.GetPagesAsync()

                PopulateComboBox2ForLoggedIn()
                TextBox1.Visible = False
                TextBox2.Visible = False
                Button12.Visible = False
                ComboBox2.Visible = True
                UpdateBankButtons()

                ' Clearing the list removes collections left over from a previous session before
                ' the first page loads.
                ListBox1.Items.Clear()
                If _onlinePages.Count > 0 Then
                    ' Selecting the first page is what lets `ComboBox2_SelectedIndexChanged` load
                    ' that page's collections.
                    ComboBox2.SelectedIndex = 0
                    Label5.Text = "在线音乐登录成功"
                Else
                    Label5.Text = "登录成功，但没有在线页面"
                End If

                ' The MQTT link is dropped and its retry count reset before reconnecting, so the
                ' new session starts on a fresh connection with the full retry allowance.
                DisconnectMqtt()
                ResetMqttRetryCount()
                Await ConnectMqttServerAsync()
            Else
                Label5.Text = "用户名或密码错误"
            End If
        Catch ex As Exception
            _onlineLoggedIn = False
            _onlineMode = False
            Label5.Text = "在线登录失败：" & ex.Message
        Finally
            Button12.Enabled = True
        End Try
    End Function

    Private Async Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' One-shot flag: code that changes the selection itself can set it to skip exactly one
        ' event, and it is cleared here.
        If _suppressNextComboBox2Change Then
            _suppressNextComboBox2Change = False
            Exit Sub
        End If
        If Not _onlineLoggedIn Then Exit Sub
        ' 处理退出登录项
        If If(ComboBox2.SelectedIndex >= 0, ComboBox2.Text, "") = COMBOBOX_LOGOUT_TEXT Then
            PerformLogout()
            Exit Sub
        End If
        If ComboBox2.SelectedIndex < 0 Then Exit Sub

        _onlineMode = True
        UpdateBankButtons()
        ' Each selection bumps the version, and results are applied only if no newer selection
        ' happened during the await. For example, picking page A (version 5) and then page B
        ' (version 6) makes A's reply see 5 <> 6 and be dropped.
        Dim requestVersion As Integer = _onlineRequestVersion + 1
        _onlineRequestVersion = requestVersion

        Dim pageName As String = SelectedOnlinePageName()
        If String.IsNullOrWhiteSpace(pageName) Then Exit Sub

        Try
            Dim collections = Await _onlineApi.GetCollectionsAsync(pageName)
            If requestVersion <> _onlineRequestVersion OrElse Not _onlineLoggedIn Then Exit Sub
            _onlineCollections = collections

            ListBox1.Items.Clear()
            For Each col In _onlineCollections
                Dim trackCount As Integer = 0
                If col.ContainsKey("track_count") Then
                    ' A missing or unparsable `track_count` leaves 0, which shows no suffix; a
                    ' count of 12 shows as "Name(12)".
                    Integer.TryParse(Convert.ToString(col("track_count")), trackCount)
                End If
                Dim suffix As String = If(trackCount > 0, "(" & trackCount & ")", "")
                ListBox1.Items.Add(Convert.ToString(col("name")) & suffix)
            Next

            ' The list was just cleared, so this picks the first collection whenever the page has
            ' any.
            If ListBox1.SelectedIndex < 0 AndAlso ListBox1.Items.Count > 0 Then
                ListBox1.SelectedIndex = 0
            End If
            Label5.Text = "已加载在线页面：" & ComboBox2.Text
        Catch ex As Exception
            ' Errors from superseded requests are not shown, so they cannot overwrite the status
            ' of a newer request.
            If requestVersion = _onlineRequestVersion Then
                Label5.Text = "加载在线合集失败：" & ex.Message
            End If
        End Try
    End Sub

    Private Async Function LoadOnlineTracksAsync(index As Integer) As Task
        If Not _onlineLoggedIn OrElse Not _onlineMode OrElse index < 0 OrElse index >= _onlineCollections.Count Then Exit Function
        ' The version is read, not incremented, so a page change made while the tracks are loading
        ' makes this load abort.
        Dim requestVersion As Integer = _onlineRequestVersion
        Dim pageName As String = SelectedOnlinePageName()
        If String.IsNullOrWhiteSpace(pageName) Then Exit Function
        ' The collection name is taken before the await, so `index` refers to `_onlineCollections`
        ' as it stood when the call began.
        Dim collectionName As String = Convert.ToString(_onlineCollections(index)("name"))
        Try
            Dim tracks = Await _onlineApi.GetTracksAsync(pageName, collectionName)
            If requestVersion <> _onlineRequestVersion OrElse Not _onlineLoggedIn OrElse Not _onlineMode Then Exit Function

            Dim newBank As New SoundBank(Convert.ToString(_onlineCollections(index)("name")))
            Dim fileIndex As Integer = 0
            For Each t In tracks
                Dim item As New SoundItem(Convert.ToString(t("title")), "", 0, "")
                item.RemoteUrl = Convert.ToString(t("audio_url"))
                If t.ContainsKey("key") Then item.RemoteKey = Convert.ToString(t("key"))
                item.RemotePageName = pageName
                item.RemoteCollectionName = collectionName
                item.Hotkey = Convert.ToString(OnlineValue(t, "hotkey", ""))
                item.HasPlayed = Convert.ToBoolean(OnlineValue(t, "has_played", False))
                ' Values are clamped rather than rejected: start stays in 0..1, and end stays
                ' between start and 1, so start 0.3 with end 0.2 gives end 0.3. A non-numeric
                ' value makes `Convert` throw, which fails the whole collection through the
                ' `Catch`.
                item.StartFrac = Math.Max(0.0, Math.Min(1.0, Convert.ToDouble(OnlineValue(t, "start_frac", 0.0))))
                item.EndFrac = Math.Max(item.StartFrac, Math.Min(1.0, Convert.ToDouble(OnlineValue(t, "end_frac", 1.0))))
                item.SingleLoop = Convert.ToBoolean(OnlineValue(t, "single_loop", False))
                ' The other clamps are pitch -12..12 semitones, speed 0.1..3.0, MIDI channel
                ' 1..16, note -1..127 (-1 is the default), and velocity 1..127.
                item.PitchSemitones = Math.Max(-12, Math.Min(12, Convert.ToInt32(OnlineValue(t, "pitch_semitones", 0))))
                item.SpeedRatio = Math.Max(0.1, Math.Min(3.0, Convert.ToDouble(OnlineValue(t, "speed_ratio", 1.0))))
                item.MidiChannel = Math.Max(1, Math.Min(16, Convert.ToInt32(OnlineValue(t, "midi_channel", 1))))
                item.MidiNote = Math.Max(-1, Math.Min(127, Convert.ToInt32(OnlineValue(t, "midi_note", -1))))
                item.MidiVelocity = Math.Max(1, Math.Min(127, Convert.ToInt32(OnlineValue(t, "midi_velocity", 127))))
                item.MidiReceiveEnabled = Convert.ToBoolean(OnlineValue(t, "midi_receive_enabled", True))
                item.MidiSendEnabled = Convert.ToBoolean(OnlineValue(t, "midi_send_enabled", True))
                item.MtcEnabled = Convert.ToBoolean(OnlineValue(t, "mtc_enabled", False))
                ' The server position is used only when both coordinates are present and non-null.
                ' Otherwise tracks fill a six-column grid in arrival order, so the eighth track
                ' (`fileIndex` 7) lands at column 1, row 1.
                If t.ContainsKey("grid_x") AndAlso t.ContainsKey("grid_y") AndAlso t("grid_x") IsNot Nothing AndAlso t("grid_y") IsNot Nothing Then
                    item.GridX = Convert.ToInt32(t("grid_x"))
                    item.GridY = Convert.ToInt32(t("grid_y"))
                Else
                    item.GridX = fileIndex Mod 6
                    item.GridY = fileIndex \ 6
                End If
                Dim lyricsKey As String
                Dim durVal As Double
                ' The invariant culture makes "3.5" parse the same on any system locale; a
                ' non-positive or unparsable duration leaves the item's existing value.
                If t.ContainsKey("duration") AndAlso t("duration") IsNot Nothing AndAlso
                   Double.TryParse(Convert.ToString(t("duration")), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, durVal) AndAlso durVal > 0 Then
                    item.Duration = durVal
                End If
                Dim fileSize As Long
                If t.ContainsKey("size") AndAlso t("size") IsNot Nothing AndAlso
                   Long.TryParse(Convert.ToString(t("size")), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, fileSize) AndAlso fileSize > 0 Then
                    item.FileSize = fileSize
                End If

                ' 先获取歌词文件名，再赋值给 LyricsRemoteKey
                lyricsKey = ""
                If t.ContainsKey("lyrics_file") AndAlso t("lyrics_file") IsNot Nothing Then
                    lyricsKey = Convert.ToString(t("lyrics_file"))
                End If
                ' A blank lyrics file name is not assigned, so `LyricsRemoteKey` keeps its prior
                ' value.
                If Not String.IsNullOrWhiteSpace(lyricsKey) Then item.LyricsRemoteKey = lyricsKey
                If t.ContainsKey("lyrics_url") AndAlso t("lyrics_url") IsNot Nothing Then item.LyricsRemoteUrl = Convert.ToString(t("lyrics_url"))

                newBank.Items.Add(item)
                fileIndex += 1
            Next
            ' The bank is swapped in only after every track is built, so an exception partway
            ' through keeps the previous bank on screen.
            _onlineBank = newBank
            _currentBank = _onlineBank
            _onlineMode = True
            RefreshSoundButtons()
            Label5.Text = "已加载在线歌曲：" & newBank.Name
        Catch ex As Exception
            Label5.Text = "加载在线歌曲失败：" & ex.Message
        End Try
    End Function


    Private Async Function SaveOnlineTrackOrderAsync() As Task
        If _currentBank Is Nothing Then Return
        Dim pageName = SelectedOnlinePageName()
        Dim collectionName = SelectedOnlineCollectionName()
        If String.IsNullOrWhiteSpace(pageName) OrElse String.IsNullOrWhiteSpace(collectionName) Then Return

        ' 收集每个文件的位置信息：(file, grid_x, grid_y, lyrics_file)
        Dim items = _currentBank.Items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.RemoteKey)) _
                    .Select(Function(item) New Dictionary(Of String, Object) From {
                        {"file", item.RemoteKey},
                        {"grid_x", item.GridX},
                        {"grid_y", item.GridY},
                        {"lyrics_file", item.LyricsRemoteKey}
                    }).ToList()

        Try
            Label5.Text = "正在保存按钮排序到服务器..."
            ' `Refresh` paints the status text immediately, before the await.
            Label5.Refresh()
            Await _onlineApi.ReorderTracksAsync(pageName, collectionName, items)
            ' The dirty flag is cleared only after the server accepts the order, so a failed save
            ' leaves it set.
            _onlineTrackOrderDirty = False
            Label5.Text = "按钮排序已保存"
        Catch ex As Exception
            Label5.Text = "保存按钮排序失败：" & ex.Message
        End Try
    End Function

End Class
