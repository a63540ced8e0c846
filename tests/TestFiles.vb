''' <summary>
''' Writes the tests' pictures and videos, reads a texture's first pixel, and catches the log.
''' </summary>
Module TestFiles
    Public Function NewFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "meltavex-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A 24-bit BMP in one colour. Width is a multiple of 4, so the rows need no padding.
    ''' </summary>
    Public Function WriteBmp(Path As String, Width As Integer, Height As Integer, B As Byte, G As Byte, R As Byte) As String
        Using w As New IO.BinaryWriter(IO.File.Create(Path))
            w.Write(New Byte() {AscW("B"c), AscW("M"c)})
            For Each value As Integer In {54 + Width * Height * 3, 0, 54, 40, Width, Height, &H180001, 0, Width * Height * 3, 0, 0, 0, 0}
                w.Write(value)
            Next
            For i As Integer = 1 To Width * Height
                w.Write(New Byte() {B, G, R})
            Next
        End Using
        Return Path
    End Function

    ''' <summary>
    ''' Frame k of the test videos is this grey.
    ''' </summary>
    Public Function Grey(Frame As Integer) As Byte
        Return CByte(30 + 40 * Frame)
    End Function

    ''' <summary>
    ''' A YUV4MPEG2 video of 6 x 4 pixels and 6 frames at 2 frames a second, so 3 seconds long.
    ''' </summary>
    Public Function WriteY4m(Path As String) As String
        Using f As IO.FileStream = IO.File.Create(Path)
            f.Write(Text.Encoding.ASCII.GetBytes("YUV4MPEG2 W6 H4 F2:1 Ip A1:1 C420jpeg" & vbLf))
            For k As Integer = 0 To 5
                f.Write(Text.Encoding.ASCII.GetBytes("FRAME" & vbLf))
                f.Write(Enumerable.Repeat(Grey(k), 24).Concat(Enumerable.Repeat(CByte(128), 12)).ToArray())
            Next
        End Using
        Return Path
    End Function

    ''' <summary>
    ''' B, G, R and A of the texture's first pixel, read through MapSubresource as the host does.
    ''' </summary>
    Public Function FirstPixel(C As DeviceContext, Texture As Texture2D) As Byte()
        Dim pixel(3) As Byte
        Dim box As SlimDX.DataBox = C.MapSubresource(Texture, 0, MapMode.Read, MapFlags.None)
        Runtime.InteropServices.Marshal.Copy(box.Data.DataPointer, pixel, 0, 4)
        C.UnmapSubresource(Texture, 0)
        Return pixel
    End Function

    ''' <summary>
    ''' Runs Action and returns what it wrote to standard output, where TCommand logs.
    ''' </summary>
    Public Function CaughtLog(Action As Action) As String
        Dim before As IO.TextWriter = Console.Out
        Dim log As New IO.StringWriter
        Console.SetOut(log)
        Try
            Action()
        Finally
            Console.SetOut(before)
        End Try
        Return log.ToString()
    End Function
End Module
