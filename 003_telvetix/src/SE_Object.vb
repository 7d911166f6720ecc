Imports Newtonsoft.Json

''' <summary>
''' One field of an export template: Execute turns the data of its loop into text, and Rules
''' format that text. Execute, Parent and SemParent are not written to JSON; after loading,
''' SmartExportMethods.RegenerateSmartExport links them again (Execute by DelegateId).
''' </summary>
Public Class SE_Object
    Implements ISERepeatable

    Public Property Name As String = "" Implements ISERepeatable.Name
    ''' <summary>
    ''' Loop kinds the field belongs to; kinds combine with Or, as for the loop counter.
    ''' </summary>
    Public Property LoopType As LoopType Implements ISERepeatable.LoopType
    <JsonIgnore>
    Public Property Parent As ISERepeatable Implements ISERepeatable.Parent
    Public Property AttachConditonal As SE_Conditional_Attach Implements ISERepeatable.AttachConditonal
    Public Property AttachSums As SE_Arithmatic_Attach Implements ISERepeatable.AttachSums

    <JsonIgnore>
    Public Property Execute As DelObjectExecute
    Public Property DataType As ExportDataTypes
    Public Property Flags As RuleFilterFlag
    Public Property DelegateId As SEObjectDelegate = SEObjectDelegate.undefined
    Public Property Rules As New List(Of SE_Rule)
    <JsonIgnore>
    Public Property SemParent As SmartExportManager
    ''' <summary>
    ''' True for the period totals, which read the user of the enclosing User loop.
    ''' </summary>
    Public Property UsesUser As Boolean = False
    ''' <summary>
    ''' A disabled field stays in the catalogue but is not offered in the tabs.
    ''' </summary>
    Public Property Enabled As Boolean = True
    Public Property LoopNumber As Integer
    ''' <summary>
    ''' Values the user edits on the field itself, for example the text of a fixed text.
    ''' </summary>
    Public ValueList As New List(Of TS_ControlBinding)

    Public Sub AddValue(ByVal Val As Object, ValType As Type, ByVal ControlTitle As String)
        ValueList.Add(New TS_ControlBinding(Val, ValType, ControlTitle))
    End Sub
    Public Sub AddValue(ByVal Val As Object, ValType As Type, ByVal ControlTitle As String, ByVal ControlSize As System.Drawing.Size)
        ValueList.Add(New TS_ControlBinding(Val, ValType, ControlTitle, ControlSize))
    End Sub

    ''' <summary>
    ''' Runs Execute on o. o is ByRef, so a counter or memo passed in gets the new value back.
    ''' </summary>
    Public Function CallExecute(ByRef o As Object, u As SmartExportUser, Optional SkipSum As Boolean = False) As String
        Return Execute.Invoke(o, u, Me, SkipSum)
    End Function

    Public ReadOnly Property NameView As String Implements ISERepeatable.NameView
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property TreeNodeView As TreeNode Implements ISERepeatable.TreeNodeView
        Get
            Return New TreeNode With {.Text = NameView, .Name = "OBJ", .Tag = Me}
        End Get
    End Property

    ''' <summary>
    ''' Deep copy: rules, values and attachments are copied, so editing the copy leaves this field
    ''' (and the catalogue rules it may share) unchanged. Execute, Parent and SemParent are shared.
    ''' </summary>
    Public Function Clone() As SE_Object
        Dim Copy As New SE_Object With {
            .Name = Name,
            .LoopType = LoopType,
            .Parent = Parent,
            .Execute = Execute,
            .DataType = DataType,
            .Flags = Flags,
            .DelegateId = DelegateId,
            .SemParent = SemParent,
            .UsesUser = UsesUser,
            .Enabled = Enabled,
            .LoopNumber = LoopNumber
        }
        Copy.Rules = New List(Of SE_Rule)
        If Rules IsNot Nothing Then
            For Each r In Rules
                Copy.Rules.Add(r.Clone)
            Next
        End If
        If ValueList IsNot Nothing Then
            For Each v In ValueList
                Copy.ValueList.Add(v.Clone)
            Next
        End If
        If AttachConditonal IsNot Nothing Then Copy.AttachConditonal = AttachConditonal.Clone
        If AttachSums IsNot Nothing Then Copy.AttachSums = AttachSums.Clone
        Return Copy
    End Function

    Private Function CloneItem() As ISERepeatable Implements ISERepeatable.Clone
        Return Clone()
    End Function
End Class
