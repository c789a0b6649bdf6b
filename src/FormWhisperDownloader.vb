' Shows a dialog that reads release metadata from a GitHub repository, lists each release's zip
' assets, and downloads and extracts the chosen one into a folder. On load it shows the OS
' bitness, logical processor count and GPU names, then LoadReleasesAsync fills the releases field
' and the release list. Picking a release fills the asset list from that same field by matching
' index, and hovering over or selecting an asset shows a description built from its file name and
' the local hardware. BtnDownload_Click streams the file through DownloadAssetAsync, then
' ExtractZipToOwnFolder unpacks it, deletes the zip and passes any whisper-cli.exe it finds to the
' owning form. ToggleUi, SetProgress and SetStatus are the shared UI update points, and each
' marshals to the UI thread when needed.
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Management

Partial Public Class FormWhisperDownloader

    '===============================
    'メモ
    'リリース一覧	タグごと（v1.7.5など）の一覧
    'リリース一覧の Assets 配列	そのリリースに含まれるファイル一覧
    '
    '=================================


    '============================================================
    ' GitHub リリース取得用データ定義
    '============================================================
    <DataContract()>
    Private Class GitHubRelease
        ''' <summary>
        ''' DataMember names must match the JSON keys of the GitHub releases response exactly;
        ''' DataContractJsonSerializer fills only the marked members and ignores every other key.
        ''' </summary>
        <DataMember(Name:="tag_name")>
        Public Property TagName As String

        <DataMember(Name:="name")>
        Public Property Name As String

        ''' <summary>
        ''' Stays Nothing when the key is absent, so LstReleases_SelectedIndexChanged checks it
        ''' before looping.
        ''' </summary>
        <DataMember(Name:="assets")>
        Public Property Assets As List(Of GitHubAsset)
    End Class

    <DataContract()>
    Private Class GitHubAsset
        <DataMember(Name:="name")>
        Public Property Name As String

        <DataMember(Name:="browser_download_url")>
        Public Property BrowserDownloadUrl As String

        ''' <summary>
        ''' Byte count reported by the API; DownloadAssetAsync uses it as the progress total only
        ''' when the response has no Content-Length header.
        ''' </summary>
        <DataMember(Name:="size")>
        Public Property Size As Long
    End Class

    ''' <summary>
    ''' Wraps an asset so the ListBox shows its file name through ToString while the selected item
    ''' still carries the URL and size needed for download.
    ''' </summary>
    Private Class AssetItem
        Public Property Asset As GitHubAsset
        Public Overrides Function ToString() As String
            Return If(Asset IsNot Nothing, Asset.Name, MyBase.ToString())
        End Function
    End Class

    '============================================================
    ' ヘルプ表示用
    '============================================================
    Private _lastAssetTipIndex As Integer = -1

    ''' <summary>
    ''' Index-aligned with lstReleases items, because LoadReleasesAsync adds exactly one display
    ''' string per release in list order; Nothing until the first successful load.
    ''' </summary>
    Private releases As List(Of GitHubRelease)
    ''' <summary>
    ''' The GITHUB_API_URL environment variable replaces the public API host when set, and the
    ''' releases path is appended to whichever base is used, so the override must not end with a
    ''' slash.
    ''' </summary>
    Private ReadOnly apiUrl As String = If(Environment.GetEnvironmentVariable("GITHUB_API_URL"), "https://api.github.com") & "/repos/ggerganov/whisper.cpp/releases"

    ''' <summary>
    ''' Nothing when the parameterless constructor is used; in that case an extracted
    ''' whisper-cli.exe is found but registered nowhere.
    ''' </summary>
    Private ReadOnly _owner As Form1

    Public Sub New()
        ' Delegates to the main constructor so both paths build the same layout.
        Me.New(Nothing)
    End Sub

    Public Sub New(owner As Form1)
        _owner = owner
        ' All controls are created and wired in code here, so none of them exist before the
        ' constructor finishes.
        InitMyLayout()
    End Sub

    Private Sub InitMyLayout()
        Me.Text = "Whisper 本体ダウンローダー"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Meiryo UI", 9)

        ' 共通サイズ
        Me.Width = 690
        Me.Height = 470
        ' A fixed, non-resizable border keeps the positions below, which are computed once from
        ' ClientSize, valid for the life of the form.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' === ツールチップ ===
        tt = New ToolTip() With {
            .AutoPopDelay = 20000,
            .InitialDelay = 200,
            .ReshowDelay = 100,
            .ShowAlways = True
        }

        ' Also used as the top margin of the first label and as the horizontal padding that width
        ' calculations subtract twice.
        Dim leftMargin As Integer = 10

        '==========================
        ' 環境概要（OS / CPU / GPU）
        '==========================
        lblEnv = New Label With {
            .Left = leftMargin,
            .Top = leftMargin,
            .Width = Me.ClientSize.Width - leftMargin * 2,
            .Height = 38,
            .AutoEllipsis = True
        }
        ' Added on its own; every other control is added together in the AddRange below.
        Me.Controls.Add(lblEnv)
        tt.SetToolTip(lblEnv, "このPCのCPU/OSビット数/GPUを簡易表示します。アセット選びの目安になります。")

        '==========================
        ' リリース一覧 + アセット一覧
        '==========================
        Dim lblReleases As New Label With {
            .Text = "リリース一覧 (whisper.cpp)",
            .Left = leftMargin,
            .Top = lblEnv.Bottom + 6,
            .Width = 250
        }
        ' Positions are chained: each Top is taken from the Bottom of the control above, so
        ' changing one height shifts everything below it.
        lstReleases = New ListBox With {
            .Left = leftMargin,
            .Top = lblReleases.Bottom + 2,
            .Width = 320,
            .Height = 200
        }
        tt.SetToolTip(lstReleases, "GitHubのReleaseタグ/名前の一覧です。選ぶと右側にzipアセットが出ます。")

        ' The asset column starts 10 pixels right of the release list, that is 10 + 320 + 10 =
        ' 340.
        Dim lblAssets As New Label With {
            .Text = "アセット一覧 (zipのみ表示)",
            .Left = lstReleases.Right + 10,
            .Top = lblReleases.Top,
            .Width = 250
        }
        lstAssets = New ListBox With {
            .Left = lblAssets.Left,
            .Top = lblAssets.Bottom + 2,
            .Width = 320,
            .Height = 200
        }
        tt.SetToolTip(lstAssets, "zipアセット一覧。項目にマウスを置くと用途の説明が出ます。")

        '==========================
        ' 保存先フォルダ
        '==========================
        Dim lblSaveFolder As New Label With {
            .Text = "保存先フォルダ",
            .Left = leftMargin,
            .Top = lstReleases.Bottom + 10 + 8,
            .Width = 100
        }
        ' Raised 3 pixels so the text box lines up with the label text beside it.
        txtSaveFolder = New TextBox With {
            .Left = lblSaveFolder.Right + 5,
            .Top = lblSaveFolder.Top - 3,
            .Width = 460
        }
        tt.SetToolTip(txtSaveFolder, "zipを保存し、展開するフォルダです。展開後はzipは削除します。")

        btnBrowseFolder = New Button With {
            .Text = "...",
            .Left = txtSaveFolder.Right + 5,
            .Top = txtSaveFolder.Top - 1,
            .Width = 40
        }
        tt.SetToolTip(btnBrowseFolder, "保存先フォルダを選択します。")

        '==========================
        ' ボタン類
        '==========================
        btnReload = New Button With {
            .Text = "再取得",
            .Left = leftMargin,
            .Top = lblSaveFolder.Bottom + 8,
            .Width = 90
        }
        tt.SetToolTip(btnReload, "GitHubからリリース一覧を再取得します。")

        ' A doubled ampersand displays a literal "&", since a single one would mark a mnemonic
        ' key.
        btnDownload = New Button With {
            .Text = "ダウンロード && 展開",
            .Left = btnReload.Right + 10,
            .Top = btnReload.Top,
            .Width = 160
        }
        tt.SetToolTip(btnDownload, "選択したzipをダウンロードし、フォルダに展開します。展開後zipは削除します。")

        '==========================
        ' プログレスバー
        '==========================
        pbDownload = New ProgressBar With {
            .Left = leftMargin,
            .Top = btnDownload.Bottom + 15,
            .Width = Me.ClientSize.Width - leftMargin * 2,
            .Height = 16,
            .Minimum = 0,
            .Maximum = 100
        }
        tt.SetToolTip(pbDownload, "ダウンロード進捗です。")

        '==========================
        ' ステータス（一番下 / 固定位置）
        '==========================
        lblStatus = New Label With {
            .Left = leftMargin,
            .Top = pbDownload.Bottom + 5,
            .Width = Me.ClientSize.Width - leftMargin * 2,
            .Height = 30,
            .AutoEllipsis = True
        }

        '==========================
        ' コントロールを追加
        '==========================
        Me.Controls.AddRange(New Control() {
            lblReleases, lstReleases,
            lblAssets, lstAssets,
            lblSaveFolder, txtSaveFolder, btnBrowseFolder,
            btnReload, btnDownload,
            pbDownload,
            lblStatus
        })

        '==========================
        ' イベント ハンドラ
        '==========================
        AddHandler Me.Load, AddressOf FormWhisperDownloader_Load
        ' Handlers are attached with AddHandler because the controls are created at run time
        ' rather than declared WithEvents.
        AddHandler btnBrowseFolder.Click, AddressOf BtnBrowseFolder_Click
        AddHandler btnReload.Click, AddressOf BtnReload_Click
        AddHandler btnDownload.Click, AddressOf BtnDownload_Click
        AddHandler lstReleases.SelectedIndexChanged, AddressOf LstReleases_SelectedIndexChanged
        ' ★ アセット選択時にステータス表示
        AddHandler lstAssets.SelectedIndexChanged, AddressOf LstAssets_SelectedIndexChanged
        ' ★ アセットホバー時に説明ツールチップ
        AddHandler lstAssets.MouseMove, AddressOf LstAssets_MouseMove

    End Sub
    ''' <summary>
    ''' Rebuilds the asset list for the selected release by reading releases at the same index,
    ''' which relies on the alignment kept by LoadReleasesAsync.
    ''' </summary>
    Private Sub LstReleases_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' アセット一覧クリア
        lstAssets.Items.Clear()
        ' ★ リリースが変わったらホバー状態をリセット
        _lastAssetTipIndex = -1

        If releases Is Nothing Then
            Return
        End If

        Dim idx As Integer = lstReleases.SelectedIndex
        ' The index is -1 while the selection is cleared, for example when LoadReleasesAsync
        ' empties the list, and the asset list is left empty in that case.
        If idx < 0 OrElse idx >= releases.Count Then
            Return
        End If

        Dim selectedRelease As GitHubRelease = releases(idx)
        If selectedRelease.Assets Is Nothing Then
            Return
        End If

        For Each asset As GitHubAsset In selectedRelease.Assets
            If asset Is Nothing OrElse asset.Name Is Nothing Then
                Continue For
            End If
            ' Case-insensitive, so "whisper-bin-x64.ZIP" is listed while a ".tar.gz" asset is
            ' skipped.
            If asset.Name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then
                ' zipファイルのみ表示
                lstAssets.Items.Add(New AssetItem() With {.Asset = asset})
            End If
        Next

        ' The status tells the user whether there is anything to choose for this release.
        If lstAssets.Items.Count = 0 Then
            SetStatus("このリリースには zip アセットがありません。")
        Else
            SetStatus("アセットを選択して「ダウンロード＆展開」を押してください。（ホバーで説明が出ます）")
        End If
    End Sub
    ''' <summary>
    ''' Shows the same description as the hover tooltip, so keyboard selection gets it too.
    ''' </summary>
    Private Sub LstAssets_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' アセット一覧でアイテムを選択したとき
        Dim item = TryCast(lstAssets.SelectedItem, AssetItem)
        If item Is Nothing OrElse item.Asset Is Nothing OrElse String.IsNullOrEmpty(item.Asset.Name) Then
            Return
        End If
        Dim desc As String = DescribeAsset(item.Asset.Name)
        If Not String.IsNullOrEmpty(desc) Then
            SetStatus(desc)
        End If
    End Sub

    ''' <summary>
    ''' IndexFromPoint returns -1 when the pointer is below the last item or over empty space.
    ''' </summary>
    Private Sub LstAssets_MouseMove(sender As Object, e As MouseEventArgs)
        ' マウスの下のアイテムが変わったときだけツールチップを更新
        Dim index As Integer = lstAssets.IndexFromPoint(e.Location)
        If index < 0 OrElse index >= lstAssets.Items.Count Then
            ' Forgetting the index lets the tooltip be set again when the pointer comes back to
            ' the same item.
            _lastAssetTipIndex = -1
            Return
        End If

        ' 前回と同じアセットなら何もしない
        If index = _lastAssetTipIndex Then
            Return
        End If
        ' Recorded before the item checks, so an item without a description is not evaluated again
        ' on every mouse move.
        _lastAssetTipIndex = index

        Dim item = TryCast(lstAssets.Items(index), AssetItem)
        If item Is Nothing OrElse item.Asset Is Nothing OrElse String.IsNullOrEmpty(item.Asset.Name) Then
            Return
        End If

        ' DescribeAsset runs a WMI GPU query each call; the index check above limits this to one
        ' query per change of hovered item.
        Dim desc As String = DescribeAsset(item.Asset.Name)
        If String.IsNullOrEmpty(desc) Then
            Return
        End If

        ' A single tooltip covers the whole ListBox, and its text is swapped to match the item
        ' under the pointer.
        tt.SetToolTip(lstAssets, desc)
    End Sub

    Private Sub BtnBrowseFolder_Click(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            Dim current As String = txtSaveFolder.Text
            ' Opens the dialog at the startup folder when the text box is blank or names a folder
            ' that does not exist.
            If String.IsNullOrWhiteSpace(current) OrElse Not IO.Directory.Exists(current) Then
                current = Application.StartupPath
            End If
            dlg.SelectedPath = current
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtSaveFolder.Text = dlg.SelectedPath
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Extracts the zip into a sibling folder named after it, registers any whisper-cli.exe found,
    ''' deletes the zip and confirms to the user; runs on the calling thread.
    ''' </summary>
    Private Sub ExtractZipToOwnFolder(zipPath As String)
        If String.IsNullOrWhiteSpace(zipPath) OrElse Not System.IO.File.Exists(zipPath) Then
            Throw New IO.FileNotFoundException("zip ファイルが見つかりません。", zipPath)
        End If

        Dim dirName As String = IO.Path.GetDirectoryName(zipPath)                 ' zip があるフォルダ
        Dim baseName As String = IO.Path.GetFileNameWithoutExtension(zipPath)     ' 例: whisper-bin-x64
        ' For C:\app\whisper-bin-x64.zip, destDir is C:\app\whisper-bin-x64.
        Dim destDir As String = IO.Path.Combine(dirName, baseName)                ' 例: ...\whisper-bin-x64

        Try
            ' 既存フォルダがあれば一度削除（中身ごと）
            If IO.Directory.Exists(destDir) Then
                ' Removed recursively because ExtractToDirectory throws when a target file already
                ' exists; anything previously stored in that folder is lost.
                IO.Directory.Delete(destDir, True)
            End If

            ' フォルダを新規作成して展開
            IO.Directory.CreateDirectory(destDir)
            IO.Compression.ZipFile.ExtractToDirectory(zipPath, destDir)
            SetProgress(100)
            Me.SetStatus($"展開完了: {destDir}")

            ' ★ whisper-cli.exe を探して呼び出し元フォームに登録
            Dim exePath As String = Nothing
            Try
                ' Searches all subfolders and takes the first match; a search error is swallowed
                ' and leaves exePath Nothing, so nothing is registered.
                exePath = System.IO.Directory.EnumerateFiles(destDir, "whisper-cli.exe", System.IO.SearchOption.AllDirectories).FirstOrDefault()
            Catch
            End Try

            If Not String.IsNullOrEmpty(exePath) AndAlso System.IO.File.Exists(exePath) Then
                If _owner IsNot Nothing Then
                    _owner.SetWhisperExePath(exePath)
                End If
            End If

            ' ★ zip を削除（解凍完了後）
            Try
                If System.IO.File.Exists(zipPath) Then
                    ' A delete failure only changes the status and is not rethrown, so the
                    ' extraction still counts as successful.
                    System.IO.File.Delete(zipPath)
                    Me.SetStatus($"ZIP 削除済み: {zipPath}")
                End If
            Catch ex As Exception
                Me.SetStatus($"ZIP 削除エラー: {ex.Message}")
            End Try

            MessageBox.Show(Me, "ダウンロード＆展開が完了しました。" & Environment.NewLine & destDir,
                        "完了", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Every failure is wrapped, so the caller's message shows this outer text and the real
            ' cause is only in InnerException.
            Throw New Exception("zip の展開に失敗しました。", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the two-line text for lblEnv: a facts line and one recommendation line.
    ''' </summary>
    Private Function BuildEnvSummary() As String
        ' OSビット数
        Dim is64 As Boolean = Environment.Is64BitOperatingSystem
        ' ProcessorCount counts logical processors, so a 4-core CPU with 8 threads reports 8.
        Dim cpuText As String = Environment.ProcessorCount.ToString()

        ' GPU情報
        Dim gpus As List(Of String) = GetGpuNames()
        Dim gpuText As String
        If gpus.Count = 0 Then
            gpuText = "GPU: （取得できませんでした）"
        Else
            gpuText = "GPU: " & String.Join(" / ", gpus)
        End If

        Dim hasNv As Boolean = HasNvidiaGpu(gpus)

        Dim reco As String
        ' NVIDIA detection takes precedence over bitness; the 32-bit warning appears only when no
        ' NVIDIA GPU is found and the OS is not 64-bit.
        If hasNv Then
            reco = "おすすめ: NVIDIA GPU がある場合は cublas 系（CUDA/cuBLAS利用）が高速になりやすいです。"
        ElseIf is64 Then
            reco = "おすすめ: 迷ったら CPU 版の x64（bin-x64 系）を選ぶと安定します。"
        Else
            reco = "注意: OS が 32bit の場合、x64 アセットは動作しません。x86/32bit 対応が必要です。"
        End If

        Return $"環境情報: OS={If(is64, "x64", "x86")} / CPUスレッド目安={cpuText} / {gpuText}" & Environment.NewLine &
           reco
    End Function
    ''' <summary>
    ''' Returns the trimmed, non-blank Name of each Win32_VideoController entry; any WMI failure
    ''' yields an empty or partial list instead of an exception.
    ''' </summary>
    Private Function GetGpuNames() As List(Of String)
        Dim gpus As New List(Of String)
        Try
            Using searcher As New System.Management.ManagementObjectSearcher("SELECT Name FROM Win32_VideoController")
                For Each obj In searcher.Get()
                    Dim v = obj("Name")
                    Dim name As String = If(v Is Nothing, "", v.ToString())
                    If Not System.String.IsNullOrWhiteSpace(name) Then
                        gpus.Add(name.Trim())
                    End If
                Next
            End Using
        Catch
            ' GPU情報取得に失敗しても致命的ではない
        End Try
        Return gpus
    End Function
    ''' <summary>
    ''' Case-insensitive substring test, so "NVIDIA GeForce RTX 3060" gives True and an empty or
    ''' Nothing list gives False.
    ''' </summary>
    Private Function HasNvidiaGpu(gpus As List(Of String)) As Boolean
        If gpus Is Nothing OrElse gpus.Count = 0 Then Return False
        For Each g In gpus
            If g Is Nothing Then Continue For
            If g.IndexOf("NVIDIA", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns "" only for an empty name; every other name gets one multi-line description.
    ''' </summary>
    Private Function DescribeAsset(assetName As String) As String
        If String.IsNullOrEmpty(assetName) Then
            Return ""
        End If

        ' Lowercased so Contains is case-insensitive. Branches are tested top to bottom and the
        ' first match wins, so "whisper-cublas-12.2.0-bin-x64.zip" gets the CUDA text rather than
        ' the x64 text.
        Dim n As String = assetName.ToLowerInvariant()
        Dim gpus As List(Of String) = GetGpuNames()
        Dim hasNv As Boolean = HasNvidiaGpu(gpus)

        ' 32/64 bit 判定（PC側）
        Dim is64 As Boolean = Environment.Is64BitOperatingSystem

        ' --- 用途別説明 ---
        If n.Contains("cublas") OrElse n.Contains("cuda") Then
            ' The CUDA text ends with a verdict for this PC that depends on HasNvidiaGpu.
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: NVIDIA GPU 向けの高速版です（CUDA / cuBLAS を利用します）。")
            sb.AppendLine("メリット: 条件が合えば、CPU版より大幅に高速になることがあります。")
            sb.AppendLine("注意: NVIDIA GPU と CUDA 対応環境が前提です。環境が合わない場合は動作しない、またはメリットが出ません。")

            ' このPC判定（CUDA）追加
            If hasNv Then
                sb.AppendLine("このPC判定: NVIDIA GPU が見つかったため、まず候補として検討してOKです。")
            Else
                sb.AppendLine("このPC判定: NVIDIA GPU が見当たらないため、このアセットは非推奨です（CPU版を推奨）。")
            End If

            ' TrimEnd drops the trailing newline left by the last AppendLine.
            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("vulkan") Then
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: Vulkan 対応GPUを使うビルドです（環境依存）。")
            sb.AppendLine("メリット: GPUが対応していれば高速化できる可能性があります。")
            sb.AppendLine("注意: GPU/ドライバ/Vulkanランタイムの条件が絡みやすく、まずはCPU版で動作確認してからが安全です。")
            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("openvino") Then
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: Intel OpenVINO を利用するビルドです（Intel環境向け）。")
            sb.AppendLine("メリット: Intel環境で効く場合があります。")
            sb.AppendLine("注意: OpenVINOの導入状況や環境条件により、動作・性能が変わります。")
            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("clblast") OrElse n.Contains("opencl") Then
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: OpenCL 系のGPU利用ビルドです（AMD/Intelなどで効く場合があります）。")
            sb.AppendLine("メリット: 条件が合えばGPUで高速化できます。")
            sb.AppendLine("注意: ドライバ依存になりやすいので、まずはCPU版で動作確認してからがおすすめです。")
            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("arm64") OrElse n.Contains("aarch64") Then
            ' Checked before the x86 and x64 branches, so an ARM name that also contains one of
            ' their substrings still gets this text.
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: ARM64 向けビルドです（Surface ARM など）。")
            sb.AppendLine("注意: 一般的な Intel/AMD のPCでは動作しません。")
            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("x86") OrElse n.Contains("win32") OrElse n.Contains("386") Then
            ' Matched before the x64 branch, so a name containing both "win32" and "x64" is
            ' described as 32-bit.
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: 32bit（x86）向けビルドです。")

            ' この PC の OS 判定に応じてメッセージを微調整
            If is64 Then
                sb.AppendLine("このPC判定: OSは64bitのため動作はしますが、基本は x64 版の方が推奨です。")
            Else
                sb.AppendLine("このPC判定: OSが32bitの場合はこちらが適合します。")
            End If

            Return sb.ToString().TrimEnd()

        ElseIf n.Contains("x64") OrElse n.Contains("win64") OrElse n.Contains("windows-amd64") Then
            ' Only the OS bitness decides the verdict here; GPU presence is not considered.
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: CPU版の x64 ビルドです。迷ったらまずこれが安全です。")
            sb.AppendLine("メリット: GPU不要で動作が安定しやすく、トラブルシュートもしやすいです。")

            ' この PC判定
            If is64 Then
                sb.AppendLine("このPC判定: OSが64bitのため、このアセットは適合します。")
            Else
                sb.AppendLine("注意: OSが32bitの場合、このアセットは動作しません。")
            End If

            Return sb.ToString().TrimEnd()
        Else
            ' Fallback for names that match none of the keywords above.
            Dim sb As New StringBuilder()
            sb.AppendLine("概要: 名前から用途が判定しづらいビルドです。")
            sb.AppendLine("推奨: まずは CPU版 x64（bin-x64 系）で動作確認 → NVIDIA GPU がある場合に cublas 系を検討、が安全です。")

            Return sb.ToString().TrimEnd()
        End If
    End Function
    ''' <summary>
    ''' When called off the UI thread, it re-invokes itself synchronously on the UI thread and
    ''' returns, so the enable flags are only set there.
    ''' </summary>
    Private Sub ToggleUi(enabled As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Boolean)(AddressOf ToggleUi), enabled)
            Return
        End If

        lstReleases.Enabled = enabled
        lstAssets.Enabled = enabled
        txtSaveFolder.Enabled = enabled
        btnBrowseFolder.Enabled = enabled
        btnReload.Enabled = enabled
        btnDownload.Enabled = enabled
    End Sub
    ''' <summary>
    ''' Clamps to the bar range before assigning, since ProgressBar.Value throws outside it; a
    ''' computed 105 becomes 100.
    ''' </summary>
    Private Sub SetProgress(value As Integer)
        If pbDownload.InvokeRequired Then
            pbDownload.Invoke(New Action(Of Integer)(AddressOf SetProgress), value)
            Return
        End If
        If value < pbDownload.Minimum Then value = pbDownload.Minimum
        If value > pbDownload.Maximum Then value = pbDownload.Maximum
        pbDownload.Value = value
    End Sub
    ''' <summary>
    ''' Marshals in the same way as ToggleUi, so download code may call it from any thread.
    ''' </summary>
    Private Sub SetStatus(text As String)
        If lblStatus.InvokeRequired Then
            lblStatus.Invoke(New Action(Of String)(AddressOf SetStatus), text)
            Return
        End If
        lblStatus.Text = text
    End Sub

    ''' <summary>
    ''' 保存先フォルダを既定(exeと同じ場所)に設定し、
    ''' 環境情報を表示して
    ''' GitHub からリリース一覧を取得する
    ''' </summary>
    Private Async Sub FormWhisperDownloader_Load(sender As Object, e As EventArgs)
        ' 保存先デフォルト = exe と同じフォルダ
        txtSaveFolder.Text = Application.StartupPath

        ' 環境情報の表示を更新
        lblEnv.Text = BuildEnvSummary()

        ' GitHubリリース取得
        Await LoadReleasesAsync()
    End Sub


    ''' <summary>
    ''' Reuses the same loader as the form load, which also disables the UI while it runs.
    ''' </summary>
    Private Async Sub BtnReload_Click(sender As Object, e As EventArgs)
        Await LoadReleasesAsync()
    End Sub
    ''' <summary>
    ''' Validates the folder first and the asset second, then downloads and extracts, re-enabling
    ''' the UI whatever the outcome.
    ''' </summary>
    Private Async Sub BtnDownload_Click(sender As Object, e As EventArgs)
        ' 保存先
        Dim folder As String = txtSaveFolder.Text.Trim()

        If System.String.IsNullOrWhiteSpace(folder) Then
            folder = Application.StartupPath
        End If
        ' A missing folder is created; if that fails, the method stops before any download starts.
        If Not System.IO.Directory.Exists(folder) Then
            Try
                System.IO.Directory.CreateDirectory(folder)
            Catch ex As Exception
                MessageBox.Show(Me, $"保存先フォルダを作成できませんでした。{Environment.NewLine}{ex.Message}",
                            "フォルダエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If

        ' アセット
        Dim item = TryCast(lstAssets.SelectedItem, AssetItem)
        If item Is Nothing OrElse item.Asset Is Nothing Then
            MessageBox.Show(Me, "ダウンロードするアセットを選択してください。", "確認",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim asset As GitHubAsset = item.Asset
        ' The saved file takes the asset's own name, and an existing file with that name is
        ' overwritten by FileMode.Create in DownloadAssetAsync.
        Dim destPath As String = IO.Path.Combine(folder, asset.Name)

        ' The UI is disabled so a second download or reload cannot start while this one runs.
        ToggleUi(False)
        SetStatus("ダウンロード中 …")
        SetProgress(0)

        Try
            ' The API size is passed as a fallback total for progress when the server sends no
            ' Content-Length.
            Await DownloadAssetAsync(asset.BrowserDownloadUrl, destPath, asset.Size)
            ' Execution resumes on the UI thread after the Await, so the extraction that follows
            ' runs synchronously there and the form does not respond until it finishes.
            SetStatus("ダウンロード完了。展開中 …")

            ' ★ ダウンロード完了後に解凍
            ExtractZipToOwnFolder(destPath)

        Catch ex As Exception
            ' Extraction errors arrive wrapped, so this shows the generic outer message.
            SetStatus("ダウンロード / 展開エラー: " & ex.Message)
            MessageBox.Show(Me, "ダウンロードまたは解凍中にエラーが発生しました。" &
                Environment.NewLine & ex.Message,
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on both success and failure, so controls are never left disabled.
            ToggleUi(True)
        End Try
    End Sub


    ''' <summary>
    ''' GitHub リリース一覧を取得し、
    ''' リリース一覧に必要情報を格納
    ''' </summary>
    Private Async Function LoadReleasesAsync() As Task
        ' Fetches and parses the release list, then refills lstReleases; errors are reported to
        ' the user and not rethrown.
        ToggleUi(False)
        SetStatus("リリース一覧を取得中 …")
        SetProgress(0)

        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(60)
                ' GitHub's API rejects requests that have no User-Agent header.
                client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

                Using response As HttpResponseMessage = Await client.GetAsync(apiUrl)
                    response.EnsureSuccessStatusCode()
                    Using stream As Stream = Await response.Content.ReadAsStreamAsync()

                        Dim ser As New DataContractJsonSerializer(GetType(List(Of GitHubRelease)))
                        ' Assigned only after the whole body parses, so a failed request leaves
                        ' both the previous releases and the list boxes unchanged.
                        releases = DirectCast(ser.ReadObject(stream), List(Of GitHubRelease))
                    End Using
                End Using
            End Using

            ' GUI に反映
            lstReleases.Items.Clear()
            ' Cleared explicitly because its items belonged to the previous release list.
            lstAssets.Items.Clear()

            If releases IsNot Nothing Then
                For Each r As GitHubRelease In releases
                    ' Shows the tag and falls back to the release name when the tag is empty.
                    Dim display As String = If(String.IsNullOrEmpty(r.TagName), r.Name, r.TagName)
                    lstReleases.Items.Add(display)
                Next
            End If

            SetStatus("リリース一覧取得完了。ダウンロードしたいバージョンを選択してください。")
            ' Progress is reset because this operation reports no percentage.
            SetProgress(0)

        Catch ex As Exception
            SetStatus("リリース取得エラー: " & ex.Message)
            MessageBox.Show(Me, "GitHub からリリース一覧の取得に失敗しました。" &
                            Environment.NewLine & ex.Message,
                            "通信エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ToggleUi(True)
        End Try
    End Function
    ''' <summary>
    ''' 1つの asset を非同期ダウンロードし、
    ''' destPath に保存してプログレス更新する
    ''' </summary>
    Private Async Function DownloadAssetAsync(url As String, destPath As String, expectedSize As Long) As Task
        ' Streams the body to destPath in 8 KB chunks, updating progress and status after each
        ' chunk when a total size is known.
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromMinutes(30) ' 大容量想定

            client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

            ' ResponseHeadersRead returns as soon as the headers arrive, so the body is read
            ' incrementally instead of being buffered in memory first.
            Using response As HttpResponseMessage = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                ' Stays -1 when neither Content-Length nor the API size is available, in which
                ' case only the final 100% is shown.
                Dim actualSize As Long = -1
                If response.Content.Headers.ContentLength.HasValue Then
                    actualSize = response.Content.Headers.ContentLength.Value
                ElseIf expectedSize > 0 Then
                    actualSize = expectedSize
                End If

                Using stream As Stream = Await response.Content.ReadAsStreamAsync()
                    ' FileMode.Create truncates any existing file, and FileShare.None blocks other
                    ' access while writing.
                    Using fs As New FileStream(destPath, FileMode.Create, FileAccess.Write, FileShare.None)
                        Dim buffer(8191) As Byte
                        Dim totalRead As Long = 0
                        Dim read As Integer

                        Do
                            read = Await stream.ReadAsync(buffer, 0, buffer.Length)
                            If read = 0 Then
                                Exit Do
                            End If

                            Await fs.WriteAsync(buffer, 0, read)
                            totalRead += read

                            If actualSize > 0 Then
                                ' With 52,428,800 total bytes and 10,485,760 read, percent is 20
                                ' and the status shows 10.0/50.0 MB.
                                Dim percent As Integer = CInt(totalRead * 100.0 / actualSize)
                                SetProgress(percent)
                                SetStatus($"ダウンロード中 … {(totalRead / 1024.0 / 1024.0).ToString("F1")}/{(actualSize / 1024.0 / 1024.0).ToString("F1")} MB")
                            End If
                        Loop
                    End Using
                End Using
            End Using
        End Using

        ' Runs only after the stream ends without error, so the bar reaches 100 even when no total
        ' was known.
        SetProgress(100)
        SetStatus("ダウンロード完了。")
    End Function

End Class
