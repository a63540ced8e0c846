''' <summary>
''' A native video player as TVideoContent drives it. Dispose ends the native player through
''' UnloadVideo unless the player overrides it.
''' </summary>
Public MustInherit Class TBaseVideoPlayer : Implements IDisposable

    Public MustOverride Property Looped As Boolean
    Public MustOverride Property State As State
    Public MustOverride Property VideoWidth As Integer
    Public MustOverride Property VideoHeight As Integer
    Public MustOverride Property VideoRowStride As Integer
    Public MustOverride Property ImageByteSize As Integer
    Public MustOverride Property VideoPointer As IntPtr
    Public MustOverride Property EmptyFrame As IntPtr
    Public MustOverride ReadOnly Property Length As TimeSpan
    Public MustOverride Property Position As TimeSpan

    Public MustOverride Sub LoadVideo(AFilename As String, useLegacy As Boolean)
    Public MustOverride Sub UnloadVideo()
    Public MustOverride Function GrabCurrentImage() As Boolean
    ''' <summary>
    ''' The content type returns this count from its own CopyFrameToTexture, and the video tests
    ''' expect -1 once the video is stopped.
    ''' </summary>
    Public MustOverride Function CopyFrameToTexture(texture As SlimDX.Direct3D11.Texture2D, C As SlimDX.Direct3D11.DeviceContext) As Integer
    Public MustOverride Sub SetManualPos(Pos As Double)
    Public MustOverride Sub PlayVideo(Pos As Double)
    Public MustOverride Sub PauseVideo()
    Public MustOverride Sub StopVideo()

    ''' <summary>
    ''' UnloadVideo runs whatever disposing is, and there is no finalizer. A player that also
    ''' unloads elsewhere therefore needs a second UnloadVideo to do no harm.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        UnloadVideo()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
