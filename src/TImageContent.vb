''' <summary>
''' Content backed by a still picture, loaded once into a B8G8R8A8 texture of the picture's size.
''' </summary>
Public Class TImageContent : Inherits TBaseContent

    Dim image_file As String

    Public Sub New(_Hash As String, File As String)
        Me.HashCode = _Hash
        Me.image_file = File
    End Sub

    Public Overrides Sub LoadContent(Device As SlimDX.Direct3D11.Device)
        video_texture = SlimDX.Direct3D11.Texture2D.FromFile(Device, image_file)
        video_texture_SRV = New SlimDX.Direct3D11.ShaderResourceView(Device, video_texture)
    End Sub
End Class
