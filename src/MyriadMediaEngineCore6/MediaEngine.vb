Namespace MyriadMediaEngineCore6

    Public NotInheritable Class MediaEngCoreShared : Inherits LibraryShared
    End Class

    ''' <summary>
    ''' Plays a station's audio. There is no playback device here, so the command-line program
    ''' never has one; the type exists for the hosts that do.
    ''' </summary>
    Public Class MediaEngine
    End Class

    Public Class QuickPlayParams
        Public Property MediaId As Integer
    End Class

End Namespace
