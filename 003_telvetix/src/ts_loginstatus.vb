''' <summary>
''' Login and connection phases; undefined is 0, the default.
''' </summary>
Public Enum ts_loginstatus
    undefined
    TS_Connection
    dbUpdate
    SmartSync
    SmartAccess
    API_Connection

End Enum
