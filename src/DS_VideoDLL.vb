''' <summary>
''' P/Invoke declarations for the native DirectShow wrapper. The calls carry no handle: the library
''' holds one player.
''' </summary>
Public Class DS_VideoDLL
    ''' <summary>
    ''' Scan0 is where the next grab_frame writes the current frame (B8G8R8A8, the loaded video's
    ''' width and height). grab_frame takes it and sets it back to Zero, so a later call never writes
    ''' through a texture that has been unmapped or disposed since.
    ''' </summary>
    Public Class TBitmapData
        Public Scan0 As IntPtr
    End Class

    Public Shared BitmapData As New TBitmapData

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function load_content(ByVal path As String) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function get_size(ByRef width As Integer, ByRef height As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function unload_content() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function destroy_content() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function update() As Integer
    End Function

    ''' <summary>
    ''' Returns the current frame's pointer, or Zero when there is none; writes it to scan0 unless
    ''' that is Zero.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll", EntryPoint:="grab_frame")>
    Private Shared Function grab_frame_to(ByVal scan0 As IntPtr) As IntPtr
    End Function

    Public Shared Function grab_frame() As IntPtr
        Return grab_frame_to(System.Threading.Interlocked.Exchange(BitmapData.Scan0, IntPtr.Zero))
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function get_length(ByRef time As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function get_pos(ByRef position As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function set_manual_pos(ByVal time As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function play_content(ByVal pos As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function pause_content() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("DS_VideoDLL.dll")>
    Public Shared Function stop_content() As Integer
    End Function
End Class
