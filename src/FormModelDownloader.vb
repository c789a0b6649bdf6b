' Shows a fixed-size dialog that lists model .bin files grouped by size family, downloads the
' chosen file into a folder and passes the saved path back to the owning form. On load it reads a
' JSON size cache from the local application data folder and fetches the file list from the
' Hugging Face models API. If that fetch fails or finds no .bin files, it uses a built-in list
' instead. It then merges cached sizes into the list, fills the family list and re-queries any
' size that is missing or older than 30 days, at most three at a time. allModels and _sizeCache
' are the shared state: the list view reads from allModels, while downloads and size checks write
' sizes into its items and into the cache. The cache is written back to disk after each batch. The
' family selection, the refresh button and the download button all re-enter this flow through
' async event handlers.
Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json

Public Class FormModelDownloader

    ''' <summary>
    ''' Receives the saved model path through SetModelPath after a successful download. When it is
    ''' Nothing, the download still completes but no path is handed back.
    ''' </summary>
    Private ReadOnly _owner As Form1

    ' コントロール類
    Private lstFamily As ListBox
    Private lvModels As ListView
    Private lblFolder As Label
    Private txtFolder As TextBox
    Private btnBrowse As Button
    Private btnRefresh As Button
    Private btnDownload As Button
    Private lblStatus As Label
    Private pbProgress As ProgressBar

    ' VADモデル（.onnx）用
    Private btnVadDownload As Button

    ' ツールチップ
    Private tt As ToolTip

    ' モデル一覧
    Private ReadOnly allModels As New List(Of ModelItem)()

    ' サイズキャッシュ（ローカル保存）
    ' 30日超だけ更新対象にする
    Private Const CACHE_FILE_NAME As String = "whisper_model_size_cache.json"
    ''' <summary>
    ''' Folder under the user's local application data that holds the size cache file.
    ''' EnsureAppDataDir creates it on demand.
    ''' </summary>
    Private ReadOnly _appDataDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WhisperCPP EasyTranscriber")
    Private ReadOnly _cachePath As String
    ''' <summary>
    ''' Keyed by model file name with a case-insensitive comparer, so a file name whose case differs
    ''' still finds its entry. LoadSizeCacheFromDisk replaces this instance rather than filling it.
    ''' </summary>
    Private _sizeCache As New Dictionary(Of String, SizeCacheEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' IsCacheStale uses a strict greater-than on this age. An entry checked exactly 30 days ago
    ''' still counts as fresh; one checked 30 days and a second ago is stale.
    ''' </summary>
    Private Shared ReadOnly CACHE_MAX_AGE As TimeSpan = TimeSpan.FromDays(30)

    ''' <summary>
    ''' _cachePath is set before the Load handler can run. The controls are built here so that every
    ''' handler attached afterwards finds them already created.
    ''' </summary>
    Public Sub New(owner As Form1)
        _owner = owner
        _cachePath = Path.Combine(_appDataDir, CACHE_FILE_NAME)
        BuildLayout()

        AddHandler Me.Load, AddressOf FormModelDownloader_Load
        AddHandler Me.Resize, AddressOf FormModelDownloader_Resize
    End Sub

    ''' <summary>
    ''' Each control is placed from the Right or Bottom of one created before it, so the creation
    ''' order matters. For example, lstFamily ends at 8 + 120 = 128, so the model list starts at x =
    ''' 136.
    ''' </summary>
    Private Sub BuildLayout()
        Me.Text = "Whisper モデルダウンローダー"
        Me.Font = New Font("Meiryo UI", 9.0F)
        Me.Width = 720
        Me.Height = 360
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' ツールチップ
        tt = New ToolTip()
        ' Delays are in milliseconds: a tooltip appears after 460 ms and stays visible for 20
        ' seconds.
        tt.AutoPopDelay = 20000
        tt.InitialDelay = 460
        tt.ReshowDelay = 100
        tt.ShowAlways = True

        Dim margin = 8

        ' ===== 左カラム：カテゴリ =====
        Dim leftWidth = 120
        ' Both lists share this height so that their bottoms line up. The folder row then starts
        ' at lvModels.Bottom + 10 = 8 + 225 + 10 = 243.
        Dim listAreaHeight = 225

        lstFamily = New ListBox() With {
            .Left = margin,
            .Top = margin,
            .Width = leftWidth,
            .Height = listAreaHeight,
            .IntegralHeight = False,
            .Anchor = (AnchorStyles.Top Or AnchorStyles.Left)
        }
        Me.Controls.Add(lstFamily)
        AddHandler lstFamily.SelectedIndexChanged, AddressOf lstFamily_SelectedIndexChanged

        ' ===== 右カラム：モデル一覧 =====
        lvModels = New ListView() With {
            .Left = lstFamily.Right + margin,
            .Top = margin,
            .Width = Me.ClientSize.Width - (lstFamily.Right + margin * 2),
            .Height = listAreaHeight,
            .View = View.Details,
            .FullRowSelect = True,
            .HideSelection = False,
            .MultiSelect = False,
            .Anchor = (AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right)
        }
        ' Per-item tooltips carry the text from DescribeModel, which is set for each row in
        ' ShowModelsForFamily and RefreshVisibleListItemSize.
        lvModels.ShowItemToolTips = True

        ' 初期列幅（リサイズ時に調整）
        lvModels.Columns.Clear()
        ' These starting widths are overwritten by AdjustListViewColumns at the end of BuildLayout
        ' and again on every resize.
        lvModels.Columns.Add("ファイル名", 420)
        lvModels.Columns.Add("サイズ", 95, HorizontalAlignment.Right)

        Me.Controls.Add(lvModels)
        ' A double-click goes through the download button, so it follows the same checks and the
        ' same enabled state.
        AddHandler lvModels.DoubleClick, AddressOf lvModels_DoubleClick

        ' ===== 下段：フォルダ・ステータス・ボタン =====
        Dim bottomY As Integer = lvModels.Bottom + 10

        ' The bottom row is anchored to the bottom edge, so it keeps its distance from that edge
        ' when the form height changes.
        lblFolder = New Label() With {
            .Text = "保存先フォルダ:",
            .Left = lstFamily.Left,
            .Top = bottomY,
            .Width = 100,
            .Anchor = (AnchorStyles.Left Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(lblFolder)

        ' The text box is anchored on both sides while the buttons to its right are anchored right
        ' only. A change in width therefore stretches the box and keeps the buttons against the
        ' right edge.
        txtFolder = New TextBox() With {
            .Left = lblFolder.Right + 4,
            .Top = lblFolder.Top - 2,
            .Width = 360,
            .Anchor = (AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(txtFolder)

        btnBrowse = New Button() With {
            .Text = "...",
            .Left = txtFolder.Right + 4,
            .Top = txtFolder.Top - 1,
            .Width = 32,
            .Anchor = (AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(btnBrowse)
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click

        btnRefresh = New Button() With {
            .Text = "再取得",
            .Left = btnBrowse.Right + 8,
            .Top = txtFolder.Top - 1,
            .Width = 70,
            .Anchor = (AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(btnRefresh)
        AddHandler btnRefresh.Click, AddressOf btnRefresh_Click

        btnDownload = New Button() With {
            .Text = "ダウンロード",
            .Left = btnRefresh.Right + 8,
            .Top = txtFolder.Top - 1,
            .Width = 100,
            .Anchor = (AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(btnDownload)
        AddHandler btnDownload.Click, AddressOf btnDownload_Click

        ' Starts empty. SetStatus writes to it from both the UI thread and background tasks.
        lblStatus = New Label() With {
            .Text = "",
            .Left = lstFamily.Left,
            .Top = txtFolder.Bottom + 8,
            .Width = Me.ClientSize.Width - margin * 2,
            .Height = 18,
            .Anchor = (AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(lblStatus)

        ' The 0..100 range matches the clamp in SetProgress, so a percentage can be passed
        ' straight in.
        pbProgress = New ProgressBar() With {
            .Left = lstFamily.Left,
            .Top = lblStatus.Bottom + 4,
            .Width = Me.ClientSize.Width - margin * 2,
            .Height = 16,
            .Minimum = 0,
            .Maximum = 100,
            .Anchor = (AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom)
        }
        Me.Controls.Add(pbProgress)

        ' ===== ツールチップ設定 =====
        tt.SetToolTip(Me, "Whisper.cpp の「モデルファイル（.bin）」をダウンロードする画面です。" &
                          Environment.NewLine & "左でカテゴリを選び、右でファイルを選択します。")

        tt.SetToolTip(lstFamily, "モデルのサイズカテゴリです。" &
                                 Environment.NewLine & "tiny → base → small → medium → large の順に重くなります。")

        tt.SetToolTip(lvModels, "モデル一覧です。" &
                                Environment.NewLine & "サイズはローカルキャッシュと、30日超のときだけHEAD/Rangeで更新します。")

        tt.SetToolTip(txtFolder, "モデルを保存するフォルダです。" &
                                 Environment.NewLine & "空または存在しない場合は、アプリのフォルダに保存します。")

        tt.SetToolTip(btnBrowse, "保存先フォルダを選択します。")

        tt.SetToolTip(btnRefresh, "オンラインからモデル一覧を再取得します。" &
                                  Environment.NewLine & "同時に、30日以上古い/未取得のサイズだけ更新対象になります。")

        tt.SetToolTip(btnDownload, "選択中のモデルをダウンロードします。完了後メイン画面へ自動反映します。")

        tt.SetToolTip(pbProgress, "ダウンロード進捗です。")

        ' 幅に応じてリストビュー列幅を再配分
        AdjustListViewColumns()

        ' フォームの高さをコントロール下端に合わせて調整
        Dim bottomMargin As Integer = 8
        ' Shrinks or grows the client height so the form ends 8 pixels below the progress bar. The
        ' width stays as the fixed 720-pixel window gives it.
        Me.ClientSize = New Size(Me.ClientSize.Width, pbProgress.Bottom + bottomMargin)
    End Sub

    ''' <summary>
    ''' Resizing only redistributes the list view columns; the other controls follow their anchors.
    ''' </summary>
    Private Sub FormModelDownloader_Resize(sender As Object, e As EventArgs)
        AdjustListViewColumns()
    End Sub

    ''' <summary>
    ''' The size column is held at 95 pixels, and the name column takes the rest of the client width
    ''' minus 8 pixels, with a minimum of 120. For example, a client width of 560 gives 560 - 95 - 8
    ''' = 457 for the name column. The early returns cover calls made before the columns exist, and
    ''' any exception is ignored so that layout cannot fail.
    ''' </summary>
    Private Sub AdjustListViewColumns()
        Try
            If lvModels Is Nothing Then Return
            If lvModels.Columns.Count < 2 Then Return

            ' サイズ列は常に適正幅を保つ
            Dim sizeColWidth As Integer = 95
            lvModels.Columns(1).Width = sizeColWidth

            ' 残りをファイル名に割り当て（リストビューの中身サイズに追従）
            Dim totalWidth As Integer = lvModels.ClientSize.Width
            Dim nameColWidth As Integer = totalWidth - sizeColWidth - 8
            If nameColWidth < 120 Then nameColWidth = 120

            lvModels.Columns(0).Width = nameColWidth
        Catch
            ' 何もしない
        End Try
    End Sub

    '==============================
    '  キャッシュ保存先・排他
    '==============================
    Private Sub EnsureAppDataDir()
        ' A failure here is ignored. The cache read and write that follow each sit in their own
        ' Try, so the cache simply stays in memory only.
        Try
            If Not Directory.Exists(_appDataDir) Then
                Directory.CreateDirectory(_appDataDir)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Background size-check tasks call this, so it re-enters itself on the UI thread through
    ''' Invoke. Invoke waits until the UI thread has set the text.
    ''' </summary>
    Private Sub SetStatus(text As String)
        If lblStatus.InvokeRequired Then
            lblStatus.Invoke(New Action(Of String)(AddressOf SetStatus), text)
        Else
            lblStatus.Text = text
        End If
    End Sub

    ''' <summary>
    ''' The value is clamped before it is marshalled, so ProgressBar.Value never receives anything
    ''' outside 0..100; for example, 105 becomes 100.
    ''' </summary>
    Private Sub SetProgress(value As Integer)
        If value < 0 Then value = 0
        If value > 100 Then value = 100

        If pbProgress.InvokeRequired Then
            pbProgress.Invoke(New Action(Of Integer)(AddressOf SetProgress), value)
        Else
            pbProgress.Value = value
        End If
    End Sub

    ' =========================================
    ' フォールバック（取得できなかったとき用）
    ' =========================================
    Private Sub BuildFallbackModelList()
        ' Clearing first makes this list replace anything a partial online load left behind. Every
        ' size starts at 0, meaning unknown, so ApplySizeCacheToModels and the stale-size refresh
        ' fill sizes in later.
        allModels.Clear()

        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny.bin",
            .FileName = "ggml-tiny.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny-q5_1.bin",
            .FileName = "ggml-tiny-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny-q8_0.bin",
            .FileName = "ggml-tiny-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny.en.bin",
            .FileName = "ggml-tiny.en.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny.en.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny.en-q5_1.bin",
            .FileName = "ggml-tiny.en-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny.en-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "tiny",
            .DisplayName = "ggml-tiny.en-q8_0.bin",
            .FileName = "ggml-tiny.en-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-tiny.en-q8_0.bin"
        })

        ' Within a family, rows are shown in the order they are added here, because
        ' ShowModelsForFamily keeps the list order.
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base.bin",
            .FileName = "ggml-base.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base-q5_1.bin",
            .FileName = "ggml-base-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base-q8_0.bin",
            .FileName = "ggml-base-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base.en.bin",
            .FileName = "ggml-base.en.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base.en.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base.en-q5_1.bin",
            .FileName = "ggml-base.en-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base.en-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "base",
            .DisplayName = "ggml-base.en-q8_0.bin",
            .FileName = "ggml-base.en-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-base.en-q8_0.bin"
        })

        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small.bin",
            .FileName = "ggml-small.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small-q5_1.bin",
            .FileName = "ggml-small-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small-q8_0.bin",
            .FileName = "ggml-small-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small.en.bin",
            .FileName = "ggml-small.en.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small.en.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small.en-q5_1.bin",
            .FileName = "ggml-small.en-q5_1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small.en-q5_1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small.en-q8_0.bin",
            .FileName = "ggml-small.en-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small.en-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "small",
            .DisplayName = "ggml-small.en-tdrz.bin",
            .FileName = "ggml-small.en-tdrz.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-small.en-tdrz.bin"
        })

        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium.bin",
            .FileName = "ggml-medium.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium-q5_0.bin",
            .FileName = "ggml-medium-q5_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium-q5_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium-q8_0.bin",
            .FileName = "ggml-medium-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium.en.bin",
            .FileName = "ggml-medium.en.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium.en.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium.en-q5_0.bin",
            .FileName = "ggml-medium.en-q5_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium.en-q5_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "medium",
            .DisplayName = "ggml-medium.en-q8_0.bin",
            .FileName = "ggml-medium.en-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-medium.en-q8_0.bin"
        })

        ' Every fallback URL uses the same resolve/main path that TryLoadFromHuggingFaceAsync
        ' builds for the online list, so HfUrl rewrites both the same way.
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v1.bin",
            .FileName = "ggml-large-v1.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v1.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v2.bin",
            .FileName = "ggml-large-v2.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v2.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v2-q5_0.bin",
            .FileName = "ggml-large-v2-q5_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v2-q5_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v2-q8_0.bin",
            .FileName = "ggml-large-v2-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v2-q8_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v3.bin",
            .FileName = "ggml-large-v3.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v3.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v3-q5_0.bin",
            .FileName = "ggml-large-v3-q5_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v3-q5_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v3-turbo.bin",
            .FileName = "ggml-large-v3-turbo.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v3-turbo.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v3-turbo-q5_0.bin",
            .FileName = "ggml-large-v3-turbo-q5_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v3-turbo-q5_0.bin"
        })
        allModels.Add(New ModelItem() With {
            .Family = "large",
            .DisplayName = "ggml-large-v3-turbo-q8_0.bin",
            .FileName = "ggml-large-v3-turbo-q8_0.bin",
            .DownloadUrl = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/ggml-large-v3-turbo-q8_0.bin"
        })
    End Sub

    ''' <summary>
    ''' Families are ordered tiny, base, small, medium, large. Any other family name, such as
    ''' "other", gets key 10 and sorts alphabetically after them. Items.Clear drops the selection,
    ''' so setting SelectedIndex to 0 raises SelectedIndexChanged. That handler fills the model list
    ''' and starts a size refresh for the first family.
    ''' </summary>
    Private Sub BuildFamilyListAndView()
        lstFamily.Items.Clear()

        Dim families As IEnumerable(Of String) =
            allModels.
            Select(Function(m) m.Family).
            Distinct().
            OrderBy(Function(x)
                        Select Case x
                            Case "tiny" : Return 0
                            Case "base" : Return 1
                            Case "small" : Return 2
                            Case "medium" : Return 3
                            Case "large" : Return 4
                            Case Else : Return 10
                        End Select
                    End Function).
            ThenBy(Function(x) x)

        For Each fam In families
            lstFamily.Items.Add(fam)
        Next

        ' With no families there is no selection event, so the model list has to be cleared
        ' directly here.
        If lstFamily.Items.Count > 0 Then
            lstFamily.SelectedIndex = 0
        Else
            lvModels.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' BeginUpdate and EndUpdate must stay paired, which is why the early return also calls
    ''' EndUpdate. Each row keeps its ModelItem in Tag; the download button and
    ''' RefreshVisibleListItemSize both find the model through that reference.
    ''' </summary>
    Private Sub ShowModelsForFamily(family As String)
        lvModels.BeginUpdate()
        lvModels.Items.Clear()

        If String.IsNullOrEmpty(family) Then
            lvModels.EndUpdate()
            Return
        End If

        ' The family match is an exact, case-sensitive equality test. Family names must therefore
        ' be spelled exactly as assigned in TryLoadFromHuggingFaceAsync or BuildFallbackModelList.
        For Each mi In allModels.Where(Function(x) x.Family = family)
            Dim lvi As New ListViewItem(mi.DisplayName)
            lvi.SubItems.Add(mi.SizeMbText)
            lvi.Tag = mi

            ' リストビュー側にも説明を付ける
            lvi.ToolTipText = DescribeModel(mi)

            lvModels.Items.Add(lvi)
        Next

        lvModels.EndUpdate()

        ' 追加後に幅を再配分
        AdjustListViewColumns()
    End Sub

    ''' <summary>
    ''' The dialog opens at the current folder when it exists and at the application folder
    ''' otherwise. Cancelling leaves the text box unchanged.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.SelectedPath = If(Directory.Exists(txtFolder.Text),
                                  txtFolder.Text,
                                  Application.StartupPath)
            dlg.Description = "モデルを保存するフォルダを選択してください。"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtFolder.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Both buttons are disabled while a list load or a download runs, so a double-click during
    ''' those does nothing.
    ''' </summary>
    Private Sub lvModels_DoubleClick(sender As Object, e As EventArgs)
        ' ダブルクリックでもDL開始
        If btnDownload.Enabled Then
            btnDownload.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Builds the row tooltip from the family and from substrings of the lower-cased file name. For
    ''' "ggml-large-v3-turbo-q5_0.bin", the family gives the large line. The name has no ".en" or
    ''' "en-", so it is described as multilingual, and "turbo" and "q5" each add a line. A blank
    ''' FileName becomes "", so the substring tests never see Nothing.
    ''' </summary>
    Private Function DescribeModel(mi As ModelItem) As String
        Dim fn = If(mi.FileName, "")
        Dim name = fn.ToLowerInvariant()

        Dim sb As New StringBuilder()
        sb.AppendLine("モデルファイルの説明")
        sb.AppendLine("――――――――――――――――――")
        sb.AppendLine("ファイル名: " & fn)
        sb.AppendLine("サイズ: " & mi.SizeMbText)
        sb.AppendLine("")

        ' --- サイズ帯の目安 ---
        sb.AppendLine("目安:")
        ' Compared exactly against the family names. "other" and any unexpected value fall to Case
        ' Else.
        Select Case mi.Family
            Case "tiny"
                sb.AppendLine("・tiny: 最軽量。とにかく速く試したい向け。精度は控えめ。")
            Case "base"
                sb.AppendLine("・base: 軽さと精度のバランス型。まずの動作確認にもおすすめ。")
            Case "small"
                sb.AppendLine("・small: 実用ラインに入りやすい。精度と速度のバランスが良い傾向。")
            Case "medium"
                sb.AppendLine("・medium: 精度重視寄り。処理時間/メモリも増えます。")
            Case "large"
                sb.AppendLine("・large: 精度最優先。")
            Case Else
                sb.AppendLine("・分類不明: ファイル名から判断しづらいモデルです。")
        End Select

        sb.AppendLine("")
        sb.AppendLine("名前の見方:")

        ' --- en / turbo ---
        If name.Contains(".en") OrElse name.Contains("en-") Then
            sb.AppendLine("・en: 英語専用モデルです。")
        Else
            sb.AppendLine("・（enなし）: 多言語モデルです。日本語はこちらが基本です。")
        End If

        If name.Contains("turbo") Then
            sb.AppendLine("・turbo: 速度寄りの派生モデルです。")
        End If

        ' --- 量子化（qX 系）---
        If name.Contains("q8_0") Then
            sb.AppendLine("・q8_0: 量子化が弱め（サイズ大きめ/精度寄り/メモリ多め）。")
        ElseIf name.Contains("q5_") OrElse name.Contains("q5") Then
            sb.AppendLine("・q5系: 量子化で軽量化（サイズ小さめ/速度寄り/精度は少し落ちる可能性）。")
        ElseIf name.Contains("q4_") OrElse name.Contains("q4") Then
            sb.AppendLine("・q4系: さらに軽量化（速い/小さいが、条件で精度差が出やすい）。")
        Else
            sb.AppendLine("・（qXが無い）: 非量子化（サイズ大きめ/精度寄り）です。")
        End If

        sb.AppendLine("")
        sb.AppendLine("おすすめの選び方:")
        sb.AppendLine("・まず: base / small の多言語モデルで動作確認。")
        sb.AppendLine("・精度を上げたい: medium → large")
        sb.AppendLine("・軽くしたい/速くしたい: q5 / q4 系を検討して下さい。")

        sb.AppendLine("")
        sb.AppendLine("※この画面でDLしたファイルは、完了後にメイン画面へ自動で反映されます。")

        ' TrimEnd drops the trailing newline that the last AppendLine adds.
        Return sb.ToString().TrimEnd()
    End Function

    '==============================
    '  サイズキャッシュ管理
    '==============================
    <DataContract>
    Private Class SizeCacheEntry
        ''' <summary>
        ''' Newtonsoft.Json honours DataContract and DataMember, so only these two properties are
        ''' written, under the keys sizeBytes and checkedUtc. Values are stamped with
        ''' DateTime.UtcNow, so ages compare in UTC.
        ''' </summary>
        <DataMember(Name:="sizeBytes")>
        Public Property SizeBytes As Long

        <DataMember(Name:="checkedUtc")>
        Public Property CheckedUtc As DateTime
    End Class

    ''' <summary>
    ''' A missing file, an empty file, a null result or any read or parse failure leaves an empty
    ''' cache. Every size then counts as stale and is queried again.
    ''' </summary>
    Private Sub LoadSizeCacheFromDisk()
        Try
            EnsureAppDataDir()
            _sizeCache.Clear()

            If Not File.Exists(_cachePath) Then Return

            Dim json = File.ReadAllText(_cachePath, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(json) Then Return

            Dim loaded = JsonConvert.DeserializeObject(Of Dictionary(Of String, SizeCacheEntry))(json)
            If loaded Is Nothing Then Return

            ' The deserialized dictionary is copied with the case-insensitive comparer applied. If
            ' two keys differ only in case, this copy throws, and the Catch leaves an empty cache.
            _sizeCache = New Dictionary(Of String, SizeCacheEntry)(loaded, StringComparer.OrdinalIgnoreCase)
        Catch
            _sizeCache = New Dictionary(Of String, SizeCacheEntry)(StringComparer.OrdinalIgnoreCase)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole cache each time, indented. A write failure is ignored, so the cache is
    ''' only a best-effort store.
    ''' </summary>
    Private Sub SaveSizeCacheToDisk()
        Try
            EnsureAppDataDir()
            Dim json = JsonConvert.SerializeObject(_sizeCache, Formatting.Indented)
            File.WriteAllText(_cachePath, json, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' キャッシュをModelItemへ反映（サイズが0だけはキャッシュで補う）
    ''' </summary>
    Private Sub ApplySizeCacheToModels()
        ' With an empty cache nothing is recorded or saved here. Online sizes reach the cache
        ' later through UpdateSizeCache, called from downloads and size refreshes.
        If _sizeCache Is Nothing OrElse _sizeCache.Count = 0 Then Return

        For Each m In allModels
            If m Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(m.FileName) Then Continue For

            ' A size already on the model wins over the cached one. Its check time is reset to
            ' now, so IsCacheStale will not flag it again for 30 days.
            If m.SizeBytes > 0 Then
                ' 新しく取得してるものがあればキャッシュ日時も更新
                UpdateSizeCache(m.FileName, m.SizeBytes, DateTime.UtcNow)
                Continue For
            End If

            Dim ce As SizeCacheEntry = Nothing
            ' Only a positive cached size fills in a missing one; zero entries are left unused.
            If _sizeCache.TryGetValue(m.FileName, ce) Then
                If ce IsNot Nothing AndAlso ce.SizeBytes > 0 Then
                    m.SizeBytes = ce.SizeBytes
                End If
            End If
        Next

        ' Saves even when nothing changed in this pass.
        SaveSizeCacheToDisk()
    End Sub

    ''' <summary>
    ''' Blank names and non-positive sizes are dropped, so the cache never holds a zero size. An
    ''' existing entry is changed in place, and a new name gets a new entry.
    ''' </summary>
    Private Sub UpdateSizeCache(fileName As String, sizeBytes As Long, checkedUtc As DateTime)
        If String.IsNullOrWhiteSpace(fileName) Then Return
        If sizeBytes <= 0 Then Return

        Dim ce As SizeCacheEntry = Nothing
        If _sizeCache IsNot Nothing AndAlso _sizeCache.TryGetValue(fileName, ce) Then
            ce.SizeBytes = sizeBytes
            ce.CheckedUtc = checkedUtc
        Else
            _sizeCache(fileName) = New SizeCacheEntry() With {
                .SizeBytes = sizeBytes,
                .CheckedUtc = checkedUtc
            }
        End If
    End Sub

    ''' <summary>
    ''' A blank name, a missing entry or a zero size counts as stale; otherwise only the age
    ''' decides. For example, a check made 31 days ago is stale and one made 29 days ago is fresh.
    ''' </summary>
    Private Function IsCacheStale(fileName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) Then Return True
        If _sizeCache Is Nothing Then Return True

        Dim ce As SizeCacheEntry = Nothing
        If Not _sizeCache.TryGetValue(fileName, ce) Then Return True
        If ce Is Nothing OrElse ce.SizeBytes <= 0 Then Return True

        Dim age = DateTime.UtcNow - ce.CheckedUtc
        Return (age > CACHE_MAX_AGE)
    End Function

    ''' <summary>
    ''' 表示中のListViewを、キャッシュ反映後に更新
    ''' </summary>
    Private Sub RefreshVisibleListItemSize(mi As ModelItem)
        ' Background tasks call this, so it re-enters itself on the UI thread through Invoke. Only
        ' the first row with the same file name, compared case-insensitively, is updated. When
        ' that model's family is not the one displayed, no row matches and nothing changes.
        Try
            If lvModels Is Nothing OrElse mi Is Nothing Then Return

            If lvModels.InvokeRequired Then
                lvModels.Invoke(New Action(Of ModelItem)(AddressOf RefreshVisibleListItemSize), mi)
                Return
            End If

            For Each item As ListViewItem In lvModels.Items
                Dim t = TryCast(item.Tag, ModelItem)
                If t IsNot Nothing AndAlso String.Equals(t.FileName, mi.FileName, StringComparison.OrdinalIgnoreCase) Then
                    If item.SubItems.Count >= 2 Then
                        item.SubItems(1).Text = mi.SizeMbText
                    End If
                    item.ToolTipText = DescribeModel(mi)
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    ' ===============================
    '  内部クラス／DataContract
    ' ===============================
    Private Class ModelItem
        ''' <summary>
        ''' FileName is both the cache key and the name the file is saved under; Family decides
        ''' which list a model appears in.
        ''' </summary>
        Public Property Family As String
        Public Property DisplayName As String
        Public Property FileName As String
        Public Property DownloadUrl As String
        ''' <summary>
        ''' 0 means the size is unknown. The download button then asks for confirmation, and
        ''' RefreshStaleSizesAsync treats the model as stale.
        ''' </summary>
        Public Property SizeBytes As Long

        Public ReadOnly Property SizeMbText As String
            Get
                If SizeBytes <= 0 Then Return "不明"
                ' Divides by 1024 × 1024 and formats with one decimal. For example, 77,691,713
                ' bytes gives 74.09, shown as "74.1 MB".
                Return (SizeBytes / (1024.0 * 1024.0)).ToString("0.0 MB")
            End Get
        End Property
    End Class

    <DataContract>
    Friend Class HfModelDetail
        <DataMember(Name:="id")>
        Public Property Id As String

        <DataMember(Name:="siblings")>
        Public Property Files As List(Of HfFile)
    End Class

    <DataContract>
    Friend Class HfFile
        <DataMember(Name:="rfilename")>
        Public Property FileName As String

        <DataMember(Name:="size")>
        Public Property Size As Long

        ''' <summary>
        ''' Mapped but unused; TryLoadFromHuggingFaceAsync builds its own download URL from the file
        ''' name.
        ''' </summary>
        <DataMember(Name:="download_url")>
        Public Property DownloadUrl As String
    End Class

    Private Async Sub FormModelDownloader_Load(sender As Object, e As EventArgs)
        ' Sets the protocol for the whole process, not just this form's requests.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' 保存先初期化
        txtFolder.Text = Application.StartupPath

        ' キャッシュ読込
        EnsureAppDataDir()
        ' The cache must be loaded before the list so that ApplySizeCacheToModels, inside
        ' LoadModelListAsync, can merge cached sizes. Selecting the first family during that load
        ' also starts a refresh for that family, which can overlap the full refresh started below.
        LoadSizeCacheFromDisk()

        ' 取得できればオンラインリスト（取れない場合はフォールバック）
        Await LoadModelListAsync()

        ' ロード時、30日超だけ更新（全件）
        Await RefreshStaleSizesAsync()
    End Sub

    ' =========================================
    ' HuggingFace からモデル一覧を取得（JSON対応）
    ' =========================================
    Private Async Function LoadModelListAsync() As Task
        ' Both buttons stay disabled for the whole load, and Finally re-enables them on every
        ' path. A fetch that returns False and an exception both end with the built-in list shown.
        Try
            btnRefresh.Enabled = False
            btnDownload.Enabled = False
            SetStatus("HuggingFace からモデル一覧を取得中...")
            SetProgress(0)

            Dim ok As Boolean = Await TryLoadFromHuggingFaceAsync()
            If Not ok Then
                BuildFallbackModelList()
                SetStatus("オンライン取得に失敗したため、固定リストを表示しています。")
            Else
                ' The count covers every family, not only the one shown.
                SetStatus("モデル一覧を取得しました。（" & allModels.Count & " 件）")
            End If

            ' キャッシュを反映
            ApplySizeCacheToModels()

            BuildFamilyListAndView()
            SetProgress(0)

        Catch ex As Exception
            ' The Catch repeats the fallback steps in the same order, so the list and the cache
            ' end up as they would after a failed fetch.
            BuildFallbackModelList()
            ApplySizeCacheToModels()
            BuildFamilyListAndView()
            SetStatus("モデル一覧の取得に失敗したため、固定リストを表示しています。")
            MessageBox.Show(Me,
                            "モデル一覧の取得に失敗しました。" & Environment.NewLine &
                            ex.Message & Environment.NewLine &
                            "固定のモデルリストを表示します。",
                            "エラー",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            btnRefresh.Enabled = True
            btnDownload.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' The environment variable HF_ENDPOINT, when set, stands for https://huggingface.co in every
    ''' request of the Hugging Face downloaders.
    ''' </summary>
    Friend Shared Function HfUrl(url As String) As String
        Dim endpoint As String = Environment.GetEnvironmentVariable("HF_ENDPOINT")
        If String.IsNullOrEmpty(endpoint) Then Return url
        Return url.Replace("https://huggingface.co", endpoint.TrimEnd("/"c))
    End Function

    ''' <summary>
    ''' Returns False on a non-success status, on any exception, or when no .bin file is found.
    ''' allModels is cleared only after a response has been received and parsed, so a failed request
    ''' leaves the previous list in place.
    ''' </summary>
    Private Async Function TryLoadFromHuggingFaceAsync() As Task(Of Boolean)
        Const apiUrl As String = "https://huggingface.co/api/models/ggerganov/whisper.cpp"

        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(30)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

                Dim resp = Await client.GetAsync(HfUrl(apiUrl))
                If Not resp.IsSuccessStatusCode Then
                    SetStatus("HTTPエラー: " & CInt(resp.StatusCode) & " " & resp.ReasonPhrase)
                    Return False
                End If

                Dim json As String = Await resp.Content.ReadAsStringAsync()
                Dim detail = JsonConvert.DeserializeObject(Of HfModelDetail)(json)

                allModels.Clear()

                If detail IsNot Nothing AndAlso detail.Files IsNot Nothing Then
                    For Each hf In detail.Files
                        If hf Is Nothing Then Continue For
                        If String.IsNullOrWhiteSpace(hf.FileName) Then Continue For
                        ' Only .bin files are listed; the check ignores case.
                        If Not hf.FileName.EndsWith(".bin", StringComparison.OrdinalIgnoreCase) Then Continue For

                        ' The first matching substring, tested in the order tiny, base, small,
                        ' medium, large, sets the family. For example, "ggml-large-v3-turbo.bin"
                        ' becomes large, and a name matching none of them becomes "other".
                        Dim fam As String = "other"
                        Dim name As String = hf.FileName.ToLowerInvariant()
                        If name.Contains("tiny") Then
                            fam = "tiny"
                        ElseIf name.Contains("base") Then
                            fam = "base"
                        ElseIf name.Contains("small") Then
                            fam = "small"
                        ElseIf name.Contains("medium") Then
                            fam = "medium"
                        ElseIf name.Contains("large") Then
                            fam = "large"
                        End If

                        ' Uri.EscapeDataString escapes every reserved character, including "/", so
                        ' the whole file name is sent as a single path segment.
                        Dim dlUrl As String = "https://huggingface.co/ggerganov/whisper.cpp/resolve/main/" & Uri.EscapeDataString(hf.FileName)

                        Dim mi As New ModelItem() With {
                            .Family = fam,
                            .DisplayName = hf.FileName,
                            .FileName = hf.FileName,
                            .DownloadUrl = dlUrl,
                            .SizeBytes = If(hf.Size > 0, hf.Size, 0)
                        }

                        allModels.Add(mi)
                    Next
                End If
            End Using

            ' A response without .bin files counts as a failure, so the caller shows the built-in
            ' list instead.
            If allModels.Count = 0 Then Return False
            Return True

        Catch ex As Exception
            ' The caller replaces this message with its fallback notice straight after.
            SetStatus("モデル一覧のオンライン取得で例外: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When this runs with nothing selected, fam is Nothing. The model list is then cleared, and
    ''' the refresh covers every model rather than one family.
    ''' </summary>
    Private Async Sub lstFamily_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim fam As String = TryCast(lstFamily.SelectedItem, String)
        ShowModelsForFamily(fam)

        ' 選んだカテゴリ内だけまとめて更新
        ' （ただし30日超だけ）
        Await RefreshStaleSizesAsync(fam)
    End Sub

    ''' <summary>
    ''' Reloads the list first and then queries every stale size. The reload itself triggers a
    ''' family refresh through the selection change.
    ''' </summary>
    Private Async Sub btnRefresh_Click(sender As Object, e As EventArgs)
        Await LoadModelListAsync()

        ' 押した直後に：30日超だけ全件更新（順列対応）
        Await RefreshStaleSizesAsync()
    End Sub

    ''' <summary>
    ''' Confirms before downloading a model whose size is unknown, with No as the default button. A
    ''' blank or missing folder falls back to the application folder. Finally re-enables the buttons
    ''' and clears the status and progress on every path.
    ''' </summary>
    Private Async Sub btnDownload_Click(sender As Object, e As EventArgs)
        If lvModels.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "ダウンロードするモデルを選択してください。", "情報",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim mi = TryCast(lvModels.SelectedItems(0).Tag, ModelItem)
        If mi Is Nothing Then Return

        If mi.SizeBytes <= 0 Then
            Dim msg As String =
                "このモデルはサイズ情報が未取得です。" & Environment.NewLine &
                "大きいファイルの可能性があります。" & Environment.NewLine & Environment.NewLine &
                "このままダウンロードを開始しますか？"
            Dim ans = MessageBox.Show(Me,
                msg,
                "確認",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2)

            If ans <> DialogResult.Yes Then Return
        End If

        Try
            btnDownload.Enabled = False
            btnRefresh.Enabled = False
            SetStatus("ダウンロード開始…")
            SetProgress(0)

            Dim targetFolder As String = txtFolder.Text
            If String.IsNullOrWhiteSpace(targetFolder) OrElse Not Directory.Exists(targetFolder) Then
                targetFolder = Application.StartupPath
            End If

            ' Throws on any HTTP or file failure, which the Catch below reports. On success it
            ' returns the full saved path.
            Dim savedPath As String = Await DownloadModelAsync(mi, targetFolder)

            If _owner IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedPath) Then
                _owner.SetModelPath(savedPath)
            End If

            MessageBox.Show(Me,
                            "モデルのダウンロードが完了しました。" & Environment.NewLine & savedPath,
                            "完了",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(Me,
                            "モデルのダウンロードに失敗しました。" & Environment.NewLine & ex.Message,
                            "エラー",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            btnDownload.Enabled = True
            btnRefresh.Enabled = True
            SetStatus("")
            SetProgress(0)
        End Try
    End Sub

    ''' <summary>
    ''' Streams the response into a ".part" file next to the target, showing progress. It then
    ''' replaces the target and records the size from Content-Length and from the finished file. The
    ''' awaits here resume on the UI thread, so SetProgress and SetStatus update the controls
    ''' directly.
    ''' </summary>
    Private Async Function DownloadModelAsync(mi As ModelItem, targetFolder As String) As Task(Of String)
        If mi Is Nothing OrElse String.IsNullOrWhiteSpace(mi.DownloadUrl) Then
            Throw New InvalidOperationException("モデルが選択されていません。")
        End If

        If String.IsNullOrWhiteSpace(targetFolder) Then
            targetFolder = Application.StartupPath
        End If

        Dim fileName As String = mi.FileName
        If String.IsNullOrWhiteSpace(fileName) Then
            ' Used only when FileName is blank: the last URL path segment becomes the name, for
            ' example "/…/resolve/main/ggml-tiny.bin" gives "ggml-tiny.bin".
            fileName = Path.GetFileName(New Uri(mi.DownloadUrl).AbsolutePath)
        End If

        Dim fullPath As String = Path.Combine(targetFolder, fileName)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromMinutes(30)
            client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

            ' ResponseHeadersRead returns once the headers arrive, so the body is read from the
            ' stream rather than held in memory. EnsureSuccessStatusCode throws on a non-2xx
            ' status before any file is created.
            Using resp As HttpResponseMessage = Await client.GetAsync(HfUrl(mi.DownloadUrl),
                                                                     HttpCompletionOption.ResponseHeadersRead)
                resp.EnsureSuccessStatusCode()

                ' Stays 0 when the server sends no Content-Length. Progress then shows only the
                ' megabytes read so far.
                Dim total As Long = 0
                If resp.Content.Headers.ContentLength.HasValue Then
                    total = resp.Content.Headers.ContentLength.Value
                End If

                ' The file is written under a .part name and replaces the target only when complete,
                ' so a failed download leaves a model already there as it was.
                Dim partPath As String = fullPath & ".part"
                Try
                    ' FileMode.Create truncates any ".part" file left from an earlier attempt.
                    ' FileShare.None keeps other readers out while it is being written.
                    Using stream As Stream = Await resp.Content.ReadAsStreamAsync(),
                          fs As New FileStream(partPath, FileMode.Create, FileAccess.Write, FileShare.None)

                        ' Reads in 8 KB chunks and updates progress once per chunk.
                        Dim buffer(8191) As Byte
                        Dim readBytes As Integer
                        Dim totalRead As Long = 0

                        Do
                            readBytes = Await stream.ReadAsync(buffer, 0, buffer.Length)
                            If readBytes <= 0 Then Exit Do

                            Await fs.WriteAsync(buffer, 0, readBytes)
                            totalRead += readBytes

                            If total > 0 Then
                                ' The multiplication is done in Long and the division in Double,
                                ' then CInt rounds. For example, 40,000,000 of 77,691,713 bytes
                                ' gives 51.49, which becomes 51.
                                Dim rate As Integer = CInt((totalRead * 100L) / total)
                                SetProgress(rate)
                                SetStatus($"ダウンロード中... {rate}%  ({totalRead / 1024.0 / 1024.0:F1} / {total / 1024.0 / 1024.0:F1} MB)")
                            Else
                                SetStatus($"ダウンロード中...  ({totalRead / 1024.0 / 1024.0:F1} MB)")
                            End If
                        Loop
                    End Using
                Catch
                    ' Removes the partial file and rethrows the original exception. Deleting a
                    ' file that does not exist does not throw.
                    File.Delete(partPath)
                    Throw
                End Try
                ' File.Move does not overwrite an existing file, so any older model is deleted
                ' just before the finished file takes its name.
                If File.Exists(fullPath) Then File.Delete(fullPath)
                File.Move(partPath, fullPath)

                ' Content-Length is recorded first. The length of the saved file, read below, then
                ' takes its place.
                If total > 0 Then
                    mi.SizeBytes = total
                    UpdateSizeCache(mi.FileName, total, DateTime.UtcNow)
                End If
            End Using
        End Using

        ' The length on disk is the size finally kept. A failure while reading it leaves the
        ' earlier value in place.
        Try
            Dim fi As New FileInfo(fullPath)
            If fi.Exists AndAlso fi.Length > 0 Then
                mi.SizeBytes = fi.Length
                UpdateSizeCache(mi.FileName, fi.Length, DateTime.UtcNow)
            End If
        Catch
        End Try

        ' Updates the visible row and saves the cache once the file is in place.
        RefreshVisibleListItemSize(mi)
        SaveSizeCacheToDisk()

        SetProgress(100)
        SetStatus("ダウンロード完了: " & fullPath)
        Return fullPath
    End Function

    ''' <summary>
    ''' 30日超 or 未取得なら、順列（SemaphoreSlim=3）でServer更新
    ''' </summary>
    Private Async Function RefreshStaleSizesAsync(Optional family As String = Nothing) As Task
        ' An empty or Nothing family selects every model with a file name; otherwise only that
        ' family is included. A model is queried when its size is unknown or when IsCacheStale
        ' flags it.
        Dim targets As List(Of ModelItem)

        If String.IsNullOrEmpty(family) Then
            targets = allModels.
                Where(Function(m) m IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(m.FileName)).
                ToList()
        Else
            targets = allModels.
                Where(Function(m) m IsNot Nothing AndAlso m.Family = family AndAlso Not String.IsNullOrWhiteSpace(m.FileName)).
                ToList()
        End If

        ' 30日超 or 未取得 or サイズ0 のみ
        Dim staleTargets As List(Of ModelItem) = targets.
            Where(Function(m) (m.SizeBytes <= 0 OrElse IsCacheStale(m.FileName))).
            ToList()

        ' With nothing stale, it returns without touching the status text.
        If staleTargets.Count = 0 Then Return

        SetStatus("サイズ情報を更新中...")

        Const maxParallel As Integer = 3
        ' The loop waits on the semaphore before starting each task, so at most three size checks
        ' run at once. Each task releases its slot in Finally, even after an error; otherwise the
        ' loop would wait forever.
        Dim gate As New SemaphoreSlim(maxParallel)
        Dim tasks As New List(Of Task)()

        For Each m In staleTargets
            ' This await happens on the UI thread without blocking it, so the form stays
            ' responsive while the slots are full.
            Await gate.WaitAsync()

            ' The body runs on a thread-pool thread, so screen updates from it have to go through
            ' Invoke, as RefreshVisibleListItemSize does. So does the size cache, which the UI
            ' thread reads and saves while other refreshes may still be running.
            Dim t = Task.Run(
                Async Function()
                    Try
                        Dim len As Long = Await TryGetContentLengthAsync(m.DownloadUrl)
                        If len > 0 Then
                            m.SizeBytes = len
                            ' A size of 0 from TryGetContentLengthAsync means no size was found,
                            ' and the model is left unchanged.
                            Me.Invoke(New Action(Sub() UpdateSizeCache(m.FileName, len, DateTime.UtcNow)))
                            RefreshVisibleListItemSize(m)
                        End If
                    Catch
                    Finally
                        gate.Release()
                    End Try
                End Function)

            tasks.Add(t)
        Next

        Try
            ' Each task already swallows its own errors; this extra Catch makes sure WhenAll never
            ' ends the refresh early.
            Await Task.WhenAll(tasks)
        Catch
        End Try

        ' The cache is saved once, after all checks have finished.
        SaveSizeCacheToDisk()

        ' Sets the same text as a successful list load, whichever list is currently shown.
        SetStatus("モデル一覧を取得しました。（" & allModels.Count & " 件）")
    End Function

    ''' <summary>
    ''' Tries a HEAD request first and uses its Content-Length. If that yields nothing, it sends a
    ''' GET for byte 0 only and reads the total from Content-Range; for example, "bytes
    ''' 0-0/77691713" gives 77691713. If Content-Range has no total, that response's Content-Length
    ''' is returned. When both attempts fail or throw, it returns 0. One client with a 20-second
    ''' timeout serves both requests.
    ''' </summary>
    Private Async Function TryGetContentLengthAsync(url As String) As Task(Of Long)
        If String.IsNullOrWhiteSpace(url) Then Return 0
        url = HfUrl(url)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)
            client.DefaultRequestHeaders.UserAgent.ParseAdd("WhisperDesktop/1.0")

            Try
                Using req As New HttpRequestMessage(HttpMethod.Head, url)
                    Using resp = Await client.SendAsync(req, HttpCompletionOption.ResponseHeadersRead)
                        If resp.IsSuccessStatusCode Then
                            If resp.Content.Headers.ContentLength.HasValue Then
                                Return resp.Content.Headers.ContentLength.Value
                            End If
                        End If
                    End Using
                End Using
            Catch
            End Try

            Try
                Using req2 As New HttpRequestMessage(HttpMethod.Get, url)
                    ' Asks for the single byte at offset 0, so the body that comes back is at most
                    ' one byte.
                    req2.Headers.Range = New Headers.RangeHeaderValue(0, 0)
                    Using resp2 = Await client.SendAsync(req2, HttpCompletionOption.ResponseHeadersRead)
                        If resp2.IsSuccessStatusCode Then
                            If resp2.Content.Headers.ContentRange IsNot Nothing AndAlso resp2.Content.Headers.ContentRange.Length.HasValue Then
                                Return resp2.Content.Headers.ContentRange.Length.Value
                            End If
                            If resp2.Content.Headers.ContentLength.HasValue Then
                                Return resp2.Content.Headers.ContentLength.Value
                            End If
                        End If
                    End Using
                End Using
            Catch
            End Try
        End Using

        Return 0
    End Function

End Class
