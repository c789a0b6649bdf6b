<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    ' メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    ' Windows フォーム デザイナーを使用して変更できます。  
    ' コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.SuspendLayout()
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Whisper.cpp GUI"
        Me.ResumeLayout(False)

    End Sub

    Private lblExe As System.Windows.Forms.Label
    Private txtWhisperExe As System.Windows.Forms.TextBox
    Private btnWhisperExe As System.Windows.Forms.Button
    Private btnWhisperDl As System.Windows.Forms.Button
    Private lblModel As System.Windows.Forms.Label
    Private txtModel As System.Windows.Forms.TextBox
    Private btnModel As System.Windows.Forms.Button
    Private btnModelDl As System.Windows.Forms.Button
    Private lblInput As System.Windows.Forms.Label
    Private txtInput As System.Windows.Forms.TextBox
    Private btnInput As System.Windows.Forms.Button
    Private btnBatch As System.Windows.Forms.Button
    Private lblLang As System.Windows.Forms.Label
    Private cmbLang As System.Windows.Forms.ComboBox
    Private lblThreads As System.Windows.Forms.Label
    Private nudThreads As System.Windows.Forms.NumericUpDown
    Private lblProcessors As System.Windows.Forms.Label
    Private nudProcessors As System.Windows.Forms.NumericUpDown
    Private lblBeam As System.Windows.Forms.Label
    Private nudBeam As System.Windows.Forms.NumericUpDown
    Private lblBestOf As System.Windows.Forms.Label
    Private nudBestOf As System.Windows.Forms.NumericUpDown
    Private chkTranslate As System.Windows.Forms.CheckBox
    Private chkNoTimestamps As System.Windows.Forms.CheckBox
    Private chkVad As System.Windows.Forms.CheckBox
    Private lblVadModel As System.Windows.Forms.Label
    Private txtVadModel As System.Windows.Forms.TextBox
    Private btnVadModel As System.Windows.Forms.Button
    Private btnVadModelDl As System.Windows.Forms.Button
    Private btnVadSettings As System.Windows.Forms.Button
    Private grpOutput As System.Windows.Forms.GroupBox
    Private chkOutTxt As System.Windows.Forms.CheckBox
    Private chkOutSrt As System.Windows.Forms.CheckBox
    Private chkOutVtt As System.Windows.Forms.CheckBox
    Private chkOutJson As System.Windows.Forms.CheckBox
    Private chkRemoveTimestamps As System.Windows.Forms.CheckBox
    Private btnRun As System.Windows.Forms.Button
    Private btnStop As System.Windows.Forms.Button
    Private chkOpenResult As System.Windows.Forms.CheckBox
    Private chkOpenEachInBatch As System.Windows.Forms.CheckBox
    Private lblProgress As System.Windows.Forms.Label
    Private pbProgress As System.Windows.Forms.ProgressBar
    Private txtLog As System.Windows.Forms.TextBox

End Class
