' Plays video through DS_VideoDLL, whose calls are made on the type and take no player handle, and
' implements TBaseVideoPlayer on top of them. LoadVideo loads the file and stores its size.
' PlayVideo, PauseVideo and StopVideo drive playback. CopyFrameToTexture moves each frame into a
' CPU-writable Direct3D texture. Dispose releases the native content once, guarded by the disposed
' field.
Imports System.Threading
Imports DirectShowLib
Imports SlimDX.Direct3D11

Public Class DS_Video : Inherits TBaseVideoPlayer

    Dim _Looped As Boolean
    Dim _State As State
    Dim _VideoWidth As Integer
    Dim _VideoHeight As Integer
    Dim _VideoRowStride As Integer
    Dim _VideoPointer As IntPtr
    Dim _EmptyFrame As IntPtr

    Public Sub New()

    End Sub

    Public Overrides Property Looped As Boolean
        Get
            Return _Looped
        End Get
        Set(value As Boolean)
            _Looped = value
        End Set
    End Property

    Public Overrides Property State As State
        Get
            Return _State
        End Get
        Set(value As State)
            _State = value
        End Set
    End Property

    Public Overrides Property VideoWidth As Integer
        Get
            Return _VideoWidth
        End Get
        Set(value As Integer)
            _VideoWidth = value
        End Set
    End Property

    Public Overrides Property VideoHeight As Integer
        Get
            Return _VideoHeight
        End Get
        Set(value As Integer)
            _VideoHeight = value
        End Set
    End Property

    Public Overrides Property VideoRowStride As Integer
        Get
            Return _VideoRowStride
        End Get
        Set(value As Integer)
            _VideoRowStride = value
        End Set
    End Property

    ''' <summary>
    ''' Product of width, height and VideoRowStride, for example 640 x 480 x 4 = 1,228,800. The
    ''' setter ignores its value, so the size is always derived from those three.
    ''' </summary>
    Public Overrides Property ImageByteSize As Integer
        Get
            Return Me.VideoWidth * Me.VideoHeight * Me.VideoRowStride
        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Overrides Property VideoPointer As IntPtr
        Get
            Return _VideoPointer
        End Get
        Set(value As IntPtr)
            _VideoPointer = value
        End Set
    End Property

    Public Overrides Property EmptyFrame As IntPtr
        Get
            Return _EmptyFrame
        End Get
        Set(value As IntPtr)
            _EmptyFrame = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the file natively, then reads its size into VideoWidth and VideoHeight, which
    ''' TVideoContent.CreateTexture uses right after this returns. useLegacy is not used here. The
    ''' closing sleep blocks the calling thread for one second, so the server thread parses no
    ''' message during it.
    ''' </summary>
    Public Overrides Sub LoadVideo(AFilename As String, useLegacy As Boolean)
        DS_VideoDLL.load_content(AFilename)
        Dim w, h As Integer
        DS_VideoDLL.get_size(w, h)
        Me.VideoWidth = w
        Me.VideoHeight = h
        System.Threading.Thread.Sleep(1000)
    End Sub

    Public Overrides Sub UnloadVideo()
        DS_VideoDLL.unload_content()
    End Sub

    ''' <summary>
    ''' Stores the native frame pointer. A zero pointer is replaced by EmptyFrame and reported as
    ''' False.
    ''' </summary>
    Public Overrides Function GrabCurrentImage() As Boolean
        Me.VideoPointer = DS_VideoDLL.grab_frame()
        If Me.VideoPointer = Nothing Then
            Me.VideoPointer = Me.EmptyFrame
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The native content is destroyed only on the first call. The flag and SuppressFinalize run on
    ''' every call.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' Release unmanaged resources.
            DS_VideoDLL.destroy_content()
            ' Note that this is not thread safe.
        End If
        Me.disposed = True
        ' Take yourself off of the finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Set by Dispose; guards destroy_content against a second call.
    ''' </summary>
    Dim disposed As Boolean
    ''' <summary>
    ''' Needs the Dynamic, CPU-writable texture that TVideoContent.CreateTexture builds for this
    ''' player, because Map with WriteDiscard requires CPU write access and drops the previous
    ''' contents. The mapped pointer goes into BitmapData.Scan0 before grab_frame is called. The
    ''' texture is unmapped only after grab_frame returns, so the pointer stays mapped for that
    ''' call.
    ''' </summary>
    Public Overrides Function CopyFrameToTexture(texture As Texture2D, C As SlimDX.Direct3D11.DeviceContext) As Integer
        DS_VideoDLL.update()
        Dim subres As SlimDX.DataBox = C.MapSubresource(texture, 0, MapMode.WriteDiscard, MapFlags.None)
        DS_VideoDLL.BitmapData.Scan0 = subres.Data.DataPointer
        DS_VideoDLL.grab_frame()
        C.UnmapSubresource(texture, 0)
    End Function

    ''' <summary>
    ''' The native length in seconds becomes a TimeSpan; 90.5 gives 1 minute 30.5 seconds.
    ''' </summary>
    Public Overrides ReadOnly Property Length As TimeSpan
        Get
            Dim seconds As Double
            DS_VideoDLL.get_length(seconds)
            Return TimeSpan.FromSeconds(seconds)
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the native position in seconds; the setter makes the same call as
    ''' SetManualPos.
    ''' </summary>
    Public Overrides Property Position As TimeSpan
        Get
            Dim seconds As Double
            DS_VideoDLL.get_pos(seconds)
            Return TimeSpan.FromSeconds(seconds)
        End Get
        Set(value As TimeSpan)
            DS_VideoDLL.set_manual_pos(value.TotalSeconds)
        End Set
    End Property

    Public Overrides Sub SetManualPos(Pos As Double)
        DS_VideoDLL.set_manual_pos(Pos)
    End Sub

    Public Sub New(_Filename As String)
    End Sub


    Public Overrides Sub PlayVideo(Pos As Double)
        ' The size is read again on every play. Only the WMF path recreates the texture, so
        ' this texture keeps its load-time size.
        DS_VideoDLL.get_size(_VideoWidth, _VideoHeight)
        DS_VideoDLL.play_content(Pos)
    End Sub

    Public Overrides Sub PauseVideo()
        DS_VideoDLL.pause_content()
    End Sub

    Public Overrides Sub StopVideo()
        DS_VideoDLL.stop_content()
    End Sub
End Class
