''' <summary>
''' Declares the entry points of the native RentelinWMFVideo.dll media player. Every call except
''' new_videoplayer takes the player handle that new_videoplayer returns. WMF_Video creates that
''' handle, passes it to each call and releases it through delete_videoplayer. Results come back
''' through ByRef arguments. WMF_Video treats a nonzero Integer from loading or playing as an error
''' and logs it. get_last_error returns True when an error is pending and fills the short code and
''' the long code. The format argument receives a DXGI format value, which WMF_Video passes as
''' B8G8R8A8_UNorm.
''' </summary>
Public Class WMFDLL
    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_new_videoplayer")>
    Public Shared Function new_videoplayer(ByVal d3d11Device As IntPtr, ByVal format As UInt32) As IntPtr
    End Function

    ''' <summary>
    ''' The unsuffixed entry takes a narrow string, so the path is marshalled as Ansi. The player
    ''' calls load_contentw, which takes it as a UTF-16 wide string, so non-ASCII paths arrive intact.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_load_content", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Shared Function load_content(ByVal player As IntPtr, ByVal path As String) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_load_contentw", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function load_contentw(ByVal player As IntPtr, ByVal path As String) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_unload_content")>
    Public Shared Function unload_content(ByVal player As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_play_content")>
    Public Shared Function play_content(ByVal player As IntPtr, ByVal pos As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_stop_content")>
    Public Shared Function stop_content(ByVal player As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_pause_content", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function pause_content(ByVal player As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_set_position")>
    Public Shared Function set_position(ByVal player As IntPtr, ByVal time As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_get_length")>
    Public Shared Function get_length(ByVal player As IntPtr, ByRef time As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_grab_frame")>
    Public Shared Function grab_frame(ByVal player As IntPtr, ByVal texture As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_get_size", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function get_size(ByVal player As IntPtr, ByRef width As Integer, ByRef height As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_get_status")>
    Public Shared Function get_status(ByVal player As IntPtr, ByRef status As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_get_pos")>
    Public Shared Function get_pos(ByVal player As IntPtr, ByRef position As Double) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_delete_videoplayer")>
    Public Shared Function delete_videoplayer(ByVal player As IntPtr) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("RentelinWMFVideo.dll", EntryPoint:="RentelinWMFVideo_get_last_error")>
    Public Shared Function get_last_error(ByVal player As IntPtr, ByRef errorCode As UInt16, ByRef longError As Int32) As Boolean
    End Function

    Public Sub New()
    End Sub
End Class
