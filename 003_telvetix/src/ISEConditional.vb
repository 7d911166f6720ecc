''' <summary>
''' Condition built from a list of operations, each with two operands and an optional next-operator
''' link; Evaluate reduces it to a Boolean.
''' </summary>
Public Interface ISEConditional
    Property Operations() As List(Of Operation)
    Sub AddOperation(ByVal Op As Operation, ByVal LeftOperand As Object, ByVal RightOperand As Object, Optional ByVal NextOp As String = "")
    Sub RemoveOperation(ByVal Op As Operation)
    Function Evaluate() As Boolean
End Interface
