''' <summary>
''' Code of a ts_rules row (rls_code). The values are those stored in the table and match the C#
''' ETS_Rules_Code.
''' </summary>
Public Enum TS_Rules_Codes
    undefined = 0
    Rounding = 1
End Enum
