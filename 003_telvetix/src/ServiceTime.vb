''' <summary>
''' Bit flags 1, 2, 4 and 8 for the start and end of service and of breaks, which can be combined
''' with Or into one Short.
''' </summary>
<Flags()>
Friend Enum ServiceTime As Short
    ServiceStart = 1
    BreakStart = 2
    BreakEnd = 4
    ServiceEnd = 8
End Enum
