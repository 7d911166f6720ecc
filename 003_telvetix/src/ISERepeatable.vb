''' <summary>
''' Node in a repeatable tree: named, shown as a TreeNode, with attached conditions and sums, a
''' parent link, a loop type and a Clone method.
''' </summary>
Public Interface ISERepeatable
    Property Name() As String
    ReadOnly Property NameView() As String
    ReadOnly Property TreeNodeView() As TreeNode
    Property AttachConditonal() As SE_Conditional_Attach
    Property AttachSums() As SE_Arithmatic_Attach
    Property Parent() As ISERepeatable
    Property LoopType() As LoopType
    Function Clone() As ISERepeatable

End Interface
