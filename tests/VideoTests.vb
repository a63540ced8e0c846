''' <summary>
''' These tests drive video loading and playback through a server with no worker, using a fresh
''' YUV4MPEG2 clip of six grey frames at 2 frames a second. Run queues one message and handles it at
''' once with CallSynchron, so each assertion sees the message already applied. AssertVideo checks
''' the player type, a 6 x 4 texture and a 3-second length. The tests cover how the engine is
''' chosen: MediaFoundation by default, DirectShow when the action or the global setting asks for
''' it, and DirectShow again when MediaFoundation fails to start. They then check which frame
''' reaches the texture through play, pause, seek and stop, and that unloading waits on the
''' content's mutex.
''' </summary>
Public Class VideoTests
    ReadOnly Device As New Device(DriverType.Hardware)
    ReadOnly Video As String = WriteY4m(IO.Path.Combine(NewFolder(), "grey.y4m"))

    Private Shared Sub Run(Server As TVideoServer, Action As MessageActions, Hash As String, Value As Object)
        Server.Execute(Action, Hash, Value)
        Server.CallSynchron()
    End Sub

    Private Shared Sub AssertVideo(Of TPlayer)(Server As TVideoServer, Hash As String)
        Dim vc As TVideoContent = Assert.IsType(Of TVideoContent)(Server.Content(Hash))
        Assert.IsType(Of TPlayer)(vc.video_player)
        Assert.Equal({6, 4}, {vc.video_texture.Description.Width, vc.video_texture.Description.Height})
        ' Six frames at 2 frames a second give 3.0 seconds.
        Assert.Equal(3.0, vc.GetLength())
    End Sub

    <Fact>
    Public Sub VideosLoadThroughMediaFoundationUnlessDirectShowIsAskedFor()
        Dim server As New TVideoServer(Device, False)
        Run(server, MessageActions.LoadVideo, "mf", Video)
        AssertVideo(Of WMF_Video)(server, "mf")
        ' The same file must also load, returning 0, in a second native player made directly on
        ' the same device.
        Assert.Equal(0, WMFDLL.load_content(WMFDLL.new_videoplayer(Device.ComPointer, SlimDX.DXGI.Format.B8G8R8A8_UNorm), Video))
        Run(server, MessageActions.LoadVideoDirectShow, "ds", Video)
        AssertVideo(Of DS_Video)(server, "ds")
        Globals.GlobalSettings.setting_3DEngine.usedVideoEngine = Globals.VideoEngine.DirectShow
        Try
            Run(server, MessageActions.LoadVideo, "setting", Video)
        Finally
            ' The setting is restored in Finally so later tests get the MediaFoundation default
            ' again.
            Globals.GlobalSettings.setting_3DEngine.usedVideoEngine = Globals.VideoEngine.MediaFoundation
        End Try
        AssertVideo(Of DS_Video)(server, "setting")
    End Sub

    <Fact>
    Public Sub DirectShowTakesOverWhenMediaFoundationFailsDuringCreation()
        Dim released As New Device(DriverType.Hardware)
        ' Disposing sets ComPointer to Zero, so creating the MediaFoundation player on this device
        ' fails.
        released.Dispose()
        Dim server As New TVideoServer(released, False)
        Dim log As String = CaughtLog(Sub() Run(server, MessageActions.LoadVideo, "v", Video))
        Assert.Contains("Mediaengine Error during creation", log)
        AssertVideo(Of DS_Video)(server, "v")
    End Sub

    <Theory>
    <InlineData(MessageActions.LoadVideo)>
    <InlineData(MessageActions.LoadVideoDirectShow)>
    Public Sub PlayPauseSeekAndStopChooseTheFrameInTheTexture(Load As MessageActions)
        Dim server As New TVideoServer(Device, False)
        Dim C As DeviceContext = Device.ImmediateContext
        Run(server, Load, "v", Video)
        Dim vc As TVideoContent = server.Content("v")

        ' Starting at 1.0 s, 1.0 x 2 frames a second gives frame 2, grey 30 + 40 x 2 = 110.
        Run(server, MessageActions.PlayVideo, "v", 1.0)
        vc.CopyFrameToTexture(C)
        Assert.Equal(New Byte() {Grey(2), Grey(2), Grey(2), 255}, FirstPixel(C, vc.video_texture))
        If TypeOf vc.video_player Is DS_Video Then Assert.NotEqual(IntPtr.Zero, vc.video_player.VideoPointer)
        ' After 600 ms playback is near 1.6 s, past the start of frame 3 at 1.5 s.
        Threading.Thread.Sleep(600)
        server.CallSynchron()
        Assert.Equal(Grey(2), FirstPixel(C, vc.video_texture)(0)) ' a grab writes nothing into the unmapped texture
        vc.CopyFrameToTexture(C)
        Assert.True(FirstPixel(C, vc.video_texture)(0) > Grey(2), "playback has moved on")

        Run(server, MessageActions.PauseVideo, "v", Nothing)
        vc.CopyFrameToTexture(C)
        Dim held As Byte() = FirstPixel(C, vc.video_texture)
        ' While paused, the frame copied before the sleep must still be the one copied after it.
        Threading.Thread.Sleep(600)
        vc.CopyFrameToTexture(C)
        Assert.Equal(held, FirstPixel(C, vc.video_texture))

        ' At 2.5 s, 2.5 x 2 gives frame 5, grey 230.
        Run(server, MessageActions.SetPosition, "v", 2.5)
        vc.CopyFrameToTexture(C)
        Assert.Equal(Grey(5), FirstPixel(C, vc.video_texture)(0))

        Run(server, MessageActions.StopVideo, "v", Nothing)
        Assert.Equal(-1, vc.CopyFrameToTexture(C))
        vc.mutex.WaitOne() ' as the host's CopyFrameToTexture holds it
        ' UnloadVideo is queued and handled on another thread, because it blocks while the mutex
        ' is held here.
        Dim unload As Task = Task.Run(Sub() Run(server, MessageActions.UnloadVideo, "v", Nothing))
        Assert.False(unload.Wait(300), "the unload waits for the frame copy")
        vc.mutex.ReleaseMutex()
        unload.Wait()
        Assert.Null(vc.video_texture)
    End Sub
End Class
