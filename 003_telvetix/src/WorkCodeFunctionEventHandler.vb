''' <summary>
''' Generic handlers that modify a record ByRef; the second overload also receives extra data.
''' </summary>
Public Delegate Sub WorkCodeFunctionEventHandler(Of T)(ByRef RecordToModify As T)
Public Delegate Sub WorkCodeFunctionEventHandler(Of T, T2)(ByRef RecordToModify As T, ByVal DataToPass As T2)
