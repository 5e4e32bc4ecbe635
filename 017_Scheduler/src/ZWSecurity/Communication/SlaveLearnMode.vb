' Numbers the virtual slave learn modes 0 through 3, with Disable as zero.
Namespace ZWSecurity.Communication
Public Enum SlaveLearnMode
    VirtualSlaveLearnModeDisable = &H0
    VirtualSlaveLearnModeEnable = &H1
    VirtualSlaveLearnModeAdd = &H2
    VirtualSlaveLearnModeRemove = &H3
End Enum
End Namespace
