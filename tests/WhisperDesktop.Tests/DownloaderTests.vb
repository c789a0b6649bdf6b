Imports System.IO
Imports System.Net

''' <summary>
''' The three download dialogs against the download stand-in server on a free loopback port.
''' </summary>
Public Class DownloaderTests

    ''' <summary>
    ''' A Shared field is initialised once, so every test in the class shares one server and one
    ''' sample folder. The URL has no trailing slash, so tests can append paths such as "/missing".
    ''' </summary>
    Private Shared ReadOnly Server As String = StartServer()

    Private Shared Function StartServer() As String
        ' The whisper-cli.exe and NAudio.Core.dll from the test output folder are copied into a
        ' fresh folder, and PrepareSample zips every file there into each release.
        Dim cliDir = NewFolder()
        For Each name In {"whisper-cli.exe", "NAudio.Core.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(cliDir, name))
        Next
        Dim root = NewFolder()
        DownloadServerStandIn.Program.PrepareSample(root, cliDir)
        ' Port 0 makes the OS choose a free port. The probe is stopped at once so Serve can bind
        ' the same number.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Serve returns right away and answers on a background thread. The listener is never
        ' stopped and runs for the life of the test process.
        DownloadServerStandIn.Program.Serve(root, port)
        Return $"http://127.0.0.1:{port}"
    End Function

    ''' <summary>
    ''' A loopback server for one request that announces a whole file, sends a part of it and
    ''' hangs up.
    ''' </summary>
    Private Shared Function BrokenServer() As String
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                    Dim request As New Text.StringBuilder()
                    Dim buffer(4095) As Byte
                    ' The request is read until the blank line that ends its headers. Nothing else
                    ' of it is used.
                    While Not request.ToString().Contains(vbCrLf & vbCrLf)
                        request.Append(Text.Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length)))
                    End While
                    ' The response announces 1,000,000 bytes but sends only the 4096-byte buffer,
                    ' which still holds request bytes, then closes. The client's body therefore
                    ' ends early and the dialog's download fails.
                    Dim head = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 1000000" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(buffer, 0, buffer.Length)
                End Using
                ' Only one connection is accepted, so each caller needs a fresh BrokenServer.
                listener.Stop()
            End Sub)
        Return $"http://127.0.0.1:{DirectCast(listener.LocalEndpoint, IPEndPoint).Port}"
    End Function

    ''' <summary>
    ''' Downloads the selected file again from BrokenServer: the error is shown and the file already
    ''' there stays as it was, with nothing beside it.
    ''' </summary>
    Private Shared Sub DownloadBreaksOffAndKeeps(dlg As Form, kept As String, message As String)
        Dim before = File.ReadAllBytes(kept)
        ' The next download from the dialog is pointed at the broken server. The listing already
        ' shown stays as it is.
        Environment.SetEnvironmentVariable("HF_ENDPOINT", BrokenServer())
        ' Seen records each message box as "caption: text". For example, caption 完了 and text
        ' VADモデルの… give "完了: VADモデルの…".
        Using boxes As New Dialogs()
            Member(Of Button)(dlg, "btnDownload").PerformClick()
            ' The click handler is Async Sub, so PerformClick returns before the download ends.
            ' Pumping lets it run until the error box appears.
            PumpUntil(Function() boxes.Seen.Count > 0)
            ' Only the prefix is compared because the exception message follows it.
            Assert.StartsWith(message, boxes.Seen(0))
        End Using
        Assert.Equal(before, File.ReadAllBytes(kept))
        ' Only the kept file remains, which shows that no .part file was left behind.
        Assert.Equal({kept}, Directory.GetFiles(Path.GetDirectoryName(kept)))
    End Sub

    ''' <summary>
    ''' This turns list items into strings so they can be compared with an array literal.
    ''' </summary>
    Private Shared Function Texts(items As IEnumerable) As String()
        Return items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub WhisperDownloaderListsZipAssetsAndExtractsTheChosenOne()
        RunOnUi(
            Sub()
                Environment.SetEnvironmentVariable("GITHUB_API_URL", Server)
                Dim f = OpenMainWindow()
                Dim dlg As New FormWhisperDownloader(f)
                dlg.Show()
                Dim releases = Member(Of ListBox)(dlg, "lstReleases")
                Dim assets = Member(Of ListBox)(dlg, "lstAssets")
                Dim status = Member(Of Label)(dlg, "lblStatus")
                PumpUntil(Function() releases.Items.Count > 0)
                ' The server sorts release folders in descending order, so v1.7.6 comes first.
                Assert.Equal({"v1.7.6", "v1.7.5"}, Texts(releases.Items))
                Assert.StartsWith("環境情報: OS=", Member(Of Label)(dlg, "lblEnv").Text)

                releases.SelectedIndex = 0
                ' The server also lists whisper.cpp-1.7.6.tar.gz, last by ordinal order since '-'
                ' sorts before '.'. Its absence here shows the dialog keeps only .zip assets.
                Assert.Equal({"whisper-bin-x64.zip", "whisper-cublas-12.4.0-bin-x64.zip"}, Texts(assets.Items))
                ' The summary is asserted right after the selection, with no pumping, so it is
                ' expected to change synchronously.
                assets.SelectedIndex = 1
                Assert.StartsWith("概要: NVIDIA GPU 向けの高速版です", status.Text)
                assets.SelectedIndex = 0
                Assert.StartsWith("概要: CPU版の x64 ビルドです。", status.Text)

                Dim folder = Path.Combine(NewFolder(), "whisper")
                Member(Of TextBox)(dlg, "txtSaveFolder").Text = folder
                Using boxes As New Dialogs()
                    Member(Of Button)(dlg, "btnDownload").PerformClick()
                    PumpUntil(Function() boxes.Seen.Count > 0)
                    ' The zip's entries sit under Release/, and it is extracted into a folder
                    ' named after the zip without its extension.
                    Dim destDir = Path.Combine(folder, "whisper-bin-x64")
                    Assert.Equal("完了: ダウンロード＆展開が完了しました。" & Environment.NewLine & destDir, boxes.Seen(0))
                    Dim exe = Path.Combine(destDir, "Release", "whisper-cli.exe")
                    Assert.True(File.Exists(exe))
                    Assert.False(File.Exists(Path.Combine(folder, "whisper-bin-x64.zip")))
                    Assert.Equal(exe, Member(Of TextBox)(f, "txtWhisperExe").Text)
                    Assert.Equal(100, Member(Of ProgressBar)(dlg, "pbDownload").Value)
                End Using
                dlg.Close()
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ModelDownloaderListsFamiliesSizesAndDownloadsOrFallsBack()
        RunOnUi(
            Sub()
                Environment.SetEnvironmentVariable("HF_ENDPOINT", Server)
                Dim f = OpenMainWindow()
                Dim dlg As New FormModelDownloader(f)
                dlg.Show()
                Dim families = Member(Of ListBox)(dlg, "lstFamily")
                Dim models = Member(Of ListView)(dlg, "lvModels")
                PumpUntil(Function() families.Items.Count > 0)
                ' The four sample .bin files give these families in size order. README.md is not a
                ' model, and the sample has no medium model.
                Assert.Equal({"tiny", "base", "small", "large"}, Texts(families.Items))

                families.SelectedItem = "large"
                Assert.Equal("ggml-large-v3-turbo.bin", models.Items(0).Text)
                ' Sizes are filled in later. 3 * 1024 * 1024 bytes shows as 3.0 MB, formatted with
                ' the same culture the dialog uses.
                PumpUntil(Function() models.Items(0).SubItems(1).Text = 3.0.ToString("0.0 MB"))
                Assert.Contains("・turbo: 速度寄りの派生モデルです。", models.Items(0).ToolTipText)

                Dim folder = NewFolder()
                Member(Of TextBox)(dlg, "txtFolder").Text = folder
                models.Items(0).Selected = True
                Using boxes As New Dialogs()
                    Member(Of Button)(dlg, "btnDownload").PerformClick()
                    PumpUntil(Function() boxes.Seen.Count > 0)
                    Dim saved = Path.Combine(folder, "ggml-large-v3-turbo.bin")
                    Assert.Equal("完了: モデルのダウンロードが完了しました。" & Environment.NewLine & saved, boxes.Seen(0))
                    Assert.Equal(3 * 1024 * 1024, New FileInfo(saved).Length)
                    Assert.Equal(saved, Member(Of TextBox)(f, "txtModel").Text)
                End Using
                Assert.Contains("""ggml-large-v3-turbo.bin""", File.ReadAllText(Path.Combine(AppDataDir, "whisper_model_size_cache.json")))

                ' The same dialog still has this model selected, so the file downloaded just above
                ' is the one that must survive the broken transfer.
                DownloadBreaksOffAndKeeps(dlg, Path.Combine(folder, "ggml-large-v3-turbo.bin"), "エラー: モデルのダウンロードに失敗しました。")
                dlg.Close()

                ' A listing that fails (404) gives the fixed list.
                Environment.SetEnvironmentVariable("HF_ENDPOINT", Server & "/missing")
                Dim fallback As New FormModelDownloader(f)
                fallback.Show()
                families = Member(Of ListBox)(fallback, "lstFamily")
                PumpUntil(Function() families.Items.Count > 0)
                ' medium is not on the server, so its presence proves this is the fixed list and
                ' not the online one.
                Assert.Equal({"tiny", "base", "small", "medium", "large"}, Texts(families.Items))
                Assert.Equal("ggml-tiny.bin", Member(Of ListView)(fallback, "lvModels").Items(0).Text)
                fallback.Close()
                f.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub VadModelDownloaderDownloadsIntoTheFolderAndSetsTheVadModel()
        RunOnUi(
            Sub()
                Environment.SetEnvironmentVariable("HF_ENDPOINT", Server)
                Dim f = OpenMainWindow()
                Dim dlg As New FormVadModelDownloader(f)
                dlg.Show()
                Dim status = Member(Of Label)(dlg, "lblStatus")
                ' The wait is on the status text, not the item count, because the fallback list
                ' holds the same single file name as the online one.
                PumpUntil(Function() status.Text.StartsWith("VADモデル一覧を取得しました。"))
                Assert.Equal({"ggml-silero-v5.1.2.bin"}, Texts(Member(Of ListBox)(dlg, "lstModels").Items))

                ' The nested "vad" folder does not exist yet, so the download also has to create
                ' it.
                Dim folder = Path.Combine(NewFolder(), "vad")
                Member(Of TextBox)(dlg, "txtFolder").Text = folder
                Using boxes As New Dialogs()
                    Member(Of Button)(dlg, "btnDownload").PerformClick()
                    PumpUntil(Function() boxes.Seen.Count > 0)
                    Dim saved = Path.Combine(folder, "ggml-silero-v5.1.2.bin")
                    Assert.Equal("完了: VADモデルのダウンロードが完了しました。" & Environment.NewLine & saved, boxes.Seen(0))
                    ' 885 * 1024 = 906240 bytes, the size of the random sample file the server
                    ' holds.
                    Assert.Equal(885 * 1024, New FileInfo(saved).Length)
                    Assert.Equal(saved, Member(Of TextBox)(f, "txtVadModel").Text)
                End Using
                DownloadBreaksOffAndKeeps(dlg, Path.Combine(folder, "ggml-silero-v5.1.2.bin"), "エラー: VADモデルのダウンロードに失敗しました。")
                dlg.Close()
                ' With a VAD model path now set, the main window's VAD check box is expected to
                ' stay on when checked.
                Dim chkVad = Member(Of CheckBox)(f, "chkVad")
                chkVad.Checked = True
                Assert.True(chkVad.Checked)

                ' A listing that fails gives the fixed list.
                Environment.SetEnvironmentVariable("HF_ENDPOINT", Server & "/missing")
                Dim fallback As New FormVadModelDownloader(f)
                fallback.Show()
                ' The exact fallback message is required, since the list alone cannot show that
                ' the listing failed.
                PumpUntil(Function() Member(Of Label)(fallback, "lblStatus").Text = "オンライン取得に失敗したため、固定リストを表示しています。")
                Assert.Equal({"ggml-silero-v5.1.2.bin"}, Texts(Member(Of ListBox)(fallback, "lstModels").Items))
                fallback.Close()
                f.Close()
            End Sub)
    End Sub

End Class
