''' <summary>
''' Pairs one entrance record with one exit record to represent a single span of presence. It
''' formats either record's time as HH:mm text and tests whether a time falls inside the span. By
''' default every member reads the corrected times held in each record's Corrections. Only
''' WriteRecordTime can show the raw logTime instead. The parameterless constructor leaves both
''' records Nothing, so they must be assigned before any member is read.
''' </summary>
Public Class TS_Presence
    Public EntranceRecord As TS_Record
    Public ExitRecord As TS_Record
    ''' <summary>
    ''' Picks the corrected time unless ShowRealRecordTime is True. An exit is wrapped in
    ''' parentheses when ExitInNextDay holds, so an entrance at 22:00 with an exit at 06:00 the
    ''' following day writes "(06:00)". A Direction other than ent or usc falls through and returns
    ''' an empty string.
    ''' </summary>
    Public Function WriteRecordTime(ByVal Direction As ts_directions, Optional ByVal ShowRealRecordTime As Boolean = False) As String
        If Direction = ts_directions.ent Then
            If ShowRealRecordTime = True Then
                Return EntranceRecord.logTime.ToString("HH:mm")
            Else
                Return EntranceRecord.Corrections.logTime.ToString("HH:mm")
            End If
        ElseIf Direction = ts_directions.usc Then
            If ExitInNextDay Then

                If ShowRealRecordTime = True Then
                    Return "(" & ExitRecord.logTime.ToString("HH:mm") & ")"
                Else
                    Return "(" & ExitRecord.Corrections.logTime.ToString("HH:mm") & ")"
                End If
            Else
                If ShowRealRecordTime = True Then
                    Return ExitRecord.logTime.ToString("HH:mm")
                Else
                    Return ExitRecord.Corrections.logTime.ToString("HH:mm")
                End If
            End If

        End If
        Return ""
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Although the parameters are ByRef, the constructor only stores the two references and never
    ''' reassigns the caller's variables.
    ''' </summary>
    Public Sub New(ByRef Ent As TS_Record, ByRef Usc As TS_Record)
        EntranceRecord = Ent
        ExitRecord = Usc
    End Sub
    ''' <summary>
    ''' Both bounds are exclusive, so a time exactly equal to the corrected entrance or exit returns
    ''' False.
    ''' </summary>
    Public Function TimeWithinPresence(ByVal TimeToCheck As DateTime) As Boolean
        Return TimeToCheck > EntranceRecord.Corrections.logTime And TimeToCheck < ExitRecord.Corrections.logTime
    End Function
    Public ReadOnly Property Day As Date
        Get
            Return EntranceRecord.Day
        End Get
    End Property
    ''' <summary>
    ''' Compares only the calendar dates of the corrected times, never the raw ones. The property
    ''' has no declared type, so it returns Object.
    ''' </summary>
    Public ReadOnly Property ExitInNextDay
        Get
            Return Me.EntranceRecord.Corrections.logTime.Date <> Me.ExitRecord.Corrections.logTime.Date
        End Get
    End Property
    Public StartsDuringDay As Boolean
End Class
