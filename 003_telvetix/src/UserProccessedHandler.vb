''' <summary>
''' Event handler signature in the standard sender and e form, carrying UserProccessedEventArgs.
''' </summary>
Public Delegate Sub UserProccessedHandler(ByVal sender As Object, ByVal e As UserProccessedEventArgs)
