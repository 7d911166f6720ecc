' Holds a work code loaded from a database row, the functions attached to it with the hook flags
' they cover, and the parameter objects those functions carry. TS_WorkCode fills its backing
' fields from a DataRow without raising events. Its public setters raise PropertyChanged and set
' IsModified, and attached functions forward their own change events to do the same. AddFunction
' and RemoveFunction keep Hooks holding each flag value set on at least one listed function.
' TS_WorkCode_Parameter ties a control binding to a parent function and an ID, and its nested
' collection numbers parameters as they are added and reports any change as one event.
Imports telvetix.TS_WorkCode_Function
Imports System.ComponentModel

Public Class TS_WorkCode
    Implements IWorkCode
    Implements INotifyPropertyChanged
    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged, IWorkCode.PropertyChanged

    Public Property Record As TS_Record Implements IWorkCode.Record
    ''' <summary>
    ''' Holds -1 for a work code not stored in the database; ExistsInDB tests exactly that value,
    ''' and both constructors and a failed RefreshFromDR set it.
    ''' </summary>
    Public dbId As Integer
    Public ReadOnly Property ExistsInDB As Boolean Implements IWorkCode.ExistsInDB
        Get
            Return Not (dbId = -1)
        End Get
    End Property
    ''' <summary>
    ''' Set by every public setter and by adding, removing or changing a function; loading from a
    ''' row and cloning reset it to False through the backing field.
    ''' </summary>
    Public Property IsModified As Boolean Implements IWorkCode.IsModified
    Public Property Number As String Implements IWorkCode.Number
        Get
            Return _Number
        End Get
        Set(value As String)
            _Number = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Number"))
            IsModified = True
        End Set
    End Property

    Private _Number As String
    ''' <summary>
    ''' Neither read from the row nor copied by Clone, so a copy always starts at True.
    ''' </summary>
    Public Property AuthorizedUse As Boolean = True Implements IWorkCode.AuthorizedUse
    Public ReadOnly Property OutputTitle As String Implements IWorkCode.OutputTitle
        Get
            Dim Fpart As String
            ' With Number "12" and an empty or null Title the result is "[12]"; otherwise Title is
            ' returned alone.
            If String.IsNullOrEmpty(Title) Then Fpart = String.Format("[{0}]", Number) Else Fpart = Title
            Return Fpart
        End Get
    End Property

    ''' <summary>
    ''' With a record logged at 09:05, Title "Break" and Number "7" this gives "09:05 Break [7]",
    ''' and without a Title "09:05 [7]"; with no Record the time and its trailing space are left
    ''' out, giving "Break [7]".
    ''' </summary>
    Public ReadOnly Property OutputFullTitle As String Implements IWorkCode.OutputFullTitle
        Get
            Dim Stamp As String = ""
            Dim FinalTitle As String
            If (Record IsNot Nothing) Then
                Stamp = String.Format("{0} ", Record.logTime.ToString("HH:mm"))
            End If

            If String.IsNullOrEmpty(Title) Then
                FinalTitle = String.Format("{0}[{1}]", Stamp, Number)
            Else
                FinalTitle = String.Format("{0}{1} [{2}]", Stamp, Title, Number)
            End If
            Return FinalTitle
        End Get
    End Property

    Public Property Desc As String Implements IWorkCode.Desc
        Get
            Return _Desc
        End Get
        Set(value As String)
            _Desc = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Desc"))
            IsModified = True
        End Set
    End Property
    Private _Desc As String


    ''' <summary>
    ''' Like AuthorizedUse, not set by the row or by Clone, so a copy starts at False.
    ''' </summary>
    Public Property HasExecuted As Boolean = False Implements IWorkCode.HasExecuted

    Private _Hooks As List(Of WorkCodeHooks) = New List(Of WorkCodeHooks)
    Public ReadOnly Property Hooks As List(Of WorkCodeHooks) Implements IWorkCode.Hooks
        Get
            Return _Hooks
        End Get
    End Property

    Public Property ValidForService As Boolean Implements IWorkCode.ValidForService
        Get
            Return _ValidForService
        End Get
        Set(value As Boolean)
            _ValidForService = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidForService"))
            IsModified = True
        End Set
    End Property
    Private _ValidForService As Boolean

    Public Property ValidForPresence As Boolean Implements IWorkCode.ValidForPresence
        Get
            Return _ValidForPresence
        End Get
        Set(value As Boolean)
            _ValidForPresence = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidForPresence"))
            IsModified = True
        End Set
    End Property
    Private _ValidForPresence As Boolean

    Public Property WriteMessages As Boolean Implements IWorkCode.WriteMessages
        Get
            Return _WriteMessages
        End Get
        Set(value As Boolean)
            _WriteMessages = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WriteMessages"))
            IsModified = True
        End Set
    End Property
    Private _WriteMessages As Boolean

    Public Property Title As String Implements IWorkCode.Title
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Title"))
            IsModified = True
        End Set
    End Property
    Private _Title As String

    Public NotDeletable As Boolean

    ''' <summary>
    ''' Created anew by both constructors and by RefreshFromDR, so it is never Nothing once an
    ''' instance exists.
    ''' </summary>
    Private _Functions As List(Of IWorkCode_Function)
    Public ReadOnly Property Functions As List(Of IWorkCode_Function) Implements IWorkCode.Functions
        Get
            Return _Functions
        End Get
    End Property

    Sub AddFunction(func As IWorkCode_Function) Implements IWorkCode.AddFunction
        ' Each enum value whose flag is set in func.hook is added once; a value already brought in
        ' by another function is not added a second time.
        For Each h As WorkCodeHooks In [Enum].GetValues(GetType(WorkCodeHooks)).Cast(Of WorkCodeHooks).Where(Function(ByVal kv) func.hook.HasFlag(kv))
            If Not _Hooks.Contains(h) Then _Hooks.Add(h)
        Next

        _Functions.Add(func)
        ' This subscription makes any change inside the function raise "Function_Delegate" and
        ' mark the work code modified; RemoveFunction detaches the same handler.
        AddHandler func.PropertyChanged, AddressOf ParentHasModified
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Functions"))
        IsModified = True
    End Sub

    Sub RemoveFunction(func As IWorkCode_Function) Implements IWorkCode.RemoveFunction
        ' Removes every hook value whose flag is set in func.hook and in no other function.
        For Each h As WorkCodeHooks In [Enum].GetValues(GetType(WorkCodeHooks)).Cast(Of WorkCodeHooks).Where(Function(ByVal kv) func.hook.HasFlag(kv))
            If _Hooks.Contains(h) AndAlso Not _Functions.Any(Function(f) f IsNot func AndAlso f.hook.HasFlag(h)) Then _Hooks.Remove(h)
        Next
        RemoveHandler func.PropertyChanged, AddressOf ParentHasModified
        _Functions.Remove(func)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Functions"))
        IsModified = True
    End Sub

    Public Sub New(ByVal Dr As DataRow)
        RefreshFromDR(Dr)
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly, so no PropertyChanged is raised and IsModified ends
    ''' False; the function list is replaced with an empty one, so functions have to be added again
    ''' afterwards.
    ''' </summary>
    Public Sub RefreshFromDR(ByVal Dr As DataRow) Implements IWorkCode.RefreshFromDR
        Try
            dbId = Dr("Id_WorkCode")
            _Number = Dr("WorkCode_Number")
            ' Desc falls back to "" and the three flags to False when their columns are null,
            ' while Number, Title and NotDeletable are cast directly, so a null in those columns
            ' throws and lands in the Catch.
            _Desc = If(ToolKit.common.IsDBNullOrNothing(Dr("WorkCode_Desc")), "", Dr("WorkCode_Desc"))
            _Title = Dr("WorkCode_Title")
            NotDeletable = Dr("NotDeletable")
            _ValidForService = If(IsDBNull(Dr("WorkCode_Service")), False, Dr("WorkCode_Service"))
            _ValidForPresence = If(IsDBNull(Dr("WorkCode_Presence")), False, Dr("WorkCode_Presence"))
            _WriteMessages = If(IsDBNull(Dr("WorkCode_showmessages")), False, Dr("WorkCode_showmessages"))

            _Functions = New List(Of IWorkCode_Function)
            _IsModified = False
        Catch ex As Exception
            dbId = -1
            Number = -1
            Desc = Nothing
            _Functions = New List(Of IWorkCode_Function)
            _IsModified = False
        End Try
    End Sub
    ''' <summary>
    ''' A blank work code: not in the database, Number "-1", and an empty function list.
    ''' </summary>
    Public Sub New()
        dbId = -1
        _Number = -1
        _Desc = Nothing
        _Functions = New List(Of IWorkCode_Function)
        _IsModified = False
    End Sub

    ''' <summary>
    ''' Copies the backing fields so the copy raises no events. NewParent is only read and becomes
    ''' the copy's Record, and the copy starts unmodified.
    ''' </summary>
    Public Function Clone(ByRef NewParent As TS_Record) As IWorkCode Implements IWorkCode.Clone
        Dim a As New TS_WorkCode
        a.dbId = Me.dbId
        a._Number = Me._Number
        a._Desc = Me._Desc
        a._Title = Me._Title
        a.NotDeletable = Me.NotDeletable
        a._ValidForService = Me._ValidForService
        a._ValidForPresence = Me._ValidForPresence
        a._WriteMessages = Me._WriteMessages
        a.Record = NewParent

        ' Each function is cloned with the new work code as its parent. The clones go straight
        ' into the list, and a change handler is attached to each of them.
        For Each func As IWorkCode_Function In Me._Functions
            Dim fc As IWorkCode_Function = func.Clone(a)
            a._Functions.Add(fc)
            AddHandler fc.PropertyChanged, AddressOf a.ParentHasModified
        Next
        ' The copy gets its own hook list with the same values.
        a._Hooks = New List(Of WorkCodeHooks)(Me._Hooks)
        a._IsModified = False

        Return a
    End Function


    ''' <summary>
    ''' A copy bound to no record, as the work-code catalog keeps them.
    ''' </summary>
    Public Function Clone() As TS_WorkCode
        ' The cast holds because the other overload always builds a TS_WorkCode.
        Return CType(Clone(Nothing), TS_WorkCode)
    End Function

    Public LastFunctions As List(Of IWorkCode_Function) = New List(Of IWorkCode_Function)

    ''' <summary>
    ''' Adapts the event signature to the parameterless version, so it can be attached to any
    ''' function's PropertyChanged.
    ''' </summary>
    Private Sub ParentHasModified(sender As Object, e As PropertyChangedEventArgs)
        ParentHasModified()
    End Sub

    Private Sub ParentHasModified()
        ' "Function_Delegate" reports a change inside an attached function, while "Functions" is
        ' raised when the list itself gains or loses an entry.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Function_Delegate"))
        IsModified = True
    End Sub

End Class

'definiizone  classe Parameter
Public Class TS_WorkCode_Parameter
    Inherits TS_ControlBinding

    ''' <summary>
    ''' Set by every constructor except the copy constructor, for which Clone assigns it afterwards.
    ''' </summary>
    Private _Parent As TS_WorkCode_Function


    Public ReadOnly Property ParentFunc As TS_WorkCode_Function
        Get
            Return _Parent
        End Get
    End Property

    Public ReadOnly Property ParamString As String
        Get
            ' Joins ID and Value with a colon, so ID 2 with value 30 gives "2:30".
            Return String.Format("{0}:{1}", ID, Value)
        End Get
    End Property

    ''' <summary>
    ''' Stays -1 until the parameter is added to a collection.
    ''' </summary>
    Private _ID As Integer = -1
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps a list of parameters belonging to one function and turns a change on any of them into
    ''' the collection's own event.
    ''' </summary>
    Public Class TS_WorkCode_ParameterCollection
        Implements ICollection(Of TS_WorkCode_Parameter)

        Public Event PropertyChanged As EventHandler

        Private InternalList As New List(Of TS_WorkCode_Parameter)
        Private _Parent As TS_WorkCode_Function
        Public Sub New(ByVal WC As TS_WorkCode_Function)
            _Parent = WC
        End Sub

        Public ReadOnly Property Parent As TS_WorkCode_Function
            Get
                Return _Parent
            End Get
        End Property

        ''' <summary>
        ''' Declared without a return type, so it returns Object; the interface's Count is the
        ''' private Count1 below.
        ''' </summary>
        Public Function Count()
            Return InternalList.Count
        End Function

        Public Sub Add(ByVal Val As Object, ByVal Typ As System.Type, ByVal ContTitle As String)
            Add(New TS_WorkCode_Parameter(_Parent, Val, Typ, ContTitle))
        End Sub

        Public Sub Add(ByVal Val As Object, ByVal Typ As System.Type, ByVal ContTitle As String, ByVal ControlSize As System.Drawing.Size)
            Add(New TS_WorkCode_Parameter(_Parent, Val, Typ, ContTitle, ControlSize))
        End Sub

        Public Sub Add(ByVal List As ComponentModel.BindingList(Of mdlComune.ComboElement), ByVal Val As Object, ByVal ContTitle As String)
            Add(New TS_WorkCode_Parameter(_Parent, List, Val, ContTitle))
        End Sub

        Public Sub Add(ByVal Val As Object, ByVal ContTitle As String, Optional ByVal inc As Double = 15, Optional ByVal NumericMode As ToolKit.Controls.TimeUpDownMode = ToolKit.Controls.TimeUpDownMode.TotalMinutes)
            Add(New TS_WorkCode_Parameter(_Parent, Val, ContTitle, inc, NumericMode))
        End Sub

        ''' <summary>
        ''' The Int64 index is narrowed for List.Item, and an index outside the list throws.
        ''' Assigning through this setter neither attaches the change handler nor sets ID.
        ''' </summary>
        Default Public Property item(ByVal Index As Int64) As TS_WorkCode_Parameter
            Get
                Return InternalList.Item(Index)
            End Get
            Set(value As TS_WorkCode_Parameter)
                InternalList.Item(Index) = value
            End Set
        End Property

        Private ReadOnly Property Count1() As Integer Implements ICollection(Of TS_WorkCode_Parameter).Count
            Get
                Return InternalList.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of TS_WorkCode_Parameter).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function GenarateControls() As List(Of Control)
            Dim fl As New List(Of Control)
            Dim ind As Integer = -1
            ' ind runs 0, 1, 2 in collection order, so each parameter gets its position, and all
            ' generated controls are gathered into one flat list.
            For Each p In Me
                ind += 1
                fl.AddRange(p.GenarateControl_New(ind, Nothing, -1D))
            Next

            Return fl
        End Function

        Public Sub Add(ByVal item As TS_WorkCode_Parameter) Implements ICollection(Of TS_WorkCode_Parameter).Add
            InternalList.Add(item)
            AddHandler item.PropertyChanged, AddressOf ParentHasModified
            ' ID is the position found after adding, so the third parameter added gets 2. Removal
            ' does not renumber, so later parameters keep their old IDs.
            item.ID = InternalList.IndexOf(item)
        End Sub

        Public Sub Clear() Implements ICollection(Of TS_WorkCode_Parameter).Clear
            ' Handlers are detached first so cleared parameters stop raising the collection's
            ' event.
            For Each p As TS_WorkCode_Parameter In InternalList
                RemoveHandler p.PropertyChanged, AddressOf ParentHasModified
            Next
            InternalList.Clear()
        End Sub

        Public Function Contains(ByVal item As TS_WorkCode_Parameter) As Boolean Implements ICollection(Of TS_WorkCode_Parameter).Contains
            Return InternalList.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As TS_WorkCode_Parameter, ByVal arrayIndex As Integer) Implements ICollection(Of TS_WorkCode_Parameter).CopyTo
            InternalList.CopyTo(array, arrayIndex)
        End Sub

        Public Function Remove(ByVal item As TS_WorkCode_Parameter) As Boolean Implements ICollection(Of TS_WorkCode_Parameter).Remove
            Dim removed As Boolean = InternalList.Remove(item)
            ' The handler is detached only when the item was actually in the list.
            If removed Then RemoveHandler item.PropertyChanged, AddressOf ParentHasModified
            Return removed
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TS_WorkCode_Parameter) Implements IEnumerable(Of TS_WorkCode_Parameter).GetEnumerator
            Return InternalList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return InternalList.GetEnumerator
        End Function

        ''' <summary>
        ''' The sender is the collection and plain EventArgs are passed, so listeners learn that
        ''' something changed but not which parameter or property.
        ''' </summary>
        Private Sub ParentHasModified(s As Object, e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, New EventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' The private constructors are reached only through the collection's Add overloads, which
    ''' supply the parent function.
    ''' </summary>
    Private Sub New(ByVal Parent As TS_WorkCode_Function, ByVal Val As Object, ByVal Typ As System.Type, ByVal ContTitle As String)
        MyBase.New(Val, Typ, ContTitle)
        _Parent = Parent
    End Sub

    Private Sub New(ByVal Parent As TS_WorkCode_Function, ByVal Val As Object, ByVal Typ As System.Type, ByVal ContTitle As String, ByVal ControlSize As System.Drawing.Size)
        MyBase.New(Val, Typ, ContTitle, ControlSize)
        _Parent = Parent
    End Sub

    Private Sub New(ByVal Parent As TS_WorkCode_Function, ByVal List As ComponentModel.BindingList(Of mdlComune.ComboElement), ByVal Val As Object, ByVal ContTitle As String)
        MyBase.New(List, Val, ContTitle)
        _Parent = Parent
    End Sub

    Private Sub New(ByVal Parent As TS_WorkCode_Function,
                    ByVal Val As Object,
                    ByVal ContTitle As String,
                    Optional ByVal inc As Double = 15, Optional ByVal NumericMode As ToolKit.Controls.TimeUpDownMode = ToolKit.Controls.TimeUpDownMode.TotalMinutes)
        ' The type is fixed to TimeSpan, with a default step of 15 in TotalMinutes mode.
        MyBase.New(Val, GetType(TimeSpan), ContTitle, inc, NumericMode)
        _Parent = Parent
    End Sub

    ''' <summary>
    ''' Turns the base-class copy from Clone into a parameter by copying each binding setting;
    ''' parent and ID are left for Clone to assign.
    ''' </summary>
    Private Sub New(BaseClassBinding As TS_ControlBinding)
        Me.Type = BaseClassBinding.Type
        Me.Value = BaseClassBinding.Value
        Me.ComboElements = BaseClassBinding.ComboElements
        Me.ControlSize = BaseClassBinding.ControlSize
        Me.ControlTitle = BaseClassBinding.ControlTitle
        Me.Increment = BaseClassBinding.Increment
        Me.NumMode = BaseClassBinding.NumMode
    End Sub

    ''' <summary>
    ''' Keeps the same ID so ParamString of the copy matches the original, while the parent becomes
    ''' the given function.
    ''' </summary>
    Public Function Clone(ByVal Pe As TS_WorkCode_Function) As TS_WorkCode_Parameter
        Dim newPara As New TS_WorkCode_Parameter(MyBase.Clone())
        newPara._Parent = Pe
        newPara.ID = Me.ID
        Return newPara
    End Function
End Class
