' Stand-in for the GitHub releases API and the Hugging Face listing and file server, which are out
' of reach here. It serves a folder on http://127.0.0.1:PORT/:
'   GET /repos/ggerganov/whisper.cpp/releases   one release per subfolder of releases/, newest first
'   GET /releases/TAG/NAME                      an asset of a release
'   GET /api/models/OWNER/REPO                  the files under OWNER/REPO/ as "siblings"
'   HEAD, GET /OWNER/REPO/resolve/main/NAME     a file, with "Range: bytes=0-0" answered 206
' and 404 for anything else. Usage: download-server FOLDER PORT [CLI_DIR], where CLI_DIR (the
' built whisper-cli stand-in) first fills FOLDER with sample releases and models.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Module Program

    Sub Main(args As String())
        If args.Length > 2 Then PrepareSample(args(0), args(2))
        Serve(args(0), CInt(args(1)))
        Console.WriteLine($"listening on http://127.0.0.1:{args(1)}/ serving {Path.GetFullPath(args(0))}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering requests on a background thread and returns the running listener.
    ''' </summary>
    Public Function Serve(root As String, port As Integer) As HttpListener
        Dim listener As New HttpListener()
        Dim prefix As String = $"http://127.0.0.1:{port}/"
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim t As New Threading.Thread(
            Sub()
                While listener.IsListening
                    Try
                        Dim ctx = listener.GetContext()
                        Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(ctx, root, prefix))
                    Catch
                    End Try
                End While
            End Sub)
        t.IsBackground = True
        t.Start()
        Return listener
    End Function

    ''' <summary>
    ''' Two releases whose zips hold the whisper-cli stand-in, one asset that is not a zip, a few
    ''' ggml model files of random bytes beside one that is not a .bin, and one VAD model.
    ''' </summary>
    Public Sub PrepareSample(root As String, cliDir As String)
        Dim rnd As New Random(1)
        Dim writeRandom = Sub(filePath As String, size As Integer)
                              Directory.CreateDirectory(Path.GetDirectoryName(filePath))
                              Dim data(size - 1) As Byte
                              rnd.NextBytes(data)
                              File.WriteAllBytes(filePath, data)
                          End Sub
        For Each asset In {"v1.7.6/whisper-bin-x64.zip", "v1.7.6/whisper-cublas-12.4.0-bin-x64.zip", "v1.7.5/whisper-bin-x64.zip"}
            Dim zipPath = Path.Combine(root, "releases", asset)
            Directory.CreateDirectory(Path.GetDirectoryName(zipPath))
            If File.Exists(zipPath) Then File.Delete(zipPath)
            Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
                For Each f In Directory.GetFiles(cliDir)
                    zip.CreateEntryFromFile(f, "Release/" & Path.GetFileName(f))
                Next
            End Using
        Next
        writeRandom(Path.Combine(root, "releases", "v1.7.6", "whisper.cpp-1.7.6.tar.gz"), 4096)
        For Each model In {"ggml-tiny.bin", "ggml-base-q5_1.bin", "ggml-small.en.bin", "ggml-large-v3-turbo.bin"}
            writeRandom(Path.Combine(root, "ggerganov", "whisper.cpp", model), 3 * 1024 * 1024)
        Next
        File.WriteAllText(Path.Combine(root, "ggerganov", "whisper.cpp", "README.md"), "sample models" & vbLf)
        writeRandom(Path.Combine(root, "ggml-org", "whisper-vad", "ggml-silero-v5.1.2.bin"), 885 * 1024)
    End Sub

    Private Sub Answer(ctx As HttpListenerContext, root As String, prefix As String)
        Try
            Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
            If String.Join("/", parts) = "repos/ggerganov/whisper.cpp/releases" Then
                Dim releaseDir = Path.Combine(root, "releases")
                ' Releases are ordered by folder name compared ordinally (v1.7.6 before v1.7.5),
                ' not by release date as GitHub orders them.
                Dim releases = If(Directory.Exists(releaseDir), Directory.GetDirectories(releaseDir), New String() {}).
                    OrderByDescending(Function(d) Path.GetFileName(d), StringComparer.Ordinal).
                    Select(Function(d) New With {
                        .tag_name = Path.GetFileName(d),
                        .name = "whisper.cpp " & Path.GetFileName(d),
                        .assets = Directory.GetFiles(d).OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) New With {
                            .name = Path.GetFileName(f),
                            .size = New FileInfo(f).Length,
                            .browser_download_url = prefix & "releases/" & Uri.EscapeDataString(Path.GetFileName(d)) & "/" & Uri.EscapeDataString(Path.GetFileName(f))
                        })
                    })
                SendText(ctx, JsonConvert.SerializeObject(releases))
            ElseIf parts.Length = 3 AndAlso parts(0) = "releases" Then
                SendFile(ctx, Path.Combine(root, "releases", parts(1), parts(2)))
            ElseIf parts.Length = 4 AndAlso parts(0) = "api" AndAlso parts(1) = "models" AndAlso Directory.Exists(Path.Combine(root, parts(2), parts(3))) Then
                Dim repoDir = Path.Combine(root, parts(2), parts(3))
                Dim files = Directory.GetFiles(repoDir).OrderBy(Function(f) f, StringComparer.Ordinal).
                    Select(Function(f) New With {.rfilename = Path.GetFileName(f)})
                ' Each sibling carries only rfilename. The Hugging Face API can also return sizes
                ' and other fields, which are never given here.
                SendText(ctx, JsonConvert.SerializeObject(New With {.id = parts(2) & "/" & parts(3), .siblings = files}))
            ElseIf parts.Length = 5 AndAlso parts(2) = "resolve" AndAlso parts(3) = "main" Then
                SendFile(ctx, Path.Combine(root, parts(0), parts(1), parts(4)))
            Else
                ctx.Response.StatusCode = 404
            End If
        Catch
            ctx.Response.StatusCode = 500
        End Try
        Try
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    Private Sub SendText(ctx As HttpListenerContext, json As String)
        Dim body = Encoding.UTF8.GetBytes(json)
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Sub SendFile(ctx As HttpListenerContext, filePath As String)
        If Not File.Exists(filePath) Then
            ctx.Response.StatusCode = 404
            Return
        End If
        Dim length As Long = New FileInfo(filePath).Length
        ctx.Response.ContentType = "application/octet-stream"
        ' Only the exact header "bytes=0-0" gets a 206 with one byte. Any other Range is ignored
        ' and the whole file is sent with 200, whereas the Hugging Face file server honours
        ' ranges.
        If ctx.Request.Headers("Range") = "bytes=0-0" Then
            ctx.Response.StatusCode = 206
            ctx.Response.AddHeader("Content-Range", $"bytes 0-0/{length}")
            length = 1
        End If
        ctx.Response.ContentLength64 = length
        If ctx.Request.HttpMethod = "HEAD" Then Return
        Using fs = File.OpenRead(filePath)
            Dim buffer(65535) As Byte
            Dim left As Long = length
            While left > 0
                Dim n = fs.Read(buffer, 0, CInt(Math.Min(buffer.Length, left)))
                If n <= 0 Then Exit While
                ctx.Response.OutputStream.Write(buffer, 0, n)
                left -= n
            End While
        End Using
    End Sub

End Module
