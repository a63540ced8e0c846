''' <summary>
''' Commands a caller passes to TVideoServer.Execute, which ParseMessage dispatches on.
''' </summary>
Public Enum MessageActions
    LoadVideo
    LoadVideoDirectShow
    UnloadVideo
    PlayVideo
    PauseVideo
    StopVideo
    SetPosition
    SetIntensity
    SetKeystone
    SetMask
    SetTestImage
End Enum
