' Gives whisper-cli a Windows Forms front end whose controls are all built in code when the form
' loads. For each run, the input audio or video is converted to a 16 kHz mono WAV in a temp
' folder, whisper-cli is started with arguments read from the controls, and its stdout is copied
' into the log and, when enabled, a TXT file. Progress is the segment end time divided by a total
' duration taken from stderr. A background thread waits for the process to exit and then invokes
' FinishProcess on the UI thread; FinishProcess cleans up and calls StartNextBatchFile, which
' starts the next queued file through StartWhisperRun. Settings are saved as a fixed sequence of
' lines that LoadConfig, SaveConfig and the preset reader and writer must keep in the same order.
' A probe run on a silent WAV caps the beam and best-of inputs.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports NAudio.Wave

Public Class Form1

    '==== 実行中プロセスを保持 ====
    Private _proc As Process
    ''' <summary>
    ''' Reset to False at the start of every run and set to True by btnStop_Click before it kills
    ''' the process. FinishProcess checks this flag before the exit code, so a stopped run is
    ''' reported as stopped whatever code the process returns.
    ''' </summary>
    Private isStopping As Boolean = False

    '=== フォルダの作成 ========
    Private ReadOnly appDataDir As String =
    System.IO.Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
        "WhisperCPP EasyTranscriber"
    )
    ''' <summary>
    ''' Holds the WAV converted for each run, which is deleted after the run, and the silent probe
    ''' WAV used by DetectMaxDecoders, which is kept between runs.
    ''' </summary>
    Private ReadOnly tempDir As String =
    System.IO.Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
        "WhisperCPP EasyTranscriber",
        "temp"
    )
    ''' <summary>
    ''' One value per line, in the order SaveConfig writes them. Presets use the same order for
    ''' their first 19 entries.
    ''' </summary>
    Private ReadOnly configPath As String =
    System.IO.Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
        "WhisperCPP EasyTranscriber",
    "WhisperCPP EasyTranscriber.config"
    )

    '★ VADの詳細設定用
    Private ReadOnly vadConfigPath As String =
        System.IO.Path.Combine(
            System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
            "WhisperCPP EasyTranscriber",
            "vad.config"
        )

    ''' <summary>
    ''' Created in Form1_Load before any control is given a tooltip. UpdateDecoderToolTips later
    ''' rewrites the beam and best-of tooltips through it.
    ''' </summary>
    Private tt As ToolTip
    ''' <summary>
    ''' Set for a run only when TXT output is checked, and left Nothing otherwise. FinishProcess
    ''' uses it to decide whether there is a result file to open.
    ''' </summary>
    Private _outTxtPath As String
    ''' <summary>
    ''' Written line by line from the stdout event thread. It is created in StartWhisperRun and
    ''' closed in FinishProcess, or in StartWhisperRun's failure path.
    ''' </summary>
    Private _outTxtWriter As StreamWriter

    '=== 進捗管理 ===
    Private totalDurationSeconds As Double = -1.0
    ''' <summary>
    ''' Nothing means there is no temp WAV to clean up. ConvertToWaveAlways16kMono sets it and
    ''' DeleteTempWave clears it.
    ''' </summary>
    Private tempWavePath As String = Nothing

    '=== 一括文字起こし用 ===
    Private batchQueue As List(Of String) = Nothing   ' 処理予定ファイル一覧
    ''' <summary>
    ''' Index into batchQueue of the file currently running. batchQueue, batchIndex and
    ''' isBatchRunning are always set and cleared together.
    ''' </summary>
    Private batchIndex As Integer = -1                ' 今何番目か
    Private isBatchRunning As Boolean = False         ' 一括処理中フラグ

    ''' <summary>
    ''' Creates the app, temp and preset folders if they do not exist. It is called before each file
    ''' write. Failures are only logged, so a later write reports its own error. presetDir is
    ''' declared further down the class, but its initializer runs when the form is constructed, so
    ''' it is already set here.
    ''' </summary>
    Private Sub EnsureAppDataDir()
        Try
            If Not Directory.Exists(appDataDir) Then
                Directory.CreateDirectory(appDataDir)
            End If

            If Not Directory.Exists(tempDir) Then
                Directory.CreateDirectory(tempDir)
            End If

            If Not Directory.Exists(presetDir) Then
                Directory.CreateDirectory(presetDir)
            End If

        Catch ex As Exception
            ' AppendLog does nothing until txtLog exists, so this message is only visible when the
            ' call comes after the log box is created in Form1_Load.
            AppendLog("AppDataフォルダ作成エラー: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Places every control from a running y offset, then runs EnsureAppDataDir, BuildPresetMenu
    ''' and LoadConfig in that order. The menu must exist before LoadConfig calls
    ''' UpdatePresetMenuState.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '=== ウィンドウ設定 =========
        Me.Text = "WhisperCPP EasyTranscriber"
        Me.Width = 400
        Me.Height = 600
        ' Set before any control is created, so the controls built below take this font unless
        ' they set their own.
        Me.Font = New Font("Meiryo UI", 10)
        StartPosition = FormStartPosition.CenterScreen
        tt = New ToolTip()
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False

        '★フォーム全体をドロップ可能に
        Me.AllowDrop = True
        ' Dropping a file only fills the input box; it does not start a run.
        AddHandler Me.DragEnter, AddressOf Form_DragEnter
        AddHandler Me.DragDrop, AddressOf Form_DragDrop

        '=== UI調整 ==================
        Dim rowH As Integer = 30
        Dim y = 20
        Dim leftX = 10 + rowH
        Dim labelW = 125
        Dim editX = 140 + rowH
        Dim editW = 400
        ' Layout arithmetic: leftX is 40 and editX is 170, so btnX is 170 + 400 + 10 = 580 and
        ' btnX2 is 580 + 36 + 4 = 620. The "..." buttons sit at 580 and the second buttons at 620.
        Dim btnX = editX + editW + 10
        Dim btnW = 36
        Dim btnX2 = btnX + btnW + 4
        Dim btnW2 = 52
        Dim btnH = 28

        '=== whisper-cli.exeの入力（ラベル、テキストボックス、ファイル参照ボタン、ダウンローダー起動ボタン）===========
        lblExe = New Label() With {.Text = "whisper-cli.exe", .Left = leftX, .Top = y + 6, .Width = labelW}
        txtWhisperExe = New TextBox() With {.Left = editX, .Top = y, .Width = editW}
        btnWhisperExe = New Button() With {.Text = "...", .Left = btnX, .Top = y - 2, .Width = btnW, .Height = btnH}
        btnWhisperDl = New Button() With {.Text = "DL", .Left = btnX2, .Top = y - 2, .Width = btnW2, .Height = btnH}
        AddHandler btnWhisperExe.Click, AddressOf btnWhisperExe_Click
        AddHandler btnWhisperDl.Click, AddressOf btnWhisperDl_Click
        Me.Controls.AddRange({lblExe, txtWhisperExe, btnWhisperExe, btnWhisperDl})
        tt.SetToolTip(txtWhisperExe, "whisper-cli.exe のフルパスを指定します。")
        tt.SetToolTip(btnWhisperDl, "whisper.cppのダウンロード画面を開きます。")

        '=== モデルの入力（ラベル、テキストボックス、ファイル参照ボタン、ダウンローダー起動ボタン）===========
        y += 36
        lblModel = New Label() With {.Text = "モデル(.bin)", .Left = leftX, .Top = y + 6, .Width = labelW}
        txtModel = New TextBox() With {.Left = editX, .Top = y, .Width = editW}
        btnModel = New Button() With {.Text = "...", .Left = btnX, .Top = y - 2, .Width = btnW, .Height = btnH}
        btnModelDl = New Button() With {.Text = "DL", .Left = btnX2, .Top = y - 2, .Width = btnW2, .Height = btnH}
        AddHandler btnModel.Click, AddressOf btnModel_Click
        AddHandler btnModelDl.Click, AddressOf btnModelDl_Click
        Me.Controls.AddRange({lblModel, txtModel, btnModel, btnModelDl})
        tt.SetToolTip(txtModel, "Whisper のモデルファイル。")
        tt.SetToolTip(btnModelDl, "Whisper 量子化モデルのダウンローダーを開きます。")

        '=== 入力ファイル（ラベル、テキストボックス、ファイル参照ボタン、一括文字起こし起動ボタン）===========
        y += 36
        lblInput = New Label() With {.Text = "音声/動画ファイル", .Left = leftX, .Top = y + 6, .Width = labelW}
        txtInput = New TextBox() With {.Left = editX, .Top = y, .Width = editW}
        btnInput = New Button() With {.Text = "...", .Left = btnX, .Top = y - 2, .Width = btnW, .Height = btnH}
        btnBatch = New Button() With {.Text = "一括", .Left = btnX2, .Top = y - 2, .Width = btnW2, .Height = btnH}
        AddHandler btnInput.Click, AddressOf btnInput_Click
        AddHandler btnBatch.Click, AddressOf btnBatch_Click
        Me.Controls.AddRange({lblInput, txtInput, btnInput, btnBatch})
        tt.SetToolTip(txtInput, "文字起こししたい音声/動画ファイルのパス。mp3, wav, mp4 等。")
        tt.SetToolTip(btnBatch, "複数の音声/動画ファイルをまとめて文字起こしします。")

        '★音声/動画テキストボックスにもドロップ可能（ちょっと分かりやすく）
        txtInput.AllowDrop = True
        ' Drops over the text box are raised on the text box rather than on the form, so the box
        ' gets the same two handlers.
        AddHandler txtInput.DragEnter, AddressOf Form_DragEnter
        AddHandler txtInput.DragDrop, AddressOf Form_DragDrop

        '=== 言語選択 (-l)==============
        y += 36
        lblLang = New Label() With {.Text = "Language (-l)", .Left = leftX, .Top = y + 6, .Width = labelW}
        cmbLang = New ComboBox() With {
            .Left = editX, .Top = y, .Width = 120,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' StartWhisperRun passes the selected text straight to -l, so every item here must be a
        ' value whisper-cli accepts.
        cmbLang.Items.AddRange({"ja", "en", "auto"})
        ' Index 2 is "auto". LoadConfig may replace it with the saved language.
        cmbLang.SelectedIndex = 2
        Me.Controls.AddRange({lblLang, cmbLang})
        tt.SetToolTip(cmbLang, "話されている言語を指定。ja=日本語, en=英語, auto=自動判定。")

        '=== (-t)スレッド数（横長数値入力ボックス）========
        y += 36
        lblThreads = New Label() With {.Text = "スレッド数 (-t)", .Left = leftX, .Top = y + 6, .Width = labelW}
        ' The initializer assigns Minimum and Maximum before Value, so the processor count is
        ' checked against 1 to 128 rather than the default 0 to 100 range.
        nudThreads = New NumericUpDown() With {
            .Left = editX, .Top = y, .Width = 70,
            .Minimum = 1, .Maximum = 128, .Value = Environment.ProcessorCount
        }
        Me.Controls.AddRange({lblThreads, nudThreads})
        tt.SetToolTip(nudThreads, "使用するスレッド数 (-t)。1～128。")

        '=== プロセッサの設定（横長数値入力ボックス）====
        lblProcessors = New Label() With {.Text = "プロセッサ (-p)", .Left = editX + 120, .Top = y + 6, .Width = 110}
        ' Allows only 1 or 2 for -p. LoadConfig and LoadPresetFile ignore saved values outside
        ' this range.
        nudProcessors = New NumericUpDown() With {
            .Left = editX + 230, .Top = y, .Width = 70,
            .Minimum = 1, .Maximum = 2, .Value = 1
        }
        Me.Controls.AddRange({lblProcessors, nudProcessors})
        tt.SetToolTip(nudProcessors, "プロセッサ数 (-p)。通常は1でOKです。")

        '=== (-bs)ビームサイズとBest-of (-bo)(横長数値入力ボックス) ==============
        y += 36
        lblBeam = New Label() With {.Text = "ビームサイズ (-bs)", .Left = leftX, .Top = y + 6, .Width = labelW}
        ' The 32 maximum only applies until UpdateDecoderLimitsIfPossible replaces it with the
        ' detected limit, or with 8 if detection fails.
        nudBeam = New NumericUpDown() With {
            .Left = editX, .Top = y, .Width = 70,
            .Minimum = 1, .Maximum = 32, .Value = 5
        }
        Me.Controls.AddRange({lblBeam, nudBeam})

        lblBestOf = New Label() With {.Text = "Best-of (-bo)", .Left = editX + 120, .Top = y + 6, .Width = 110}
        nudBestOf = New NumericUpDown() With {
            .Left = editX + 230, .Top = y, .Width = 70,
            .Minimum = 1, .Maximum = 32, .Value = 5
        }
        Me.Controls.AddRange({lblBestOf, nudBestOf})

        ' Shows the initial maximum of 32 in the tooltips until a detection run rewrites them with
        ' the detected limit.
        UpdateDecoderToolTips(CInt(nudBeam.Maximum))

        '=== 翻訳/タイムスタンプ無し/VAD（チェックボックス3つ）=
        y += 36
        chkTranslate = New CheckBox() With {.Text = "英語に翻訳 (-tr)", .Left = leftX, .Top = y, .Width = 160}
        chkNoTimestamps = New CheckBox() With {.Text = "タイムスタンプ無し (-nt)", .Left = leftX + 180, .Top = y, .Width = 190}
        ' Its CheckedChanged handler is attached only at the end of Form1_Load, so loading a saved
        ' True here does not trigger the model check.
        chkVad = New CheckBox() With {.Text = "VAD 有効 (--vad)", .Left = leftX + 370, .Top = y, .Width = 160}
        Me.Controls.AddRange({chkTranslate, chkNoTimestamps, chkVad})
        tt.SetToolTip(chkTranslate, "翻訳モード (-tr)。常に英語で出力したいときにONにします。")
        tt.SetToolTip(chkNoTimestamps, "タイムスタンプを出さない (-nt)。プレーンテキストだけ欲しいときにONにします。")
        tt.SetToolTip(chkVad, "音声区間検出 (VAD) を有効化。無音部分をスキップして精度と速度を改善します。")

        '=== VADモデルの入力（ラベル、テキストボックス、ファイル参照ボタン、ダウンローダー起動ボタン、VAD設定ボタン）=======
        y += 32
        lblVadModel = New Label() With {.Text = "VADモデル(.bin)", .Left = leftX, .Top = y + 6, .Width = labelW}
        txtVadModel = New TextBox() With {.Left = editX, .Top = y, .Width = editW}
        btnVadModel = New Button() With {.Text = "...", .Left = btnX, .Top = y - 2, .Width = btnW, .Height = btnH}
        btnVadModelDl = New Button() With {.Text = "DL", .Left = btnX2, .Top = y - 2, .Width = btnW2, .Height = btnH}
        ' Sits under the VAD "DL" button: its top is y - 2 + 28 + 4, which is y + 30. This is why
        ' the next row advances by an extra btnH + 6.
        btnVadSettings = New Button() With {.Text = "設定", .Left = btnX2, .Top = y - 2 + btnH + 4, .Width = btnW2, .Height = btnH}
        AddHandler btnVadModel.Click, AddressOf btnVadModel_Click
        AddHandler btnVadModelDl.Click, AddressOf btnVadModelDl_Click
        AddHandler btnVadSettings.Click, AddressOf btnVadSettings_Click
        Me.Controls.AddRange({lblVadModel, txtVadModel, btnVadModel, btnVadModelDl, btnVadSettings})
        tt.SetToolTip(txtVadModel, "VADモデルのパス。VADをONにするなら必須です。")
        tt.SetToolTip(btnVadModelDl, "VADモデルをダウンロードする画面を開きます。")
        tt.SetToolTip(btnVadSettings, "VADの詳細オプションを設定します。")

        '=== タイムスタンプ削除オプション ====
        y += 36 + btnH + 6
        ' Only changes what this form writes to the TXT file. The log and whisper-cli's own SRT,
        ' VTT and JSON files still get full timestamps.
        chkRemoveTimestamps = New CheckBox() With {
            .Text = "タイムスタンプを削除する",
            .Left = leftX,
            .Top = y,
            .Width = 260,
            .Checked = False   ' デフォルトOFF
        }
        Me.Controls.Add(chkRemoveTimestamps)
        tt.SetToolTip(chkRemoveTimestamps, "チェックON: TXTから [00:00:.. --> ..] を削除 / OFF: そのまま残します。")

        '=== 出力フォーマット選択（チェックボックス4つ）=======
        y += 32
        grpOutput = New GroupBox() With {.Text = "出力形式", .Left = leftX, .Top = y, .Width = 620, .Height = 64}

        Dim ckW As Integer = 155     ' 1カラムの幅
        Dim ckBase As Integer = 20   ' 最初の左位置（グループボックス内）
        Dim ckTop As Integer = 25    ' チェックボックスの上位置（グループボックス内）

        ' The TXT file is written by this form from stdout, not by whisper-cli; StartWhisperRun
        ' never passes a text-output flag.
        chkOutTxt = New CheckBox() With {.Text = "TXT(随時出力)", .Left = ckBase, .Top = ckTop, .Width = ckW, .Checked = True}
        chkOutSrt = New CheckBox() With {.Text = "SRT (-osrt)", .Left = ckBase + ckW, .Top = ckTop, .Width = ckW}
        chkOutVtt = New CheckBox() With {.Text = "VTT (-ovtt)", .Left = ckBase + ckW * 2, .Top = ckTop, .Width = ckW}
        ' The four columns start at 20, 175, 330 and 485 inside the group box. JSON is 30 narrower
        ' so it fits within the 620-wide box.
        chkOutJson = New CheckBox() With {.Text = "JSON (-oj)", .Left = ckBase + ckW * 3, .Top = ckTop, .Width = ckW - 30}

        grpOutput.Controls.AddRange({chkOutTxt, chkOutSrt, chkOutVtt, chkOutJson})
        Me.Controls.Add(grpOutput)

        tt.SetToolTip(chkOutTxt, "GUI側で標準出力を逐次書き込み。中止してもそこまでのテキストが残ります。")
        tt.SetToolTip(chkOutSrt, "SRT 字幕ファイルを出力 (-osrt)。")
        tt.SetToolTip(chkOutVtt, "WebVTT 字幕ファイルを出力 (-ovtt)。")
        tt.SetToolTip(chkOutJson, "JSON 形式で詳細出力 (-oj)。")

        y += grpOutput.Height + 10

        '=== 形式変換開始（ボタン）と中止ボタン、完了時にTXTを開く ==========
        btnRun = New Button() With {.Text = "変換開始", .Left = editX + 40, .Top = y, .Width = 100, .Height = 50}
        AddHandler btnRun.Click, AddressOf btnRun_Click
        ' Starts disabled. It is enabled only between a successful process start and
        ' FinishProcess.
        btnStop = New Button() With {.Text = "中止", .Left = editX + 40 + 110, .Top = y, .Width = 100, .Height = 50, .Enabled = False}
        AddHandler btnStop.Click, AddressOf btnStop_Click
        ' Only takes effect when TXT output is on and the TXT file exists at the end of the run.
        chkOpenResult = New CheckBox() With {.Text = "変換後にTXTを開く", .Left = editX + 40 + 230, .Top = y - 2, .Width = 200}
        Me.Controls.AddRange({btnRun, btnStop, chkOpenResult})

        tt.SetToolTip(btnRun, "文字起こしを開始します。")
        tt.SetToolTip(btnStop, "変換を中止します。TXTは途中まで保存されます。")
        tt.SetToolTip(chkOpenResult, "TXTがある場合、完了時に自動で開きます。")

        '★一括処理中も毎回開くチェックボックス
        y += 32
        ' Consulted only while isBatchRunning is True. Outside a batch, chkOpenResult alone
        ' decides.
        chkOpenEachInBatch = New CheckBox() With {
        .Text = "一括中も毎回TXTを開く",
        .Left = editX + 40 + 230,     ' 右寄せ配置
        .Top = y - 2,
        .Width = 260,
        .Checked = False              ' デフォルトOFF
        }
        Me.Controls.Add(chkOpenEachInBatch)
        tt.SetToolTip(chkOpenEachInBatch, "チェックON: 一括処理中でも各ファイル完了のたびにTXTを開きます。")

        '=== 進捗(ラベル(進捗)と進捗バー)=======
        y += 26
        lblProgress = New Label() With {.Text = "進捗:", .Left = leftX, .Top = y - 3, .Width = 45}
        ' The 0 to 100 range matches the clamp in SetProgressSafe, so any percentage can be
        ' assigned without a range error.
        pbProgress = New ProgressBar() With {.Left = leftX + 45, .Top = y, .Width = 560, .Height = 16, .Minimum = 0, .Maximum = 100, .Value = 0}
        Me.Controls.AddRange({lblProgress, pbProgress})
        tt.SetToolTip(pbProgress, "変換の進捗（音声長に対する推定）。")

        '=== log出力窓 =======
        y += 26
        ' AppendLog writes here from any thread. WordWrap is off so long argument lines stay on
        ' one line.
        txtLog = New TextBox() With {
            .Left = leftX,
            .Top = y,
            .Width = 620,
            .Height = 220,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .Font = New Font("Consolas", 10),
            .WordWrap = False
        }
        Me.Controls.Add(txtLog)
        tt.SetToolTip(txtLog, "whisper-cli.exe のログ出力。")

        '=== アプリケーションの起動時動作
        '=== フォルダの作成
        EnsureAppDataDir()
        '=== プリセットメニュー（メニューバー）=======
        BuildPresetMenu()
        '=== 起動時に設定読込
        LoadConfig()

        ' Brings the settings button in line with the VAD state that LoadConfig restored, because
        ' the change handler was not attached during loading.
        btnVadSettings.Enabled = chkVad.Checked
        ' Also needed when LoadConfig returns early, since only its full path refreshes the preset
        ' menu.
        UpdatePresetMenuState()

        ' Attached last so that restoring settings does not open the missing-model dialog during
        ' startup.
        AddHandler chkVad.CheckedChanged, AddressOf chkVad_CheckedChanged
    End Sub

    ''' <summary>
    ''' Refuses to turn VAD on unless the VAD model path names an existing file. Turning it off
    ''' always succeeds.
    ''' </summary>
    Private Sub chkVad_CheckedChanged(sender As Object, e As EventArgs)
        If chkVad.Checked Then
            ' If() turns a Nothing text into an empty string so Trim cannot fail.
            Dim vadModel = If(txtVadModel.Text, "").Trim()
            If String.IsNullOrEmpty(vadModel) OrElse Not File.Exists(vadModel) Then
                MessageBox.Show(
                "VADを有効にするには VADモデル(.bin) の指定が必要です。" & Environment.NewLine &
                "モデルを指定してから再度ONにしてください。",
                "VADモデル未指定",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)

                ' 強制OFFに戻す
                chkVad.Checked = False
                ' Setting Checked to False just above raises this handler again. With Checked
                ' False it skips the check and also disables the button, then this call returns.
                btnVadSettings.Enabled = False
                Return
            End If
        End If

        btnVadSettings.Enabled = chkVad.Checked
    End Sub

    '=== プログラムの終了時動作 =========

    '== 終了直前に設定を保存 ==
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Runs on every close, so the current control values replace the config file each time the
        ' form closes.
        SaveConfig()
    End Sub

    '== 起動時に設定読込 --- 
    Private Sub LoadConfig()
        ' Reads the config file by position: exe, model, input, language, four integers, ten
        ' booleans, VAD model and last preset. A missing or unparseable entry leaves that
        ' control's current value in place.
        Try
            ' On a first start there is no file. Detection still runs, but returns at once because
            ' no exe or model path is set yet.
            If Not File.Exists(configPath) Then
                '★ 起動時にdecoder上限を更新（存在しないなら何もしない）
                UpdateDecoderLimitsIfPossible()
                Exit Sub
            End If

            Dim lines = File.ReadAllLines(configPath, Encoding.UTF8)
            If lines.Length >= 1 Then txtWhisperExe.Text = lines(0)
            If lines.Length >= 2 Then txtModel.Text = lines(1)
            If lines.Length >= 3 Then txtInput.Text = lines(2)
            ' A file of only three lines restores just the three paths and skips the remaining
            ' entries.
            If lines.Length <= 3 Then
                '★ 起動時にdecoder上限を更新（存在しないなら何もしない）
                UpdateDecoderLimitsIfPossible()
                Exit Sub
            End If

            If lines.Length >= 4 Then
                Dim langVal As String = lines(3)
                ' A language that is not in the list gives -1, which keeps the default "auto".
                Dim idx As Integer = cmbLang.Items.IndexOf(langVal)
                If idx >= 0 Then cmbLang.SelectedIndex = idx
            End If

            Dim tmp As Integer

            If lines.Length >= 5 AndAlso Integer.TryParse(lines(4), tmp) Then
                ' Setting NumericUpDown.Value outside Minimum to Maximum throws, so each saved
                ' number is range-checked before it is assigned.
                If tmp >= nudThreads.Minimum AndAlso tmp <= nudThreads.Maximum Then
                    nudThreads.Value = tmp
                End If
            End If

            If lines.Length >= 6 AndAlso Integer.TryParse(lines(5), tmp) Then
                If tmp >= nudProcessors.Minimum AndAlso tmp <= nudProcessors.Maximum Then
                    nudProcessors.Value = tmp
                End If
            End If

            If lines.Length >= 7 AndAlso Integer.TryParse(lines(6), tmp) Then
                ' Detection starts only at the end of this method, so the saved beam is checked
                ' against the initial 32. For example, a saved 16 is accepted here and may later
                ' be lowered to the detected limit.
                If tmp >= nudBeam.Minimum AndAlso tmp <= nudBeam.Maximum Then
                    nudBeam.Value = tmp
                End If
            End If

            If lines.Length >= 8 AndAlso Integer.TryParse(lines(7), tmp) Then
                If tmp >= nudBestOf.Minimum AndAlso tmp <= nudBestOf.Maximum Then
                    nudBestOf.Value = tmp
                End If
            End If

            Dim b As Boolean
            ' Boolean.TryParse accepts the "True" and "False" text that SaveConfig writes;
            ' anything else is skipped.
            If lines.Length >= 9 AndAlso Boolean.TryParse(lines(8), b) Then
                chkTranslate.Checked = b
            End If

            If lines.Length >= 10 AndAlso Boolean.TryParse(lines(9), b) Then
                chkNoTimestamps.Checked = b
            End If

            If lines.Length >= 11 AndAlso Boolean.TryParse(lines(10), b) Then
                ' The VAD change handler is not attached yet, so a saved True is restored even if
                ' the model is missing. StartWhisperRun then logs a warning and runs without VAD.
                chkVad.Checked = b
            End If

            If lines.Length >= 12 AndAlso Boolean.TryParse(lines(11), b) Then
                chkRemoveTimestamps.Checked = b
            End If

            If lines.Length >= 13 AndAlso Boolean.TryParse(lines(12), b) Then
                chkOutTxt.Checked = b
            End If

            If lines.Length >= 14 AndAlso Boolean.TryParse(lines(13), b) Then
                chkOutSrt.Checked = b
            End If

            If lines.Length >= 15 AndAlso Boolean.TryParse(lines(14), b) Then
                chkOutVtt.Checked = b
            End If

            If lines.Length >= 16 AndAlso Boolean.TryParse(lines(15), b) Then
                chkOutJson.Checked = b
            End If

            If lines.Length >= 17 AndAlso Boolean.TryParse(lines(16), b) Then
                chkOpenResult.Checked = b
            End If

            If lines.Length >= 18 AndAlso Boolean.TryParse(lines(17), b) Then
                chkOpenEachInBatch.Checked = b
            End If

            If lines.Length >= 19 Then txtVadModel.Text = lines(18)
            ' Without a 20th line the previous preset path stays empty, and the overwrite menu
            ' item remains disabled.
            If lines.Length >= 20 Then lastPresetPath = If(lines(19), "")

            '★ 起動時にdecoder上限を更新（失敗しても無視）
            UpdateDecoderLimitsIfPossible()
            ' Refreshes the overwrite menu item for the restored preset path.
            UpdatePresetMenuState()

        Catch ex As Exception
            ' Any exception stops the restore part-way. Controls after the failing entry keep
            ' their defaults and no detection run is started.
            AppendLog("設定読み込みエラー: " & ex.Message)
        End Try
    End Sub

    '== 設定を保存 ==
    Private Sub SaveConfig()
        ' Writes the entries in exactly the order LoadConfig reads them. Adding or moving one
        ' means changing LoadConfig, SavePresetFile and LoadPresetFile in step.
        Try
            EnsureAppDataDir()

            Dim data As New List(Of String)

            data.Add(If(txtWhisperExe.Text, String.Empty))
            data.Add(If(txtModel.Text, String.Empty))
            data.Add(If(txtInput.Text, String.Empty))
            ' Falls back to "ja" when nothing is selected.
            data.Add(If(cmbLang.SelectedItem?.ToString(), "ja"))

            ' The Decimal values have no fraction, so they are written as plain integers such as
            ' "5", which Integer.TryParse reads back.
            data.Add(nudThreads.Value.ToString())
            data.Add(nudProcessors.Value.ToString())
            data.Add(nudBeam.Value.ToString())
            data.Add(nudBestOf.Value.ToString())

            data.Add(chkTranslate.Checked.ToString())
            data.Add(chkNoTimestamps.Checked.ToString())
            data.Add(chkVad.Checked.ToString())
            data.Add(chkRemoveTimestamps.Checked.ToString())

            data.Add(chkOutTxt.Checked.ToString())
            data.Add(chkOutSrt.Checked.ToString())
            data.Add(chkOutVtt.Checked.ToString())
            data.Add(chkOutJson.Checked.ToString())

            data.Add(chkOpenResult.Checked.ToString())
            data.Add(chkOpenEachInBatch.Checked.ToString())
            data.Add(If(txtVadModel.Text, String.Empty))
            data.Add(If(lastPresetPath, String.Empty))

            ' Replaces the whole file each time.
            File.WriteAllLines(configPath, data.ToArray(), Encoding.UTF8)

        Catch ex As Exception
            AppendLog("設定保存エラー: " & ex.Message)
        End Try
    End Sub

    '=== whisper-cliの参照 ======
    Private Sub btnWhisperExe_Click(sender As Object, e As EventArgs)
        Dim dlg As New OpenFileDialog()
        ' Starts browsing in the application folder rather than the previous selection.
        dlg.InitialDirectory = Application.StartupPath
        dlg.Filter = "実行ファイル (*.exe)|*.exe|すべてのファイル|*.*"
        If dlg.ShowDialog() = DialogResult.OK Then
            txtWhisperExe.Text = dlg.FileName

            '★ whisper-cli をセットした瞬間に更新
            UpdateDecoderLimitsIfPossible()
        End If
    End Sub

    '=== whisper-cliのダウンローダーを開く ======
    Private Sub btnWhisperDl_Click(sender As Object, e As EventArgs)
        ' Opens a modal window owned by this form and disposes it when it closes.
        Using dlg As New FormWhisperDownloader(Me)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '=== whisper 用モデルの参照 ======
    Private Sub btnModel_Click(sender As Object, e As EventArgs)
        Dim dlg As New OpenFileDialog()
        dlg.InitialDirectory = Application.StartupPath
        dlg.Filter = "Whisper model (*.bin)|*.bin|すべてのファイル|*.*"
        If dlg.ShowDialog() = DialogResult.OK Then
            txtModel.Text = dlg.FileName

            '★ モデルが選ばれた時点で更新（ただし失敗しても無視）
            UpdateDecoderLimitsIfPossible()
        End If
    End Sub

    '=== whisper用モデルのダウンローダーを開く ======
    Private Sub btnModelDl_Click(sender As Object, e As EventArgs)
        ' Opens a modal window owned by this form and disposes it when it closes.
        Using dlg As New FormModelDownloader(Me)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '=== 音声/動画ファイルの参照 ======
    Private Sub btnInput_Click(sender As Object, e As EventArgs)
        Dim dlg As New OpenFileDialog()
        dlg.InitialDirectory = Application.StartupPath
        dlg.Filter = "音声/動画|*.wav;*.mp3;*.m4a;*.flac;*.ogg;*.mp4;*.mkv;*.mov;*.aac|すべてのファイル|*.*"
        If dlg.ShowDialog() = DialogResult.OK Then
            txtInput.Text = dlg.FileName
        End If
    End Sub

    '=== 音声/動画ファイルの一括選択 ======
    Private Sub btnBatch_Click(sender As Object, e As EventArgs)
        ' Opens a modal window owned by this form and disposes it when it closes. StartBatch is
        ' the public entry this form offers for starting a queue.
        Using bf As New FormBatchInput(Me)
            bf.ShowDialog(Me)
        End Using
    End Sub

    '=== VAD用モデルの参照 ======
    Private Sub btnVadModel_Click(sender As Object, e As EventArgs)
        Dim dlg As New OpenFileDialog()
        dlg.InitialDirectory = Application.StartupPath
        dlg.Filter = "VAD model (*.bin)|*.bin|すべてのファイル|*.*"
        If dlg.ShowDialog() = DialogResult.OK Then
            txtVadModel.Text = dlg.FileName
            ' Unlike the other browse buttons, this one saves the config right away. The others
            ' are saved later by a run or when the form closes.
            SaveConfig()
        End If
    End Sub

    '=== VADモデルのダウンローダーを開く ======
    Private Sub btnVadModelDl_Click(sender As Object, e As EventArgs)
        Using dlg As New FormVadModelDownloader(Me)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '=== VADモデルの詳細設定を開く================
    Private Sub btnVadSettings_Click(sender As Object, e As EventArgs)
        Using dlg As New FormVadSettings(Me)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '=== temp ディレクトリにある一時 WAV を削除 ===
    Private Sub DeleteTempWave()
        ' Deletion errors are logged and not rethrown. The Finally block clears the path even when
        ' the delete fails, so a file that could not be deleted is not retried later.
        If Not String.IsNullOrEmpty(tempWavePath) Then
            Try
                Try
                    If File.Exists(tempWavePath) Then
                        File.Delete(tempWavePath)
                        AppendLog("一時WAV削除: " & tempWavePath)
                    End If
                Catch ex As Exception
                    AppendLog("一時WAV削除エラー: " & ex.Message)
                End Try
            Finally
                tempWavePath = Nothing
            End Try
        End If
    End Sub

    '=== 入力ファイルが何であれ、必ず WAV に変換する（mp3/mp4 なども含む）=====
    Private Function ConvertToWaveAlways16kMono(inputPath As String) As String
        '★ 毎回新規に temp WAVを作る
        EnsureAppDataDir()

        ' Only the file name without extension is kept. The WAV always goes to tempDir, whatever
        ' folder the input is in.
        Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(inputPath)
        ' The stamp has one-second resolution, so two conversions of the same file name within the
        ' same second get the same path.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim dstPath As String = System.IO.Path.Combine(
        tempDir,
        $"{baseName}_{stamp}_16k_mono.wav"
    )

        AppendLog("16kHz/mono WAV 変換中: " & dstPath)

        ' 16000 Hz, 16-bit, one channel: the PCM layout passed to whisper-cli, and the same layout
        ' as the probe WAV.
        Dim format16k As New WaveFormat(16000, 16, 1)

        ' The path is recorded before the file is written, so DeleteTempWave also removes a
        ' partly written file when the conversion throws.
        tempWavePath = dstPath

        ' MediaFoundationReader decodes through Windows Media Foundation, so which formats can be
        ' opened depends on the codecs installed. Exceptions propagate to StartWhisperRun.
        Using reader As New MediaFoundationReader(inputPath)
            Using resampler As New MediaFoundationResampler(reader, format16k)
                ' 60 is the highest quality setting of NAudio's Media Foundation resampler.
                resampler.ResamplerQuality = 60
                ' Reads the resampler to the end and writes a complete WAV file, including its
                ' header.
                WaveFileWriter.CreateWaveFile(dstPath, resampler)
            End Using
        End Using

        Return dstPath
    End Function


    '=== ログ出力（スレッドセーフ）======
    Private Sub AppendLog(msg As String)
        ' Guards against calls made before Form1_Load creates the log box.
        If txtLog Is Nothing Then Return
        If txtLog.InvokeRequired Then
            ' Invoke blocks the calling output or error thread until the UI thread has appended
            ' the line, so log lines keep the order in which they arrived.
            txtLog.Invoke(New Action(Of String)(AddressOf AppendLog), msg)
        Else
            txtLog.AppendText(msg & Environment.NewLine)
        End If
    End Sub

    '=== 進捗バー（スレッドセーフ）=======
    Private Sub SetProgressSafe(value As Integer)
        If pbProgress Is Nothing Then Return
        ' Clamps before marshaling. For example, 120 becomes 100 and -5 becomes 0, so the progress
        ' bar's range can never be exceeded.
        If value < 0 Then value = 0
        If value > 100 Then value = 100

        If pbProgress.InvokeRequired Then
            pbProgress.Invoke(New Action(Of Integer)(AddressOf SetProgressSafe), value)
        Else
            pbProgress.Value = value
        End If
    End Sub

    '==== decoder上限に合わせて ToolTip 文言を更新 ====
    Private Sub UpdateDecoderToolTips(maxDec As Integer)
        ' Failures are ignored because tooltip text is cosmetic.
        Try
            tt.SetToolTip(nudBeam, $"ビームサーチ幅 (-bs)。1～{maxDec}。大きいほど精度↑だが処理が重くなります。")
            tt.SetToolTip(nudBestOf, $"サンプリング候補数 (-bo)。1～{maxDec}。大きいほど精度↑・速度↓。")
        Catch
        End Try
    End Sub

    '==== whisperの実行（1本） ====
    Private Sub StartWhisperRun(inputPath As String, clearLog As Boolean)
        '=== 入力チェック =========

        '=== whisper-cli.exeのファイル存在確認
        If String.IsNullOrWhiteSpace(txtWhisperExe.Text) OrElse Not File.Exists(txtWhisperExe.Text) Then
            ' All three checks return before any run state changes, so a failed check does not
            ' touch the log, the progress bar or the temp WAV.
            MessageBox.Show("whisper-cli.exe を指定してください。")
            Return
        End If

        '=== whisperモデルのファイル存在確認
        If String.IsNullOrWhiteSpace(txtModel.Text) OrElse Not File.Exists(txtModel.Text) Then
            MessageBox.Show("モデル(.bin) を指定してください。")
            Return
        End If

        '=== 入力オーディオのファイル存在確認
        If String.IsNullOrWhiteSpace(inputPath) OrElse Not File.Exists(inputPath) Then
            MessageBox.Show("音声/動画ファイルを指定してください。")
            ' StartBatch already drops missing files, so in a batch this check only fails if a
            ' file disappears after the queue was built.
            Return
        End If

        '=== 文字起こし言語の確定 ==================
        Dim selectedLanguage As String = cmbLang.SelectedItem.ToString()

        '=== UI初期化（必要なら）
        If clearLog Then
            ' False is passed for every batch file after the first, so the whole batch stays in
            ' one log.
            txtLog.Clear()
        End If
        ' Reset so the new file's progress is not measured against the previous file's duration.
        ' Progress stays at 0 until stderr reports a duration.
        totalDurationSeconds = -1.0
        SetProgressSafe(0)

        '=== 前回の一時WAVパスをクリア
        tempWavePath = Nothing

        '=== 中止要求フラグの初期化
        isStopping = False

        '=== 出力ファイルPATH（拡張子なし）の生成
        Dim inputDir As String = Path.GetDirectoryName(inputPath)
        ' The output prefix is the input's full path without its extension. For example,
        ' D:\rec\talk.mp4 gives D:\rec\talk, which is used both for the TXT file and for -of.
        Dim baseName As String = Path.Combine(inputDir, Path.GetFileNameWithoutExtension(inputPath))

        '===入力オーディオを必ず16kHz/mono PCMの WAV へ変換 ==========
        Dim useWavePath As String
        Try
            ' Always converts, even when the input is already a WAV, so whisper-cli only ever gets
            ' a 16 kHz mono WAV from tempDir.
            useWavePath = ConvertToWaveAlways16kMono(inputPath)
        Catch ex As Exception
            ' On a conversion failure this shows the error, removes any partial WAV, resets
            ' progress and then calls StartNextBatchFile. In a batch that skips to the next file;
            ' outside a batch it does nothing.
            MessageBox.Show("WAV への変換に失敗しました。" & Environment.NewLine & ex.Message,
                        "変換エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

            '=== temp が生成されていたら削除
            DeleteTempWave()
            '=== 進捗を0にして終了
            SetProgressSafe(0)

            '=== 一括処理中なら、このファイルを飛ばして次のファイルへ（最後なら一括処理を終える）
            StartNextBatchFile()
            Return
        End Try

        '=== 入力欄には元ファイルのパスを表示
        txtInput.Text = inputPath

        '=== whisper用 TXT出力ファイルのPATH（UTF-8想定）
        _outTxtPath = Nothing
        ' With TXT off, _outTxtPath stays Nothing, so no writer is opened and FinishProcess never
        ' opens a result.
        If chkOutTxt.Checked Then
            _outTxtPath = baseName & ".txt"
        End If

        '=== argv の生成
        Dim argvBuilder As New StringBuilder()

        '=== スレッド数
        argvBuilder.Append($"-t {Convert.ToInt32(nudThreads.Value)} ")
        '=== プロセッサ数
        argvBuilder.Append($"-p {Convert.ToInt32(nudProcessors.Value)} ")
        '=== whisperのモデル指定（パスにスペースがありうるのでダブルクォート）
        argvBuilder.Append($"-m ""{txtModel.Text}"" ")
        '=== 文字起こし言語の指定（確定値を使用）
        argvBuilder.Append($"-l {selectedLanguage} ")
        '=== ビームサイズ
        argvBuilder.Append($"-bs {Convert.ToInt32(nudBeam.Value)} ")
        '=== ベストオブ
        argvBuilder.Append($"-bo {Convert.ToInt32(nudBestOf.Value)} ")
        '=== 翻訳 ==================
        If chkTranslate.Checked Then
            ' Translation output is English.
            argvBuilder.Append("-tr ")
        End If
        '=== タイムスタンプ無し ==================
        If chkNoTimestamps.Checked Then
            argvBuilder.Append("-nt ")
        End If

        '=== VAD設定 ==================
        If chkVad.Checked Then
            Dim vadModelPath = If(txtVadModel.Text, "").Trim()
            ' The model is checked again at run time because it may have been moved since the box
            ' was ticked. If it is gone the run continues without any VAD arguments.
            If Not String.IsNullOrEmpty(vadModelPath) AndAlso File.Exists(vadModelPath) Then
                argvBuilder.Append("--vad ")
                argvBuilder.Append($"--vad-model ""{vadModelPath}"" ")
                argvBuilder.Append(FormVadSettings.LoadVadArgs()) ' VAD追加設定（FormVadSettings で設定した内容）
            Else
                ' Only a log warning; the run is not stopped.
                AppendLog("[WARN] VADがONですが、VADモデルが未指定/見つからないため VAD無しで続行します。")
            End If
        End If

        '=== 出力ファイルPATH ==================
        argvBuilder.Append($"-of ""{baseName}"" ")
        '=== srt の有無
        If chkOutSrt.Checked Then
            ' whisper-cli writes the subtitle file itself next to the -of prefix, for example
            ' D:\rec\talk.srt.
            argvBuilder.Append("-osrt ")
        End If
        '=== vtt の有無
        If chkOutVtt.Checked Then
            argvBuilder.Append("-ovtt ")
        End If
        '=== JSON の有無
        If chkOutJson.Checked Then
            ' JSON is written by whisper-cli to the same prefix, for example D:\rec\talk.json.
            argvBuilder.Append("-oj ")
        End If

        '=== 入力オーディオファイルPATH（temp 配下の WAV）
        argvBuilder.Append($"""{useWavePath}""")

        '=== 完成したargv
        Dim argv = argvBuilder.ToString()

        '=== コマンドライン生成
        Dim psi As New ProcessStartInfo() With {
        .FileName = txtWhisperExe.Text,
        .Arguments = argv,
        .UseShellExecute = False,
        .RedirectStandardOutput = True,
        .RedirectStandardError = True,
        .CreateNoWindow = True,
        .StandardOutputEncoding = Encoding.UTF8,
        .StandardErrorEncoding = Encoding.UTF8
    }

        '=== TXT 書き込みストリームをクリア
        If _outTxtWriter IsNot Nothing Then
            ' Closes any writer still open from an earlier run before a new one replaces it.
            _outTxtWriter.Dispose()
            _outTxtWriter = Nothing
        End If

        '=== TXT 出力が有効なら書き込みopen
        If Not String.IsNullOrEmpty(_outTxtPath) Then
            Try
                ' False means an existing TXT file with the same name is overwritten.
                ' Encoding.UTF8 writes a byte order mark at the start of the file.
                _outTxtWriter = New StreamWriter(_outTxtPath, False, Encoding.UTF8)
            Catch ex As Exception
                AppendLog("TXTファイルオープンエラー: " & ex.Message)
                ' The run continues without TXT output: stdout still reaches the log, and
                ' FinishProcess finds nothing to open.
                _outTxtWriter = Nothing
            End Try
        End If

        '=== プロセス起動 ======
        Try
            ' The previous run's process has exited and been read by FinishProcess.
            If _proc IsNot Nothing Then _proc.Dispose()
            ' The handlers are attached before Start so that no output line is missed.
            ' BeginOutputReadLine and BeginErrorReadLine only work after Start.
            _proc = New Process()
            _proc.StartInfo = psi
            AddHandler _proc.OutputDataReceived, AddressOf Proc_OutputDataReceived
            AddHandler _proc.ErrorDataReceived, AddressOf Proc_ErrorDataReceived

            _proc.Start()
            ' From here the output and error handlers run on thread-pool threads, which is why
            ' they write through the Invoke-based AppendLog.
            _proc.BeginOutputReadLine()
            _proc.BeginErrorReadLine()

            '=== UIの入力封じ等 ======
            btnRun.Enabled = False
            ' Run stays disabled until FinishProcess, so only one whisper-cli process runs from
            ' this form at a time.
            btnStop.Enabled = True
            AppendLog("=== Whisper開始 ===")
            AppendLog("Arguments: " & argv)

            '=== 実行後に設定を再保存（今回の言語選択を config に反映）
            SaveConfig()

            '=== バックグラウンドで終了待ち =========
            Dim t As New Threading.Thread(AddressOf WaitWorker)
            ' A background thread does not keep the application alive if the form closes while
            ' whisper-cli is still running.
            t.IsBackground = True
            t.Start()
        Catch ex As Exception
            ' If the process cannot be started, the buttons are restored and the writer and temp
            ' WAV are released, since no FinishProcess will follow.
            AppendLog("起動エラー: " & ex.Message)
            btnRun.Enabled = True
            btnStop.Enabled = False

            '=== 失敗したときの一時ファイル後始末
            If _outTxtWriter IsNot Nothing Then
                _outTxtWriter.Dispose()
                _outTxtWriter = Nothing
            End If
            DeleteTempWave()
            SetProgressSafe(0)
        End Try
    End Sub

    '=== 変換開始ボタン（単一実行）==========
    Private Sub btnRun_Click(sender As Object, e As EventArgs)
        '=== 単一実行なので一括キュー情報をクリア ===========
        batchQueue = Nothing
        ' Clearing the batch state makes the StartNextBatchFile call in FinishProcess do nothing
        ' after a single run.
        batchIndex = -1
        isBatchRunning = False

        StartWhisperRun(txtInput.Text, True)  ' True=ログクリアする
    End Sub

    '=== 中止ボタン ======
    Private Sub btnStop_Click(sender As Object, e As EventArgs)
        Try
            ' Set before Kill. FinishProcess is triggered by the process exiting, so the flag must
            ' already be True when it runs.
            isStopping = True

            '=== 一括実行中であれば、残りのキューを破棄して停止 ===========
            If isBatchRunning Then
                ' Clearing isBatchRunning also means the stopped file's TXT is opened according to
                ' chkOpenResult alone, as for a single run.
                isBatchRunning = False
                batchQueue = Nothing
                batchIndex = -1
                AppendLog("[BATCH] 中断要求。残りのファイルは処理しません。")
            End If

            '=== プロセス停止
            If _proc IsNot Nothing Then
                ' The process can exit between this check and Kill. The exception Kill then throws
                ' is caught and logged below.
                If Not _proc.HasExited Then
                    AppendLog(">>> 中止要求：whisper-cli.exe を終了します …")
                    _proc.Kill()
                End If
            End If
        Catch ex As Exception
            AppendLog("中止エラー: " & ex.Message)
        End Try
    End Sub

    '=== プロセス終了待機スレッド ======
    Private Sub WaitWorker()
        Try
            If _proc IsNot Nothing Then
                ' The parameterless WaitForExit also waits for the redirected asynchronous streams
                ' to reach end of file, so every output line has been handled before FinishProcess
                ' closes the writer.
                _proc.WaitForExit()
            End If
        Catch
        End Try
        ' If the window handle does not exist, Invoke cannot run, so cleanup and batch advance are
        ' skipped.
        If Me.IsHandleCreated Then
            ' Invoke is synchronous, so this thread ends only after FinishProcess, and possibly
            ' the start of the next batch file, has run on the UI thread.
            Me.Invoke(New Action(AddressOf FinishProcess))
        End If
    End Sub

    '=== プロセス終了処理 ===
    Private Sub FinishProcess()
        ' Runs on the UI thread once per process exit. It releases per-run resources, reports the
        ' outcome and then moves any batch forward.
        btnRun.Enabled = True
        btnStop.Enabled = False

        '=== Writer を後始末 ===
        If _outTxtWriter IsNot Nothing Then
            Try
                ' Flushes and closes the writer so the TXT file is complete before it may be
                ' opened below.
                _outTxtWriter.Flush()
                _outTxtWriter.Dispose()
            Catch
            End Try
            _outTxtWriter = Nothing
        End If

        '=== ExitCode の取得
        Dim exitCode As Integer = 0
        ' Reading ExitCode can throw if the process object is not in a state to report it. The
        ' code then stays 0 and the run is reported as a normal end.
        Try
            If _proc IsNot Nothing Then
                exitCode = _proc.ExitCode
            End If
        Catch
        End Try

        '=== 一時音声ファイルの削除 ============
        DeleteTempWave()

        '=== 結果表示（毎回オープン OFF かつ 一括実行中ならスキップ） ========================
        Dim shouldOpenTxt =
        chkOpenResult.Checked AndAlso
        chkOutTxt.Checked AndAlso
        Not String.IsNullOrEmpty(_outTxtPath) AndAlso
        File.Exists(_outTxtPath) AndAlso
            (Not isBatchRunning OrElse chkOpenEachInBatch.Checked)

        ' Example: during a batch with per-file opening off, isBatchRunning is still True when the
        ' last file finishes, because StartNextBatchFile clears it only later. So shouldOpenTxt is
        ' False for every file, including the last.
        If isStopping Then
            '=== GUI からの中止 ===
            AppendLog(">>> ユーザーにより処理が中止されました。（TXTにはここまでの内容が保存されています）")
            ' A stopped run always shows 0, even if most of the file was transcribed.
            SetProgressSafe(0)

            ' The partial TXT written up to the kill can still be opened.
            If shouldOpenTxt Then
                Try
                    Process.Start(New ProcessStartInfo() With {
                    .FileName = _outTxtPath,
                .UseShellExecute = True
            })
                Catch ex As Exception
                    AppendLog("結果ファイルオープン時エラー: " & ex.Message)
                End Try
            End If

        Else
            '=== 中止以外の終了（完走 or 異常終了） ===
            If exitCode <> 0 Then
                '=== エラー終了 ===
                AppendLog($"[ERR] whisper-cli がエラー終了しました (ExitCode={exitCode})")
                ' Progress is reset to show that the run did not complete.
                SetProgressSafe(0)
            Else
                '=== 正常終了 ===
                AppendLog("=== Whisper終了 ===")
                ' A clean exit forces 100, because the last segment's end time is usually just
                ' short of the reported duration.
                SetProgressSafe(100)
            End If

            If shouldOpenTxt Then
                Try
                    Process.Start(New ProcessStartInfo() With {
                    .FileName = _outTxtPath,
                    .UseShellExecute = True
                })
                Catch ex As Exception
                    AppendLog("結果ファイルオープン時エラー: " & ex.Message)
                End Try
            End If

            '=== 一括処理中の場合：次のファイルを開始 ===================
            ' The queue advances only in the non-stop branch. A nonzero exit code still moves
            ' on to the next file.
            StartNextBatchFile()
        End If
    End Sub

    ''' <summary>
    ''' In a batch run, starts the next file of the queue, or ends the batch after the last one.
    ''' </summary>
    Private Sub StartNextBatchFile()
        ' Does nothing outside a batch, so it can be called after every run.
        If isBatchRunning AndAlso batchQueue IsNot Nothing Then
            ' Incremented before the bounds check. For example, with three files, finishing index
            ' 2 makes it 3, and 3 < 3 fails, so the batch ends.
            batchIndex += 1   ' 次のファイルへ

            If batchIndex < batchQueue.Count Then
                Dim nextPath = batchQueue(batchIndex)

                AppendLog("")   ' 空行（ログの読みやすさ用）
                ' Shows a 1-based position, for example "2/3" when batchIndex is 1.
                AppendLog($"[BATCH] {batchIndex + 1}/{batchQueue.Count} 件目を処理します: {nextPath}")

                ' ログは残したまま、次ファイルを処理
                StartWhisperRun(nextPath, False)

                ' ★次のファイルを処理中なので、ここで終了 ★
                Return
            Else
                ' 全てのファイル処理が完了した場合
                AppendLog("[BATCH] 一括処理が完了しました。")

                ' 状態をクリア
                isBatchRunning = False
                batchQueue = Nothing
                batchIndex = -1
            End If
        End If
    End Sub

    '=== 標準出力受信ハンドラ（タイムスタンプ除去 + WriteLine→Flush）============
    Private Sub Proc_OutputDataReceived(sender As Object, e As DataReceivedEventArgs)
        ' A Nothing Data marks the end of the stream, so there is nothing to log or write.
        If e.Data Is Nothing Then Return

        Dim rawLine = e.Data
        ' Every raw line, timestamps included, goes to the log before any stripping.
        AppendLog(rawLine)

        Dim outLine As String = rawLine

        ' 例：[00:00:40.000 --> 00:00:40.900]   こんにちは
        Dim re As New Regex("^\s*\[(\d{2}):(\d{2}):(\d{2})[.,](\d{3})\s*-->\s*(\d{2}):(\d{2}):(\d{2})[.,](\d{3})\]\s*(.*)$")
        ' Groups 1 to 4 hold the start time, 5 to 8 the end time and 9 the text. Either "." or ","
        ' is accepted before the milliseconds.
        Dim mt As Match = re.Match(rawLine)
        ' With -nt there are no bracketed times, so no line matches and progress stays at 0 until
        ' the process exits.
        Dim isTimeLine As Boolean = mt.Success

        '=== 現在のタイムスタンプを取得して進捗にする
        If isTimeLine Then

            '=== おまけで進捗を計算
            If totalDurationSeconds > 0 Then
                ' Uses the segment end time. For example, 00:01:30.500 gives 90.5 s; against a
                ' total of 408 s that is 22.18 %, which is truncated to 22.
                Try
                    Dim h2 As Integer = Integer.Parse(mt.Groups(5).Value)
                    Dim m2 As Integer = Integer.Parse(mt.Groups(6).Value)
                    Dim s2 As Integer = Integer.Parse(mt.Groups(7).Value)
                    Dim ms2 As Integer = Integer.Parse(mt.Groups(8).Value)
                    Dim curSec As Double = h2 * 3600 + m2 * 60 + s2 + ms2 / 1000.0
                    ' Min caps the value at 100 if a segment ends after the reported duration.
                    Dim percent As Integer = CInt(Math.Truncate(Math.Min(100.0, (curSec / totalDurationSeconds) * 100)))

                    SetProgressSafe(percent)
                Catch
                End Try
            End If

            '=== タイムスタンプ削除モード =====================
            If chkRemoveTimestamps.Checked Then
                ' Keeps only the text group. Lines that do not match the pattern are written
                ' unchanged.
                outLine = mt.Groups(9).Value
            End If

        End If

        '=== TXT 出力 =================
        If _outTxtWriter IsNot Nothing Then
            Try

                '=== タイムスタンプを削除していれば、テキストがブランクの行はTXTに保存せずスキップ
                If String.IsNullOrWhiteSpace(outLine) Then
                    ' Skips blank lines in the TXT only; the log already got them. This also
                    ' applies when timestamps are kept.
                    Return
                End If

                ' Flushing after each line keeps the file on disk current, so a kill leaves
                ' everything transcribed up to that point.
                _outTxtWriter.WriteLine(outLine)
                _outTxtWriter.Flush()
            Catch
            End Try
        End If
    End Sub

    '=== 標準エラー受信ハンドラ ======
    Private Sub Proc_ErrorDataReceived(sender As Object, e As DataReceivedEventArgs)
        ' stderr lines are logged with an [ERR] prefix whether or not they are errors.
        If e.Data Is Nothing Then Return

        Dim errLine As String = e.Data
        AppendLog("[ERR] " & errLine)

        '=== whisper.cpp の stderr から「 408 sec」のような部分を探して秒数を取得する
        Try
            ' Every stderr line that contains "<number> sec" replaces the total duration. For
            ' example, "... (408.0 sec)" sets it to 408.
            Dim re As New Regex("(\d+(\.\d+)?) sec")
            Dim mt As Match = re.Match(errLine)
            If mt.Success Then
                Dim secVal As Double
                ' InvariantCulture makes "408.5" parse the same way in locales that use a comma as
                ' the decimal mark.
                If Double.TryParse(mt.Groups(1).Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, secVal) Then
                    totalDurationSeconds = secVal
                    AppendLog($"[INFO] 総時間: {secVal:F1} sec")
                End If
            End If
        Catch
        End Try
    End Sub

    '*******************************************
    '=== whisper-cli decoder の自動検出 ===
    '*******************************************

    ''' <summary>
    ''' whisper-cli の decoder 上限値を動的検出して NumericUpDown を更新
    ''' </summary>
    Private Sub UpdateDecoderLimitsIfPossible()
        ' Reads both paths on the calling thread and captures them, so the worker thread does not
        ' touch any control until it invokes back.
        Try
            Dim exePath As String = txtWhisperExe.Text
            Dim modelPath As String = txtModel.Text

            '=== whisper-cli.exe / モデルが存在しない場合は何もしない ===
            If String.IsNullOrWhiteSpace(exePath) OrElse Not File.Exists(exePath) Then Return
            ' Without both files nothing is probed and the current maximums stay in place.
            If String.IsNullOrWhiteSpace(modelPath) OrElse Not File.Exists(modelPath) Then Return

            '=== 非同期実行（UI固まり回避）===
            Dim checkThread As New Threading.Thread(
        Sub()
            ' DetectMaxDecoders can block for about five seconds or more. It returns 8 when
            ' detection fails, so a failed probe still lowers both maximums to 8.
            Dim maxDec As Integer = DetectMaxDecoders(exePath, modelPath)

            If maxDec <= 0 Then
                '=== 失敗した場合は現在の UpDown を維持 ===
                Return
            End If

            If Me.IsHandleCreated Then
                ' All control updates are sent to the UI thread.
                Me.Invoke(Sub()

                              Try
                                  '=== NUDの上限を更新 ===
                                  nudBeam.Maximum = maxDec
                                  nudBestOf.Maximum = maxDec

                                  ' Lowers values that are above the new maximum. For example, a
                                  ' beam of 16 with a detected maximum of 8 becomes 8.
                                  If nudBeam.Value > nudBeam.Maximum Then nudBeam.Value = nudBeam.Maximum
                                  If nudBestOf.Value > nudBestOf.Maximum Then nudBestOf.Value = nudBestOf.Maximum

                                  '=== ツールチップも更新
                                  UpdateDecoderToolTips(maxDec)

                                  '=== ログ出力（ユーザー向けに1行）
                                  AppendLog($"[INFO] whisper-cli の decoder 上限を {maxDec} に設定しました。")

                              Catch
                              End Try

                          End Sub)
            End If
        End Sub)

            ' Several detection threads can overlap if the paths change quickly. The last one to
            ' invoke sets the final maximum.
            checkThread.IsBackground = True
            checkThread.Start()

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' whisper-cli の decoder 上限(max decoders)を安全に動的検出（戻り値は常に有効な数値）
    ''' 検出失敗時は既定値(8)を返す
    ''' </summary>
    Private Function DetectMaxDecoders(exePath As String, modelPath As String) As Integer
        ' Fallback maximum used whenever the probe cannot produce a usable number.
        Dim defaultMax As Integer = 8

        Try
            '=== whisper-cli.exe / モデルが存在しない場合は即既定値 ===
            If String.IsNullOrWhiteSpace(exePath) OrElse Not File.Exists(exePath) Then Return defaultMax
            If String.IsNullOrWhiteSpace(modelPath) OrElse Not File.Exists(modelPath) Then Return defaultMax

            EnsureAppDataDir()

            '=== ダミー無音 WAV（16kHz/mono/16bit）を作る（永続）================
            Dim dummyWavPath As String = Path.Combine(tempDir, "whisper_dummy_detect.wav")

            Try
                ' The silent WAV is created once and reused by later probes.
                If Not File.Exists(dummyWavPath) Then
                    Dim format16k As New WaveFormat(16000, 16, 1)
                    Using wavWriter As New WaveFileWriter(dummyWavPath, format16k)
                        ' 16000 bytes at 16 bits per sample is 8000 samples, which is half a
                        ' second of silence at 16 kHz.
                        Dim silence(15999) As Byte  ' 無音データ 16000 byte
                        wavWriter.Write(silence, 0, silence.Length)
                    End Using
                End If
            Catch
                ' WAV 作成に失敗しても無視

            End Try

            '=== 短時間・1スレッドで実行（ログ取得のみが目的）
            Dim psi As New ProcessStartInfo()
            psi.FileName = exePath
            ' A fixed probe run: one thread, "ja", and beam and best-of set to 16, on the silent
            ' WAV. Only its text output is used.
            psi.Arguments = $"-t 1 -p 1 -m ""{modelPath}"" -l ja -bs 16 -bo 16 ""{dummyWavPath}"""
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.CreateNoWindow = True
            psi.StandardOutputEncoding = Encoding.UTF8
            psi.StandardErrorEncoding = Encoding.UTF8

            Dim sb As New StringBuilder()

            ' The process is disposed when the Using block ends, after both streams have been
            ' read.
            Using p = Process.Start(psi)
                '=== タイムアウト付き待機（5秒）
                Dim outTask = p.StandardOutput.ReadToEndAsync()
                Dim errTask = p.StandardError.ReadToEndAsync()

                ' After five seconds the probe is killed. Whatever it printed so far is still
                ' examined.
                If Not p.WaitForExit(5000) Then
                    Try
                        p.Kill()
                    Catch
                    End Try
                End If

                ' Result blocks until the stream closes, which happens at exit or after the kill.
                sb.Append(outTask.Result)
                sb.Append(errTask.Result)
            End Using

            '=== whisper-cli のログから max decoders を抽出 ===
            Dim combined As String = sb.ToString()

            ' Takes the first "max = N" in the combined text, ignoring case. Stdout is appended
            ' before stderr, so a match in stdout wins.
            Dim maxMatch As Match = Regex.Match(
            combined,
            "max\s*=\s*(\d+)",
            RegexOptions.IgnoreCase
        )

            '=== 見つかった場合、その値を返す ===
            If maxMatch.Success Then
                Dim parsed As Integer
                If Integer.TryParse(maxMatch.Groups(1).Value, parsed) Then
                    ' Only 1 to 64 is accepted. For example, "max = 8" returns 8, while "max = 0"
                    ' or "max = 100" falls through to the default 8.
                    If parsed > 0 AndAlso parsed <= 64 Then
                        Return parsed
                    End If
                End If
            End If

        Catch ex As Exception
            ' AppendLog is thread-safe, so this can be called from the detection thread.
            AppendLog("decoder 上限の自動検出エラー: " & ex.Message)

        End Try

        '=== 異常時・検出できない時は既定値 ===
        Return defaultMax
    End Function

    '*******************************************
    '=== 外部公開：whisper-cli.exeのパス設定 ===
    '*******************************************


    ''' <summary>
    ''' whisper-cli.exe のパスを外部から設定する
    ''' </summary>
    ''' <param name="path"></param>
    Public Sub SetWhisperExePath(path As String)
        ' Ignores blank or nonexistent paths, so the current setting is kept.
        If String.IsNullOrWhiteSpace(path) Then Return
        If Not File.Exists(path) Then Return

        ' May be called from any thread; the call is re-run on the UI thread before any control is
        ' changed.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf SetWhisperExePath), path)
            Return
        End If

        txtWhisperExe.Text = path
        SaveConfig()
        '★Exeを指定した直後の時点でmax decoder数を確認
        UpdateDecoderLimitsIfPossible()
    End Sub

    ''' <summary>
    ''' whisper 用モデルパスを外部から設定する（FormModelDownloader から呼ばれる）
    ''' </summary>
    Public Sub SetModelPath(modelPath As String)
        ' Only rejects blank input. The file is not checked for existence, and the call must
        ' already be on the UI thread.
        If String.IsNullOrWhiteSpace(modelPath) Then Return

        ' 通常はUIスレッドから呼ばれるので Invoke は省略してOK
        txtModel.Text = modelPath
        SaveConfig()

        '★ モデル選択 → max decoder 即取得
        UpdateDecoderLimitsIfPossible()
    End Sub


    ''' <summary>
    ''' VADモデルのパスを外部から設定する
    ''' </summary>
    Public Sub SetVadModelPath(vadModelPath As String)
        ' Only fills in the path and saves. It does not tick the VAD box.
        If String.IsNullOrWhiteSpace(vadModelPath) Then Return

        txtVadModel.Text = vadModelPath

        SaveConfig()
    End Sub

    '***********************************************
    '=== FormBatchInput から一括文字起こし開始 
    '***********************************************
    Public Sub StartBatch(files As List(Of String))
        ' An empty or Nothing list starts nothing and logs nothing.
        If files Is Nothing OrElse files.Count = 0 Then
            Return
        End If

        '=== 実行前チェック =================
        If String.IsNullOrWhiteSpace(txtWhisperExe.Text) OrElse Not File.Exists(txtWhisperExe.Text) Then
            ' The exe and model are checked once here. StartWhisperRun checks them again for every
            ' file.
            MessageBox.Show("whisper-cli.exe を指定してください。")
            Return
        End If

        If String.IsNullOrWhiteSpace(txtModel.Text) OrElse Not File.Exists(txtModel.Text) Then
            MessageBox.Show("モデル(.bin) を指定してください。")
            Return
        End If

        '=== 一括処理用のキュー生成
        Dim validFiles As New List(Of String)
        ' Missing files are left out of the queue and logged, so batchIndex only ever indexes
        ' files that existed when the batch started.
        For Each filePath As String In files
            If Not String.IsNullOrWhiteSpace(filePath) AndAlso File.Exists(filePath) Then
                validFiles.Add(filePath)
            Else
                AppendLog("[BATCH] ファイルが見つからないためスキップ: " & filePath)
            End If
        Next

        '=== 処理対象がない場合 ================
        If validFiles.Count = 0 Then
            ' No batch state has been changed at this point, so an earlier run is unaffected.
            AppendLog("[BATCH] 有効なファイルがありません。")
            Return
        End If

        '=== 一括処理開始 =======================
        batchQueue = validFiles
        ' Starts at 0; StartNextBatchFile increments it after each file finishes.
        batchIndex = 0
        ' Must be True before the first run starts, so that its FinishProcess moves on to the next
        ' file.
        isBatchRunning = True

        AppendLog("")
        ' The blank line and this message are added before StartWhisperRun clears the log for the
        ' first file, so they do not stay visible.
        AppendLog($"[BATCH] 一括処理開始: {validFiles.Count} 件")

        '=== 一括処理動作
        StartWhisperRun(batchQueue(batchIndex), True)        ' True=最初だけログクリア
    End Sub

    '*********************************
    '=== GUI全体のドラッグ＆ドロップ
    '*********************************

    Private Sub Form_DragEnter(sender As Object, e As DragEventArgs)
        Try
            ' Only file drops get the Copy effect; text and other data are refused.
            If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch
            e.Effect = DragDropEffects.None
        End Try
    End Sub

    Private Sub Form_DragDrop(sender As Object, e As DragEventArgs)
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Return
            End If

            ' TryCast returns Nothing instead of throwing if the drop data is not a string array.
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files Is Nothing OrElse files.Length = 0 Then
                Return
            End If

            ' とりあえず「最初の1ファイル」を対象にする
            Dim droppedPath As String = files(0)
            ' Only the first dropped file is used; any others are ignored.
            If String.IsNullOrWhiteSpace(droppedPath) Then
                Return
            End If

            ' txtInput に格納
            txtInput.Text = droppedPath

        Catch ex As Exception
            AppendLog("Drag&Dropエラー: " & ex.Message)

        End Try
    End Sub

    '*********************************************************
    '=== プリセット機能（メニューバー / フォルダ / 保存・読込 / 上書き）=======
    '*********************************************************

    Private mainMenu As MenuStrip
    ''' <summary>
    ''' These menu fields are built once by BuildPresetMenu and read later by UpdatePresetMenuState
    ''' and Preset_DropDownOpening.
    ''' </summary>
    Private mnuPresetRoot As ToolStripMenuItem
    Private mnuPresetSave As ToolStripMenuItem
    Private mnuPresetOverwrite As ToolStripMenuItem
    Private mnuPresetOpenFolder As ToolStripMenuItem
    Private mnuPresetSep As ToolStripSeparator

    ''' <summary>
    ''' Initialized when the form is constructed, like the other paths, although it is declared
    ''' here.
    ''' </summary>
    Private ReadOnly presetDir As String =
    System.IO.Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
        "WhisperCPP EasyTranscriber",
    "preset"
    )
    ''' <summary>
    ''' Saved as the 20th entry of the config. It decides whether overwrite is enabled and which
    ''' file it targets.
    ''' </summary>
    Private lastPresetPath As String = ""   ' 直近保存/読込したPATHを記録

    Private Sub BuildPresetMenu()
        ' Builds the menu bar once; a second call returns early without adding another bar.
        Try
            '== 既に作成済みなら二度と作らない（重複を防ぐ） ==
            If mainMenu IsNot Nothing Then Exit Sub

            '== メニューバー作成 ==========
            mainMenu = New MenuStrip()

            '== ルートメニュー ==
            mnuPresetRoot = New ToolStripMenuItem("プリセット")

            '== サブ項目 =========
            mnuPresetSave = New ToolStripMenuItem("保存...")
            mnuPresetOverwrite = New ToolStripMenuItem("現在の設定で上書き保存")
            mnuPresetOpenFolder = New ToolStripMenuItem("プリセットフォルダを開く")
            ' The save, overwrite, folder and separator items are always the first four.
            ' Preset_DropDownOpening depends on that count.
            mnuPresetSep = New ToolStripSeparator()

            '== イベントハンドラ
            AddHandler mnuPresetSave.Click, AddressOf Preset_Save_Click
            AddHandler mnuPresetOverwrite.Click, AddressOf Preset_Overwrite_Click
            AddHandler mnuPresetOpenFolder.Click, AddressOf Preset_OpenFolder_Click
            AddHandler mnuPresetRoot.DropDownOpening, AddressOf Preset_DropDownOpening

            '== 読込リストは動的生成=
            mnuPresetRoot.DropDownItems.Add(mnuPresetSave)
            mnuPresetRoot.DropDownItems.Add(mnuPresetOverwrite)
            mnuPresetRoot.DropDownItems.Add(mnuPresetOpenFolder)
            mnuPresetRoot.DropDownItems.Add(mnuPresetSep)

            mainMenu.Items.Add(mnuPresetRoot)

            Me.Controls.Add(mainMenu)
            ' Registering the strip as the form's MainMenuStrip makes it the form's main menu.
            Me.MainMenuStrip = mainMenu
            mainMenu.Dock = DockStyle.Top

        Catch ex As Exception
            AppendLog("プリセットメニュー作成エラー: " & ex.Message)
        End Try
    End Sub

    '== プリセットメニューの状態（上書き項目の活性/非活性、表示文字列）==
    Private Sub UpdatePresetMenuState()
        Try
            ' Returns early if the menu has not been built, which lets LoadConfig call this before
            ' the menu exists.
            If mnuPresetOverwrite Is Nothing Then Exit Sub

            ' The path must still exist on disk, so a deleted preset disables overwrite again.
            Dim hasLast = Not String.IsNullOrEmpty(lastPresetPath) AndAlso System.IO.File.Exists(lastPresetPath)

            ' 上書き保存は「すでに保存/読込したプリセットがある場合のみ」有効
            mnuPresetOverwrite.Enabled = hasLast

            If hasLast Then
                Dim pname = System.IO.Path.GetFileNameWithoutExtension(lastPresetPath)
                mnuPresetOverwrite.Text = $"現在の設定で上書き保存 ({pname})"
            Else
                mnuPresetOverwrite.Text = "現在の設定で上書き保存"
            End If

        Catch
            ' メニュー状態は致命的ではないので黙殺
        End Try
    End Sub

    '== プリセットメニューが開かれるタイミングで読み込みリストを構築 ============
    Private Sub Preset_DropDownOpening(sender As Object, e As EventArgs)
        ' Rebuilds the list every time the menu opens, so presets added or removed in the folder
        ' show up.
        Try
            EnsureAppDataDir()
            UpdatePresetMenuState()

            '== DropDown内の「プリセット一覧」を削除して入れ直す============
            'セパレータより下の部分をいったんクリア
            While mnuPresetRoot.DropDownItems.Count > 4
                ' Removes items from the end until only the four fixed ones remain. Adding a fixed
                ' item means changing the 4 above.
                mnuPresetRoot.DropDownItems.RemoveAt(mnuPresetRoot.DropDownItems.Count - 1)
            End While

            ' Lists only *.preset files directly in the preset folder, not in subfolders.
            Dim files = System.IO.Directory.GetFiles(presetDir, "*.preset", System.IO.SearchOption.TopDirectoryOnly)
            ' Sorts by name without regard to case, so "b" and "B" are grouped together.
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)

            If files.Length = 0 Then
                ' A disabled placeholder shows that the list is empty.
                Dim itemEmpty As New ToolStripMenuItem("(プリセットなし)")
                itemEmpty.Enabled = False
                mnuPresetRoot.DropDownItems.Add(itemEmpty)
                Exit Sub
            End If

            For Each fn In files
                Dim presetName = System.IO.Path.GetFileNameWithoutExtension(fn)
                Dim item = New ToolStripMenuItem(presetName)
                ' Tag holds the full path that Preset_Load_Click reads back.
                item.Tag = fn
                AddHandler item.Click, AddressOf Preset_Load_Click
                mnuPresetRoot.DropDownItems.Add(item)
            Next

        Catch ex As Exception
            AppendLog("プリセット一覧更新エラー: " & ex.Message)
        End Try
    End Sub

#Region "Preset Menu Handlers"

    '== プリセット保存 ==
    Private Sub Preset_Save_Click(sender As Object, e As EventArgs)
        Try
            EnsureAppDataDir()

            ' SaveFileDialog asks before overwriting an existing file by default.
            Using dlg As New SaveFileDialog()
                dlg.InitialDirectory = presetDir
                dlg.Filter = "Preset (*.preset)|*.preset|All (*.*)|*.*"
                dlg.Title = "プリセット保存"
                dlg.FileName = "preset.preset"

                If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub

                ' The file is written before lastPresetPath changes, so if the write throws, the
                ' previous preset remains the overwrite target.
                SavePresetFile(dlg.FileName)
                lastPresetPath = dlg.FileName
                ' Saves the config so the new preset path is remembered across restarts.
                SaveConfig()
                UpdatePresetMenuState()

                AppendLog("[PRESET] 保存しました: " & dlg.FileName)
            End Using

        Catch ex As Exception
            AppendLog("プリセット保存エラー: " & ex.Message)
        End Try
    End Sub

    '=== 現在の設定で上書き保存
    Private Sub Preset_Overwrite_Click(sender As Object, e As EventArgs)
        Try
            EnsureAppDataDir()

            ' Checked again here because the file may have been deleted after the menu was drawn.
            If String.IsNullOrEmpty(lastPresetPath) OrElse Not System.IO.File.Exists(lastPresetPath) Then
                MessageBox.Show("上書き対象のプリセットがありません。（一度プリセットを保存するか、読み込んでください）",
                                "上書き不可", MessageBoxButtons.OK, MessageBoxIcon.Information)
                UpdatePresetMenuState()
                Exit Sub
            End If

            ' Replaces the whole preset file, including its VAD section, with the current
            ' settings.
            SavePresetFile(lastPresetPath)
            SaveConfig()
            UpdatePresetMenuState()

            AppendLog("[PRESET] 上書き保存しました: " & lastPresetPath)

        Catch ex As Exception
            AppendLog("プリセット上書き保存エラー: " & ex.Message)
        End Try
    End Sub

    '== プリセットフォルダを開く ==
    Private Sub Preset_OpenFolder_Click(sender As Object, e As EventArgs)
        Try
            EnsureAppDataDir()

            ' The folder path is quoted so explorer treats a path with spaces as one argument.
            Process.Start(New ProcessStartInfo() With {
            .FileName = "explorer.exe",
            .Arguments = """" & presetDir & """",
            .UseShellExecute = True
        })

        Catch ex As Exception
            AppendLog("プリセットフォルダを開くエラー: " & ex.Message)
        End Try
    End Sub

    '== プリセット読み込み====
    Private Sub Preset_Load_Click(sender As Object, e As EventArgs)
        Try
            ' Every dynamically built preset item uses this handler; the sender is the item that
            ' was clicked.
            Dim item = TryCast(sender, ToolStripMenuItem)
            If item Is Nothing Then Exit Sub

            Dim presetFilePath = TryCast(item.Tag, String)
            ' A preset deleted since the menu opened is ignored without any message.
            If String.IsNullOrEmpty(presetFilePath) OrElse Not System.IO.File.Exists(presetFilePath) Then Exit Sub

            ' Exceptions from loading are caught and logged below, and lastPresetPath is then left
            ' unchanged.
            LoadPresetFile(presetFilePath)
            lastPresetPath = presetFilePath

            SaveConfig()
            UpdatePresetMenuState()

            AppendLog("[PRESET] 読み込みました: " & presetFilePath)

        Catch ex As Exception
            AppendLog("プリセット読み込みエラー: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Preset File IO"

    '==========================================================
    '=== SavePresetFile ===
    '   （config のフォーマットをそのまま複製し、VAD設定内容も同梱）
    '=== LoadPresetFile ===
    '   プリセットを読み込み、現在値 + VAD設定内容をロードする
    '==========================================================
    Private Sub SavePresetFile(presetPath As String)
        ' Writes the same first 19 entries as the config, with the input path blank and no
        ' last-preset entry. Then a marker line, followed by the vad.config lines copied as they
        ' are.
        EnsureAppDataDir()

        '== configファイル 構造
        Dim data As New List(Of String)

        data.Add(If(txtWhisperExe.Text, String.Empty))  '【Line 1】 whisper-cli.exe path
        data.Add(If(txtModel.Text, String.Empty))        '【Line 2】 whisper model path
        ' An empty entry keeps later positions aligned even though the input file is not stored.
        data.Add(String.Empty)                            '【Line 3】 入力オーディオFILE（プリセットでは保存しない）
        data.Add(If(cmbLang.SelectedItem?.ToString(), "ja")) '【Line 4】 language

        data.Add(nudThreads.Value.ToString())              '【Line 5】 threads
        data.Add(nudProcessors.Value.ToString())           '【Line 6】 processors
        data.Add(nudBeam.Value.ToString())                 '【Line 7】 beam
        data.Add(nudBestOf.Value.ToString())               '【Line 8】 best-of

        data.Add(chkTranslate.Checked.ToString())          '【Line 9】 translate
        data.Add(chkNoTimestamps.Checked.ToString())       '【Line 10】 no timestamps
        data.Add(chkVad.Checked.ToString())                '【Line 11】 vad
        data.Add(chkRemoveTimestamps.Checked.ToString())   '【Line 12】 remove timestamps

        data.Add(chkOutTxt.Checked.ToString())             '【Line 13】 txt output
        data.Add(chkOutSrt.Checked.ToString())             '【Line 14】 srt output
        data.Add(chkOutVtt.Checked.ToString())             '【Line 15】 vtt output
        data.Add(chkOutJson.Checked.ToString())            '【Line 16】 json output

        data.Add(chkOpenResult.Checked.ToString())         '【Line 17】 open result after run
        data.Add(chkOpenEachInBatch.Checked.ToString())    '【Line 18】 open result after each file in batch run

        data.Add(If(txtVadModel.Text, String.Empty))       '【Line 19】 vad model path

        '== VAD 詳細設定内容を追記（存在すれば） ==============
        data.Add("---VADCONFIG---") ' 区切り
        ' If vad.config does not exist, nothing follows the marker. Loading such a preset later
        ' writes an empty vad.config.
        If System.IO.File.Exists(vadConfigPath) Then
            Dim vadLines = System.IO.File.ReadAllLines(vadConfigPath, Encoding.UTF8)
            data.AddRange(vadLines)
        End If

        '== プリセット書き込み（UTF-8） ===========
        System.IO.File.WriteAllLines(presetPath, data.ToArray(), Encoding.UTF8)

    End Sub

    '== プリセット読込としてconfigファイルの内容を再現
    Private Sub LoadPresetFile(presetPath As String)
        ' Splits the file at the marker, restores the main entries with the same range checks as
        ' LoadConfig, rewrites vad.config and finally saves the config.
        EnsureAppDataDir()

        '== ファイル読み込み（テキスト全行）
        Dim allLines As List(Of String) =
        New List(Of String)(System.IO.File.ReadAllLines(presetPath, Encoding.UTF8))

        ' 区切り行 "---VADCONFIG---" を探す
        Dim idx As Integer = allLines.FindIndex(Function(s) s IsNot Nothing AndAlso s.Trim() = "---VADCONFIG---")
        Dim mainLines As List(Of String)
        Dim vadLines As List(Of String)

        ' Example: 19 main lines, the marker at index 19 and three VAD lines give 19 main lines
        ' and 3 VAD lines. A file without the marker is all main lines with no VAD lines.
        If idx >= 0 Then
            mainLines = allLines.GetRange(0, idx)
            ' Takes everything after the marker: the total count minus idx + 1 lines.
            vadLines = allLines.GetRange(idx + 1, allLines.Count - (idx + 1))
        Else
            mainLines = allLines
            vadLines = New List(Of String)()
        End If

        '== 設定値を復元
        If mainLines.Count >= 1 Then txtWhisperExe.Text = mainLines(0)
        ' The exe and model paths are restored without checking that the files exist. Detection at
        ' the end simply skips a missing one.
        If mainLines.Count >= 2 Then txtModel.Text = mainLines(1)
        ' Line 3 は入力オーディオを復元しない

        If mainLines.Count >= 4 Then
            Dim langVal As String = mainLines(3)
            Dim langIdx As Integer = cmbLang.Items.IndexOf(langVal)
            ' A language that is not in the list leaves the current selection.
            If langIdx >= 0 Then cmbLang.SelectedIndex = langIdx
        End If

        Dim tmp As Integer

        If mainLines.Count >= 5 AndAlso Integer.TryParse(mainLines(4), tmp) Then
            If tmp >= nudThreads.Minimum AndAlso tmp <= nudThreads.Maximum Then
                nudThreads.Value = tmp
            End If
        End If

        If mainLines.Count >= 6 AndAlso Integer.TryParse(mainLines(5), tmp) Then
            If tmp >= nudProcessors.Minimum AndAlso tmp <= nudProcessors.Maximum Then
                nudProcessors.Value = tmp
            End If
        End If

        If mainLines.Count >= 7 AndAlso Integer.TryParse(mainLines(6), tmp) Then
            If tmp >= nudBeam.Minimum AndAlso tmp <= nudBeam.Maximum Then
                ' Checked against the current maximum, which detection may already have lowered.
                ' For example, a preset beam of 16 is ignored when the maximum is 8, and the
                ' current value is kept.
                nudBeam.Value = tmp
            End If
        End If

        If mainLines.Count >= 8 AndAlso Integer.TryParse(mainLines(7), tmp) Then
            If tmp >= nudBestOf.Minimum AndAlso tmp <= nudBestOf.Maximum Then
                nudBestOf.Value = tmp
            End If
        End If

        Dim b As Boolean

        If mainLines.Count >= 9 AndAlso Boolean.TryParse(mainLines(8), b) Then
            chkTranslate.Checked = b
        End If

        If mainLines.Count >= 10 AndAlso Boolean.TryParse(mainLines(9), b) Then
            chkNoTimestamps.Checked = b
        End If

        ' The VAD model is restored before the VAD box, whose change handler checks that model.
        If mainLines.Count >= 19 Then txtVadModel.Text = mainLines(18)

        If mainLines.Count >= 11 AndAlso Boolean.TryParse(mainLines(10), b) Then
            ' The change handler is attached by now, so restoring True with a missing model shows
            ' the warning and unticks the box.
            chkVad.Checked = b
        End If

        If mainLines.Count >= 12 AndAlso Boolean.TryParse(mainLines(11), b) Then
            chkRemoveTimestamps.Checked = b
        End If

        If mainLines.Count >= 13 AndAlso Boolean.TryParse(mainLines(12), b) Then
            chkOutTxt.Checked = b
        End If

        If mainLines.Count >= 14 AndAlso Boolean.TryParse(mainLines(13), b) Then
            chkOutSrt.Checked = b
        End If

        If mainLines.Count >= 15 AndAlso Boolean.TryParse(mainLines(14), b) Then
            chkOutVtt.Checked = b
        End If

        If mainLines.Count >= 16 AndAlso Boolean.TryParse(mainLines(15), b) Then
            chkOutJson.Checked = b
        End If

        If mainLines.Count >= 17 AndAlso Boolean.TryParse(mainLines(16), b) Then
            chkOpenResult.Checked = b
        End If

        If mainLines.Count >= 18 AndAlso Boolean.TryParse(mainLines(17), b) Then
            chkOpenEachInBatch.Checked = b
        End If

        '== VAD設定内容を書き戻す ==============
        Try
            ' Always rewrites vad.config. A preset without VAD lines leaves it empty.
            System.IO.File.WriteAllLines(vadConfigPath, vadLines.ToArray(), Encoding.UTF8)
        Catch ex As Exception
            AppendLog("VAD設定の復元エラー: " & ex.Message)
        End Try

        '== 依存UI更新 ==
        UpdateDecoderLimitsIfPossible()
        ' Brings the settings button in line with the VAD state restored above.
        btnVadSettings.Enabled = chkVad.Checked

        '== config にも記録 ====
        SaveConfig()

    End Sub

#End Region

End Class
