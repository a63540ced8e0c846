''' <summary>
''' One content item of the server, keyed by HashCode. The host draws video_texture_SRV with
''' Intensity. What a kind of content has no use for does nothing here.
''' </summary>
Public MustInherit Class TBaseContent : Implements IDisposable

    Public HashCode As String
    Public Intensity As Single
    Public Running As Boolean = False
    Public video_texture As SlimDX.Direct3D11.Texture2D
    Public video_texture_SRV As SlimDX.Direct3D11.ShaderResourceView

    Public MustOverride Sub LoadContent(Device As SlimDX.Direct3D11.Device)

    Public Overridable Sub PlayContent(StartPos As Double)
    End Sub

    Public Overridable Sub StopContent()
    End Sub

    Public Overridable Sub PauseContent()
    End Sub

    Public Overridable Sub SetPosition(pos As Double)
    End Sub

    Public Overridable Function GetLength() As Double
        Return 0
    End Function

    Public Overridable Sub GrabCurrentVideo()
    End Sub

    Public Overridable Function CopyFrameToTexture(C As SlimDX.Direct3D11.DeviceContext) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Releases the texture and its view where they are still set.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If video_texture_SRV IsNot Nothing Then
            video_texture_SRV.Dispose()
            video_texture_SRV = Nothing
        End If
        If video_texture IsNot Nothing Then
            video_texture.Dispose()
            video_texture = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
