''' <summary>
''' Numbers of the arithmetic operations: Nothing and empty text count as 0, any other text is
''' read in the current culture.
''' </summary>
Friend Module SE_OperatorNumbers
    Friend Function TryGetNumber(Value As Object, ByRef Number As Decimal) As Boolean
        Number = 0
        If Value Is Nothing OrElse Value.ToString = "" Then Return True
        Return Decimal.TryParse(Value.ToString, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, Number)
    End Function
End Module

Public Class OP_Plus
    Inherits Operation
    ''' <summary>
    ''' Two numbers give their sum, for example "8" + "2.5" gives 10.5. When either operand is not
    ''' a number the two texts are joined.
    ''' </summary>
    Public Overrides Function Execute() As Object
        Dim N1, N2 As Decimal
        If TryGetNumber(Obj1, N1) And TryGetNumber(Obj2, N2) Then
            Return N1 + N2
        End If
        Return If(Obj1 Is Nothing, "", Obj1.ToString) & If(Obj2 Is Nothing, "", Obj2.ToString)
    End Function

    Public Sub New()
        IsCompare = False
        OperationName = "+"
    End Sub
End Class

Public Class OP_Minus
    Inherits Operation
    ''' <summary>
    ''' Obj1 minus Obj2. An operand that is not a number counts as 0.
    ''' </summary>
    Public Overrides Function Execute() As Object
        Dim N1, N2 As Decimal
        TryGetNumber(Obj1, N1)
        TryGetNumber(Obj2, N2)
        Return N1 - N2
    End Function

    Public Sub New()
        IsCompare = False
        OperationName = "-"
    End Sub
End Class

Public Class OP_Assign
    Inherits Operation
    ''' <summary>
    ''' The result is the right operand, which replaces the value the chain had so far.
    ''' </summary>
    Public Overrides Function Execute() As Object
        Return Obj2
    End Function

    Public Sub New()
        IsCompare = False
        OperationName = "="
    End Sub
End Class
