Option Strict Off
Option Explicit On

Namespace HSCollections

    ''' <summary>
    ''' A sorted list keyed by name without regard to case (the running plug-ins by name, the
    ''' users by name): Count, GetByIndex, and the value of a name as the default member.
    ''' </summary>
    <Serializable()>
    Public Class HSCollection
        Inherits SortedList

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

End Namespace
