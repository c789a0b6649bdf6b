Imports System.IO

''' <summary>
''' The プリセット menu, the VAD box and settings dialog, and dropping files on Form1.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Calls the private DropDownOpening handler so the menu rebuilds its list from the preset
    ''' folder. The first four drop-down items are skipped, leaving only the entries built for
    ''' presets.
    ''' </summary>
    Private Shared Function PresetItems(f As Form1) As List(Of ToolStripItem)
        Dim root = DirectCast(f.MainMenuStrip.Items(0), ToolStripMenuItem)
        CallPrivate(f, "Preset_DropDownOpening", root, EventArgs.Empty)
        Return root.DropDownItems.Cast(Of ToolStripItem)().Skip(4).ToList()
    End Function

    <Fact>
    Public Sub PresetSaveLoadAndOverwriteRestoreSettingsAndVadConfig()
        RunOnUi(
            Sub()
                Dim f = OpenMainWindow()
                Dim vadConfig = Path.Combine(AppDataDir, "vad.config")
                Dim presetDir = Path.Combine(AppDataDir, "preset")
                Dim overwrite = Member(Of ToolStripMenuItem)(f, "mnuPresetOverwrite")
                ' OpenMainWindow has just deleted the settings folder, so one disabled placeholder
                ' item is expected and overwrite is unavailable.
                Dim empty = PresetItems(f).Single()
                Assert.Equal("(プリセットなし)", empty.Text)
                Assert.False(empty.Enabled)
                Assert.False(overwrite.Enabled)

                Member(Of ComboBox)(f, "cmbLang").SelectedItem = "en"
                Member(Of NumericUpDown)(f, "nudThreads").Value = 3
                Member(Of CheckBox)(f, "chkOutVtt").Checked = True
                File.WriteAllText(vadConfig, "vad_threshold=0.70" & vbLf)
                ' The save dialog receives fast.preset inside the preset folder, and the menu item
                ' is expected to show the name without its extension.
                Using saveAs As New Dialogs(fileToPick:=Path.Combine(presetDir, "fast.preset"))
                    Member(Of ToolStripMenuItem)(f, "mnuPresetSave").PerformClick()
                End Using
                Assert.True(overwrite.Enabled)

                Member(Of ComboBox)(f, "cmbLang").SelectedItem = "ja"
                Member(Of NumericUpDown)(f, "nudThreads").Value = 1
                Member(Of CheckBox)(f, "chkOutVtt").Checked = False
                ' Both the settings and vad.config change after saving, so loading the preset must
                ' restore both.
                File.WriteAllText(vadConfig, "vad_threshold=0.30" & vbLf)
                PresetItems(f).Single(Function(i) i.Text = "fast").PerformClick()
                Assert.Equal("en", Member(Of ComboBox)(f, "cmbLang").SelectedItem)
                Assert.Equal(3D, Member(Of NumericUpDown)(f, "nudThreads").Value)
                Assert.True(Member(Of CheckBox)(f, "chkOutVtt").Checked)
                ' The preset carries the vad.config content, and loading it writes that content
                ' back over the file.
                Assert.Equal({"vad_threshold=0.70"}, File.ReadAllLines(vadConfig))
                Assert.True(overwrite.Enabled)
                ' Overwrite names the preset that was last saved or loaded.
                Assert.Equal("現在の設定で上書き保存 (fast)", overwrite.Text)

                Member(Of NumericUpDown)(f, "nudThreads").Value = 4
                overwrite.PerformClick()
                ' Line index 4 of a preset holds the thread count. Indexes 0 to 2 are paths and
                ' index 3 is the language, as plain.preset below relies on.
                Assert.Equal("4", File.ReadAllLines(Path.Combine(presetDir, "fast.preset"))(4))

                ' A preset without the ---VADCONFIG--- line empties vad.config.
                File.WriteAllLines(Path.Combine(presetDir, "plain.preset"), {"", "", "", "ja"})
                PresetItems(f).Single(Function(i) i.Text = "plain").PerformClick()
                Assert.Equal("ja", Member(Of ComboBox)(f, "cmbLang").SelectedItem)
                Assert.Empty(File.ReadAllText(vadConfig))
                ' The rebuilt list shows both preset files, fast before plain.
                Assert.Equal({"fast", "plain"}, PresetItems(f).Select(Function(i) i.Text))

                ' A preset with VAD on keeps it on when its VAD model exists, though the box was empty.
                Dim vadModel = MakeModel(NewFolder(), "ggml-silero-v5.1.2.bin")
                ' The file holds 19 lines: indexes 0–9 empty, index 10 "True" for the VAD box,
                ' indexes 11–17 empty, and index 18 the VAD model path.
                File.WriteAllLines(Path.Combine(presetDir, "vad.preset"), Enumerable.Repeat("", 10).Concat({"True"}).Concat(Enumerable.Repeat("", 7)).Concat({vadModel}))
                Using boxes As New Dialogs()
                    PresetItems(f).Single(Function(i) i.Text = "vad").PerformClick()
                    ' No refusal box appears even though txtVadModel was empty before loading,
                    ' because the preset also supplies a model file that exists.
                    Assert.Empty(boxes.Seen)
                End Using
                Assert.True(Member(Of CheckBox)(f, "chkVad").Checked)
                Assert.Equal(vadModel, Member(Of TextBox)(f, "txtVadModel").Text)
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub VadSettingsClampOnLoadResetToDefaultsAndSaveOnOk()
        RunOnUi(
            Sub()
                Dim f = OpenMainWindow()
                Dim vadConfig = Path.Combine(AppDataDir, "vad.config")
                ' Two values out of range and a key with mixed case and surrounding spaces.
                File.WriteAllLines(vadConfig, {"vad_threshold=1.7", "vad_speech_pad_ms=9999", " VAD_Min_Speech_Duration_Ms = 400"})
                Dim dlg As New FormVadSettings(f)
                dlg.Show()
                ' 1.7 is clamped to the maximum of 1 and 9999 to 2000. The third line is read
                ' despite its case and spaces.
                Assert.Equal(1D, Member(Of NumericUpDown)(dlg, "nudVadThreshold").Value)
                Assert.Equal(2000D, Member(Of NumericUpDown)(dlg, "nudSpeechPad").Value)
                Assert.Equal(400D, Member(Of NumericUpDown)(dlg, "nudMinSpeech").Value)

                ' The defaults are 0.5, 30 and 250, matching the values used for missing keys in
                ' RunTests.
                Member(Of Button)(dlg, "btnDefault").PerformClick()
                Assert.Equal(0.5D, Member(Of NumericUpDown)(dlg, "nudVadThreshold").Value)
                Assert.Equal(30D, Member(Of NumericUpDown)(dlg, "nudSpeechPad").Value)
                Assert.Equal(250D, Member(Of NumericUpDown)(dlg, "nudMinSpeech").Value)
                Member(Of NumericUpDown)(dlg, "nudMinSilence").Value = 300
                Member(Of Button)(dlg, "btnOk").PerformClick()
                Assert.False(dlg.Visible)
                ' OK writes all five keys in a fixed order, with fractional values at two decimals
                ' (0.5 → 0.50).
                Assert.Equal({"vad_threshold=0.50", "vad_min_speech_duration_ms=250", "vad_min_silence_duration_ms=300", "vad_speech_pad_ms=30", "vad_samples_overlap=0.10"},
                             File.ReadAllLines(vadConfig))
                ' LoadVadArgs is Shared and reads the file just written. Every flag pair ends with
                ' a space, including the last one.
                Assert.Equal("--vad-threshold 0.50 --vad-min-speech-duration-ms 250 --vad-min-silence-duration-ms 300 --vad-speech-pad-ms 30 --vad-samples-overlap 0.10 ",
                             FormVadSettings.LoadVadArgs())

                ' Cancel leaves vad.config as it is.
                Dim again As New FormVadSettings(f)
                again.Show()
                ' 500 is set before Cancel, so if Cancel saved anything the file would read 500
                ' instead of 300.
                Member(Of NumericUpDown)(again, "nudMinSilence").Value = 500
                Member(Of Button)(again, "btnCancel").PerformClick()
                Assert.Contains("vad_min_silence_duration_ms=300", File.ReadAllLines(vadConfig))
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub VadBoxIsRefusedWithoutAVadModelFile()
        RunOnUi(
            Sub()
                Dim f = OpenMainWindow()
                Dim chkVad = Member(Of CheckBox)(f, "chkVad")
                ' A path in a new empty folder, so the file does not exist.
                Member(Of TextBox)(f, "txtVadModel").Text = Path.Combine(NewFolder(), "missing.bin")
                Using boxes As New Dialogs()
                    ' Setting Checked raises the handler that shows the refusal and clears the box
                    ' again.
                    chkVad.Checked = True
                    Assert.Single(boxes.Seen)
                    Assert.StartsWith("VADモデル未指定: VADを有効にするには", boxes.Seen(0))
                End Using
                Assert.False(chkVad.Checked)
                ' btnVadSettings follows the checkbox, so it stays disabled after the refusal.
                Assert.False(Member(Of Button)(f, "btnVadSettings").Enabled)

                Member(Of TextBox)(f, "txtVadModel").Text = MakeModel(NewFolder(), "ggml-silero-v5.1.2.bin")
                chkVad.Checked = True
                Assert.True(chkVad.Checked)
                Assert.True(Member(Of Button)(f, "btnVadSettings").Enabled)
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub DroppedFilesPutTheFirstIntoTheInputBox()
        RunOnUi(
            Sub()
                Dim f = OpenMainWindow()
                Dim dir = NewFolder()
                ' The private handler is called directly, with txtInput as sender. Neither dropped
                ' file is created, so only the first path is expected in the box and nothing is
                ' checked on disk.
                CallPrivate(f, "Form_DragDrop", Member(Of TextBox)(f, "txtInput"), RunTests.Drop(Path.Combine(dir, "first.mp3"), Path.Combine(dir, "second.wav")))
                Assert.Equal(Path.Combine(dir, "first.mp3"), Member(Of TextBox)(f, "txtInput").Text)
                f.Close()
            End Sub)
    End Sub

End Class
