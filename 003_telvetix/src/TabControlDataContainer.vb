''' <summary>
''' Simple data holders: a container of tabs, where each tab has a name and a list of named items
''' whose Type defaults to SEObject.
''' </summary>
Public Class TabItem
    Public Property Name As String = ""
    Public Property Value As Object = Nothing
    Public Property Type As TabItemType = TabItemType.SEObject
End Class
Public Class TabControlDataItem
    Public Property TabName As String
    Public Property Itemlist As List(Of TabItem) = New List(Of TabItem)
End Class
Public Class TabControlDataContainer
    Public Property TabControlDataList As List(Of TabControlDataItem) = New List(Of TabControlDataItem)
End Class
