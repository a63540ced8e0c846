' Runs video and image content from a command queue. Callers post MessageActions through Execute.
' The worker thread started by StartServer takes one message per pass and parses it into calls on
' the Content dictionary, keyed by hash. It then grabs a frame for each content and sleeps 10 ms.
' CallSynchron does the same work on the calling thread and drains every queued message at once.
' ShutDownServer sets KillThread and waits until the worker has disposed and cleared all content
' and reset ThreadRunning.
Imports System.Collections.Concurrent
Imports SlimDX.Direct3D11

Public Class TVideoServer : Implements IDisposable

    ''' <summary>
    ''' Filled by Execute and drained by the worker or CallSynchron; the concurrent queue lets both
    ''' sides use it without a lock.
    ''' </summary>
    Dim MessageQue As New System.Collections.Concurrent.ConcurrentQueue(Of TMessage)
    ''' <summary>
    ''' Keyed by the hash sent with each message. It holds at most one content per hash, since loads
    ''' for a hash already present are skipped.
    ''' </summary>
    Public Content As New ConcurrentDictionary(Of String, TBaseContent)
    ''' <summary>
    ''' Polled by the worker loop; only ShutDownServer sets it True.
    ''' </summary>
    Dim KillThread As Boolean = False
    Dim ThreadRunning As Boolean = False
    Public OutputChannel As Integer
    Public Device As Device
    ''' <summary>
    ''' The one message whose caller is blocked in Execute; cleared by whichever thread parses it.
    ''' </summary>
    Dim MessageToWaitFor As TMessage = Nothing
    Dim useLegacy As Boolean
    Dim Dict As New ConcurrentDictionary(Of String, TBaseContent)

    Public Sub New(dx_device As Device, useLegacy As Boolean)
        Me.useLegacy = useLegacy
        Me.Device = dx_device
    End Sub

    ''' <summary>
    ''' ThreadRunning is set before the thread starts, so a WaitUntilReady call made directly after
    ''' StartServer waits too.
    ''' </summary>
    Public Sub StartServer()
        Log("Video Server Init")
        KillThread = False
        ThreadRunning = True
        Dim Thread As New System.Threading.Thread(AddressOf Me.OnThread)
        Thread.Start()
    End Sub

    ''' <summary>
    ''' Blocks until the worker has left its loop and disposed all content. If no worker was ever
    ''' started, ThreadRunning is False and this returns at once.
    ''' </summary>
    Public Sub ShutDownServer()
        Log("Video Server Shutdown")
        KillThread = True
        While ThreadRunning = True
            System.Threading.Thread.Sleep(1)
        End While
    End Sub

    ''' <summary>
    ''' SetIntensity is applied at once on the calling thread and is never queued. It takes effect
    ''' even while earlier messages are still waiting, and WaitUntilReady has no effect for it. An
    ''' unknown hash is ignored without a log entry.
    ''' </summary>
    Public Sub Execute(Action As MessageActions, Hash As String, Value As Object, Optional WaitUntilReady As Boolean = False)
        Dim Message As New TMessage
        Message.Action = Action
        Message.Hash = Hash
        Message.Value = Value
        If Action = MessageActions.SetIntensity Then
            Dim vc As TBaseContent = Nothing
            If Me.Content.TryGetValue(Message.Hash, vc) Then
                vc.Intensity = Message.Value
            End If
        Else
            ' Polls every 1 ms until the worker has parsed this message. Only one message can be
            ' waited on at a time, because MessageToWaitFor is a single field. It is set before the
            ' message is queued, so the worker cannot parse it unnoticed.
            If WaitUntilReady And ThreadRunning Then MessageToWaitFor = Message
            MessageQue.Enqueue(Message)
            If WaitUntilReady And ThreadRunning Then
                While MessageToWaitFor IsNot Nothing
                    System.Threading.Thread.Sleep(1)
                End While
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drains every queued message before grabbing frames, where the worker parses one per pass. No
    ''' exception is caught here. A throwing message reaches the caller after its Finally runs, and
    ''' the messages behind it stay queued.
    ''' </summary>
    Public Sub CallSynchron()
        Dim DeQueMessage As TMessage = Nothing
        While MessageQue.TryDequeue(DeQueMessage)
            Try
                ParseMessage(DeQueMessage)
            Finally
                ' The match is by reference, which releases the caller blocked in Execute for this
                ' exact message, even when parsing it threw.
                If MessageToWaitFor IsNot Nothing AndAlso DeQueMessage Is MessageToWaitFor Then
                    MessageToWaitFor = Nothing
                End If
            End Try
        End While
        For Each vi In Me.Content.Values
            vi.GrabCurrentVideo()
        Next
    End Sub

    ''' <summary>
    ''' Each pass handles at most one message, so five queued messages need at least five 10 ms
    ''' passes, about 50 ms. An exception ends only the current pass, and the loop keeps running
    ''' until KillThread is set.
    ''' </summary>
    Private Sub OnThread()
        ThreadRunning = True
        While KillThread = False
            Try
                Dim DeQueMessage As TMessage = Nothing
                If MessageQue.TryDequeue(DeQueMessage) Then
                    Try
                        ParseMessage(DeQueMessage)
                    Finally
                        If MessageToWaitFor IsNot Nothing AndAlso DeQueMessage Is MessageToWaitFor Then
                            MessageToWaitFor = Nothing
                        End If
                    End Try
                End If
                For Each vi In Me.Content.Values
                    vi.GrabCurrentVideo()
                Next
                System.Threading.Thread.Sleep(10)
            Catch ex As Exception

            End Try
        End While
        ' Content is disposed on the worker thread after the loop ends. ThreadRunning is cleared
        ' only afterwards, which is what ShutDownServer waits for.
        For Each vi In Me.Content.Values
            vi.Dispose()
        Next
        Content.Clear()
        ThreadRunning = False
    End Sub

    ''' <summary>
    ''' Case-insensitive through ToLower: "photo.JPG" has the extension ".JPG", which becomes ".jpg"
    ''' and counts as an image.
    ''' </summary>
    Private Function IsImageFile(f As IO.FileInfo) As Boolean
        Select Case f.Extension.ToLower
            Case ".jpg", ".jpeg", ".png", ".bmp"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Runs on whichever thread dequeued the message. Loads take msg.Value as the file path,
    ''' PlayVideo and SetPosition as seconds, and SetIntensity as the new intensity. SetKeystone,
    ''' SetMask and SetTestImage have no Case here, so those messages are dropped.
    ''' </summary>
    Private Sub ParseMessage(msg As TMessage)
        Select Case msg.Action
            ' The two load cases differ only in the last TVideoContent argument, which forces
            ' DirectShow for LoadVideoDirectShow. A hash already present is logged and skipped,
            ' and a missing file is logged with nothing added. Content is added only after
            ' LoadContent returns, so lookups never find it half loaded.
            Case MessageActions.LoadVideo
                Dim VideoName As String = msg.Value
                Dim Hash As String = msg.Hash
                If Content.TryGetValue(Hash, Nothing) = False Then
                    Log("Load: " & VideoName)
                    Dim VideoFile As New IO.FileInfo(VideoName)
                    If VideoFile.Exists = False Then
                        Log("File not found: " & VideoName)
                        Exit Sub
                    End If
                    ' Image files become TImageContent under either load action, so the DirectShow
                    ' flag matters only for video.
                    If Me.IsImageFile(VideoFile) Then
                        Log("Load content as image content")
                        Dim vc As New TImageContent(Hash, VideoName)
                        vc.LoadContent(Me.Device)
                        Content.TryAdd(Hash, vc)
                    Else
                        Log("LOAD VIDEO " & msg.Hash)
                        Dim vc As New TVideoContent(Hash, VideoName, useLegacy, False)
                        vc.LoadContent(Me.Device)
                        Content.TryAdd(Hash, vc)
                    End If
                Else
                    Log("Exist already: " & VideoName)
                End If
            Case MessageActions.LoadVideoDirectShow
                Dim VideoName As String = msg.Value
                Dim Hash As String = msg.Hash
                If Content.TryGetValue(Hash, Nothing) = False Then
                    Log("Load: " & VideoName)
                    Dim VideoFile As New IO.FileInfo(VideoName)
                    If VideoFile.Exists = False Then
                        Log("File not found: " & VideoName)
                        Exit Sub
                    End If
                    If Me.IsImageFile(VideoFile) Then
                        Log("Load content as image content")
                        Dim vc As New TImageContent(Hash, VideoName)
                        vc.LoadContent(Me.Device)
                        Content.TryAdd(Hash, vc)
                    Else
                        Log("LOAD VIDEO " & msg.Hash)
                        Dim vc As New TVideoContent(Hash, VideoName, useLegacy, True)
                        vc.LoadContent(Me.Device)
                        Content.TryAdd(Hash, vc)
                    End If
                Else
                    Log("Exist already: " & VideoName)
                End If
            ' The content is taken out of the dictionary before it is disposed; a hash that is not
            ' present is only logged.
            Case MessageActions.UnloadVideo
                Log("Unload: " & msg.Hash)
                Dim vc As TBaseContent = Nothing
                If Content.TryRemove(msg.Hash, vc) Then
                    vc.Dispose()
                Else
                    Log("Could Not remove ITEM")
                End If
            Case MessageActions.PlayVideo
                Dim vc As TBaseContent = Nothing
                If Content.TryGetValue(msg.Hash, vc) Then
                    ' msg.Value is converted implicitly from Object to Double, the start position
                    ' in seconds.
                    Dim Pos As Double = msg.Value
                    vc.PlayContent(Pos)
                    Log("Play at : " & Pos & " Hash: " & msg.Hash)
                Else
                    Log("Content not found")
                End If
            Case MessageActions.PauseVideo
                Dim vc As TBaseContent = Nothing
                If Content.TryGetValue(msg.Hash, vc) Then
                    Log("Pause: " & msg.Hash)
                    vc.PauseContent()
                End If
            Case MessageActions.StopVideo
                Log("Stop: " & msg.Hash)
                Dim vc As TBaseContent = Nothing
                If Content.TryGetValue(msg.Hash, vc) Then
                    vc.StopContent()
                Else
                    Log("Content not found")
                End If
            Case MessageActions.SetIntensity
                Dim vc As TBaseContent = Nothing
                If Content.TryGetValue(msg.Hash, vc) Then
                    vc.Intensity = msg.Value
                Else
                    Log("Content not found")
                End If
            Case MessageActions.SetPosition
                Dim vc As TBaseContent = Nothing
                If Content.TryGetValue(msg.Hash, vc) Then
                    vc.SetPosition(msg.Value)
                Else
                    Log("Content not found")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shared, so the rest of the program can log under the same "Video Server" source without an
    ''' instance.
    ''' </summary>
    Public Shared Sub Log(S As String)
        Rentelin.Shared.TCommand.Do(Rentelin.Shared.TCommand.TCommandTypes.Info, "Video Server", S)
    End Sub


    Private disposedValue As Boolean

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call shuts the server down, and only while the worker runs. The content
        ' itself is disposed by the worker as it leaves its loop.
        If Not Me.disposedValue Then
            If Me.ThreadRunning = True Then
                ShutDownServer()
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' Dispose-Methode für dieses Objekt definieren.
    Sub Dispose() Implements IDisposable.Dispose
        ' Diesen Code nicht ändern. Den Bereinigungscode im Überschreiben der Dispose(disposing As Boolean)-Methode einfügen.
        Dispose(True)
    End Sub

    ''' <summary>
    ''' One queued command: Action picks the Case in ParseMessage, Hash selects the content, and
    ''' Value carries the file path, position or intensity.
    ''' </summary>
    Private Class TMessage
        Public Action As MessageActions
        Public Hash As String
        Public Value As Object
    End Class

End Class
