' Collects a list of existing media file paths and hands them to the owner form to process as a
' batch. Paths come from a multi-select file dialog or from drag-and-drop anywhere on the form or
' list, and every one passes through AddFiles, which skips blank, missing and case-insensitively
' duplicate paths. A right-click menu on the list deletes one entry or clears them all. The
' register button rechecks each path, passes the survivors in list order to the owner's
' StartBatch, then clears the list and closes. Cancel clears the list and closes.
Imports System.IO
 
Partial Public Class FormBatchInput
    Inherits Form

    ' 親フォーム参照
    Private ReadOnly _owner As Form1

    ' ==== コントロール ====
    Private lstFiles As ListBox
    Private btnBrowse As Button
    Private btnRegister As Button
    Private btnClear As Button
    Private btnCancel As Button
    Private tt As ToolTip

    ' コンテキストメニュー関連
    Private ctxList As ContextMenuStrip
    Private mnuDelete As ToolStripMenuItem
    Private mnuClearAll As ToolStripMenuItem

    ' ==== コンストラクタ ====
    Public Sub New(owner As Form1)
        ' The owner is stored before SetupUI runs; only the register handler uses it.
        _owner = owner
        SetupUI()
    End Sub

    ' ==== UI初期化 ====
    Private Sub SetupUI()
        ' フォームスタイル
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "一括変換"
        Me.StartPosition = FormStartPosition.CenterParent

        ' サイズ設定
        Me.Width = 592
        Me.Height = 368

        Me.Font = New System.Drawing.Font("Meiryo UI", 9)

        ' ツールチップ
        tt = New ToolTip With {
            .AutoPopDelay = 20000,
            .InitialDelay = 400,
            .ReshowDelay = 100,
            .ShowAlways = True
        }

        ' ---- D&Dをフォーム全体で受ける（ListBox外でもOK）----
        Me.AllowDrop = True
        ' Drag-and-drop works anywhere on the form, not only over the list.
        AddHandler Me.DragEnter, AddressOf Form_DragEnter
        AddHandler Me.DragDrop, AddressOf Form_DragDrop

        ' ---- ListBox ----
        lstFiles = New ListBox With {
            .Left = 10, .Top = 10, .Width = 555, .Height = 260,
            .HorizontalScrollbar = True,
            .AllowDrop = True
        }
        ' Because the list box has its own AllowDrop, drops over it raise the list's events rather
        ' than the form's, so the same two handlers are wired here to behave the same.
        AddHandler lstFiles.DragEnter, AddressOf Form_DragEnter
        AddHandler lstFiles.DragDrop, AddressOf Form_DragDrop
        ' 右クリック→項目選択のため、MouseDownイベントを追加
        AddHandler lstFiles.MouseDown, AddressOf lstFiles_MouseDown

        ' ---- ボタン：リストの下に横並びで配置 ----
        btnBrowse = New Button With {.Text = "参照...", .Left = 10, .Top = 290, .Width = 90, .Height = 28}
        btnRegister = New Button With {.Text = "一括変換", .Left = 162, .Top = 290, .Width = 100, .Height = 28}
        btnClear = New Button With {.Text = "リストをクリア", .Left = 314, .Top = 290, .Height = 28, .Width = 110}
        btnCancel = New Button With {.Text = "キャンセル", .Left = 466, .Top = 290, .Width = 100, .Height = 28}

        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
        AddHandler btnRegister.Click, AddressOf btnRegister_Click
        AddHandler btnClear.Click, AddressOf btnClear_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        Me.Controls.AddRange({lstFiles, btnBrowse, btnRegister, btnClear, btnCancel})

        ' ===== ListBox コンテキストメニュー（右クリックメニュー）=====
        ctxList = New ContextMenuStrip()
        mnuDelete = New ToolStripMenuItem("選択項目を削除")
        mnuClearAll = New ToolStripMenuItem("全て削除（リストをクリア）")
        AddHandler mnuDelete.Click, AddressOf MnuDelete_Click
        AddHandler mnuClearAll.Click, AddressOf MnuClearAll_Click

        ctxList.Items.AddRange({
            mnuDelete,
            New ToolStripSeparator(),
            mnuClearAll
        })
        lstFiles.ContextMenuStrip = ctxList

        ' ツールチップ設定
        tt.SetToolTip(Me, "このフォームにファイルをドラッグ＆ドロップすると、" & Environment.NewLine &
                           "一括処理リストに追加できます。")

        tt.SetToolTip(lstFiles, "一括処理するファイルの一覧です。" & Environment.NewLine &
                                "ドラッグ＆ドロップで追加できます。" & Environment.NewLine &
                                "右クリックで、選択項目の削除や全削除ができます。")

        tt.SetToolTip(btnBrowse, "ファイル選択ダイアログを開きます。" & Environment.NewLine &
                                  "複数選択して、まとめてリストに追加できます。")

        tt.SetToolTip(btnRegister, "現在のリスト内容を使って、上から順に" & Environment.NewLine &
                                     "一括で文字起こしを開始します。")

        tt.SetToolTip(btnClear, "リストを空にします。" & Environment.NewLine &
                                 "やり直したい場合に使用してください。")

        tt.SetToolTip(btnCancel, "リストをクリアして、この画面を閉じます。")
    End Sub

    ' ==== ボタンイベント ====
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog
            ofd.Title = "一括処理するファイルを選択"
            ofd.InitialDirectory = Application.StartupPath
            ' The second filter accepts any file; AddFiles checks only that a path exists, not its
            ' extension.
            ofd.Filter = "音声/動画|*.wav;*.mp3;*.m4a;*.flac;*.ogg;*.mp4;*.mkv;*.mov|すべてのファイル|*.*"
            ofd.Multiselect = True
            If ofd.ShowDialog(Me) = DialogResult.OK Then
                AddFiles(ofd.FileNames)
            End If
        End Using
    End Sub
    Private Sub btnRegister_Click(sender As Object, e As EventArgs)
        If lstFiles.Items.Count = 0 Then
            MessageBox.Show("一括処理するファイルがありません。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim paths = New List(Of String)
        ' Paths are rechecked because a file may have been moved or deleted since it was added;
        ' items that are not strings fail TryCast and are skipped.
        For Each it In lstFiles.Items
            Dim s = TryCast(it, String)
            If Not String.IsNullOrWhiteSpace(s) AndAlso File.Exists(s) Then paths.Add(s)
        Next
        If paths.Count = 0 Then
            MessageBox.Show("有効なファイルがありません。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' 一括処理の開始は親に委譲
        _owner.StartBatch(paths)

        ' UI側の後片付け
        lstFiles.Items.Clear()
        ' If StartBatch throws, the exception propagates before the clear and close, so the list
        ' and the dialog stay as they were.
        Me.Close()
    End Sub
    Private Sub btnClear_Click(sender As Object, e As EventArgs)
        lstFiles.Items.Clear()
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        ' リストをクリアしてから閉じる
        lstFiles.Items.Clear()
        Me.Close()
    End Sub

    ' ==== ListBox 右クリック（項目選択→コンテキストメニュー）====
    Private Sub lstFiles_MouseDown(sender As Object, e As MouseEventArgs)
        ' MouseDown fires before the context menu opens on right-click, so selecting the row under
        ' the cursor here makes Delete act on the clicked row. For example, clicking below the
        ' last item makes IndexFromPoint return -1, so the selection is cleared and Delete is
        ' disabled.
        If e.Button <> MouseButtons.Right Then Return
        ' 右クリックされた位置にある項目を選択状態にする
        Dim idx As Integer = lstFiles.IndexFromPoint(e.Location)
        If idx >= 0 AndAlso idx < lstFiles.Items.Count Then
            lstFiles.SelectedIndex = idx
        Else
            lstFiles.ClearSelected()
        End If
        ' メニュー項目の活性/非活性
        mnuDelete.Enabled = (lstFiles.SelectedIndex >= 0)
        mnuClearAll.Enabled = (lstFiles.Items.Count > 0)
    End Sub
    Private Sub MnuDelete_Click(sender As Object, e As EventArgs)
        ' This guard covers the case where the menu item is clicked while nothing is selected.
        If lstFiles.SelectedIndex < 0 Then Return
        lstFiles.Items.RemoveAt(lstFiles.SelectedIndex)
    End Sub

    Private Sub MnuClearAll_Click(sender As Object, e As EventArgs)
        If lstFiles.Items.Count = 0 Then Return
        lstFiles.Items.Clear()
    End Sub

    ' ==== D&D ====
    Private Sub Form_DragEnter(sender As Object, e As DragEventArgs)
        ' Only file-list payloads get the Copy effect; text or other data gets None, so no drop is
        ' accepted for them.
        If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub Form_DragDrop(sender As Object, e As DragEventArgs)
        If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Return
        End If

        ' TryCast yields Nothing if the payload is not a string array, and that case returns
        ' without adding anything.
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Return

        AddFiles(files)
    End Sub


    ' ==== 追加ヘルパ ====
    Private Sub AddFiles(paths As IEnumerable(Of String))
        If paths Is Nothing Then Return

        ' 重複チェック
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each it In lstFiles.Items
            Dim s = TryCast(it, String)
            If Not String.IsNullOrWhiteSpace(s) Then [set].Add(s)
        Next

        For Each p In paths
            If String.IsNullOrWhiteSpace(p) Then Continue For
            ' File.Exists is false for directories, so dropped folders are ignored rather than
            ' expanded.
            If Not File.Exists(p) Then Continue For
            If Not [set].Contains(p) Then
                ' Items are appended in the order given, and that order is the processing order
                ' passed to StartBatch.
                lstFiles.Items.Add(p)
                [set].Add(p)
            End If
        Next
    End Sub

End Class
