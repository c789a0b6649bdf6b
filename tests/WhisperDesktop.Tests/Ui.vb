Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports NAudio.Wave

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: one UI thread, a fresh settings folder (XDG_DATA_HOME) for the run, the
''' built whisper-cli stand-in, private members reached by reflection, and event pumping.
''' </summary>
Friend Module Ui

    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "whisperdesktop-tests-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly AppDataDir As String = Path.Combine(Root, "data", "WhisperCPP EasyTranscriber")
    Friend ReadOnly WhisperCli As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "whisper-cli.exe")
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private Const ANY As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Sub New()
        ' Mono's LocalApplicationData follows XDG_DATA_HOME; it is set before any form is made,
        ' because FormVadSettings keeps its path in a Shared field.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Dim t As New Thread(Sub()
                                For Each a In Work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Runs a test's body on the UI thread and rethrows what it throws.
    ''' </summary>
    Sub RunOnUi(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>
    ''' A new shown Form1; unless keepSettings, on a settings folder emptied first.
    ''' </summary>
    Function OpenMainWindow(Optional keepSettings As Boolean = False) As Form1
        If Not keepSettings AndAlso Directory.Exists(AppDataDir) Then Directory.Delete(AppDataDir, True)
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' A field of obj, private ones of its base classes included.
    ''' </summary>
    Function Member(Of T)(obj As Object, name As String) As T
        Dim type = obj.GetType()
        While type.GetField(name, ANY) Is Nothing
            type = type.BaseType
        End While
        Return CType(type.GetField(name, ANY).GetValue(obj), T)
    End Function

    Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Dim type = obj.GetType()
        While type.GetMethod(name, ANY) Is Nothing
            type = type.BaseType
        End While
        Return type.GetMethod(name, ANY).Invoke(obj, args)
    End Function

    Function LogText(f As Form1) As String
        Return Member(Of TextBox)(f, "txtLog").Text
    End Function

    Sub PumpUntil(done As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim clock = Stopwatch.StartNew()
        While Not done()
            If clock.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' A new empty folder under the run's temporary root.
    ''' </summary>
    Function NewFolder() As String
        Dim dir = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' A 44.1 kHz 16-bit stereo WAV of tone bursts between silences: half a second of silence, then each burst
    ''' followed by gapSec of silence.
    ''' </summary>
    Function MakeWav(dir As String, name As String, bursts As Integer, Optional burstSec As Double = 0.5, Optional gapSec As Double = 0.5) As String
        Const rate As Integer = 44100
        Dim filePath = Path.Combine(dir, name)
        Using w As New WaveFileWriter(filePath, New WaveFormat(rate, 16, 2))
            Dim writeSecs = Sub(secs As Double, loud As Boolean)
                                For n As Integer = 0 To CInt(secs * rate) - 1
                                    Dim v As Single = If(loud, CSng(0.5 * Math.Sin(2 * Math.PI * 440 * n / rate)), 0.0F)
                                    w.WriteSample(v)
                                    w.WriteSample(v)
                                Next
                            End Sub
            writeSecs(0.5, False)
            For b As Integer = 1 To bursts
                writeSecs(burstSec, True)
                writeSecs(gapSec, False)
            Next
        End Using
        Return filePath
    End Function

    ''' <summary>
    ''' An existing file to stand for a model; the stand-in only checks that it exists.
    ''' </summary>
    Function MakeModel(dir As String, Optional name As String = "ggml-test.bin") As String
        Dim filePath = Path.Combine(dir, name)
        File.WriteAllBytes(filePath, New Byte(15) {})
        Return filePath
    End Function

End Module

''' <summary>
''' While in use, answers OK to every message box that opens and keeps its caption
''' and text, and gives every file dialog that opens the file to pick.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 50}

    Public Sub New(Optional fileToPick As String = Nothing)
        AddHandler _timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not f.Visible OrElse f.DialogResult <> DialogResult.None Then Continue For
                    If f.GetType().Name = "MessageBoxForm" Then
                        Seen.Add(f.Text & ": " & Member(Of String)(f, "msgbox_text"))
                        f.DialogResult = DialogResult.OK
                    ElseIf f.GetType().Name = "DialogForm" AndAlso fileToPick IsNot Nothing Then
                        ' Mono's file dialog: type the name and press its open/save button.
                        Dim owner = Member(Of CommonDialog)(f, "owner")
                        Member(Of ComboBox)(owner, "fileNameComboBox").Text = fileToPick
                        CallPrivate(owner, "OnClickOpenSaveButton", owner, EventArgs.Empty)
                        Seen.Add("file dialog: " & fileToPick)
                    End If
                Next
            End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
