''' <summary>
''' Keeps an ad entry whose cod keys a value in the "ads" section of an INI file, which save_ini
''' writes and validate checks.
''' </summary>
Public Class TS_Ads
    Public valid As Boolean
    Public url As String
    Public cod As String
    Private iniPath As String = ""
    Private iniGroup As String = "ads"
    Public name As String

    Sub New()
        valid = False
        url = ""
        cod = ""
        name = ""
    End Sub

    ''' <summary>
    ''' Passes only when cod is non-empty, valid is True and the stored value is numeric and equals
    ''' 1. A blank ini_path keeps the earlier path.
    ''' </summary>
    Public Function validate(Optional ini_path As String = "") As Boolean
        If ini_path.Trim.Length > 0 Then iniPath = ini_path

        If cod = "" Then
            Return False
        End If

        If Not valid Then
            Return False
        End If

        Dim balans As Object = CModule.IniCommands.Read(iniGroup, cod, 1, iniPath)

        If balans Is Nothing Then
            Return False
        End If

        If Not IsNumeric(balans) Then
            Return False
        End If

        Return CInt(balans) = 1

    End Function

    ''' <summary>
    ''' save_ini(1) makes a later validate pass if valid is True.
    ''' </summary>
    Public Sub save_ini(ByVal val As Integer, Optional ini_path As String = "")
        If ini_path.Trim.Length > 0 Then iniPath = ini_path
        CModule.IniCommands.Write(iniGroup, cod, CStr(val), iniPath)
    End Sub

End Class
