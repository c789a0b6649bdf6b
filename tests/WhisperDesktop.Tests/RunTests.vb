Imports System.IO

''' <summary>
''' 変換開始, 中止 and 一括 through Form1 with the whisper-cli stand-in.
''' </summary>
Public Class RunTests

    ''' <summary>
    ''' Fills the CLI and a new model file, the two boxes RunErrorPaths shows must be set before
    ''' 変換開始 starts a run. An empty CLI box only produces a message box.
    ''' </summary>
    Private Shared Function ReadyWindow(dir As String) As Form1
        Dim f = OpenMainWindow()
        Member(Of TextBox)(f, "txtWhisperExe").Text = WhisperCli
        Member(Of TextBox)(f, "txtModel").Text = MakeModel(dir)
        Return f
    End Function

    ''' <summary>
    ''' btnRun's Enabled is the completion signal here. After the click, events are pumped until the
    ''' button is enabled again, or TimeoutException is thrown after 60 s.
    ''' </summary>
    Private Shared Sub RunAndWait(f As Form1, input As String)
        Member(Of TextBox)(f, "txtInput").Text = input
        Member(Of Button)(f, "btnRun").PerformClick()
        PumpUntil(Function() Member(Of Button)(f, "btnRun").Enabled)
    End Sub

    ''' <summary>
    ''' Resampled WAVs named *_16k_mono.wav under AppDataDir\temp; the tests expect this list to be
    ''' empty after a run. Directory.GetFiles throws DirectoryNotFoundException when the temp folder
    ''' is absent, so those asserts also need the folder to exist.
    ''' </summary>
    Private Shared Function TempWaves() As String()
        Return Directory.GetFiles(Path.Combine(AppDataDir, "temp"), "*_16k_mono.wav")
    End Function

    <Fact>
    Public Sub RunWritesTxtBesideInputWithOrWithoutTimestamps()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = ReadyWindow(dir)
                ' bursts:=3 gives 0.5 s of silence, then three 0.5 s tones each followed by 0.5 s
                ' of silence: 3.5 s in all. The test expects one transcript line for each burst.
                Dim input = MakeWav(dir, "talk.wav", bursts:=3)
                RunAndWait(f, input)

                Dim lines = File.ReadAllLines(Path.Combine(dir, "talk.txt"))
                Assert.Equal(3, lines.Length)
                ' Each line must be a [00:00:ss.mmm --> 00:00:ss.mmm] range, two spaces, then
                ' non-blank text. Fixing minutes to 00 holds because the audio is 3.5 s long.
                Assert.All(lines, Sub(l) Assert.Matches("^\[00:00:\d\d\.\d{3} --> 00:00:\d\d\.\d{3}\]  \S", l))
                ' A finished run leaves the bar at 100. Stopping and failing runs are checked
                ' elsewhere to reset it to 0.
                Assert.Equal(100, Member(Of ProgressBar)(f, "pbProgress").Value)
                Assert.Contains("=== Whisper終了 ===", LogText(f))
                Assert.Empty(TempWaves())

                ' The second run writes over talk.txt. The line count stays 3, but the ranges are
                ' removed.
                Member(Of CheckBox)(f, "chkRemoveTimestamps").Checked = True
                RunAndWait(f, input)
                lines = File.ReadAllLines(Path.Combine(dir, "talk.txt"))
                Assert.Equal(3, lines.Length)
                Assert.All(lines, Sub(l) Assert.DoesNotContain("-->", l))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub OptionsOutputFormatsAndVadSettingsReachTheArguments()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = ReadyWindow(dir)
                Dim model = Member(Of TextBox)(f, "txtModel").Text
                Dim vadModel = MakeModel(dir, "ggml-silero-v5.1.2.bin")
                ' Only the threshold and the speech pad are written. The other VAD values in the
                ' expected arguments (250, 100, 0.10) therefore come from defaults, and 0.6
                ' appears as 0.60 because values are formatted with two decimals.
                File.WriteAllText(Path.Combine(AppDataDir, "vad.config"), "vad_threshold=0.6" & vbLf & "vad_speech_pad_ms=50" & vbLf)
                Member(Of ComboBox)(f, "cmbLang").SelectedItem = "ja"
                Member(Of NumericUpDown)(f, "nudThreads").Value = 2
                Member(Of NumericUpDown)(f, "nudProcessors").Value = 2
                Member(Of NumericUpDown)(f, "nudBeam").Value = 3
                Member(Of NumericUpDown)(f, "nudBestOf").Value = 4
                Member(Of CheckBox)(f, "chkTranslate").Checked = True
                Member(Of CheckBox)(f, "chkNoTimestamps").Checked = True
                Member(Of TextBox)(f, "txtVadModel").Text = vadModel
                Member(Of CheckBox)(f, "chkVad").Checked = True
                For Each name In {"chkOutSrt", "chkOutVtt", "chkOutJson"}
                    Member(Of CheckBox)(f, name).Checked = True
                Next
                Dim input = MakeWav(dir, "opts.wav", bursts:=2)
                RunAndWait(f, input)

                Dim baseName = Path.Combine(dir, "opts")
                ' Pins the argument order: threads, processors, model, language, beam, best-of,
                ' -tr, -nt, VAD flags, then -of with the input path minus its extension, then the
                ' format flags. The expected text stops at the opening quote of the last argument.
                Assert.Contains($"Arguments: -t 2 -p 2 -m ""{model}"" -l ja -bs 3 -bo 4 -tr -nt --vad --vad-model ""{vadModel}"" " &
                                "--vad-threshold 0.60 --vad-min-speech-duration-ms 250 --vad-min-silence-duration-ms 100 --vad-speech-pad-ms 50 --vad-samples-overlap 0.10 " &
                                $"-of ""{baseName}"" -osrt -ovtt -oj """, LogText(f))
                For Each ext In {".srt", ".vtt", ".json"}
                    Assert.True(File.Exists(baseName & ext), ext)
                Next
                ' Even with -nt passed, a .txt beside the input is expected, with no timestamp
                ' ranges.
                Assert.All(File.ReadAllLines(baseName & ".txt"), Sub(l) Assert.DoesNotContain("-->", l))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub BatchRunsEachListedFileOnce()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = ReadyWindow(dir)
                Dim a = MakeWav(dir, "a.wav", bursts:=1)
                Dim b = MakeWav(dir, "b.wav", bursts:=2)
                Dim batch As New FormBatchInput(f)
                batch.Show()
                ' Dropping a, missing.wav and a leaves only a: the file that does not exist is
                ' skipped and the repeat is ignored. AddFiles(b, a) then appends b and ignores a
                ' again, giving {a, b}.
                CallPrivate(batch, "Form_DragDrop", batch, Drop(a, Path.Combine(dir, "missing.wav"), a))
                ' CObj makes the String() array a single Object argument. Otherwise ParamArray
                ' would take the array itself as args and pass b and a as two arguments.
                CallPrivate(batch, "AddFiles", CObj(New String() {b, a}))
                Dim list = Member(Of ListBox)(batch, "lstFiles")
                Assert.Equal({a, b}, list.Items.Cast(Of String)())
                list.SelectedIndex = 0
                ' Removing index 0 drops a, and re-adding it appends it at the end: {b, a}. This
                ' is the order the batch processes, which is why a is logged as 2/2 below.
                Member(Of ToolStripMenuItem)(batch, "mnuDelete").PerformClick()
                CallPrivate(batch, "AddFiles", CObj(New String() {a}))
                Assert.Equal({b, a}, list.Items.Cast(Of String)())

                Member(Of Button)(batch, "btnRegister").PerformClick()
                ' Registering hides the dialog and hands the list to Form1, which runs it without
                ' further clicks.
                Assert.False(batch.Visible)
                PumpUntil(Function() LogText(f).Contains("[BATCH] 一括処理が完了しました。"))
                ' a.wav has one burst and b.wav has two, so the expected line counts are 1 and 2.
                Assert.Single(File.ReadAllLines(Path.Combine(dir, "a.txt")))
                Assert.Equal(2, File.ReadAllLines(Path.Combine(dir, "b.txt")).Length)
                Assert.Contains("[BATCH] 2/2 件目を処理します: " & a, LogText(f))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub StopKillsTheRunKeepsTheTxtAndDropsTheRestOfTheBatch()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = ReadyWindow(dir)
                ' 0.5 s of lead-in plus 30 × (1 s tone + 1 s gap) is 60.5 s of audio, long enough
                ' to stop part-way through.
                Dim longWav = MakeWav(dir, "long.wav", bursts:=30, burstSec:=1, gapSec:=1)
                Dim nextWav = MakeWav(dir, "next.wav", bursts:=1)
                f.StartBatch(New List(Of String) From {longWav, nextWav})
                Dim txt = Path.Combine(dir, "long.txt")
                ' Stopping only after long.txt has content makes sure some lines exist to be kept
                ' when the run is killed.
                PumpUntil(Function() File.Exists(txt) AndAlso New FileInfo(txt).Length > 0)

                Member(Of Button)(f, "btnStop").PerformClick()
                PumpUntil(Function() Member(Of Button)(f, "btnRun").Enabled)
                ' One more DoEvents so that log lines posted around the re-enabling of btnRun are
                ' in txtLog before it is read.
                Application.DoEvents()
                Dim log = LogText(f)
                Assert.Contains("[BATCH] 中断要求。残りのファイルは処理しません。", log)
                Assert.Contains(">>> ユーザーにより処理が中止されました。", log)
                Dim kept = File.ReadAllLines(txt).Length
                ' 1 to 29 of the 30 possible lines shows the file was kept but the run did not
                ' finish.
                Assert.InRange(kept, 1, 29)
                Assert.Equal(0, Member(Of ProgressBar)(f, "pbProgress").Value)
                ' next.txt never appearing shows the stop also cancelled the rest of the batch.
                Assert.False(File.Exists(Path.Combine(dir, "next.txt")))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub StartDetectsTheDecoderLimitOfTheCli()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                ' The folder may not exist at this point, because OpenMainWindow deletes it and
                ' this test opens with keepSettings. WriteAllLines does not create directories.
                Directory.CreateDirectory(AppDataDir)
                ' CLI, model and an empty input. Detecting the limit from the saved CLI at start
                ' is what the pump below waits for.
                File.WriteAllLines(Path.Combine(AppDataDir, "WhisperCPP EasyTranscriber.config"), {WhisperCli, MakeModel(dir), ""})
                Dim f = OpenMainWindow(keepSettings:=True)
                Dim beam = Member(Of NumericUpDown)(f, "nudBeam")
                PumpUntil(Function() beam.Maximum = 8D)
                Assert.Equal(8D, Member(Of NumericUpDown)(f, "nudBestOf").Maximum)
                ' The beam tooltip is expected to show the detected range as 1～8.
                Assert.Contains("1～8", Member(Of ToolTip)(f, "tt").GetToolTip(beam))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub RunErrorPaths()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = OpenMainWindow()
                Member(Of TextBox)(f, "txtModel").Text = MakeModel(dir)
                Member(Of TextBox)(f, "txtInput").Text = MakeWav(dir, "err.wav", bursts:=1)
                Using boxes As New Dialogs()
                    Member(Of Button)(f, "btnRun").PerformClick()
                    ' Dialogs records "caption: text". The caption is empty here, so the one entry
                    ' begins with ": ".
                    Assert.Equal({": whisper-cli.exe を指定してください。"}, boxes.Seen)
                End Using
                Assert.DoesNotContain("=== Whisper開始 ===", LogText(f))

                ' Before the limit is detected, a beam above the CLI's maximum makes it fail.
                Member(Of TextBox)(f, "txtWhisperExe").Text = WhisperCli
                ' Set straight into the box, bypassing the dialog, with the beam above the CLI's
                ' limit of 8. The CLI is expected to exit with code 1 and the bar to return to 0.
                Member(Of NumericUpDown)(f, "nudBeam").Value = 16
                RunAndWait(f, Member(Of TextBox)(f, "txtInput").Text)
                Assert.Contains("[ERR] whisper-cli がエラー終了しました (ExitCode=1)", LogText(f))
                Assert.Equal(0, Member(Of ProgressBar)(f, "pbProgress").Value)

                ' An input that cannot be decoded gives the conversion error.
                Dim bad = Path.Combine(dir, "text.mp3")
                ' A file with an .mp3 name but text content, which the conversion to WAV must
                ' reject.
                File.WriteAllText(bad, "not audio")
                Using boxes As New Dialogs()
                    Member(Of TextBox)(f, "txtInput").Text = bad
                    Member(Of Button)(f, "btnRun").PerformClick()
                    Assert.Single(boxes.Seen)
                    ' Exactly one box and no run: the failure is reported during conversion,
                    ' before the CLI starts.
                    Assert.StartsWith("変換エラー: WAV への変換に失敗しました。", boxes.Seen(0))

                    ' In a batch, such a file is skipped and the next one runs.
                    Member(Of NumericUpDown)(f, "nudBeam").Value = 5
                    f.StartBatch(New List(Of String) From {bad, MakeWav(dir, "next.wav", bursts:=1)})
                    PumpUntil(Function() LogText(f).Contains("[BATCH] 一括処理が完了しました。"))
                    ' The batch's bad file raises a second conversion box, for 2 in total, and the
                    ' batch still reaches next.wav.
                    Assert.Equal(2, boxes.Seen.Count)
                    Assert.Single(File.ReadAllLines(Path.Combine(dir, "next.txt")))
                End Using
                ' The resampled WAVs are expected to be cleaned up after the failed conversions
                ' too.
                Assert.Empty(TempWaves())
                f.Close()
            End Sub)
    End Sub

    ''' <summary>
    ''' FileDrop data holding the given paths, with Copy as both the allowed and the current effect,
    ''' and key state and position at 0. SettingsTests uses it as well.
    ''' </summary>
    Friend Shared Function Drop(ParamArray files() As String) As DragEventArgs
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
    End Function

End Class
