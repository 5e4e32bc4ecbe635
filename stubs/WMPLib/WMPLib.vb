' Stand-in for the media player type library (WMPLib): the play states and the player object type.
Namespace WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
        wmppsBuffering = 6
        wmppsWaiting = 7
        wmppsTransitioning = 9
    End Enum

    ''' <summary>The player object type; the callers only declare fields of it.</summary>
    Public Class WindowsMediaPlayer
    End Class

End Namespace
