''' <summary>
''' Correction step over a record pair, the timeline and the record list; ByRef lets it replace any
''' of these arguments.
''' </summary>
Public Delegate Sub CorrectionMethod(ByRef RecordStart As TS_Record, ByRef RecordEnd As TS_Record, ByRef TimeLine As TS_TimeLine, ByRef Records As List(Of TS_Record))
