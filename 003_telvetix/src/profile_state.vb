''' <summary>
''' Two profile states; inactive is 0, the default.
''' </summary>
Public Enum profile_state
    inactive
    active
End Enum
