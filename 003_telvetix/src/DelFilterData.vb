''' <summary>
''' Filter callbacks that take a data object, a filter list and a loop and return a list; the
''' generic overload types both its input and its output.
''' </summary>
Public Delegate Function DelFilterData(ByVal ObjData As Object, ByVal FilterData As List(Of Object), ByVal SeLoop As SE_Loop) As List(Of Object)
Public Delegate Function DelFilterData(Of T1, T2)(ByVal ObjData As T1, ByVal FilterData As List(Of Object), ByVal SeLoop As SE_Loop) As List(Of T2)
