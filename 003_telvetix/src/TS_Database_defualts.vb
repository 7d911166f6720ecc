''' <summary>
''' Default database settings: address, port, name, credentials, dump path, auto-dump flag and
''' maximum dump count.
''' </summary>
Public Structure TS_Database_defualts
    Public DefAddr As String
    Public DefPort As Integer
    Public DefName As String
    Public DefUser As String
    Public DefPsw As String
    Public DefDumpPath As String
    Public DefAutoDump As Boolean
    Public DefMaxDump As Integer

End Structure
