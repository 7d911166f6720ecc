Imports Newtonsoft.Json

''' <summary>
''' A loop of an export template: it runs its items once per record that its filter yields
''' (users, days, records, calculated days, absences). DataType and LoopType are the same value.
''' Parent, LoopParent and SemParent are not written to JSON; after loading,
''' SmartExportMethods.RegenerateSmartExport links them again.
''' </summary>
Public Class SE_Loop
    Implements ISERepeatable, ISERepeatableContainer

    Public Property Name As String = "" Implements ISERepeatable.Name
    Public Property DataType As LoopType
    <JsonIgnore>
    Public Property LoopType As LoopType Implements ISERepeatable.LoopType
        Get
            Return DataType
        End Get
        Set(value As LoopType)
            DataType = value
        End Set
    End Property
    ''' <summary>
    ''' Container the loop sits in (a loop, a flow), Nothing at the top level.
    ''' </summary>
    <JsonIgnore>
    Public Property Parent As ISERepeatable Implements ISERepeatable.Parent
    ''' <summary>
    ''' Nearest enclosing loop, Nothing for a top-level loop.
    ''' </summary>
    <JsonIgnore>
    Public Property LoopParent As SE_Loop
    <JsonIgnore>
    Public Property SemParent As SmartExportManager
    Public Property AttachConditonal As SE_Conditional_Attach Implements ISERepeatable.AttachConditonal
    Public Property AttachSums As SE_Arithmatic_Attach Implements ISERepeatable.AttachSums

    Public Property SeoToLoop As New List(Of ISERepeatable) Implements ISERepeatableContainer.SeoToLoop
    ''' <summary>
    ''' Position at which AddNewItem inserts; outside the list (the default -1) it appends.
    ''' </summary>
    <JsonIgnore>
    Public Property InsertPositon As Integer = -1 Implements ISERepeatableContainer.InsertPositon

    ''' <summary>
    ''' Index of this loop's container in the export's SE_DataCollection.
    ''' </summary>
    Public Property LoopNumber As Integer
    ''' <summary>
    ''' Records of the current run; Nothing outside a run.
    ''' </summary>
    <JsonIgnore>
    Public Property RecordLoop As List(Of Object)
    ''' <summary>
    ''' Index of the current record in RecordLoop. A field, because the export uses it as the
    ''' variable of its For loop.
    ''' </summary>
    <JsonIgnore>
    Public Pointer As Integer
    Public Property MinimumNumberOfLoops As Integer = 0
    ''' <summary>
    ''' -1 means no limit.
    ''' </summary>
    Public Property MaxNumberOfLoops As Integer = -1
    Public Property Rules As New List(Of SE_Rule)
    <JsonIgnore>
    Public Property LoopParameters As New List(Of SE_LoopRuleBeforeParameter)

    Public Sub AddNewItem(Item As ISERepeatable) Implements ISERepeatableContainer.AddNewItem
        If InsertPositon >= 0 AndAlso InsertPositon <= SeoToLoop.Count Then
            SeoToLoop.Insert(InsertPositon, Item)
        Else
            SeoToLoop.Add(Item)
        End If
    End Sub

    Public Sub RemoveItem(Item As ISERepeatable) Implements ISERepeatableContainer.RemoveItem
        SeoToLoop.Remove(Item)
    End Sub

    ''' <summary>
    ''' Current records of the enclosing loops, outermost first. A loop outside a run adds
    ''' nothing.
    ''' </summary>
    Public Function GetOtherLoopPointers() As List(Of Object)
        Dim Pointers As New List(Of Object)
        Dim L As SE_Loop = LoopParent
        While L IsNot Nothing
            If L.RecordLoop IsNot Nothing AndAlso L.Pointer >= 0 AndAlso L.Pointer < L.RecordLoop.Count Then
                Pointers.Insert(0, L.RecordLoop.Item(L.Pointer))
            End If
            L = L.LoopParent
        End While
        Return Pointers
    End Function

    Public ReadOnly Property NameView As String Implements ISERepeatable.NameView
        Get
            If String.IsNullOrEmpty(Name) Then Return mdlComune.LoopTypeToString(DataType)
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' A new node on every read, with one child node per item; Tag holds the item.
    ''' </summary>
    Public ReadOnly Property TreeNodeView As TreeNode Implements ISERepeatable.TreeNodeView
        Get
            Dim Node As New TreeNode With {.Text = NameView, .Name = "LOOP", .Tag = Me}
            For Each Item In SeoToLoop
                Node.Nodes.Add(Item.TreeNodeView)
            Next
            Return Node
        End Get
    End Property

    ''' <summary>
    ''' Deep copy of the loop and its items. The copied items get the copy as Parent, and copied
    ''' inner loops get it as LoopParent. Parent, LoopParent and SemParent of the copy itself are
    ''' shared with this loop; run state (RecordLoop, Pointer) is not copied.
    ''' </summary>
    Public Function Clone() As SE_Loop
        Dim Copy As New SE_Loop With {
            .Name = Name,
            .DataType = DataType,
            .Parent = Parent,
            .LoopParent = LoopParent,
            .SemParent = SemParent,
            .LoopNumber = LoopNumber,
            .MinimumNumberOfLoops = MinimumNumberOfLoops,
            .MaxNumberOfLoops = MaxNumberOfLoops
        }
        For Each r In Rules
            Copy.Rules.Add(r.Clone)
        Next
        If AttachConditonal IsNot Nothing Then Copy.AttachConditonal = AttachConditonal.Clone
        If AttachSums IsNot Nothing Then Copy.AttachSums = AttachSums.Clone
        For Each Item In SeoToLoop
            Dim C As ISERepeatable = Item.Clone
            C.Parent = Copy
            If TypeOf C Is SE_Loop Then CType(C, SE_Loop).LoopParent = Copy
            Copy.SeoToLoop.Add(C)
        Next
        Return Copy
    End Function

    Private Function CloneItem() As ISERepeatable Implements ISERepeatable.Clone
        Return Clone()
    End Function
End Class
