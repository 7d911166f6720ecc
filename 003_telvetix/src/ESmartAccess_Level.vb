''' <summary>
''' Access levels in increasing value from inactive (0), with each paid tier directly preceded by
''' its trial.
''' </summary>
Public Enum ESmartAccess_Level
    inactive
    basic_trial
    basic
    pro_trial
    pro
    ada_trial
    ada
End Enum
