' Stand-in for Windows Media Foundation (NAudio's MediaFoundationReader), which does not run
' under Mono. The decoding is handed to Debian's ffmpeg: the file is turned into a temporary PCM
' WAV at its own rate and channels, read with NAudio's WaveFileReader and deleted on Dispose.
Imports System.IO

Namespace Global.NAudio.Wave

    Public Class MediaFoundationReader
        Inherits WaveStream

        Private ReadOnly _tempPath As String
        Private ReadOnly _reader As WaveFileReader

        Public Sub New(path As String)
            _tempPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
            Dim psi As New ProcessStartInfo("ffmpeg", $"-nostdin -v error -y -i ""{path}"" -vn -acodec pcm_s16le -f wav ""{_tempPath}""") With {
                .UseShellExecute = False,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            }
            ' The whole file is decoded to disk before the constructor returns, whereas NAudio's
            ' MediaFoundationReader decodes as Read is called.
            Using p = Process.Start(psi)
                Dim err As String = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 OrElse Not File.Exists(_tempPath) Then
                    If File.Exists(_tempPath) Then File.Delete(_tempPath)
                    Throw New InvalidDataException("ffmpeg でデコードできません: " & path & Environment.NewLine & err.Trim())
                End If
            End Using
            _reader = New WaveFileReader(_tempPath)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return _reader.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _reader.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _reader.Position
            End Get
            Set(value As Long)
                _reader.Position = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return _reader.Read(buffer, offset, count)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _reader.Dispose()
                If File.Exists(_tempPath) Then File.Delete(_tempPath)
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
