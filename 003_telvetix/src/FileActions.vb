''' <summary>
''' Overwrite is 0 and therefore the default value.
''' </summary>
Public Enum FileActions
    'Sovrascrivi se esiste
    Overwrite
    'Incrementa se esiste
    Increment
    'Salta se esiste
    Skip
End Enum
