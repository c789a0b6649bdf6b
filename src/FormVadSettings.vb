' Provides a dialog for editing five voice-activity-detection options and saves them as key=value
' lines in a per-user config file. It also has a shared helper that turns the same file into a
' command-line argument string. The constructor builds every control in code. The Load event then
' fills the controls by resetting them to the defaults and overlaying whatever the file holds. OK
' writes all five values back and closes with DialogResult.OK, and Cancel closes without writing.
' LoadVadArgs reads the file on its own, with no form instance, so the file on disk is what links
' the dialog to the argument builder.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Globalization

Public Class FormVadSettings

    Private ReadOnly _owner As Form1
    Private lblVadThreshold As Label
    Private nudVadThreshold As NumericUpDown
    Private lblMinSpeech As Label
    Private nudMinSpeech As NumericUpDown
    Private lblMinSilence As Label
    Private nudMinSilence As NumericUpDown
    Private lblSpeechPad As Label
    Private nudSpeechPad As NumericUpDown
    Private lblOverlap As Label
    Private nudOverlap As NumericUpDown

    Private btnOk As Button
    Private btnCancel As Button
    Private btnDefault As Button
    Private tt As ToolTip

    ' ========= デフォルト定数 =========
    Private Const DEFAULT_VAD_THRESHOLD As Double = 0.5
    Private Const DEFAULT_MIN_SPEECH_MS As Integer = 250
    Private Const DEFAULT_MIN_SILENCE_MS As Integer = 100
    Private Const DEFAULT_SPEECH_PAD_MS As Integer = 30
    ''' <summary>
    ''' Measured in seconds, unlike the three millisecond defaults above; it is always written with
    ''' two decimals, so 0.1 appears as 0.10.
    ''' </summary>
    Private Const DEFAULT_SAMPLES_OVERLAP_SEC As Double = 0.1 ' 100ms

    ' ========= 保存先 =========
    Private Shared ReadOnly _appDataDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WhisperCPP EasyTranscriber")
    ''' <summary>
    ''' Shared, like _appDataDir, so the static LoadVadArgs can find the file without constructing
    ''' the form; the dialog's load and save use the same path.
    ''' </summary>
    Private Shared ReadOnly _cfgPath As String = Path.Combine(_appDataDir, "vad.config")

    Public Sub New(owner As Form1)
        _owner = owner

        ' Layout runs before Load is hooked and before it can fire, so every NumericUpDown exists
        ' by the time LoadFromDisk assigns to it.
        BuildLayout()

        AddHandler Me.Load, AddressOf FormVadSettings_Load
    End Sub
    Public Sub New()
        ' Delegates to the main constructor with no owner, so both paths build the same layout and
        ' hook the same Load handler.
        Me.New(Nothing)
    End Sub

    Private Sub BuildLayout()
        Me.Text = "VAD 設定"
        Me.Font = New Font("Meiryo UI", 9)
        Me.Width = 450
        Me.Height = 320
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False


        tt = New ToolTip()
        tt.AutoPopDelay = 25000
        tt.InitialDelay = 450
        tt.ReshowDelay = 100
        tt.ShowAlways = True

        ' Every row is placed from these values: labels start at x=12 and are 270 wide, so each
        ' control starts at 12+270+8=290 and ends at 410, inside the 450-pixel window; rows step
        ' down 40 pixels from y=16.
        Dim leftPos As Integer = 12
        Dim topPos As Integer = 16
        Dim labelW As Integer = 270
        Dim ctrlW As Integer = 120
        Dim gapY As Integer = 40

        ' --vad-threshold / -vt (0.00～1.00, 既定0.50)
        lblVadThreshold = New Label() With {.Left = leftPos, .Top = topPos + 4, .Width = labelW, .Text = "--vad-threshold (-vt)"}
        ' The 0–1 range with two decimals matches the clamping in LoadFromDisk; the Double default
        ' goes through CDec because Value is Decimal.
        nudVadThreshold = New NumericUpDown() With {
            .Left = lblVadThreshold.Right + 8,
            .Top = topPos,
            .Width = ctrlW,
            .DecimalPlaces = 2,
            .Increment = 0.01D,
            .Minimum = 0D,
            .Maximum = 1D,
            .Value = CDec(DEFAULT_VAD_THRESHOLD)
        }
        Controls.AddRange({lblVadThreshold, nudVadThreshold})
        tt.SetToolTip(lblVadThreshold,
        "音声と判定する確率のしきい値です。" & Environment.NewLine &
        "・小さいほど「音声」と判定しやすい（ノイズも拾いやすい）" & Environment.NewLine &
        "・大きいほど「音声」と判定しにくい（無音扱いが増える）" & Environment.NewLine & Environment.NewLine &
        "目安：" & Environment.NewLine &
        "・静かな環境：0.40～0.55" & Environment.NewLine &
        "・雑音が多い：0.55～0.70" & Environment.NewLine &
        "デフォルト：0.50"
        )
        tt.SetToolTip(nudVadThreshold, "0.00～1.00 の範囲で設定します。デフォルト 0.50。")
        topPos += gapY

        ' --vad-min-speech-duration-ms / -vspd
        lblMinSpeech = New Label() With {.Left = leftPos, .Top = topPos + 4, .Width = labelW, .Text = "--vad-min-speech-duration-ms (-vspd)"}
        ' These limits (0–5000, and 0–2000 for the pad below) must match the clamps in
        ' LoadFromDisk; NumericUpDown rejects a Value outside Minimum/Maximum with an exception,
        ' which would end the file loop early.
        nudMinSpeech = New NumericUpDown() With {
            .Left = lblMinSpeech.Right + 8,
            .Top = topPos,
            .Width = ctrlW,
            .DecimalPlaces = 0,
            .Increment = 10,
            .Minimum = 0,
            .Maximum = 5000,
            .Value = DEFAULT_MIN_SPEECH_MS
        }
        Controls.AddRange({lblMinSpeech, nudMinSpeech})
        tt.SetToolTip(lblMinSpeech,
        "音声（声あり）とみなす最小の長さ（ミリ秒）です。" & Environment.NewLine &
        "短すぎると「瞬間的なノイズ」まで音声扱いになりやすくなります。" & Environment.NewLine &
        "長すぎると、短い相づちを落とすことがあります。" & Environment.NewLine & Environment.NewLine &
        "目安：" & Environment.NewLine &
        "・ノイズを拾う：300～500ms に上げる" & Environment.NewLine &
        "・短い発話も拾いたい：150～250ms" & Environment.NewLine &
        "デフォルト：250ms"
        )
        tt.SetToolTip(nudMinSpeech, "0～5000ms。デフォルト 250ms。")
        topPos += gapY

        ' --vad-min-silence-duration-ms / -vsd
        lblMinSilence = New Label() With {.Left = leftPos, .Top = topPos + 4, .Width = labelW, .Text = "--vad-min-silence-duration-ms (-vsd)"}
        nudMinSilence = New NumericUpDown() With {
            .Left = lblMinSilence.Right + 8,
            .Top = topPos,
            .Width = ctrlW,
            .DecimalPlaces = 0,
            .Increment = 10,
            .Minimum = 0,
            .Maximum = 5000,
            .Value = DEFAULT_MIN_SILENCE_MS
        }
        Controls.AddRange({lblMinSilence, nudMinSilence})
        tt.SetToolTip(lblMinSilence,
        "セグメント（区切り）を確定するために必要な最小無音時間（ミリ秒）です。" & Environment.NewLine &
        "小さいほど細かく区切られやすく、大きいほどまとまりやすくなります。" & Environment.NewLine & Environment.NewLine &
        "目安：" & Environment.NewLine &
        "・区切りが細かすぎる：150～300ms に上げる" & Environment.NewLine &
        "・区切られにくい：50～100ms に下げる" & Environment.NewLine &
        "デフォルト：100ms"
        )
        tt.SetToolTip(nudMinSilence, "0～5000ms。デフォルト 100ms。")
        topPos += gapY

        ' --vad-speech-pad-ms / -vp
        lblSpeechPad = New Label() With {.Left = leftPos, .Top = topPos + 4, .Width = labelW, .Text = "--vad-speech-pad-ms (-vp)"}
        nudSpeechPad = New NumericUpDown() With {
            .Left = lblSpeechPad.Right + 8,
            .Top = topPos,
            .Width = ctrlW,
            .DecimalPlaces = 0,
            .Increment = 5,
            .Minimum = 0,
            .Maximum = 2000,
            .Value = DEFAULT_SPEECH_PAD_MS
        }
        Controls.AddRange({lblSpeechPad, nudSpeechPad})
        tt.SetToolTip(lblSpeechPad,
        "音声区間の前後に付け足すバッファ時間（ミリ秒）です。" & Environment.NewLine &
        "VADで切った時に語頭/語尾が欠けるのを防ぐために使います。" & Environment.NewLine & Environment.NewLine &
        "目安：" & Environment.NewLine &
        "・語頭が欠ける：30→50ms など増やす" & Environment.NewLine &
        "・無音が多く混ざる：減らす" & Environment.NewLine &
        "デフォルト：30ms"
        )
        tt.SetToolTip(nudSpeechPad, "0～2000ms。デフォルト 30ms。")
        topPos += gapY

        ' --vad-samples-overlap / -vo  (Double, 0～2.00, 0.01刻み)
        lblOverlap = New Label() With {.Left = leftPos, .Top = topPos + 4, .Width = labelW, .Text = "--vad-samples-overlap (-vo)"}
        ' Decimal seconds from 0 to 2 in 0.01 steps; the 0.10 default is the 100 ms mentioned in
        ' the tooltip.
        nudOverlap = New NumericUpDown() With {
            .Left = lblOverlap.Right + 8,
            .Top = topPos,
            .Width = ctrlW,
            .DecimalPlaces = 2,
            .Increment = 0.01D,
            .Minimum = 0D,
            .Maximum = 2D,
            .Value = CDec(DEFAULT_SAMPLES_OVERLAP_SEC)
        }
        Controls.AddRange({lblOverlap, nudOverlap})
        tt.SetToolTip(lblOverlap,
        "セグメント間のオーバーラップ秒数です（0.10=100ms）。" & Environment.NewLine &
        "区間をつなぐ時の取りこぼしを減らしますが、重複が増える場合があります。" & Environment.NewLine & Environment.NewLine &
        "目安：" & Environment.NewLine &
        "・語頭/語尾が欠ける：0.10～0.20 に上げる" & Environment.NewLine &
        "・重複が増える：下げる" & Environment.NewLine &
        "デフォルト：0.10秒"
        )
        tt.SetToolTip(nudOverlap, "0.00～2.00 秒。デフォルト 0.10 秒（100ms）。")
        ' Extra gap before the buttons: the last row sits at y=176, so topPos becomes 228, the
        ' default button is raised 12 pixels to 216, and OK and Cancel sit at 228.
        topPos += 52

        ' ボタン
        btnDefault = New Button() With {.Text = "デフォルトに戻す", .Left = leftPos, .Top = topPos - 12, .Width = 140, .Height = 30}
        AddHandler btnDefault.Click, AddressOf btnDefault_Click

        ' Placed from the current client width so OK and Cancel sit near the right edge, with
        ' anchoring keeping them there when the client area is resized below.
        btnOk = New Button() With {.Text = "OK", .Left = ClientSize.Width - 200, .Top = topPos, .Width = 80, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnOk.Click, AddressOf btnOk_Click

        btnCancel = New Button() With {.Text = "キャンセル", .Left = ClientSize.Width - 110, .Top = topPos, .Width = 90, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        Controls.AddRange({btnDefault, btnOk, btnCancel})
        tt.SetToolTip(btnDefault, "値を既定値に戻します。")
        tt.SetToolTip(btnOk, "保存して閉じます。")
        tt.SetToolTip(btnCancel, "保存せず閉じます。")

        ' Fits the window height to the button row plus a 12-pixel margin, replacing the 320-pixel
        ' height set at the top.
        Me.ClientSize = New Size(Me.ClientSize.Width, btnOk.Bottom + 12)
    End Sub

    Private Sub FormVadSettings_Load(sender As Object, e As EventArgs)
        ' Runs when the form loads rather than in the constructor, so each newly shown instance
        ' reflects the file as it is at that moment.
        LoadFromDisk()
    End Sub

    Private Sub btnDefault_Click(sender As Object, e As EventArgs)
        ' Also called by LoadFromDisk to reset every control before reading the file, so any key
        ' missing from the file falls back to these constants.
        nudVadThreshold.Value = CDec(DEFAULT_VAD_THRESHOLD)
        nudMinSpeech.Value = DEFAULT_MIN_SPEECH_MS
        nudMinSilence.Value = DEFAULT_MIN_SILENCE_MS
        nudSpeechPad.Value = DEFAULT_SPEECH_PAD_MS
        nudOverlap.Value = CDec(DEFAULT_SAMPLES_OVERLAP_SEC)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs)
        ' SaveToDisk swallows its own errors, so the dialog closes with OK even when the file
        ' could not be written.
        SaveToDisk()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        ' Nothing is saved, and values edited in the controls are discarded with the form.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub EnsureAppDataDir()
        Try
            ' Errors here are swallowed; afterwards File.Exists finds nothing on load, or
            ' WriteAllText throws on save and the caller's own Catch absorbs it.
            If Not Directory.Exists(_appDataDir) Then
                Directory.CreateDirectory(_appDataDir)
            End If
        Catch
            ' 保存できなくても起動をブロックしない
        End Try
    End Sub

    Private Sub LoadFromDisk()
        ' Starting from defaults means any key absent from the file, or whose value fails to
        ' parse, keeps its built-in value.
        btnDefault_Click(Nothing, EventArgs.Empty)
        Try
            EnsureAppDataDir()
            ' A missing file is the normal first-run case and leaves the defaults just set.
            If Not File.Exists(_cfgPath) Then Return

            Dim lines() As String = File.ReadAllLines(_cfgPath, Encoding.UTF8)
            ' If an exception stops this loop, values already assigned from earlier lines stay in
            ' the controls.
            For Each ln In lines
                If String.IsNullOrWhiteSpace(ln) Then Continue For
                ' A limit of 2 keeps any further '=' in the value, e.g. 'a=b=c' gives key 'a' and
                ' value 'b=c'; a line without '=' yields one part and is skipped.
                Dim kv = ln.Split(New Char() {"="c}, 2)
                If kv Is Nothing OrElse kv.Length <> 2 Then Continue For
                ' Keys are trimmed and lower-cased, so ' VAD_Threshold = 0.4 ' matches; unknown
                ' keys fall through the Select, and a repeated key is applied again, so the last
                ' one wins.
                Dim keyName = kv(0).Trim().ToLowerInvariant()
                Dim valStr = kv(1).Trim()

                Select Case keyName
                    Case "vad_threshold"
                        Dim d As Double
                        ' Invariant culture keeps the dot as the decimal separator in any locale,
                        ' matching how SaveToDisk writes; NumberStyles.Float also accepts
                        ' exponents, so '5e-1' reads as 0.5. Out-of-range values are clamped (1.7
                        ' becomes 1) so the control never receives an illegal Value.
                        If Double.TryParse(valStr, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                            If d < 0D Then d = 0D
                            If d > 1D Then d = 1D
                            nudVadThreshold.Value = CDec(d)
                        End If
                    Case "vad_min_speech_duration_ms"
                        Dim i As Integer
                        ' NumberStyles.Integer rejects fractions, so '250.5' fails to parse and
                        ' the default stays, while '-20' parses and is clamped to 0.
                        If Integer.TryParse(valStr, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                            If i < 0 Then i = 0
                            If i > 5000 Then i = 5000
                            nudMinSpeech.Value = i
                        End If
                    Case "vad_min_silence_duration_ms"
                        Dim i As Integer
                        If Integer.TryParse(valStr, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                            If i < 0 Then i = 0
                            If i > 5000 Then i = 5000
                            nudMinSilence.Value = i
                        End If
                    Case "vad_speech_pad_ms"
                        Dim i As Integer
                        If Integer.TryParse(valStr, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                            If i < 0 Then i = 0
                            If i > 2000 Then i = 2000
                            nudSpeechPad.Value = i
                        End If
                    Case "vad_samples_overlap"
                        Dim d As Double
                        ' Clamped to the control's 0–2 second range, e.g. 3.5 becomes 2.
                        If Double.TryParse(valStr, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                            If d < 0D Then d = 0D
                            If d > 2.0D Then d = 2.0D
                            nudOverlap.Value = CDec(d)
                        End If
                End Select
            Next
        Catch
            ' 失敗時は既定値のまま
        End Try
    End Sub

    Private Sub SaveToDisk()
        Try
            EnsureAppDataDir()
            ' Both decimal settings are written with two places in invariant culture, so a
            ' threshold of 0.123 read from the file is saved as 0.12, always with a dot.
            Dim vThr As String = CDbl(nudVadThreshold.Value).ToString("0.00", CultureInfo.InvariantCulture)
            Dim minSpeech As String = CInt(nudMinSpeech.Value).ToString(CultureInfo.InvariantCulture)
            Dim minSilence As String = CInt(nudMinSilence.Value).ToString(CultureInfo.InvariantCulture)
            Dim speechPad As String = CInt(nudSpeechPad.Value).ToString(CultureInfo.InvariantCulture)
            Dim overlap As String = CDbl(nudOverlap.Value).ToString("0.00", CultureInfo.InvariantCulture)

            ' The whole file is rewritten with all five keys in a fixed order, so any other lines
            ' added by hand are dropped on save.
            Dim sb As New StringBuilder()
            sb.AppendLine("vad_threshold=" & vThr)
            sb.AppendLine("vad_min_speech_duration_ms=" & minSpeech)
            sb.AppendLine("vad_min_silence_duration_ms=" & minSilence)
            sb.AppendLine("vad_speech_pad_ms=" & speechPad)
            sb.AppendLine("vad_samples_overlap=" & overlap)
            ' Encoding.UTF8 writes a byte-order mark, which ReadAllLines with the same encoding
            ' strips, so the first key still compares equal to 'vad_threshold'.
            File.WriteAllText(_cfgPath, sb.ToString(), Encoding.UTF8)
        Catch
            ' 保存失敗は無視
        End Try
    End Sub

    ''' <summary>
    ''' Shared so callers can build arguments without opening the dialog. It parses the file with
    ''' the same key rules as LoadFromDisk but without clamping, so a hand-edited
    ''' 'vad_threshold=1.5' reaches the output as 1.50. With no file the result is '--vad-threshold
    ''' 0.50 --vad-min-speech-duration-ms 250 --vad-min-silence-duration-ms 100 --vad-speech-pad-ms
    ''' 30 --vad-samples-overlap 0.10 ', trailing space included.
    ''' </summary>
    Public Shared Function LoadVadArgs() As String
        ' 初期値
        Dim vThr As Double = DEFAULT_VAD_THRESHOLD
        Dim minSpeech As Integer = DEFAULT_MIN_SPEECH_MS
        Dim minSilence As Integer = DEFAULT_MIN_SILENCE_MS
        Dim speechPad As Integer = DEFAULT_SPEECH_PAD_MS
        Dim overlap As Double = DEFAULT_SAMPLES_OVERLAP_SEC

        Try
            ' No directory is created here; a missing file simply leaves the defaults above.
            If File.Exists(_cfgPath) Then
                Dim lines() As String = File.ReadAllLines(_cfgPath, Encoding.UTF8)
                For Each ln In lines
                    If String.IsNullOrWhiteSpace(ln) Then Continue For
                    ' Same split rule as LoadFromDisk: only the first '=' separates key from
                    ' value, and lines without one are skipped.
                    Dim kv = ln.Split(New Char() {"="c}, 2)
                    If kv Is Nothing OrElse kv.Length <> 2 Then Continue For
                    Dim k = kv(0).Trim().ToLowerInvariant()
                    Dim v = kv(1).Trim()

                    Select Case k
                        Case "vad_threshold"
                            Dim d As Double
                            If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then vThr = d
                        Case "vad_min_speech_duration_ms"
                            Dim i As Integer
                            If Integer.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then minSpeech = i
                        Case "vad_min_silence_duration_ms"
                            Dim i As Integer
                            If Integer.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then minSilence = i
                        Case "vad_speech_pad_ms"
                            Dim i As Integer
                            If Integer.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then speechPad = i
                        Case "vad_samples_overlap"
                            Dim d As Double
                            If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then overlap = d
                    End Select
                Next
            End If
        Catch
            ' どんな失敗でも既定値で続行
        End Try

        ' CPの引数文字列を構築（フォーム消滅後でも使用可能）
        Dim vThrStr As String = vThr.ToString("0.00", CultureInfo.InvariantCulture)
        ' Like the threshold, overlap is rendered with two decimals in invariant culture, so a
        ' stored 0.123 becomes 0.12 and the separator is a dot in any locale.
        Dim overlapStr As String = overlap.ToString("0.00", CultureInfo.InvariantCulture)

        Dim sb As New StringBuilder()
        sb.Append("--vad-threshold ").Append(vThrStr).Append(" ")
        sb.Append("--vad-min-speech-duration-ms ").Append(minSpeech.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sb.Append("--vad-min-silence-duration-ms ").Append(minSilence.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sb.Append("--vad-speech-pad-ms ").Append(speechPad.ToString(CultureInfo.InvariantCulture)).Append(" ")
        ' Every option, including the last, ends with a space, so another argument can be appended
        ' directly to the returned string.
        sb.Append("--vad-samples-overlap ").Append(overlapStr).Append(" ")

        Return sb.ToString()
    End Function

    Private Sub FormVadSettings_Load_1(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
