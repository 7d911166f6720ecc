''' <summary>
''' Three user states, one each for absent, in presence and in service.
''' </summary>
Public Enum EUserCurrentState
    Absent
    InPresence
    InService
End Enum
