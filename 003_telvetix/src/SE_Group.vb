Imports Newtonsoft.Json

''' <summary>
''' Fields written one after the other whose joined text the group's Rules then format as one
''' value (for example padded to a fixed length).
''' </summary>
Public Class SE_Group
    Implements ISERepeatable

    Public Property Name As String = "" Implements ISERepeatable.Name
    <JsonIgnore>
    Public Property Parent As ISERepeatable Implements ISERepeatable.Parent
    Public Property LoopType As LoopType Implements ISERepeatable.LoopType
    Public Property AttachConditonal As SE_Conditional_Attach Implements ISERepeatable.AttachConditonal
    Public Property AttachSums As SE_Arithmatic_Attach Implements ISERepeatable.AttachSums
    Public Property GroupedObjects As New List(Of SE_Object)
    Public Property Rules As New List(Of SE_Rule)

    Public ReadOnly Property NameView As String Implements ISERepeatable.NameView
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' A new node on every read, with one child node per grouped field; Tag holds the item.
    ''' </summary>
    Public ReadOnly Property TreeNodeView As TreeNode Implements ISERepeatable.TreeNodeView
        Get
            Dim Node As New TreeNode With {.Text = NameView, .Name = "GROUP", .Tag = Me}
            For Each Obj In GroupedObjects
                Node.Nodes.Add(Obj.TreeNodeView)
            Next
            Return Node
        End Get
    End Property

    ''' <summary>
    ''' Deep copy: fields, rules and attachments are copied, and the copied fields get the copy as
    ''' Parent. Parent is shared with this group.
    ''' </summary>
    Public Function Clone() As SE_Group
        Dim Copy As New SE_Group With {.Name = Name, .Parent = Parent, .LoopType = LoopType}
        For Each Obj In GroupedObjects
            Dim C As SE_Object = Obj.Clone
            C.Parent = Copy
            Copy.GroupedObjects.Add(C)
        Next
        For Each r In Rules
            Copy.Rules.Add(r.Clone)
        Next
        If AttachConditonal IsNot Nothing Then Copy.AttachConditonal = AttachConditonal.Clone
        If AttachSums IsNot Nothing Then Copy.AttachSums = AttachSums.Clone
        Return Copy
    End Function

    Private Function CloneItem() As ISERepeatable Implements ISERepeatable.Clone
        Return Clone()
    End Function
End Class
