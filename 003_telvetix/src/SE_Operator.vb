''' <summary>
''' Defines operations on up to three operands; each subclass's Execute reads Obj1, Obj2 and Obj3
''' and returns its result as Object. The _Original fields keep the operands as they were first
''' given, and Name uses them to build a readable label. Obj1 to Obj3 hold working values that a
''' caller such as SE_Arithmatic_Attach may overwrite before calling Execute. The comparison
''' operators first try to read their operands as integers and fall back to text when parsing fails.
''' </summary>
Public MustInherit Class Operation
    Public IsCompare As Boolean
    Public Obj_Original As Object
    Public Obj2_Original As Object
    Public Obj1 As Object
    Public Obj2 As Object
    ''' <summary>
    ''' The ItemID fields start at -1 and are copied as they are by Clone.
    ''' </summary>
    Public Obj1_ItemID As Integer = -1
    Public Obj2_ItemID As Integer = -1
    Public Obj3_Original As Object
    Public Obj3 As Object
    Public Obj3_ItemID As Integer = -1
    Public NextOperation As String = ""
    ''' <summary>
    ''' Defaults to 2; OP_Mod sets it to 3, which makes Name append the Obj3_Original part.
    ''' </summary>
    Public OperatorCount As Integer = 2
    Public OperationName As String
    Public MustOverride Function Execute() As Object
    ''' <summary>
    ''' Builds a label such as "[Total] == [5]" from an SE_Object named Total and the string "5". An
    ''' Obj2_Original that is neither an SE_Object nor a String adds nothing, and an OperatorCount
    ''' of 3 appends "= [value]".
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Dim N1 As String = ""
            Dim N2 As String = ""
            Dim N3 As String = ""
            If TypeOf Obj_Original Is SE_Object Then
                N1 = String.Format("[{0}]", DirectCast(Obj_Original, SE_Object).Name)
            End If
            If TypeOf Obj2_Original Is SE_Object Then
                N2 = String.Format("[{0}]", DirectCast(Obj2_Original, SE_Object).Name)
            ElseIf TypeOf Obj2_Original Is String Then
                N2 = String.Format("[{0}]", Obj2_Original.ToString)
            End If
            If OperatorCount = 3 Then
                N3 = "= " & String.Format("[{0}]", Obj3_Original.ToString)
            End If
            Return String.Format("{0}{1}{2}{3}", If(N1.Length >= 1, N1 & " ", ""), OperationName, If(N2.Length >= 1, " " & N2, ""), If(N3.Length >= 1, " " & N3, ""))
        End Get
    End Property
    ''' <summary>
    ''' Creates a new instance of the same concrete type, whose constructor supplies OperationName
    ''' and OperatorCount. It then copies IsCompare, every operand, every ItemID and the connector.
    ''' </summary>
    Public Function Clone() As Operation
        Dim Op As Operation = Nothing
        Dim T = Me.GetType()
        If T = GetType(OP_Equals) Then
            Op = New OP_Equals
        ElseIf T = GetType(OP_GreaterThan) Then
            Op = New OP_GreaterThan
        ElseIf T = GetType(OP_LessThan) Then
            Op = New OP_LessThan
        ElseIf T = GetType(OP_NotEquals) Then
            Op = New OP_NotEquals
        ElseIf T = GetType(OP_Mod) Then
            Op = New OP_Mod
        ElseIf T = GetType(OP_Plus) Then
            Op = New OP_Plus
        ElseIf T = GetType(OP_Minus) Then
            Op = New OP_Minus
        ElseIf T = GetType(OP_Assign) Then
            Op = New OP_Assign
        End If
        Op.IsCompare = IsCompare
        Op.Obj_Original = Obj_Original
        Op.Obj2_Original = Obj2_Original
        Op.Obj3_Original = Obj3_Original
        Op.Obj1 = Obj1
        Op.Obj2 = Obj2
        Op.Obj3 = Obj3
        Op.Obj1_ItemID = Obj1_ItemID
        Op.Obj2_ItemID = Obj2_ItemID
        Op.Obj3_ItemID = Obj3_ItemID
        Op.NextOperation = NextOperation
        Return Op
    End Function
End Class
Public Class OP_Mod
    Inherits Operation
    Public Overrides Function Execute() As Object
        Dim Value As Object
        Dim bo1 As Integer = -1
        Dim bo2 As Integer = -1
        Dim bo3 As Integer = -1
        Dim b As Boolean = False
        ' VB's And evaluates all three TryParse calls, so every operand is parsed; if any one
        ' fails, the result is False.
        If Integer.TryParse(Obj1.ToString, bo1) And Integer.TryParse(Obj2.ToString, bo2) And Integer.TryParse(Obj3.ToString, bo3) Then
            b = True
        End If
        If b Then
            ' Integer Mod by zero would throw, so this case compares the dividend directly with
            ' Obj3: operands 4, 0, 4 give True.
            If bo2 = 0 Then
                Value = bo1 = bo3
            Else
                ' Example: operands 7, 3, 1 give 7 Mod 3 = 1, so the result is True.
                Value = bo1 Mod bo2 = bo3
            End If
        Else
            Value = False
        End If
        Return Value
    End Function

    Public Sub New()
        IsCompare = True
        OperationName = "<Resto>"
        OperatorCount = 3
    End Sub
End Class
Public Class OP_Equals
    Inherits Operation
    Public Overrides Function Execute() As Object
        Dim Value As Object
        Dim bo1 As Integer = -1
        Dim bo2 As Integer = -1
        Dim b As Boolean = False
        ' When both operands parse, "007" and "7" compare equal as numbers; "7" and "x" fall back
        ' to a text comparison.
        If Integer.TryParse(Obj1.ToString, bo1) And Integer.TryParse(Obj2.ToString, bo2) Then
            b = True
        End If
        If b Then
            Value = bo1 = bo2
        Else
            Value = Obj1.ToString = Obj2.ToString
        End If
        Return Value
    End Function

    Public Sub New()
        IsCompare = True
        OperationName = "=="
    End Sub

End Class
Public Class OP_NotEquals
    Inherits Operation
    Public Overrides Function Execute() As Object
        Dim Value As Object
        Dim bo1 As Integer = -1
        Dim bo2 As Integer = -1
        Dim b As Boolean = False
        ' Mirrors OP_Equals, giving numeric inequality when both operands parse and text
        ' inequality otherwise.
        If Integer.TryParse(Obj1.ToString, bo1) And Integer.TryParse(Obj2.ToString, bo2) Then
            b = True
        End If
        If b Then
            Value = bo1 <> bo2
        Else
            Value = Obj1.ToString <> Obj2.ToString
        End If
        Return Value
    End Function
    Public Sub New()
        IsCompare = True
        OperationName = "!="
    End Sub

End Class
Public Class OP_LessThan
    Inherits Operation
    Public Overrides Function Execute() As Object
        Dim Value As Object
        Dim bo1 As Integer = -1
        Dim bo2 As Integer = -1
        Dim b As Boolean = False
        ' If either operand is not an integer, the text length of Obj1 is compared instead. It is
        ' checked against Obj2 as a number when Obj2 parses, so "abcd" < 5 is True; otherwise it
        ' is checked against the length of Obj2.
        If Integer.TryParse(Obj1.ToString, bo1) And Integer.TryParse(Obj2.ToString, bo2) Then
            b = True
        End If
        If b Then
            Value = bo1 < bo2
        Else
            If Integer.TryParse(Obj2.ToString, bo2) Then
                Value = Obj1.ToString.Length < bo2
            Else
                Value = Obj1.ToString.Length < Obj2.ToString.Length
            End If

        End If
        Return Value
    End Function

    Public Sub New()
        IsCompare = True
        OperationName = "<"
    End Sub
End Class
Public Class OP_GreaterThan
    Inherits Operation
    Public Overrides Function Execute() As Object
        Dim Value As Object
        Dim bo1 As Integer = -1
        Dim bo2 As Integer = -1
        Dim b As Boolean = False
        If Integer.TryParse(Obj1.ToString, bo1) And Integer.TryParse(Obj2.ToString, bo2) Then
            b = True
        End If
        If b Then
            Value = bo1 > bo2
        Else
            ' As in OP_LessThan, "abcdef" > 5 is True, because its length of 6 is compared with 5.
            If Integer.TryParse(Obj2.ToString, bo2) Then
                Value = Obj1.ToString.Length > bo2
            Else
                Value = Obj1.ToString.Length > Obj2.ToString.Length
            End If
        End If
        Return Value
    End Function

    Public Sub New()
        IsCompare = True
        OperationName = ">"
    End Sub

End Class
