''' <summary>
''' Six inheritance node states, three valid and three invalid, split by inherit, forced or
''' upper-area forced.
''' </summary>
Public Enum EInheritanceNodeState
    Valid_Inherit
    Valid_Forced
    Valid_Forced_Upper_Area
    Invalid_Forced
    Invalid_Forced_Upper_Area
    Invalid_NoInherit

End Enum
