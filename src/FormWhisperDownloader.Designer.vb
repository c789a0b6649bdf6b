Imports System.ComponentModel

Partial Class FormWhisperDownloader
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Private lstReleases As ListBox
    Private lstAssets As ListBox
    Private txtSaveFolder As TextBox
    Private btnBrowseFolder As Button
    Private btnReload As Button
    Private btnDownload As Button
    Private pbDownload As ProgressBar
    Private lblStatus As Label
    Private lblEnv As Label
    Private tt As ToolTip

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(FormWhisperDownloader))
        SuspendLayout()
        ' 
        ' FormWhisperDownloader
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "FormWhisperDownloader"
        Text = "FormWhisperDownloader"
        ResumeLayout(False)
    End Sub

End Class
