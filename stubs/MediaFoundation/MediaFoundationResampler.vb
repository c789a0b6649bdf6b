' Stand-in for Windows Media Foundation (NAudio's MediaFoundationResampler), which does not run
' under Mono. Any PCM or float source is turned into the requested format with NAudio.Core's own
' classes: to samples, stereo to mono, the WDL resampler, then to 16-bit.
Imports NAudio.Wave.SampleProviders

Namespace Global.NAudio.Wave

    Public Class MediaFoundationResampler
        Implements IWaveProvider, IDisposable

        Private ReadOnly _output As IWaveProvider

        ''' <summary>
        ''' Kept for the caller; the managed resampler has one quality only.
        ''' </summary>
        Public Property ResamplerQuality As Integer

        Public Sub New(source As IWaveProvider, format As WaveFormat)
            Dim samples As ISampleProvider = source.ToSampleProvider()
            If samples.WaveFormat.Channels = 2 AndAlso format.Channels = 1 Then
                samples = New StereoToMonoSampleProvider(samples)
            End If
            If samples.WaveFormat.SampleRate <> format.SampleRate Then
                samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
            End If
            _output = New SampleToWaveProvider16(samples)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return _output.WaveFormat
            End Get
        End Property

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Return _output.Read(buffer, offset, count)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
