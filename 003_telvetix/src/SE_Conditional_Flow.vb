' Models an if/else block inside a tree of repeatable steps. Its children live in two branch
' lists, and the AddTo flag chooses which branch receives added items, is returned by SeoToLoop
' and loses removed items. A chain of Operation objects picks the branch through Evaluate: each
' step that does not compare passes its result on to the next step, and the first comparison gives
' the answer. TreeNodeView draws the block for a TreeView, and Clone copies it together with its
' children.
Imports System.Windows.Forms
Imports ToolKit

Public Class SE_Conditional_Flow : Implements ISERepeatable, ISERepeatableContainer, ISEConditional

    Public Property Name As String = "SE" Implements ISERepeatable.Name

    Public Property LoopType As LoopType Implements ISERepeatable.LoopType

    Public Property Parent As ISERepeatable Implements ISERepeatable.Parent

    Public Property InsertPositon As Integer Implements ISERepeatableContainer.InsertPositon

#Region "Childs"

    Public Property TrueNodes As New List(Of ISERepeatable)

    Public Property FalseNodes As New List(Of ISERepeatable)

#End Region

#Region "Condtionals"
    ''' <summary>
    ''' Evaluate does not read Rules. As a BindingList, it tells data-bound controls when items are
    ''' added or removed.
    ''' </summary>
    Public Property Rules As New System.ComponentModel.BindingList(Of SE_Rule)
    Public Property Operations As New List(Of Operation) Implements ISEConditional.Operations

#End Region

#Region "Add new childs"
    Public Sub AddNewItem(Item As ISERepeatable) Implements ISERepeatableContainer.AddNewItem
        ' An item goes to the True branch when AddTo is set and to the False branch otherwise, so
        ' callers set AddTo before adding.
        If AddTo Then
            TrueNodes.Add(Item)
        ElseIf AddTo = False Then
            Me.FalseNodes.Add(Item)
        End If
    End Sub
#End Region

    Public Sub RemoveItem(Item As ISERepeatable) Implements ISERepeatableContainer.RemoveItem
        ' The item is removed only from the branch that AddTo currently selects, so an item in the
        ' other branch stays where it is.
        SeoToLoop.Remove(Item)
    End Sub

    ''' <summary>
    ''' Branch selector shared by AddNewItem, RemoveItem and SeoToLoop; True selects TrueNodes.
    ''' </summary>
    Public Property AddTo As Boolean

    Property SeoToLoop As List(Of ISERepeatable) Implements ISERepeatableContainer.SeoToLoop
        Get
            If AddTo = True Then
                Return TrueNodes
            Else
                Return Me.FalseNodes
            End If

        End Get
        Set(value As List(Of ISERepeatable))
            If AddTo Then
                ' The list reference itself is replaced, so the branch then shares the caller's
                ' list instead of a copy of it.
                TrueNodes = value
            Else
                FalseNodes = value
            End If


        End Set
    End Property

    Public Property AttachConditonal As SE_Conditional_Attach Implements ISERepeatable.AttachConditonal
        Get
            Return Nothing
        End Get
        Set(value As SE_Conditional_Attach)
        End Set
    End Property

    Public Property AttachSums As SE_Arithmatic_Attach Implements ISERepeatable.AttachSums

#Region "OPeration"
    Public Sub AddOperation(Op As Operation, LeftOperand As Object, RightOperand As Object, Optional NextOp As String = "") Implements ISEConditional.AddOperation
        ' A Nothing left operand keeps the Obj1 the operation already holds, so a chained step can
        ' take its left value from the previous operation during Evaluate.
        If IsNothing(LeftOperand) = False Then
            Op.Obj1 = LeftOperand
        End If
        Op.Obj2 = RightOperand
        Operations.Add(Op)
    End Sub
    Public Sub RemoveOperation(Op As Operation) Implements ISEConditional.RemoveOperation
        Operations.Remove(Op)
    End Sub

#End Region

#Region "Evaluate"
    Public Function Evaluate() As Boolean Implements ISEConditional.Evaluate
        ' Operations run in list order; e.g. with [add, add, compare], the first add's result
        ' becomes the second add's Obj1, that result becomes the compare's Obj1, and the compare's
        ' result, converted to Boolean, is returned.
        For Each item In Operations
            If item.IsCompare Then
                Return item.Execute().ToString.ToBool
            Else
                Dim nextIndex = Operations.IndexOf(item) + 1
                If nextIndex < Operations.Count Then
                    ' This overwrites the next operation's left operand, so every run of Evaluate
                    ' changes the stored operations.
                    Operations(nextIndex).Obj1 = item.Execute
                End If
            End If


        Next
        ' Reached when no operation is a comparison, which includes an empty list.
        Return False
    End Function
#End Region

    Public ReadOnly Property NameView As String Implements ISERepeatable.NameView
        Get
            Throw New NotImplementedException
        End Get
    End Property
    ''' <summary>
    ''' A new node tree is built on every call: a root tagged with this instance, with True and
    ''' False child nodes tagged with their Boolean branch value, each holding its children's own
    ''' views recursively.
    ''' </summary>
    ReadOnly Property TreeNodeView As TreeNode Implements ISERepeatable.TreeNodeView
        Get
            Dim MainNode = New TreeNode
            MainNode.Text = "SE"
            MainNode.Name = "IF"
            MainNode.Tag = Me
            Dim TrueNodeV = New TreeNode
            Dim FalseNodeV = New TreeNode
            TrueNodeV.Text = "Vero"
            TrueNodeV.Name = "TrueNode"
            TrueNodeV.Tag = True
            FalseNodeV.Text = "falso"
            FalseNodeV.Name = "FalseNode"
            FalseNodeV.Tag = False
            For Each item In Me.TrueNodes
                TrueNodeV.Nodes.Add(item.TreeNodeView)
            Next
            For Each item In Me.FalseNodes
                FalseNodeV.Nodes.Add(item.TreeNodeView)
            Next
            MainNode.Nodes.Add(TrueNodeV)
            MainNode.Nodes.Add(FalseNodeV)
            Return MainNode
        End Get
    End Property
    ''' <summary>
    ''' Deep copy: both branches, rules and operations are copied, and the copied children get
    ''' the copy as their Parent. Parent is shared with this instance.
    ''' </summary>
    Public Function Clone() As ISERepeatable Implements ISERepeatable.Clone
        Dim Copy As New SE_Conditional_Flow With {.Name = Name, .LoopType = LoopType, .Parent = Parent,
            .InsertPositon = InsertPositon, .AddTo = AddTo}
        For Each item In TrueNodes
            Dim c As ISERepeatable = item.Clone
            c.Parent = Copy
            Copy.TrueNodes.Add(c)
        Next
        For Each item In FalseNodes
            Dim c As ISERepeatable = item.Clone
            c.Parent = Copy
            Copy.FalseNodes.Add(c)
        Next
        For Each r In Rules
            Copy.Rules.Add(r.Clone)
        Next
        For Each op In Operations
            Copy.Operations.Add(op.Clone)
        Next
        ' AttachSums is cloned only when present; otherwise the copy's AttachSums stays Nothing.
        If AttachSums IsNot Nothing Then Copy.AttachSums = AttachSums.Clone
        Return Copy
    End Function
End Class
