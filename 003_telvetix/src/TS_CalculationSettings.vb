''' <summary>
''' Calculation settings of a user (ITS_Rules.CalculationOptions): the VB users' own type in
''' place of the C# CTS_CalculationSettings they inherit. It carries nothing of its own yet; the
''' engine takes its options from TS_CalcOptions.
''' </summary>
Public Class TS_CalculationSettings
    Inherits CModule.Classes.CTS_CalculationSettings
End Class
