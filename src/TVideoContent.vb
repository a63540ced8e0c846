' Wraps one video file as renderable content. It picks a player: DirectShow, or the WMF media
' engine with DirectShow as fallback. It loads the file and owns the texture and shader resource
' view that frames are drawn into. Loaded gates the playback calls, and Running gates frame
' grabbing and copying. The mutex serialises GrabCurrentVideo, CopyFrameToTexture and Unload, so
' the player and texture are not released while one of the others runs.
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports Rentelin.Shared

Public Class TVideoContent : Inherits TBaseContent


    ''' <summary>
    ''' True only after LoadContent has created the player and texture. A missing file leaves it
    ''' False, so play, stop and pause then do nothing and GetLength returns 0.
    ''' </summary>
    Public Loaded As Boolean = False
    Public video_player As TBaseVideoPlayer
    Dim video_file As String
    Dim useLegacy As Boolean
    Dim useDirectShow As Boolean
    Dim imageOnly As Boolean = False
    ''' <summary>
    ''' Taken by grab, copy and unload; Unload disposes it and sets it to Nothing.
    ''' </summary>
    Public mutex As Threading.Mutex
    Public Sub New(_Hash As String, File As String, useLegacy As Boolean, useDirectShow As Boolean)
        Me.useLegacy = useLegacy
        Me.useDirectShow = useDirectShow
        Me.HashCode = _Hash
        Me.video_file = File
        mutex = New Threading.Mutex
    End Sub


    ''' <summary>
    ''' A second call returns at once. DirectShow is used when the global engine setting selects it
    ''' or the content was built with useDirectShow. Otherwise a WMF player is tried; if its
    ''' constructor reported an error, it is disposed and replaced by DirectShow. The texture is
    ''' created only after LoadVideo, because it takes the size the player has read.
    ''' </summary>
    Public Overrides Sub LoadContent(Device As SlimDX.Direct3D11.Device)
        If Loaded = True Then Exit Sub
        If New IO.FileInfo(video_file).Exists = False Then Exit Sub
        If Globals.GlobalSettings.setting_3DEngine.usedVideoEngine = Globals.VideoEngine.DirectShow Or useDirectShow = True Then
            TCommand.Do(TCommand.TCommandTypes.Info, "Videocontent", "Load using DirectShow")
            video_player = New DS_Video
        Else
            TCommand.Do(TCommand.TCommandTypes.Info, "Videocontent", "Load using WMF")
            Dim vw As New WMF_Video(Device)
            ' failedDuringCreation is an Object holding a Boolean, hence CBool.
            If CBool(vw.failedDuringCreation) Then
                TCommand.Do(TCommand.TCommandTypes.Info, "Videocontent", "Mediaengine failed during initialization. Try using DirectShow...")
                vw.Dispose()
                video_player = New DS_Video
            Else
                video_player = vw
            End If

        End If
        video_player.LoadVideo(video_file, useLegacy)
        CreateTexture(Device)
        Loaded = True
    End Sub

    ''' <summary>
    ''' Disposes any previous texture and view first, so it can run again when the WMF resolution
    ''' changes. Each side is at least 2 pixels: a reported 0 x 0 gives a 2 x 2 texture, while 1920
    ''' x 1080 stays as is.
    ''' </summary>
    Private Sub CreateTexture(Device As SlimDX.Direct3D11.Device)
        If video_texture IsNot Nothing Then
            video_texture.Dispose()
            video_texture = Nothing
        End If
        If video_texture_SRV IsNot Nothing Then
            video_texture_SRV.Dispose()
            video_texture_SRV = Nothing
        End If
        Dim w As Integer = Math.Max(2, Me.video_player.VideoWidth)
        Dim h As Integer = Math.Max(2, Me.video_player.VideoHeight)
        Dim dx_text_desc As New Texture2DDescription()
        ' DirectShow frames are written by the CPU through Map with WriteDiscard, which in
        ' Direct3D 11 needs Dynamic usage and CPU write access. The WMF path passes the texture's
        ' COM pointer to the native grab instead, so it gets Default usage, a render target
        ' binding and no CPU access.
        If TypeOf video_player Is DS_Video Then
            dx_text_desc.BindFlags = BindFlags.ShaderResource
            dx_text_desc.CpuAccessFlags = CpuAccessFlags.Write
            dx_text_desc.Format = Format.B8G8R8A8_UNorm
            dx_text_desc.OptionFlags = ResourceOptionFlags.None
            dx_text_desc.MipLevels = 1
            dx_text_desc.Usage = ResourceUsage.Dynamic
            dx_text_desc.Width = w
            dx_text_desc.Height = h
            dx_text_desc.ArraySize = 1
            dx_text_desc.SampleDescription = New SampleDescription(1, 0)
        Else
            dx_text_desc.BindFlags = BindFlags.ShaderResource Or BindFlags.RenderTarget
            dx_text_desc.CpuAccessFlags = CpuAccessFlags.None
            dx_text_desc.Format = Format.B8G8R8A8_UNorm
            dx_text_desc.OptionFlags = ResourceOptionFlags.None
            dx_text_desc.MipLevels = 1
            dx_text_desc.Usage = ResourceUsage.Default
            dx_text_desc.Width = w
            dx_text_desc.Height = h
            dx_text_desc.ArraySize = 1
            dx_text_desc.SampleDescription = New SampleDescription(1, 0)
        End If

        video_texture = New Texture2D(Device, dx_text_desc)
        video_texture_SRV = New ShaderResourceView(Device, video_texture)
    End Sub

    ''' <summary>
    ''' Playback is stopped before the player is disposed. The player and texture are disposed
    ''' holding the mutex, so a frame copy in progress finishes first. The mutex is disposed here
    ''' too, so Dispose later finds it Nothing.
    ''' </summary>
    Private Sub Unload()
        If video_player IsNot Nothing Then
            If Running = True Then
                StopContent()
            End If
            mutex.WaitOne()
            video_player.Dispose()
            video_player = Nothing
            video_texture.Dispose()
            video_texture = Nothing
            video_texture_SRV.Dispose()
            video_texture_SRV = Nothing
            mutex.ReleaseMutex()
            mutex.Dispose()
            mutex = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Running is set only after PlayVideo. PauseContent leaves it True, so a paused video still
    ''' passes the Running checks in grab and copy.
    ''' </summary>
    Public Overrides Sub PlayContent(StartPos As Double)
        If Loaded = True Then
            video_player.PlayVideo(StartPos)
            Me.Running = True
        End If
    End Sub

    Public Overrides Sub StopContent()
        If Loaded = True Then
            video_player.StopVideo()
            Me.Running = False
        End If
    End Sub

    Public Overrides Sub PauseContent()
        If Loaded = True Then
            video_player.PauseVideo()
        End If
    End Sub

    Public Overrides Sub SetPosition(pos As Double)
        video_player.SetManualPos(pos)
    End Sub

    Public Overrides Function GetLength() As Double
        If Loaded = False Then Return 0
        Return video_player.Length.TotalSeconds
    End Function

    ''' <summary>
    ''' Holds the mutex so the grab cannot overlap a copy, or Unload disposing the player.
    ''' </summary>
    Public Overrides Sub GrabCurrentVideo()
        If Loaded = False Then Exit Sub
        If Running = False Then Exit Sub
        mutex.WaitOne()
        video_player.GrabCurrentImage()
        mutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Returns -1 when not running, 0 when an exception was caught, and otherwise the player's own
    ''' result. For WMF the resolution is checked and the texture rebuilt under the mutex before
    ''' copying, so the copy targets a texture of the current size. The Finally releases the mutex
    ''' on every path.
    ''' </summary>
    Public Overrides Function CopyFrameToTexture(C As SlimDX.Direct3D11.DeviceContext) As Integer
        If Running = False Then Return -1
        Dim result As Integer = 0
        mutex.WaitOne()
        Try
            If TypeOf video_player Is WMF_Video Then
                If DirectCast(video_player, WMF_Video).ResolutionChanged() Then
                    Me.CreateTexture(C.Device)
                End If
            End If
            result = video_player.CopyFrameToTexture(video_texture, C)
        Catch ex As Exception

        Finally
            mutex.ReleaseMutex()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unload disposes the mutex only when a player exists; this check covers content that never
    ''' loaded.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Unload()
        If mutex IsNot Nothing Then
            mutex.Dispose()
            mutex = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
