''' <summary>
''' Five precision modes; fill_and_flip is a value of its own, not a flag combination.
''' </summary>
Public Enum TimePrecision
    max_precision
    fill_records
    flip_records
    fill_and_flip
    max_correction
End Enum
