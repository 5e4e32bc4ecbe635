' Plain public-field record of a Ref, a PriorityDisplayType and an index.
Namespace Classes.Model.Devices
    Public Class FeatureDisplayPriorityCard
        Public Ref As Integer
        Public DisplayType As PriorityDisplayType
        Public DisplayIndex As Integer
    End Class

End Namespace
