''' <summary>
''' The host's part: creates the device and the server, sends each line of standard input to
''' Execute, and on "Frame" copies and reports every content item as the host would draw it.
''' Options: --sync (no worker: CallSynchron on each Frame), --directshow (the host's engine setting).
''' </summary>
Module Program
    Sub Main(args As String())
        ' With --sync no worker is started, so queued messages are handled only when a Frame line
        ' calls CallSynchron.
        Dim sync As Boolean = args.Contains("--sync")
        If args.Contains("--directshow") Then
            ' The setting is global and is set before the server exists, so every later LoadVideo
            ' reads it when it picks a player.
            Globals.GlobalSettings.setting_3DEngine.usedVideoEngine = Globals.VideoEngine.DirectShow
        End If
        Dim device As New Device(DriverType.Hardware)
        Dim context As DeviceContext = device.ImmediateContext
        ' Leaving the Using block disposes the server at the end of input, which empties Content
        ' and releases each item's texture.
        Using server As New TVideoServer(device, False)
            If Not sync Then server.StartServer()
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                ' A count of 3 keeps the action, the hash and the rest of the line apart, so
                ' "LoadVideo a my clip.png" gives the text "my clip.png" in one piece.
                Dim parts As String() = line.Trim().Split(" "c, 3, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then
                ElseIf parts(0) = "Frame" Then
                    If sync Then server.CallSynchron()
                    ' The ordinal sort by hash keeps the report order fixed whatever order the
                    ' dictionary holds.
                    For Each item In server.Content.OrderBy(Function(pair) pair.Key, StringComparer.Ordinal)
                        Dim vc As TBaseContent = item.Value
                        Dim result As Integer = vc.CopyFrameToTexture(context)
                        Dim size As Texture2DDescription = vc.video_texture.Description
                        Dim pixel(3) As Byte
                        ' Mapping gives the texture's memory as B, G, R, A bytes; it is unmapped
                        ' straight after the four bytes are copied.
                        Dim box As SlimDX.DataBox = context.MapSubresource(vc.video_texture, 0, MapMode.Read, MapFlags.None)
                        Runtime.InteropServices.Marshal.Copy(box.Data.DataPointer, pixel, 0, 4)
                        context.UnmapSubresource(vc.video_texture, 0)
                        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} {1} Running={2} {3}x{4} Copy={5} Intensity={6} Length={7} Pixel={8}",
                            item.Key, vc.GetType().Name, vc.Running, size.Width, size.Height, result, vc.Intensity, vc.GetLength(), String.Join(",", pixel)))
                    Next
                ElseIf Not [Enum].GetNames(GetType(MessageActions)).Contains(parts(0)) Then
                    Console.WriteLine("Unknown action: " & parts(0))
                Else
                    ' The name check above means Parse always finds a member here.
                    Dim action As MessageActions = [Enum].Parse(GetType(MessageActions), parts(0))
                    Dim hash As String = If(parts.Length > 1, parts(1), "")
                    Dim text As String = If(parts.Length > 2, parts(2), "")
                    Dim number As Double
                    ' The invariant culture makes "0.5" parse the same under any locale; Float
                    ' also accepts forms such as "1e2".
                    Dim isNumber As Boolean = Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number)
                    Select Case action
                        Case MessageActions.LoadVideo, MessageActions.LoadVideoDirectShow
                            server.Execute(action, hash, text, WaitUntilReady:=True)
                        Case MessageActions.PlayVideo, MessageActions.SetPosition, MessageActions.SetIntensity
                            If Not isNumber Then
                                Console.WriteLine("Not a number: " & text)
                            ElseIf action = MessageActions.SetIntensity Then
                                ' SetIntensity is given a Single, the type of Intensity; play and
                                ' seek are given a Double in seconds.
                                server.Execute(action, hash, CSng(number), WaitUntilReady:=True)
                            Else
                                server.Execute(action, hash, number, WaitUntilReady:=True)
                            End If
                        Case Else
                            ' The remaining actions take no value, so Nothing is passed.
                            server.Execute(action, hash, Nothing, WaitUntilReady:=True)
                    End Select
                End If
                line = Console.ReadLine()
            End While
        End Using
    End Sub
End Module
