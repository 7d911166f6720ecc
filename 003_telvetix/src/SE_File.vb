''' <summary>
''' Where and how an export writes its file. FileEncoding is an encoding name, or "Defualt" for
''' the system default.
''' </summary>
Public Class SE_File
    Public Property FileFolder As String = ""
    Public Property FileName As String = ""
    Public Property FileEncoding As String = "Defualt"
    Public Property FileAction As FileActions = FileActions.Overwrite
    ''' <summary>
    ''' When True an existing file is kept and the export gets a new name such as out(1).txt.
    ''' </summary>
    Public Property RenameFileAtWrite As Boolean = False

    ''' <summary>
    ''' Defaults of a new template: the SmartExport folder under the user's documents and a text
    ''' file named after the template.
    ''' </summary>
    Public Sub Inizialize(SEM As SmartExportManager)
        FileFolder = IO.Path.Combine(CModule.tsglobal.Folder.UserDocs, "SmartExport") & IO.Path.DirectorySeparatorChar
        FileName = DefaultFileName(SEM)
        FileEncoding = "Defualt"
        FileAction = FileActions.Overwrite
        RenameFileAtWrite = False
    End Sub

    ''' <summary>
    ''' Full path of the file to write. With no file name set, the template's name is used.
    ''' </summary>
    Public Function WriteFullName(SEM As SmartExportManager) As String
        Dim Name As String = If(String.IsNullOrEmpty(FileName), DefaultFileName(SEM), FileName)
        Return IO.Path.Combine(If(FileFolder, ""), Name)
    End Function

    Private Shared Function DefaultFileName(SEM As SmartExportManager) As String
        Return If(SEM.SchemaName, "") & ".txt"
    End Function
End Class
