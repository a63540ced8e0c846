''' <summary>
''' Playback states; WMF_Video maps native status codes onto these values.
''' </summary>
Public Enum State
    Stopped
    Paused
    Playing
End Enum
