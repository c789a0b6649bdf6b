Imports System.IO

''' <summary>
''' Checks Form1 at start: every listed control is visible, the first menu is the preset menu, and
''' closing the window saves settings that the next window restores. A second test checks that the
''' file dialogs fill the path boxes. Each body runs on the shared UI thread through RunOnUi.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub StartShowsControlsAndMenuAndRestoresSavedSettings()
        RunOnUi(
            Sub()
                ' OpenMainWindow without keepSettings deletes the settings folder first, so this
                ' window starts from defaults and nothing from an earlier test leaks in.
                Dim f = OpenMainWindow()
                For Each name In {"txtWhisperExe", "btnWhisperExe", "btnWhisperDl", "txtModel", "btnModel", "btnModelDl", "txtInput", "btnInput", "btnBatch",
                                  "cmbLang", "nudThreads", "nudProcessors", "nudBeam", "nudBestOf", "chkTranslate", "chkNoTimestamps", "chkVad",
                                  "txtVadModel", "btnVadModel", "btnVadModelDl", "btnVadSettings", "chkRemoveTimestamps", "grpOutput", "btnRun", "btnStop",
                                  "chkOpenResult", "chkOpenEachInBatch", "pbProgress", "txtLog"}
                    ' The control name is passed as the assertion message, so a hidden control is
                    ' reported by name. A name with no matching field makes Member walk past
                    ' Object and throw instead.
                    Assert.True(Member(Of Control)(f, name).Visible, name)
                Next
                ' SettingsTests also reaches the preset menu as Items(0), so it has to stay the
                ' first top-level item.
                Assert.Equal("プリセット", f.MainMenuStrip.Items(0).Text)

                Member(Of TextBox)(f, "txtWhisperExe").Text = "/opt/whisper/whisper-cli.exe"
                Member(Of TextBox)(f, "txtModel").Text = "/opt/whisper/ggml-base.bin"
                Member(Of ComboBox)(f, "cmbLang").SelectedItem = "en"
                Member(Of NumericUpDown)(f, "nudThreads").Value = 3
                Member(Of CheckBox)(f, "chkOutSrt").Checked = True
                Member(Of CheckBox)(f, "chkRemoveTimestamps").Checked = True
                ' Close is the only step between setting these values and opening the next window,
                ' so the test expects closing to write the config file.
                f.Close()

                ' keepSettings:=True leaves the folder in place, so g starts from the config that
                ' f wrote on close.
                Dim g = OpenMainWindow(keepSettings:=True)
                Assert.Equal("/opt/whisper/whisper-cli.exe", Member(Of TextBox)(g, "txtWhisperExe").Text)
                Assert.Equal("/opt/whisper/ggml-base.bin", Member(Of TextBox)(g, "txtModel").Text)
                Assert.Equal("en", Member(Of ComboBox)(g, "cmbLang").SelectedItem)
                ' NumericUpDown.Value is a Decimal, hence the 3D literal.
                Assert.Equal(3D, Member(Of NumericUpDown)(g, "nudThreads").Value)
                Assert.True(Member(Of CheckBox)(g, "chkOutSrt").Checked)
                Assert.True(Member(Of CheckBox)(g, "chkRemoveTimestamps").Checked)
                g.Close()

                ' A config of three lines restores only the paths.
                File.WriteAllLines(Path.Combine(AppDataDir, "WhisperCPP EasyTranscriber.config"), {"/a/whisper-cli.exe", "/a/model.bin", "/a/talk.mp3"})
                ' The three lines are taken as CLI path, model path and input path. The language
                ' falling back to "auto" and chkOutSrt left unchecked show that settings absent
                ' from a short config go back to their defaults.
                Dim h = OpenMainWindow(keepSettings:=True)
                Assert.Equal("/a/talk.mp3", Member(Of TextBox)(h, "txtInput").Text)
                Assert.Equal("auto", Member(Of ComboBox)(h, "cmbLang").SelectedItem)
                Assert.False(Member(Of CheckBox)(h, "chkOutSrt").Checked)
                h.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub PickedFilesFillTheBoxesAndThePickedCliAndModelSetTheDecoderLimit()
        RunOnUi(
            Sub()
                Dim dir = NewFolder()
                Dim f = OpenMainWindow()
                Dim input = Path.Combine(dir, "talk.mp3")
                ' talk.mp3 is created empty so that the path given to the file dialog names an
                ' existing file.
                File.WriteAllText(input, "")
                For Each pick In {("btnWhisperExe", "txtWhisperExe", WhisperCli), ("btnModel", "txtModel", MakeModel(dir)),
                                  ("btnInput", "txtInput", input), ("btnVadModel", "txtVadModel", MakeModel(dir, "ggml-silero-v5.1.2.bin"))}
                    ' PerformClick blocks while the file dialog is open. The Dialogs timer types
                    ' pick.Item3 into that dialog and presses its open button, and disposing it
                    ' after each pick stops the timer before the next pair.
                    Using d As New Dialogs(fileToPick:=pick.Item3)
                        Member(Of Button)(f, pick.Item1).PerformClick()
                    End Using
                    Assert.Equal(pick.Item3, Member(Of TextBox)(f, pick.Item2).Text)
                Next
                ' The decoder limit is set asynchronously once a CLI and a model are chosen. The
                ' test therefore pumps events until nudBeam's Maximum reads 8, and it throws
                ' TimeoutException after 60 s.
                PumpUntil(Function() Member(Of NumericUpDown)(f, "nudBeam").Maximum = 8D)
                Assert.Contains("[INFO] whisper-cli の decoder 上限を 8 に設定しました。", LogText(f))
                f.Close()
            End Sub)
    End Sub

End Class
