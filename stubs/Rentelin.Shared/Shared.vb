' Stand-in for Rentelin.Shared, the host program's shared library: the log command and the host's
' global settings, with only the members that MeltaVex calls.

''' <summary>
''' Do writes one line to standard output: the type, the source and the text.
''' </summary>
Public Class TCommand
    Public Enum TCommandTypes
        Info
        [Error]
    End Enum

    Public Shared Sub [Do](CommandType As TCommandTypes, Source As String, Text As String)
        Console.WriteLine(CommandType.ToString() & " " & Source & ": " & Text)
    End Sub
End Class

''' <summary>
''' GlobalSettings.setting_3DEngine.usedVideoEngine is MediaFoundation unless the host sets it.
''' </summary>
Public Class Globals
    Public Enum VideoEngine
        MediaFoundation
        DirectShow
    End Enum

    Public Class TSetting3DEngine
        Public usedVideoEngine As VideoEngine
    End Class

    Public Class TGlobalSettings
        Public setting_3DEngine As New TSetting3DEngine
    End Class

    Public Shared GlobalSettings As New TGlobalSettings
End Class
