''' <summary>
''' Work-code callback that takes a parameter collection and an object ByRef and returns an object.
''' </summary>
Public Delegate Function TS_WorkCode_Delegate(ByRef params As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef Obj As Object) As Object
