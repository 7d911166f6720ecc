''' <summary>
''' Kind of tab item: object, loop or group.
''' </summary>
Public Enum TabItemType
    SEObject
    SELoop
    SEGroup
End Enum
