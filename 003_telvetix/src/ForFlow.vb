''' <summary>
''' Loop-control signal: do nothing, continue or exit; the brackets escape VB keywords.
''' </summary>
Public Enum ForFlow
    [nothing]
    [Continue]
    [exit]
End Enum
