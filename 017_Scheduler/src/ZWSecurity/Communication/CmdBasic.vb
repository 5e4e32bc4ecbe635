' BasicVersion and BasicSet share the value 1, so converting 1 back to a name is ambiguous.
Namespace ZWSecurity.Communication
Public Enum CmdBasic
    BasicVersion = &H1
    BasicSet = &H1
    BasicGet = &H2
    BasicReport = &H3
    BasicOn = &HFF
    BasicOff = &H0
End Enum
End Namespace
