''' <summary>
''' Chains Operation objects into a sequence that is evaluated from left to right, with each result
''' fed on as the next operation's left operand. AddOperation appends an operation with its operands
''' and writes the given connector onto the previous tail. Evaluate runs the chain once, and Clone
''' copies the operations under the same Parent.
''' </summary>
Public Class SE_Arithmatic_Attach
    Public Property Parent As ISERepeatable
    Public Property Operations As New List(Of Operation)
    Public Sub AddOperation(Op As Operation, LeftOperand As Object, RightOperand As Object, Optional NextOp As String = "")
        ' A Nothing left operand keeps whatever Obj1 the operation already holds.
        If Not IsNothing(LeftOperand) Then
            Op.Obj1 = LeftOperand
        End If
        Op.Obj2 = RightOperand
        If Operations.Count < 1 Then
            Operations.Add(Op)
        Else
            Operations(Operations.Count - 1).NextOperation = NextOp
            Operations.Add(Op)
        End If

    End Sub
    Public Sub RemoveOperation(Op As Operation)
        Operations.Remove(Op)
        If Operations.Count > 1 Then
            Operations(Operations.Count - 1).NextOperation = ""
        End If
    End Sub
    Public Function Evaluate() As Object
        Dim Evaluator As Object = Nothing
        For Each Op In Operations
            If Evaluator Is Nothing Then
                ' Only the first result is turned into text; later results pass on as Execute
                ' returned them.
                Evaluator = Op.Execute.ToString
            Else
                Op.Obj1 = Evaluator
                Evaluator = Op.Execute
            End If
        Next
        Return Evaluator
    End Function
    Public Function Clone() As SE_Arithmatic_Attach
        Dim Clone1 As New SE_Arithmatic_Attach
        Clone1.Parent = Parent
        For Each Item In Operations
            Clone1.Operations.Add(Item.Clone)
        Next
        Return Clone1
    End Function

End Class
