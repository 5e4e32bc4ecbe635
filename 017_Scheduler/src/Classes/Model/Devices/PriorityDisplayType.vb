Namespace Classes.Model.Devices
    ''' <summary>
    ''' How a feature is shown on its device card (DeviceClass.DisplayType,
    ''' FeatureDisplayPriorityCard.DisplayType). Zero is DISPLAY_NORMAL, the value of a new device.
    ''' </summary>
    Public Enum PriorityDisplayType
        DISPLAY_NORMAL = 0
        DISPLAY_IMPORTANT = 1
        DISPLAY_HIDDEN = 2
    End Enum
End Namespace
