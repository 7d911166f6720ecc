''' <summary>
''' Clear commands with explicit values 0 to 3, where undefined is the default.
''' </summary>
Public Enum clear_command
    undefined = 0
    delete_all = 1
    delete_period = 2
    delete_to = 3
End Enum
