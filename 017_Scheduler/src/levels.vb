''' <summary>
''' Numbered nesting levels: top, then room, then device, then background.
''' </summary>
Friend Enum levels
    LEVEL_TOP = 1
    LEVEL_ROOM = 2
    LEVEL_DEVICE = 3
    LEVEL_BACKGROUND = 4
End Enum
