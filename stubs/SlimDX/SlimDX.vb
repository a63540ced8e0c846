' Stand-in for SlimDX, the Direct3D 11 renderer of the host program. It draws nothing: a Texture2D
' is Width x Height x 4 bytes of unmanaged B8G8R8A8 memory, and its ComPointer and a Map of it point
' at that memory, so that the native player stand-ins can write frames into it.

''' <summary>
''' ComPointer is the native object; Dispose sets it to Zero.
''' </summary>
Public MustInherit Class ComObject : Implements IDisposable
    Public Property ComPointer As IntPtr

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ComPointer = IntPtr.Zero
    End Sub
End Class

Public Class DataStream
    Public ReadOnly DataPointer As IntPtr

    Friend Sub New(Pointer As IntPtr)
        DataPointer = Pointer
    End Sub
End Class

Public Class DataBox
    Public ReadOnly Data As DataStream

    Friend Sub New(Data As DataStream)
        Me.Data = Data
    End Sub
End Class

Namespace DXGI
    Public Enum Format
        B8G8R8A8_UNorm = 87
    End Enum

    Public Structure SampleDescription
        Public Count As Integer
        Public Quality As Integer

        Public Sub New(Count As Integer, Quality As Integer)
            Me.Count = Count
            Me.Quality = Quality
        End Sub
    End Structure
End Namespace

Namespace Direct3D11
    Public Enum DriverType
        Hardware
    End Enum

    <Flags> Public Enum BindFlags
        ShaderResource = 8
        RenderTarget = 32
    End Enum

    Public Enum CpuAccessFlags
        None = 0
        Write = &H10000
    End Enum

    Public Enum ResourceOptionFlags
        None
    End Enum

    Public Enum ResourceUsage
        [Default] = 0
        Dynamic = 2
    End Enum

    Public Enum MapMode
        Read = 1
        WriteDiscard = 4
    End Enum

    Public Enum MapFlags
        None
    End Enum

    ''' <summary>
    ''' The device's ComPointer is a small block of unmanaged memory, freed and set to Zero on
    ''' Dispose.
    ''' </summary>
    Public Class Device : Inherits ComObject
        Public ReadOnly ImmediateContext As DeviceContext

        Public Sub New(Type As DriverType)
            ComPointer = Marshal.AllocHGlobal(IntPtr.Size)
            ImmediateContext = New DeviceContext(Me)
        End Sub

        Public Overrides Sub Dispose()
            Marshal.FreeHGlobal(ComPointer)
            MyBase.Dispose()
        End Sub
    End Class

    Public Class DeviceChild : Inherits ComObject
        Public ReadOnly Property Device As Device

        Public Sub New(Device As Device)
            Me.Device = Device
        End Sub
    End Class

    ''' <summary>
    ''' A map gives the texture's own memory, rows of Width x 4 bytes; unmapping has nothing to write
    ''' back.
    ''' </summary>
    Public Class DeviceContext : Inherits DeviceChild
        Public Sub New(Device As Device)
            MyBase.New(Device)
        End Sub

        Public Function MapSubresource(Resource As Texture2D, Subresource As Integer, Mode As MapMode, Flags As MapFlags) As DataBox
            Return New DataBox(New DataStream(Resource.ComPointer))
        End Function

        Public Sub UnmapSubresource(Resource As Texture2D, Subresource As Integer)
        End Sub
    End Class

    Public Structure Texture2DDescription
        Public Width As Integer
        Public Height As Integer
        Public MipLevels As Integer
        Public ArraySize As Integer
        Public Format As DXGI.Format
        Public SampleDescription As DXGI.SampleDescription
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
    End Structure

    ''' <summary>
    ''' Owns Width x Height x 4 bytes of zeroed memory, freed on Dispose.
    ''' </summary>
    Public Class Texture2D : Inherits DeviceChild
        Public ReadOnly Description As Texture2DDescription

        Public Sub New(Device As Device, Description As Texture2DDescription)
            MyBase.New(Device)
            Me.Description = Description
            Dim size As Integer = Description.Width * Description.Height * 4
            ComPointer = Marshal.AllocHGlobal(size)
            Marshal.Copy(New Byte(size - 1) {}, 0, ComPointer, size)
        End Sub

        ''' <summary>
        ''' Decodes a .jpg, .png or .bmp file into a B8G8R8A8 texture of the picture's size.
        ''' </summary>
        Public Shared Function FromFile(Device As Device, FileName As String) As Texture2D
            Dim image = StbImageSharp.ImageResult.FromMemory(IO.File.ReadAllBytes(FileName), StbImageSharp.ColorComponents.RedGreenBlueAlpha)
            Dim desc As New Texture2DDescription With {.Width = image.Width, .Height = image.Height, .MipLevels = 1, .ArraySize = 1,
                .Format = DXGI.Format.B8G8R8A8_UNorm, .SampleDescription = New DXGI.SampleDescription(1, 0), .BindFlags = BindFlags.ShaderResource}
            For i As Integer = 0 To image.Data.Length - 1 Step 4
                Dim red As Byte = image.Data(i)
                image.Data(i) = image.Data(i + 2)
                image.Data(i + 2) = red
            Next
            Dim texture As New Texture2D(Device, desc)
            Marshal.Copy(image.Data, 0, texture.ComPointer, image.Data.Length)
            Return texture
        End Function

        Public Overrides Sub Dispose()
            Marshal.FreeHGlobal(ComPointer)
            MyBase.Dispose()
        End Sub
    End Class

    Public Class ShaderResourceView : Inherits DeviceChild
        Public Sub New(Device As Device, Resource As Texture2D)
            MyBase.New(Device)
        End Sub
    End Class
End Namespace
