' Holds two helpers for rules: one converts a raw value to a declared expected type, and one keeps
' an ordered chain of operations joined by "|" or "&" and reduces it to a single Boolean. In the
' chain, each operation's NextOperation is the connector to the operation after it, so adding and
' removing keep the last entry's connector empty. Evaluate writes each result as true or false
' text and lets a DataTable compute the joined expression.
Imports ToolKit

Public Class SE_LoopRuleBeforeParameter
    Public ExpectedType As Type
    Public RetrivedValue As Object

    Public Sub RetriveValue(ByVal RetrivedValue As Object)
        ' An expected type other than Integer, Boolean or String leaves the stored value
        ' unchanged, and a Nothing argument fails at ToString.
        If Me.ExpectedType Is GetType(Integer) Then
            Dim number As Integer = 0
            ' A failed parse such as "abc" keeps number at 0, and that 0 is stored.
            Integer.TryParse(RetrivedValue.ToString, number)
            Me.RetrivedValue = number

        ElseIf Me.ExpectedType Is GetType(Boolean) Then
            Dim boolvalue As Boolean = False
            Boolean.TryParse(RetrivedValue.ToString, boolvalue)
            Me.RetrivedValue = boolvalue
        ElseIf Me.ExpectedType Is GetType(String) Then
            Me.RetrivedValue = RetrivedValue.ToString
        End If
    End Sub

End Class

Public Class SE_Conditional_Attach
    Implements ISEConditional
    Private _Parent As ISERepeatable
    Private _Operations As List(Of Operation)
    Public Property Parent As ISERepeatable
        Get
            Return Me._Parent
        End Get
        Set(value As ISERepeatable)
            Me._Parent = value
        End Set
    End Property

    ''' <summary>
    ''' returns a list of operations for this Conditional
    ''' </summary>
    ''' <value>list of operations</value>
    ''' <returns>list of operations</returns>
    Public Property Operations As List(Of Operation) Implements ISEConditional.Operations
        Get
            Return Me._Operations
        End Get
        Set(value As List(Of Operation))
            Me._Operations = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing left operand keeps Op's existing Obj1. NextOp goes on the previous last operation,
    ''' not on Op, so it is ignored for the first one.
    ''' </summary>
    Public Sub AddOperation(ByVal Op As Operation, ByVal LeftOperand As Object, ByVal RightOperand As Object, Optional NextOp As String = "") Implements ISEConditional.AddOperation
        If Not IsNothing(LeftOperand) Then
            Op.Obj1 = LeftOperand
        End If
        Op.Obj2 = RightOperand

        If Operations.Count < 1 Then
            Operations.Add(Op)
            Return
        End If
        ' For example, adding B with "&" after A sets A's connector to "&", giving "A AND B".
        Me.Operations(Operations.Count - 1).NextOperation = NextOp
        Me.Operations.Add(Op)
    End Sub

    Public Sub RemoveOperation(ByVal Op As Operation) Implements ISEConditional.RemoveOperation
        Operations.Remove(Op)
        If Operations.Count > 0 Then
            'makes sure the last operation doesn't have a nextcondition
            Me.Operations(Operations.Count - 1).NextOperation = ""
        End If
    End Sub

    Public Function Evaluate() As Boolean Implements ISEConditional.Evaluate
        Dim query As New System.Text.StringBuilder
        Dim dt As New DataTable
        For Each o As Operation In Operations
            ' For example, results true then false joined by "|" build "true OR false", which
            ' Compute returns as True.
            query.Append(If(extensions.ToBool(o.Execute.ToString), "true", "false"))
            If o.NextOperation = "|" Then
                query.Append(" OR ")
            ElseIf o.NextOperation = "&" Then
                query.Append(" AND ")
            End If

        Next

        Return DirectCast(dt.Compute(query.ToString, ""), Boolean)

    End Function


    Public Function Clone() As SE_Conditional_Attach
        Dim copy As New SE_Conditional_Attach
        ' The parent is shared, but each operation is cloned.
        copy.Parent = Parent ' get the same parent

        For Each op As Operation In Me.Operations
            copy.Operations.Add(op.Clone)
        Next

        Return copy

    End Function

    Public Sub New()
        ' The list must exist before AddOperation or Clone reads Count or calls Add.
        Operations = New List(Of Operation)
    End Sub


End Class
