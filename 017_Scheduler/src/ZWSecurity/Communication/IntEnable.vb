' ZW_INT_MASK_EXT1 is 2 and ZW_INT_MASK_NONE is 0.
Namespace ZWSecurity.Communication
Public Enum IntEnable
    ZW_INT_MASK_EXT1 = &H2
    ZW_INT_MASK_NONE = &H0
End Enum
End Namespace
