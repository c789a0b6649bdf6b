' Stand-in for whisper-cli.exe, whisper.cpp's command-line transcriber (a host program that is not
' rebuilt here). It takes the arguments Form1 passes, checks its model and its 16 kHz mono WAV,
' reports the audio length and "max = 8" the way Form1 reads them, and prints one timestamped
' segment per stretch of sound found in the audio. No recognition is done.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports NAudio.Wave

Module Program

    Private Const MAX_DECODERS As Integer = 8
    Private Const FRAME_MS As Integer = 10

    Function Main(args As String()) As Integer
        Console.OutputEncoding = New UTF8Encoding(False)
        Dim opt As New Dictionary(Of String, String)
        Dim wavPath As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            Dim a As String = args(i)
            If a.StartsWith("-") Then
                ' Flags without a value; every other option takes the next argument.
                If a = "-tr" OrElse a = "-nt" OrElse a = "--vad" OrElse a = "-osrt" OrElse a = "-ovtt" OrElse a = "-oj" Then
                    opt(a) = ""
                ElseIf i + 1 < args.Length Then
                    i += 1
                    opt(a) = args(i)
                Else
                    Return Fail("error: missing value for " & a)
                End If
            Else
                wavPath = a
            End If
            i += 1
        End While

        ' The model and VAD model files are only checked to exist and never read, so files of
        ' random bytes pass. whisper-cli loads both and fails on a file that is not a ggml model.
        If Not opt.ContainsKey("-m") OrElse Not File.Exists(opt("-m")) Then Return Fail("error: failed to load model '" & OptionOr(opt, "-m", "") & "'")
        If opt.ContainsKey("--vad") AndAlso Not File.Exists(OptionOr(opt, "--vad-model", "")) Then Return Fail("error: failed to load VAD model '" & OptionOr(opt, "--vad-model", "") & "'")
        Dim beams As Integer = CInt(OptionOr(opt, "-bs", "5"))
        Dim bestOf As Integer = CInt(OptionOr(opt, "-bo", "5"))
        If Math.Max(beams, bestOf) > MAX_DECODERS Then Return Fail($"whisper_full_with_state: too many decoders requested ({Math.Max(beams, bestOf)}), max = {MAX_DECODERS}")
        If wavPath Is Nothing OrElse Not File.Exists(wavPath) Then Return Fail("error: input file not found '" & wavPath & "'")

        Dim samples As Short()
        Try
            Using reader As New WaveFileReader(wavPath)
                Dim f = reader.WaveFormat
                If f.Encoding <> WaveFormatEncoding.Pcm OrElse f.SampleRate <> 16000 OrElse f.Channels <> 1 OrElse f.BitsPerSample <> 16 Then
                    Return Fail($"error: WAV must be 16 kHz 16-bit mono PCM, got {f}")
                End If
                Dim bytes(CInt(reader.Length) - 1) As Byte
                Dim n As Integer = reader.Read(bytes, 0, bytes.Length)
                ReDim samples(n \ 2 - 1)
                Buffer.BlockCopy(bytes, 0, samples, 0, n - n Mod 2)
            End Using
        Catch ex As Exception
            Return Fail("error: failed to read WAV file '" & wavPath & "': " & ex.Message)
        End Try

        Dim seconds As Double = samples.Length / 16000.0
        Dim translate As Boolean = opt.ContainsKey("-tr")
        Dim noTimestamps As Boolean = opt.ContainsKey("-nt")
        Console.Error.WriteLine(String.Format(CultureInfo.InvariantCulture,
            "main: processing '{0}' ({1} samples, {2:0.0} sec), {3} threads, {4} processors, {5} beams + best of {6}, lang = {7}, task = {8}, timestamps = {9} ...",
            wavPath, samples.Length, seconds, OptionOr(opt, "-t", "4"), OptionOr(opt, "-p", "1"), beams, bestOf, OptionOr(opt, "-l", "en"),
            If(translate, "translate", "transcribe"), If(noTimestamps, 0, 1)))

        ' Without --vad a fixed level, 100 ms of speech and 300 ms of silence split the segments.
        Dim useVad As Boolean = opt.ContainsKey("--vad")
        Dim threshold As Double = If(useVad, Num(OptionOr(opt, "--vad-threshold", "0.5")), 0.5)
        Dim minSpeechMs As Integer = If(useVad, CInt(OptionOr(opt, "--vad-min-speech-duration-ms", "250")), 100)
        Dim minSilenceMs As Integer = If(useVad, CInt(OptionOr(opt, "--vad-min-silence-duration-ms", "100")), 300)
        Dim padMs As Integer = If(useVad, CInt(OptionOr(opt, "--vad-speech-pad-ms", "30")), 0)

        Dim segments As New List(Of Tuple(Of Integer, Integer))
        Dim clock = Stopwatch.StartNew()
        ' Here --vad-threshold, a speech probability for whisper-cli's Silero model, only scales
        ' an RMS level. 0.5 counts frames louder than 2% of full scale (about 655 of 32768) as
        ' sound.
        For Each seg In FindSegments(samples, threshold * 0.04, minSpeechMs, minSilenceMs, padMs)
            ' The run is paced to about a tenth of the audio's length, so a long file can be stopped.
            Dim wait As Integer = seg.Item2 \ 10 - CInt(clock.ElapsedMilliseconds)
            If wait > 0 Then Threading.Thread.Sleep(wait)
            segments.Add(seg)
            Dim text As String = SegmentText(segments.Count)
            Console.WriteLine(If(noTimestamps, text, $"[{Stamp(seg.Item1, ".")} --> {Stamp(seg.Item2, ".")}]  {text}"))
            Console.Out.Flush()
        Next
        Dim rest As Integer = CInt(seconds * 100) - CInt(clock.ElapsedMilliseconds)
        If rest > 0 Then Threading.Thread.Sleep(rest)

        Dim baseName As String = OptionOr(opt, "-of", Path.Combine(Path.GetDirectoryName(Path.GetFullPath(wavPath)), Path.GetFileNameWithoutExtension(wavPath)))
        If opt.ContainsKey("-osrt") Then WriteSubtitles(baseName & ".srt", segments, False)
        If opt.ContainsKey("-ovtt") Then WriteSubtitles(baseName & ".vtt", segments, True)
        If opt.ContainsKey("-oj") Then WriteJson(baseName & ".json", segments)
        Return 0
    End Function

    ''' <summary>
    ''' Stretches of 10 ms frames whose RMS level (0..1) is above the threshold, joined across gaps
    ''' shorter than minSilenceMs, kept when at least minSpeechMs long, widened by padMs.
    ''' </summary>
    Private Iterator Function FindSegments(samples As Short(), level As Double, minSpeechMs As Integer, minSilenceMs As Integer, padMs As Integer) As IEnumerable(Of Tuple(Of Integer, Integer))
        Dim frameLen As Integer = 16000 * FRAME_MS \ 1000
        Dim totalMs As Integer = CInt(samples.Length * 1000L \ 16000)
        Dim startMs As Integer = -1
        Dim lastLoudMs As Integer = -1
        For f As Integer = 0 To samples.Length \ frameLen
            Dim frameMs As Integer = f * FRAME_MS
            Dim loud As Boolean = False
            If (f + 1) * frameLen <= samples.Length Then
                Dim sum As Double = 0
                For k As Integer = f * frameLen To (f + 1) * frameLen - 1
                    sum += CDbl(samples(k)) * samples(k)
                Next
                loud = Math.Sqrt(sum / frameLen) / 32768.0 > level
            End If
            If loud Then
                If startMs < 0 Then startMs = frameMs
                lastLoudMs = frameMs + FRAME_MS
            ElseIf startMs >= 0 AndAlso (frameMs - lastLoudMs >= minSilenceMs OrElse (f + 1) * frameLen > samples.Length) Then
                If lastLoudMs - startMs >= minSpeechMs Then
                    Yield Tuple.Create(Math.Max(0, startMs - padMs), Math.Min(totalMs, lastLoudMs + padMs))
                End If
                startMs = -1
            End If
        Next
    End Function

    Private Function SegmentText(n As Integer) As String
        Return $"(stand-in segment {n}: no recognition)"
    End Function

    Private Sub WriteSubtitles(path As String, segments As List(Of Tuple(Of Integer, Integer)), vtt As Boolean)
        Dim sb As New StringBuilder()
        If vtt Then sb.Append("WEBVTT" & vbLf & vbLf)
        For n As Integer = 1 To segments.Count
            If Not vtt Then sb.Append(n & vbLf)
            Dim sep As String = If(vtt, ".", ",")
            sb.Append($"{Stamp(segments(n - 1).Item1, sep)} --> {Stamp(segments(n - 1).Item2, sep)}" & vbLf & SegmentText(n) & vbLf & vbLf)
        Next
        File.WriteAllText(path, sb.ToString(), New UTF8Encoding(False))
    End Sub

    Private Sub WriteJson(path As String, segments As List(Of Tuple(Of Integer, Integer)))
        Dim items As New List(Of String)
        For n As Integer = 1 To segments.Count
            Dim s = segments(n - 1)
            items.Add($"    {{""timestamps"": {{""from"": ""{Stamp(s.Item1, ",")}"", ""to"": ""{Stamp(s.Item2, ",")}""}}, ""offsets"": {{""from"": {s.Item1}, ""to"": {s.Item2}}}, ""text"": ""{SegmentText(n)}""}}")
        Next
        File.WriteAllText(path, "{" & vbLf & "  ""transcription"": [" & vbLf & String.Join("," & vbLf, items) & vbLf & "  ]" & vbLf & "}" & vbLf, New UTF8Encoding(False))
    End Sub

    Private Function Stamp(ms As Integer, sep As String) As String
        Dim t = TimeSpan.FromMilliseconds(ms)
        Return $"{CInt(Math.Floor(t.TotalHours)):00}:{t.Minutes:00}:{t.Seconds:00}{sep}{t.Milliseconds:000}"
    End Function

    Private Function OptionOr(opt As Dictionary(Of String, String), key As String, fallback As String) As String
        Return If(opt.ContainsKey(key), opt(key), fallback)
    End Function

    Private Function Num(s As String) As Double
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Private Function Fail(message As String) As Integer
        Console.Error.WriteLine(message)
        Return 1
    End Function

End Module
