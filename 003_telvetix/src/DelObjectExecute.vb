''' <summary>
''' Renders an object for a user and a view into a string; ByRef lets the callback replace the
''' object.
''' </summary>
Public Delegate Function DelObjectExecute(ByRef Obj As Object, ByVal User As SmartExportUser, ByVal View As SE_Object, ByVal SkipSum As Boolean) As String
