' There are two capability values: SucFuncBasicSuc is 0 and SucFuncNodeIdServer is 1.
Namespace ZWSecurity.Communication
Public Enum EnableSUCCapabilities
    SucFuncBasicSuc = &H0
    SucFuncNodeIdServer = &H1
End Enum
End Namespace
