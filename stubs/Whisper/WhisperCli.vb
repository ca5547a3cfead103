' Stand-in for whisper-cli (whisper.cpp's speech recognition), a host program that no served
' package provides. It takes the arguments LyricSyncForm passes (-m model -f wave -l lang -osrt
' -pc -of base) and writes base.srt with one cue for each stretch of sound it finds in the wave
' file. It recognises no words: each cue is labelled "語音片段 N" (Traditional script, so the
' program's OpenCC step has something to convert).
Imports System.IO
Imports System.Text
Imports NAudio.Wave

Public Module WhisperCli
    Private Const WindowMs As Integer = 20
    Private Const GapMs As Integer = 300
    Private Const MinCueMs As Integer = 200

    Public Function Main(args As String()) As Integer
        Dim model = ArgValue(args, "-m"), wave = ArgValue(args, "-f"), outBase = ArgValue(args, "-of")
        If wave Is Nothing OrElse outBase Is Nothing OrElse Not args.Contains("-osrt") Then
            Console.Error.WriteLine("usage: whisper-cli -m model -f wave.wav -osrt -of outbase")
            Return 2
        End If
        If model Is Nothing OrElse Not File.Exists(model) Then
            Console.Error.WriteLine("error: failed to load model '" & model & "'")
            Return 3
        End If
        Dim cues = FindSound(wave)
        Dim srt As New StringBuilder()
        For i = 0 To cues.Count - 1
            srt.AppendLine((i + 1).ToString())
            srt.AppendLine(Stamp(cues(i).Item1) & " --> " & Stamp(cues(i).Item2))
            srt.AppendLine("語音片段 " & (i + 1))
            srt.AppendLine()
        Next
        File.WriteAllText(outBase & ".srt", srt.ToString(), New UTF8Encoding(False))
        Console.WriteLine("output_srt: saved output to '" & outBase & ".srt'")
        Return 0
    End Function

    Private Function ArgValue(args As String(), name As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
    End Function

    ''' <summary>(start ms, end ms) of each stretch whose 20 ms RMS is above a tenth of the loudest,
    ''' stretches closer than 300 ms joined, ones shorter than 200 ms dropped.</summary>
    Private Function FindSound(wave As String) As List(Of Tuple(Of Integer, Integer))
        Dim rms As New List(Of Double)
        Using reader As New WaveFileReader(wave)
            Dim sp = reader.ToSampleProvider()
            Dim n = sp.WaveFormat.SampleRate * sp.WaveFormat.Channels * WindowMs \ 1000
            Dim buf(n - 1) As Single
            Do
                Dim read = sp.Read(buf, 0, n)
                If read <= 0 Then Exit Do
                Dim sum As Double = 0
                For i = 0 To read - 1
                    sum += buf(i) * buf(i)
                Next
                rms.Add(Math.Sqrt(sum / read))
            Loop
        End Using
        Dim cues As New List(Of Tuple(Of Integer, Integer))
        If rms.Count = 0 Then Return cues
        Dim threshold = Math.Max(0.001, rms.Max() / 10)
        Dim start = -1
        For w = 0 To rms.Count
            Dim loud = w < rms.Count AndAlso rms(w) >= threshold
            If loud AndAlso start < 0 Then start = w
            If Not loud AndAlso start >= 0 Then
                Dim s = start * WindowMs, e = w * WindowMs
                If cues.Count > 0 AndAlso s - cues.Last().Item2 < GapMs Then
                    s = cues.Last().Item1
                    cues.RemoveAt(cues.Count - 1)
                End If
                cues.Add(Tuple.Create(s, e))
                start = -1
            End If
        Next
        Return cues.Where(Function(c) c.Item2 - c.Item1 >= MinCueMs).ToList()
    End Function

    Private Function Stamp(ms As Integer) As String
        Return TimeSpan.FromMilliseconds(ms).ToString("hh\:mm\:ss\,fff")
    End Function
End Module
