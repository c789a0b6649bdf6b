Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' Dialog that lists the VAD model files of ggml-org/whisper-vad, or a fixed list when the listing
''' fails, downloads the chosen file and hands its path to the main window.
''' </summary>
Public Class FormVadModelDownloader
    Inherits Form

    ''' <summary>
    ''' The main window that receives the saved path through SetVadModelPath once a download has
    ''' finished.
    ''' </summary>
    Private ReadOnly _owner As Form1

    ' コントロール類
    Private lstModels As ListBox
    Private txtFolder As TextBox
    Private btnBrowse As Button
    Private btnDownload As Button
    Private lblStatus As Label
    Private pbProgress As ProgressBar
    Private tt As ToolTip

    ''' <summary>
    ''' The file URL is built from this base plus /resolve/main/ and the escaped file name. The
    ''' listing uses LIST_URL. Both go through FormModelDownloader.HfUrl before they are requested.
    ''' </summary>
    Private Const REPO_URL As String = "https://huggingface.co/ggml-org/whisper-vad"
    Private Const LIST_URL As String = "https://huggingface.co/api/models/ggml-org/whisper-vad"

    ''' <summary>
    ''' Only the controls are built here. The model list is fetched in the Load handler, so it fills
    ''' only after the form is shown.
    ''' </summary>
    Public Sub New(owner As Form1)
        _owner = owner
        BuildLayout()

        AddHandler Me.Load, AddressOf FormVadModelDownloader_Load
    End Sub

    ''' <summary>
    ''' Controls are placed by absolute coordinates, each taken from the Right or Bottom of the one
    ''' before it. The form height is then cut to fit the last control.
    ''' </summary>
    Private Sub BuildLayout()
        Me.Text = "VAD モデルダウンローダー"
        Me.Font = New Font("Meiryo UI", 9.0F)
        Me.Width = 520
        Me.Height = 330
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' ツールチップ
        tt = New ToolTip() With {.AutoPopDelay = 20000, .InitialDelay = 460, .ReshowDelay = 100, .ShowAlways = True}

        Dim margin = 8

        ' ===== VADモデル一覧 =====
        lstModels = New ListBox() With {.Left = margin, .Top = margin, .Width = Me.ClientSize.Width - margin * 2, .Height = 160, .IntegralHeight = False}
        ' Double-click goes through lstModels_DoubleClick, which reuses the download button's
        ' handler.
        AddHandler lstModels.DoubleClick, AddressOf lstModels_DoubleClick

        ' ===== 保存先フォルダ・ボタン =====
        Dim lblFolder As New Label() With {.Text = "保存先フォルダ:", .Left = margin, .Top = lstModels.Bottom + 12, .Width = 100}
        ' The row runs left to right from the label. With margin 8, the label spans 8..108, the
        ' box 112..352, browse 356..388 and download 396..496.
        txtFolder = New TextBox() With {.Left = lblFolder.Right + 4, .Top = lblFolder.Top - 2, .Width = 240}
        btnBrowse = New Button() With {.Text = "...", .Left = txtFolder.Right + 4, .Top = txtFolder.Top - 1, .Width = 32}
        btnDownload = New Button() With {.Text = "ダウンロード", .Left = btnBrowse.Right + 8, .Top = txtFolder.Top - 1, .Width = 100}
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
        AddHandler btnDownload.Click, AddressOf btnDownload_Click

        lblStatus = New Label() With {.Left = margin, .Top = txtFolder.Bottom + 8, .Width = Me.ClientSize.Width - margin * 2, .Height = 18, .AutoEllipsis = True}
        pbProgress = New ProgressBar() With {.Left = margin, .Top = lblStatus.Bottom + 4, .Width = Me.ClientSize.Width - margin * 2, .Height = 16, .Minimum = 0, .Maximum = 100}

        Me.Controls.AddRange(New Control() {lstModels, lblFolder, txtFolder, btnBrowse, btnDownload, lblStatus, pbProgress})

        ' ===== ツールチップ設定 =====
        tt.SetToolTip(lstModels, "VAD（音声区間検出）モデルの一覧です。" &
                                 Environment.NewLine & "迷ったら ggml-silero-v5.1.2.bin を選んでください。ダブルクリックでもダウンロードします。")
        tt.SetToolTip(txtFolder, "VADモデルを保存するフォルダです。")
        tt.SetToolTip(btnBrowse, "保存先フォルダを選択します。")
        tt.SetToolTip(btnDownload, "選択中のVADモデルをダウンロードします。完了後メイン画面へ自動反映します。")
        tt.SetToolTip(pbProgress, "ダウンロード進捗です。")

        ' Only the height changes: the client area ends 8 px below the progress bar, and the width
        ' is kept.
        Me.ClientSize = New Size(Me.ClientSize.Width, pbProgress.Bottom + margin)
    End Sub

    Private Sub SetStatus(text As String)
        lblStatus.Text = text
    End Sub

    ''' <summary>
    ''' For example, 150 becomes 100 and -5 becomes 0.
    ''' </summary>
    Private Sub SetProgress(value As Integer)
        ' ProgressBar.Value throws outside Minimum..Maximum.
        pbProgress.Value = Math.Max(0, Math.Min(100, value))
    End Sub

    ''' <summary>
    ''' Because this is an Async Sub, the dialog appears before the listing arrives, and the status
    ''' line shows that it is being fetched. Any failure (network, timeout, bad JSON) falls through
    ''' to the fixed list below.
    ''' </summary>
    Private Async Sub FormVadModelDownloader_Load(sender As Object, e As EventArgs)
        ' 保存先初期化
        txtFolder.Text = Application.StartupPath
        SetStatus("HuggingFace からVADモデル一覧を取得中...")

        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(30)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

                Dim json As String = Await client.GetStringAsync(FormModelDownloader.HfUrl(LIST_URL))
                ' Each level may be Nothing after deserializing, so detail, Files and each entry's
                ' FileName are all checked before use.
                Dim detail = JsonConvert.DeserializeObject(Of FormModelDownloader.HfModelDetail)(json)
                ' Only .bin files are VAD models for whisper-cli; other repository files are skipped.
                If detail IsNot Nothing AndAlso detail.Files IsNot Nothing Then
                    For Each hf In detail.Files
                        If hf IsNot Nothing AndAlso hf.FileName IsNot Nothing AndAlso hf.FileName.EndsWith(".bin", StringComparison.OrdinalIgnoreCase) Then
                            lstModels.Items.Add(hf.FileName)
                        End If
                    Next
                End If
            End Using
        Catch
            ' Entries added before a failure are removed, so the fallback entry is shown alone and
            ' never mixed with a partial listing.
            lstModels.Items.Clear()
        End Try

        ' A listing that succeeds but has no .bin file also ends here. It shows the same fixed
        ' list and message as a failed request.
        If lstModels.Items.Count = 0 Then
            ' フォールバック（取得できなかったとき用）
            lstModels.Items.Add("ggml-silero-v5.1.2.bin")
            SetStatus("オンライン取得に失敗したため、固定リストを表示しています。")
        Else
            SetStatus("VADモデル一覧を取得しました。（" & lstModels.Items.Count & " 件）")
        End If
        ' The list always has at least one item at this point, so index 0 exists and the download
        ' button works without the user choosing anything.
        lstModels.SelectedIndex = 0
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            ' A folder typed in but not yet on disk opens the browser at the program folder
            ' instead.
            dlg.SelectedPath = If(Directory.Exists(txtFolder.Text), txtFolder.Text, Application.StartupPath)
            dlg.Description = "VADモデルを保存するフォルダを選択してください。"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtFolder.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The Enabled check means a double-click during a download does not start a second one.
    ''' </summary>
    Private Sub lstModels_DoubleClick(sender As Object, e As EventArgs)
        ' ダブルクリックでもDL開始
        If btnDownload.Enabled Then
            btnDownload.PerformClick()
        End If
    End Sub

    Private Async Sub btnDownload_Click(sender As Object, e As EventArgs)
        ' TryCast gives Nothing when nothing is selected, and the IsNullOrEmpty check below
        ' catches that.
        Dim fileName = TryCast(lstModels.SelectedItem, String)
        If String.IsNullOrEmpty(fileName) Then
            MessageBox.Show(Me, "ダウンロードするVADモデルを選択してください。", "情報",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim folder As String = txtFolder.Text.Trim()
        ' A blank folder box saves into the program folder.
        If String.IsNullOrWhiteSpace(folder) Then folder = Application.StartupPath
        Dim savedPath As String = Path.Combine(folder, fileName)

        ' The button stays disabled for the whole transfer. Finally re-enables it after success or
        ' error.
        btnDownload.Enabled = False
        SetStatus("ダウンロード開始…")
        SetProgress(0)
        Try
            ' This creates every missing level of a nested path and does nothing if the folder
            ' exists.
            Directory.CreateDirectory(folder)
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(30)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

                Dim url As String = FormModelDownloader.HfUrl(REPO_URL & "/resolve/main/" & Uri.EscapeDataString(fileName))
                ' ResponseHeadersRead returns as soon as the headers arrive, so the body is
                ' streamed in 8 KB chunks instead of being buffered whole in memory.
                Using resp As HttpResponseMessage = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                    ' A non-success status throws to the outer Catch before any file has been
                    ' created.
                    resp.EnsureSuccessStatusCode()
                    ' A missing Content-Length gives 0. The bar then stays at 0, only the MB count
                    ' moves, and SetProgress(100) is applied at the end.
                    Dim total As Long = If(resp.Content.Headers.ContentLength, 0L)

                    ' Written under a .part name first, so a failed download leaves a file already there
                    ' as it was.
                    Dim partPath As String = savedPath & ".part"
                    ' The inner Catch is outside the Using block, so the .part stream is already
                    ' closed when File.Delete runs.
                    Try
                        Using stream As Stream = Await resp.Content.ReadAsStreamAsync(),
                              fs As New FileStream(partPath, FileMode.Create, FileAccess.Write, FileShare.None)
                            Dim buffer(8191) As Byte
                            Dim totalRead As Long = 0
                            Do
                                Dim readBytes As Integer = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                ' ReadAsync returns 0 only at the end of the stream.
                                If readBytes <= 0 Then Exit Do
                                Await fs.WriteAsync(buffer, 0, readBytes)
                                totalRead += readBytes
                                ' VB's / gives a Double and CInt rounds it. For example, 460800 of
                                ' 906240 bytes gives 50.85, which becomes 51.
                                If total > 0 Then SetProgress(CInt(totalRead * 100L / total))
                                ' The size is shown in MiB with one decimal: 906240 bytes shows as
                                ' 0.9.
                                SetStatus($"ダウンロード中...  ({totalRead / 1024.0 / 1024.0:F1} MB)")
                            Loop
                        End Using
                    Catch
                        ' Any error while reading or writing removes the partial file before
                        ' rethrowing, so nothing is left beside the target.
                        File.Delete(partPath)
                        Throw
                    End Try
                    ' File.Move will not overwrite, so an existing copy is deleted first. Between
                    ' these two steps no file exists under the final name.
                    If File.Exists(savedPath) Then File.Delete(savedPath)
                    File.Move(partPath, savedPath)
                End Using
            End Using

            SetProgress(100)
            SetStatus("ダウンロード完了: " & savedPath)
            ' The main window is updated only after the file is in place under its final name.
            _owner.SetVadModelPath(savedPath)

            MessageBox.Show(Me, "VADモデルのダウンロードが完了しました。" & Environment.NewLine & savedPath,
                            "完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Errors from folder creation, the HTTP status, the transfer and the move all end
            ' here. The progress bar keeps its last value.
            SetStatus("ダウンロードエラー: " & ex.Message)
            MessageBox.Show(Me, "VADモデルのダウンロードに失敗しました。" & Environment.NewLine & ex.Message,
                            "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnDownload.Enabled = True
        End Try
    End Sub

End Class
