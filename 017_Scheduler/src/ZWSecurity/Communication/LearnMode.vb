' Deleted is &H80, the high bit, while the other values fall between 0 and 7.
Namespace ZWSecurity.Communication
Public Enum LearnMode
    Unknown = &H0
    Started = &H1
    Done = &H6
    Failed = &H7
    Deleted = &H80
End Enum
End Namespace
