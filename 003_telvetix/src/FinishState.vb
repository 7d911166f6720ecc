''' <summary>
''' Outcome of a run; undefined (0) stays until success, failure or interruption is set.
''' </summary>
Public Enum FinishState
    undefined = 0

    success = 1
    Failed = 2
    interrupted = 3
End Enum
