''' <summary>
''' fixed is 0 and therefore the default value.
''' </summary>
Public Enum PauseMode
    fixed
    flexible
    ''' <summary>
    ''' A break taken once a day wherever it falls, with no fixed start: the flexible mode.
    ''' </summary>
    eachday = flexible
End Enum
