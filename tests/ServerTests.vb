<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own device and temp folder.
''' Parallel runs are off because Console.SetOut and the engine setting are process-wide.
''' </summary>
Public Class ServerTests
    ReadOnly Device As New Device(DriverType.Hardware)
    ReadOnly Folder As String = NewFolder()

    Private Function Picture(Name As String) As String
        ' The file is always a BMP, 8 x 4 pixels with B=10, G=20, R=30. The picture is decoded
        ' from its bytes, so a ".png" name still loads.
        Return WriteBmp(IO.Path.Combine(Folder, Name), 8, 4, 10, 20, 30)
    End Function

    ''' <summary>
    ''' A server without a worker, holding the picture a.png under the hash "a".
    ''' </summary>
    Private Function ServerWithPicture() As TVideoServer
        Dim server As New TVideoServer(Device, False)
        server.Execute(MessageActions.LoadVideo, "a", Picture("a.png"))
        ' With no worker, the queued load is only handled here.
        server.CallSynchron()
        Return server
    End Function

    <Fact>
    Public Sub ShutDownStopsTheWorkerAfterItDisposedAllContent()
        Dim server As New TVideoServer(Device, False)
        server.StartServer()
        ' With the worker running, WaitUntilReady blocks until the load is handled, so
        ' Content("a") exists on the next line.
        server.Execute(MessageActions.LoadVideo, "a", Picture("a.png"), WaitUntilReady:=True)
        Dim vc As TBaseContent = server.Content("a")
        server.Dispose()
        Assert.Empty(server.Content)
        ' Disposing the server disposed the item, which sets its texture to Nothing.
        Assert.Null(vc.video_texture)
    End Sub

    <Fact>
    Public Sub PicturesLoadAtTheirSizeWhateverTheCaseOfTheExtension()
        Dim server As New TVideoServer(Device, False)
        server.Execute(MessageActions.LoadVideo, "a", Picture("a.bmp"))
        ' The extension is upper case; the picture is 4 x 2 pixels with B=200, G=100, R=50.
        server.Execute(MessageActions.LoadVideo, "b", WriteBmp(IO.Path.Combine(Folder, "b.BMP"), 4, 2, 200, 100, 50))
        server.CallSynchron()
        Dim a As TBaseContent = server.Content("a")
        Dim b As TBaseContent = server.Content("b")
        Assert.IsType(Of TImageContent)(a)
        Assert.IsType(Of TImageContent)(b)
        Assert.Equal({8, 4}, {a.video_texture.Description.Width, a.video_texture.Description.Height})
        Assert.Equal({4, 2}, {b.video_texture.Description.Width, b.video_texture.Description.Height})
        ' The decoded RGBA is swapped into BGRA order; the 24-bit file has no alpha, so it reads
        ' as 255.
        Assert.Equal(New Byte() {10, 20, 30, 255}, FirstPixel(Device.ImmediateContext, a.video_texture))
        Assert.Equal(New Byte() {200, 100, 50, 255}, FirstPixel(Device.ImmediateContext, b.video_texture))
        Assert.NotNull(a.video_texture_SRV)
    End Sub

    <Fact>
    Public Sub IntensityIsAppliedWithoutWaitingForTheQueue()
        Dim server As TVideoServer = ServerWithPicture()
        ' No CallSynchron follows, so the intensity must already be set when Execute returns.
        server.Execute(MessageActions.SetIntensity, "a", 0.25F)
        Assert.Equal(0.25F, server.Content("a").Intensity)
    End Sub

    <Fact>
    Public Sub UnloadRemovesAndDisposesTheContent()
        Dim server As TVideoServer = ServerWithPicture()
        Dim vc As TBaseContent = server.Content("a")
        server.Execute(MessageActions.UnloadVideo, "a", Nothing)
        server.CallSynchron()
        Assert.False(server.Content.ContainsKey("a"))
        Assert.Null(vc.video_texture)
    End Sub

    <Fact>
    Public Sub CallSynchronAndWaitUntilReadyReturnOnceTheMessageIsHandled()
        Dim synchron As New TVideoServer(Device, False)
        synchron.Execute(MessageActions.LoadVideo, "a", Picture("a.png"), WaitUntilReady:=True)
        ' Without a worker, the test expects WaitUntilReady to return at once, with the load still
        ' queued.
        Assert.Empty(synchron.Content)
        synchron.CallSynchron()
        Assert.True(synchron.Content.ContainsKey("a"))

        Using worker As New TVideoServer(Device, False)
            worker.StartServer()
            worker.Execute(MessageActions.LoadVideo, "b", Picture("b.png"), WaitUntilReady:=True)
            Assert.True(worker.Content.ContainsKey("b"))
            Dim broken As String = IO.Path.Combine(Folder, "broken.png")
            IO.File.WriteAllText(broken, "not a picture")
            ' The 5-second limit turns a hang into a failure. A load that throws while decoding
            ' must still release its waiting caller.
            Assert.True(Task.Run(Sub() worker.Execute(MessageActions.LoadVideo, "c", broken, WaitUntilReady:=True)).Wait(5000), "a failed load releases its caller")
        End Using
    End Sub

    <Fact>
    Public Sub MistakesAreLoggedNotThrown()
        Dim server As TVideoServer = ServerWithPicture()
        Dim missing As String = IO.Path.Combine(Folder, "missing.png")
        Dim log As String = CaughtLog(
            Sub()
                ' Loading a second item under an existing hash is logged with the file's path and
                ' leaves the first item in place.
                server.Execute(MessageActions.LoadVideo, "a", Picture("a.png"))
                server.Execute(MessageActions.LoadVideo, "m", missing)
                server.Execute(MessageActions.PlayVideo, "unknown", 0.0)
                server.CallSynchron()
            End Sub)
        Assert.Contains("Exist already: " & IO.Path.Combine(Folder, "a.png"), log)
        Assert.Contains("File not found: " & missing, log)
        Assert.Contains("Content not found", log)
        Assert.False(server.Content.ContainsKey("m"))
    End Sub
End Class
