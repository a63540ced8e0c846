' Plays video through the native media engine, holding one player handle created against the
' Direct3D 11 device. LoadVideo loads the file with a wide-string path and reads the size.
' TVideoContent then calls ResolutionChanged before each copy and rebuilds its texture when the
' size differs. In CopyFrameToTexture the native player writes straight into the texture's COM
' pointer, so GrabCurrentImage has nothing to do. Native errors are read with get_last_error after
' creation, loading, playing and before each copy, and are logged rather than thrown.
Imports SlimDX.DXGI
Imports SlimDX.Direct3D11
Imports Rentelin.Shared

Public Class WMF_Video : Inherits TBaseVideoPlayer
    ''' <summary>
    ''' Set True when the native player reported an error at creation. It is typed Object, so
    ''' TVideoContent reads it with CBool.
    ''' </summary>
    Public failedDuringCreation As Object = False
    Dim _Looped As Boolean
    Dim _VideoWidth As Integer
    Dim _VideoHeight As Integer
    Dim _VideoRowStride As Integer
    Dim _VideoPointer As IntPtr
    Dim _EmptyFrame As IntPtr
    ''' <summary>
    ''' Native player handle from new_videoplayer, passed as the first argument of each WMFDLL call
    ''' in this class.
    ''' </summary>
    Dim my_player As IntPtr
    Dim myFile As String
    ''' <summary>
    ''' Read from the native player on each access. Status 0 maps to Playing, 1 to Paused, and 2, 3
    ''' or any other code to Stopped. The setter ignores its value.
    ''' </summary>
    Public Overrides Property State As State
        Get
            Dim status As Integer
            WMFDLL.get_status(my_player, status)
            Select Case status
                Case 0 'playing
                    Return MeltaVex.State.Playing
                Case 1
                    Return MeltaVex.State.Paused
                Case 2
                    Return MeltaVex.State.Stopped
                Case 3
                    Return MeltaVex.State.Stopped
                Case Else
                    Return MeltaVex.State.Stopped
            End Select
        End Get
        Set(value As State)

        End Set
    End Property

    ''' <summary>
    ''' A row stride of 4 matches the 4 bytes per pixel of the B8G8R8A8 format passed next. A
    ''' creation error is not thrown; it is only logged and flagged, and TVideoContent then falls
    ''' back to DirectShow.
    ''' </summary>
    Public Sub New(Device As SlimDX.Direct3D11.Device)
        Me.VideoRowStride = 4
        my_player = WMFDLL.new_videoplayer(Device.ComPointer, Format.B8G8R8A8_UNorm)
        Dim errorCode As UInt16 = 0
        Dim longError As Int32 = 0
        If WMFDLL.get_last_error(my_player, errorCode, longError) Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error during creation " & errorCode & " (" & longError & ") for file: " & myFile)
            Me.failedDuringCreation = True
        End If
    End Sub

    Public Overrides Property Looped As Boolean
        Get
            Return _Looped
        End Get
        Set(value As Boolean)
            _Looped = value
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
    ''' A nonzero load result is logged, but the method goes on, so the size is read even after a
    ''' failed load. If get_size leaves width and height at 0, CreateTexture clamps the texture to 2
    ''' x 2.
    ''' </summary>
    Public Overrides Sub LoadVideo(AFilename As String, useLegacy As Boolean)
        Dim res As Integer = WMFDLL.load_contentw(my_player, AFilename)
        If res <> 0 Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error Code " & res & " during loading for file: " & AFilename)
        End If
        Me.myFile = AFilename
        Dim errorCode As UInt16 = 0
        Dim longError As Int32 = 0
        If WMFDLL.get_last_error(my_player, errorCode, longError) Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error during loading " & errorCode & " (" & longError & ") for file: " & myFile)
        End If
        Dim w, h As Integer
        WMFDLL.get_size(my_player, w, h)
        Me.VideoHeight = h
        Me.VideoWidth = w
    End Sub

    ''' <summary>
    ''' Reads the native size and, when either side differs, stores it and returns True. A second
    ''' call then returns False until the size changes again. Example: with 1920 x 1080 stored and
    ''' 1280 x 720 reported, it returns True, updates the fields, and TVideoContent recreates its
    ''' texture at 1280 x 720.
    ''' </summary>
    Public Function ResolutionChanged() As Boolean
        Dim w, h As Integer
        WMFDLL.get_size(my_player, w, h)
        If h <> VideoHeight Or w <> VideoWidth Then
            Me.VideoHeight = h
            Me.VideoWidth = w
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the native player behind my_player.
    ''' </summary>
    Public Overrides Sub UnloadVideo()
        WMFDLL.delete_videoplayer(my_player)
    End Sub

    ''' <summary>
    ''' Always False: frames reach the texture only through CopyFrameToTexture, so GrabCurrentVideo
    ''' has no effect for this player.
    ''' </summary>
    Public Overrides Function GrabCurrentImage() As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Logs any pending native error first, then lets the native player write into the texture
    ''' through its COM pointer. That texture is the Default-usage render target TVideoContent
    ''' creates for WMF. The native result is returned unchanged to
    ''' TVideoContent.CopyFrameToTexture.
    ''' </summary>
    Public Overrides Function CopyFrameToTexture(texture As Texture2D, C As SlimDX.Direct3D11.DeviceContext) As Integer
        Dim errorCode As UInt16 = 0
        Dim longError As Int32 = 0
        If WMFDLL.get_last_error(my_player, errorCode, longError) Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error Code " & errorCode & " (" & longError & ") for file: " & myFile)
        End If
        Return WMFDLL.grab_frame(my_player, texture.ComPointer)
    End Function


    ''' <summary>
    ''' Native seconds become a TimeSpan; 2.25 seconds gives 2 seconds and 250 milliseconds.
    ''' </summary>
    Public Overrides ReadOnly Property Length As TimeSpan
        Get
            Dim seconds As Double
            WMFDLL.get_length(my_player, seconds)
            Return TimeSpan.FromSeconds(seconds)
        End Get
    End Property

    Public Overrides Property Position As TimeSpan
        Get
            Dim seconds As Double
            WMFDLL.get_pos(my_player, seconds)
            Return TimeSpan.FromSeconds(seconds)
        End Get
        Set(value As TimeSpan)
            WMFDLL.set_position(my_player, value.TotalSeconds)
        End Set
    End Property


    ''' <summary>
    ''' Same native call as the Position setter, taking seconds directly.
    ''' </summary>
    Public Overrides Sub SetManualPos(Pos As Double)
        WMFDLL.set_position(my_player, Pos)
    End Sub


    ''' <summary>
    ''' The start position is passed in seconds. Errors from the result code and from get_last_error
    ''' are logged, not thrown, so callers see no failure.
    ''' </summary>
    Public Overrides Sub PlayVideo(Pos As Double)
        Dim res As Integer = WMFDLL.play_content(my_player, Pos)
        If res <> 0 Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error Code " & res & " during playing for file: " & myFile)
        End If
        WMFDLL.play_content(my_player, Pos)
        Dim errorCode As UInt16 = 0
        Dim longError As Int32 = 0
        If WMFDLL.get_last_error(my_player, errorCode, longError) Then
            TCommand.Do(TCommand.TCommandTypes.Error, "WMF Videoplayer", "Mediaengine Error during play " & errorCode & " (" & longError & ") for file: " & myFile)
        End If
    End Sub
    Public Overrides Sub PauseVideo()
        WMFDLL.pause_content(my_player)
    End Sub
    Public Overrides Sub StopVideo()
        WMFDLL.stop_content(my_player)
    End Sub

End Class
