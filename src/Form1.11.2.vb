' Connects the form to an MQTT broker and handles ListBox1, where choosing a row switches sound
' banks and dropping folders creates new banks from their audio files. OpenMqttConnection connects
' with the client id, then subscribes to one topic. The list handlers first let the online-mode
' handlers claim the event, and use the local banks of _currentPage only when those decline.
' Dropped folders become SoundBank objects on that page, and the pages are saved through
' BankManager. A nested Button subclass draws with double buffering and never takes keyboard
' focus.
Imports System.Runtime.InteropServices.ComTypes
Imports NAudio.Midi
Imports NAudio.Wave
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web.Script.Serialization
Imports uPLibrary.Networking.M2Mqtt

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '******************************************************************************
    '*  ENUMS AND STRUCTURES
    '******************************************************************************

#Region "Enums and Structures"


#End Region


    '******************************************************************************
    '*  FIELDS AND CONSTANTS
    '******************************************************************************

#Region "Fields and Constants"


    '--- Constants

    '--- Variables

    '--- Controls


#End Region


    '******************************************************************************
    '*  MQTT CONNECTION
    '******************************************************************************

#Region "MQTT Connection"

    Private Function OpenMqttConnection() As Boolean
        Try
            ' M2Mqtt's Connect returns the broker's CONNACK code, and any nonzero code counts as a
            ' failed connection. Any exception thrown while connecting or subscribing is caught,
            ' and the function returns False.
            If _mqttClient.Connect(MqttClientId) <> 0 Then
                Return False
            End If
            ' Subscribe pairs the topic and QoS arrays by index, so both hold one element: the
            ' single topic at QoS 0.
            Dim topicArray As String() = {MQTT_SUBSCRIBE_TOPIC}
            Dim qosArray As Byte() = {0}
            _mqttClient.Subscribe(topicArray, qosArray)
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns True when FindPlayerForItem finds a player object for the item.
    ''' </summary>
    Private Function HasPlayerForItem(item As SoundItem) As Boolean
        Return FindPlayerForItem(item) IsNot Nothing
    End Function


    Private Class SoundButtonControl
        Inherits Button

        ''' <summary>
        ''' Clicking the button does not take focus from other controls, because Selectable is off
        ''' and TabStop is False. Painting is double buffered in WM_PAINT to reduce flicker.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.Selectable, False)
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Me.DoubleBuffered = True
            Me.TabStop = False
        End Sub

    End Class

    '******************************************************************************
    '*  ListBox1 EVENT HANDLERS (Sound, Folder & MQTT playlist)
    '******************************************************************************

#Region "ListBox1 Event Handlers (Sound, Folder & MQTT playlist)"

    ' 2. 选中事件：确保下接口始终同步
    Private Async Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged

        Dim selectedIndex As Integer = ListBox1.SelectedIndex

        If selectedIndex >= 0 Then
            ' When the selected row is also the hovered row, the marquee overlay gets the selected
            ' colour: green in online mode, blue-grey otherwise.
            If _listMarqueeOverlay IsNot Nothing AndAlso _listMarqueeOverlay.Visible AndAlso selectedIndex = _listHoverIndex Then
                _listMarqueeOverlay.SetSelected(True, If(_onlineMode, Color.FromArgb(40, 95, 60), Color.FromArgb(55, 85, 95)))
            End If
            ListBox1.Invalidate() ' 强制刷新绘制逻辑

            ' The online handler gets the first chance; if it reports the selection handled, the
            ' local bank is not switched.
            If Await HandleOnlineListSelectionAsync(selectedIndex) Then
                Return
            End If

            Dim list = GetPageBanks(_currentPage)
            ' An index past the page's bank count is ignored rather than raising an error.
            If selectedIndex < list.Count Then
                SwitchToBank(list(selectedIndex))
            End If
        End If

    End Sub

    Private Async Sub ListBox1_DragDrop(sender As Object, e As DragEventArgs)

        ' TryCast yields Nothing when the drag data holds no file paths.
        Dim droppedFolderArray As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If droppedFolderArray Is Nothing Then
            Exit Sub
        End If

        ' Only paths that exist as directories are kept, so dropped files are ignored.
        Dim droppedFolderList As List(Of String) = droppedFolderArray.Where(AddressOf Directory.Exists).ToList()
        If droppedFolderList.Count = 0 Then
            Exit Sub
        End If

        If Await HandleOnlineFoldersDropAsync(droppedFolderList) Then
            Return
        End If

        Dim newBankList As New List(Of SoundBank)
        Dim currentList = GetPageBanks(_currentPage)
        For Each folder In droppedFolderList
            ' Trailing separators are trimmed so GetFileName returns the folder name. For example,
            ' "C:\Sounds\Drums\" becomes "Drums" rather than "".
            Dim newBank As New SoundBank(Path.GetFileName(folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)))

            ' Subfolders are searched too. Extensions are lower-cased before lookup, so ".WAV" is
            ' checked as ".wav".
            For Each soundFile In Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
                If _audioExtensions.Contains(Path.GetExtension(soundFile).ToLowerInvariant()) Then
                    Dim item As New SoundItem(Path.GetFileNameWithoutExtension(soundFile), soundFile, GetAudioDuration(soundFile), "")
                    ' Grid coordinates are set to -1 rather than to a cell position.
                    item.GridX = -1
                    item.GridY = -1
                    newBank.Items.Add(item)
                End If
            Next

            ' The bank is added even if the folder contained no audio files.
            currentList.Add(newBank)
            newBankList.Add(newBank)
        Next

        If newBankList.Count <> 0 Then
            RefreshBankList()
            UpdateBankButtons()
            ' The bank from the last dropped folder becomes the active one, and then every page is
            ' saved.
            SwitchToBank(newBankList(newBankList.Count - 1))
            BankManager.SavePages(_pages)
        End If

    End Sub

#End Region


End Class
