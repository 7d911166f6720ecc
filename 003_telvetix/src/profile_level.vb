''' <summary>
''' Profile levels with fixed, gapped values: 2, 3, 4 and 6.
''' </summary>
Public Enum profile_level
    SuperAdmin = 6
    Supervisor = 4
    Admin = 3
    User = 2
End Enum
