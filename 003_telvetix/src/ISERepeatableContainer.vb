''' <summary>
''' Repeatable node that also holds children, with add and remove methods, the list of items to loop
''' over, and an insert position.
''' </summary>
Public Interface ISERepeatableContainer
    Inherits ISERepeatable
    Sub AddNewItem(ByVal Item As ISERepeatable)
    Sub RemoveItem(ByVal Item As ISERepeatable)
    Property SeoToLoop As List(Of ISERepeatable)
    Property InsertPositon() As Integer
End Interface
