''' <summary>
''' Plain data holders: a text row with its source position and start time, and a text segment with
''' start and end times, all in milliseconds.
''' </summary>
Public Class LyricSyncRow
    Public Property SourceIndex As Integer
    Public Property Text As String
    Public Property StartMs As Integer
End Class

Public Class WhisperSegment
    Public Property StartMs As Integer
    Public Property EndMs As Integer
    Public Property Text As String
End Class
