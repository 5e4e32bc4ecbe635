' SucUndefined is zero, success is 5 and failure is 6.
Namespace ZWSecurity.Communication
Public Enum SetSucReturnValue
    SucUndefined = &H0
    SucSetSucceeded = &H5
    SucSetFailed = &H6
End Enum
End Namespace
