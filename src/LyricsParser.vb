' Turns LRC-style lyric text into a flat list of timed lines. ParseLines walks each input line,
' removes every bracketed token that TryParseTime accepts as a timestamp, and emits one LyricsLine
' per timestamp carrying the leftover text. Lines without a timestamp get a time of -1. The list
' keeps input order and is not sorted by time.
Imports System.Text

''' <summary>
''' One parsed entry. A TimeMs of -1 marks an untimed line, and RawText keeps the trimmed source
''' line, or the untrimmed one for blank lines.
''' </summary>
Public Class LyricsLine
    Public TimeMs As Integer
    Public Text As String
    Public RawText As String

    Public Sub New(timeMs As Integer, text As String, Optional rawText As String = Nothing)
        Me.TimeMs = timeMs
        Me.Text = text
        Me.RawText = If(rawText, text)
    End Sub
End Class

Public Module LyricsParser

    Public Function ParseLines(text As String) As List(Of LyricsLine)
        Dim result As New List(Of LyricsLine)
        If String.IsNullOrEmpty(text) Then Return result

        ' Dropping CR turns CRLF endings into LF before splitting. A trailing newline yields a
        ' final empty element and so one blank entry.
        Dim lines = text.Replace(vbCr, "").Split({vbLf}, StringSplitOptions.None)

        For li As Integer = 0 To lines.Length - 1
            Dim original = lines(li)
            Dim trimmed = original.Trim()
            ' Blank lines are kept as untimed entries with empty text, so stanza spacing survives.
            If trimmed.Length = 0 Then
                result.Add(New LyricsLine(-1, "", original))
                Continue For
            End If

            Dim times As New List(Of Integer)
            Dim body As New StringBuilder()
            Dim i As Integer = 0

            While i < trimmed.Length
                ' A bracket is consumed only if a closing bracket follows and its content parses
                ' as a time. Otherwise the bracket stays in the text, so "[ar:Name]" remains in
                ' Text and "a[00:01.00]b" yields "ab".
                If trimmed(i) = "["c Then
                    Dim close = trimmed.IndexOf("]"c, i)
                    If close > i Then
                        Dim content = trimmed.Substring(i + 1, close - i - 1)
                        Dim ms As Integer = -1
                        If TryParseTime(content, ms) Then
                            times.Add(ms)
                            i = close + 1
                            Continue While
                        End If
                    End If
                End If
                body.Append(trimmed(i))
                i += 1
            End While

            Dim text2 = body.ToString().Trim()
            If times.Count = 0 AndAlso text2.Length = 0 Then
                Continue For
            End If

            If times.Count = 0 Then
                result.Add(New LyricsLine(-1, text2, trimmed))
            Else
                ' Several stamps can share one lyric: "[00:10.00][01:20.00]Chorus" yields entries
                ' at 10000 and 80000 with the same Text and RawText.
                For Each t In times
                    result.Add(New LyricsLine(t, text2, trimmed))
                Next
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Accepts mm:ss, mm:ss.f/ff/fff and mm:ss:f/ff/fff. The fraction is scaled to milliseconds, so
    ''' "01:02.5" gives 62500 and "00:01.05" gives 1050. Minutes are limited only by the Integer range
    ''' of the result, and seconds must be 0..59.
    ''' </summary>
    Friend Function TryParseTime(token As String, ByRef ms As Integer) As Boolean
        ms = -1
        Dim parts = token.Split({":"c})
        If parts.Length < 2 OrElse parts.Length > 3 Then Return False

        Dim mm As Integer, ss As Integer
        If Not Integer.TryParse(parts(0), mm) Then Return False

        Dim secParts = parts(1).Split({"."c})
        If secParts.Length > 2 Then Return False
        If Not Integer.TryParse(secParts(0), ss) Then Return False

        Dim frac As Integer = 0
        If secParts.Length = 2 Then
            If Not Integer.TryParse(secParts(1), frac) Then Return False
            Dim fracScale As Integer = 1
            Select Case secParts(1).Length
                Case 1 : fracScale = 100
                Case 2 : fracScale = 10
                Case 3 : fracScale = 1
                Case Else : Return False
            End Select
            frac = frac * fracScale
            ' A colon fraction after a dot fraction, as in "01:02.5:3", is rejected.
            If parts.Length = 3 Then Return False
        ElseIf parts.Length = 3 Then
            ' "01:02:50" takes this path and gives 62500, the same as "01:02.50".
            If Not Integer.TryParse(parts(2), frac) Then Return False
            Select Case parts(2).Length
                Case 3
                Case 1 : frac = frac * 100
                Case 2 : frac = frac * 10
                Case Else : Return False
            End Select
        End If

        If mm < 0 OrElse ss < 0 OrElse ss > 59 Then Return False

        ' Long arithmetic keeps large minute counts from overflowing before the Integer range
        ' check.
        Dim total As Long = (CLng(mm) * 60 + ss) * 1000 + frac
        If total > Integer.MaxValue Then Return False
        ms = CInt(total)
        Return True

    End Function

End Module
