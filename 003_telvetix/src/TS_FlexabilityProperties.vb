Imports System.Security.Principal
Imports Devart.Data.MySql

Public Class TS_FlexabilityProperties

    Public Property AbsenceValue As Integer = 0
    Public Property MaxFlexibility As Integer = 0

    ''' <summary>
    ''' Both values default to zero; MaxFlexibility is added to the day's worked totals.
    ''' </summary>
    Public Sub New(Optional Value As Integer = 0, Optional MaxFlexibility As Integer = 0)
        Me.AbsenceValue = Value 'valore da versare all'assenza, quando essa non è prevista in calendario
        Me.MaxFlexibility = MaxFlexibility 'valore della flessibilità a disposizione
    End Sub

End Class
