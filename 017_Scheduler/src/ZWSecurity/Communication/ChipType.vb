' Numbers chip types, with zero meaning Unknown.
Namespace ZWSecurity.Communication
Public Enum ChipType
    Unknown = &H0
    ZW0102 = &H1
    ZW0201 = &H2
End Enum
End Namespace
