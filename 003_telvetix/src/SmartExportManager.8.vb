Partial Public Class SmartExportManager

    Public Delegate Sub CounterChangedEventHandler(sender As Object, e As CounterChangedEventArgs)
    Public Delegate Sub ExportFinishedEventHandler(sender As Object, e As SEFinishedEventArgs)
    Public Delegate Sub ExportChangedEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Builds the catalogue (rules, fields, loop table, filter table) of a template loaded from
    ''' JSON, where the constructor skipped it. The loaded tree and file settings are kept.
    ''' </summary>
    Friend Sub RebuildCatalogue()
        Dim Tree As List(Of ISERepeatable) = ObjectExport_List.ToList
        Dim FileSettings As SE_File = ExportFileSettings
        Rule_List = New List(Of SE_Rule)
        InternalObject_List = New List(Of SE_Object)
        Init_SmartExportMethods()
        For Each Item In Tree
            ObjectExport_List.Add(Item)
        Next
        If FileSettings IsNot Nothing Then ExportFileSettings = FileSettings
        ' The period is not saved with the template: until one is assigned, the loaded template
        ' gets the current month, as a new one does.
        If DateStart = Date.MinValue AndAlso DateEnd = Date.MinValue Then
            DateStart = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
            DateEnd = DateStart.AddMonths(1).AddDays(-1)
        End If
    End Sub

End Class
