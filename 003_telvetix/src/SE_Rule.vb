' Describes a named rule whose logic is a DelRuleApply delegate that receives a string value
' together with the rule itself, so the delegate can read the input bindings gathered in ValueList
' through the AddValue overloads. Json.NET serialization keeps the ID, name, flags and bindings
' but skips the parent, filter and delegate. Clone builds a new rule with copied bindings.
Imports System.ComponentModel

Public Class SE_Rule
    Public Property RuleID() As Integer
    Public Property Name() As String
    <Newtonsoft.Json.JsonIgnore()>
    Public Parent As ISERepeatable
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Filter() As RuleFilterFlag
    <Newtonsoft.Json.JsonIgnore()>
    Public RuleCode As DelRuleApply
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates ValueList. The parameterless constructor leaves it unset, so such rules need
    ''' ValueList assigned before AddValue, ValueCount or Clone.
    ''' </summary>
    Sub New(ByVal RuleName As String, Method As DelRuleApply)
        ValueList = New List(Of TS_ControlBinding)
        Name = RuleName
        RuleCode = Method
    End Sub
    '''<summary>
    ''' Numero di campi in input per la regola di verifica dell'anagrafica
    '''</summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ValueCount() As Object
        Get
            Return ValueList.Count
        End Get
    End Property
    ''' <summary>
    ''' With Populate, Json.NET writes True into Valid when the JSON omits it. A rule built in code
    ''' starts False, since there is no initializer.
    ''' </summary>
    <DefaultValue(True), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Populate)>
    Public Property Valid() As Boolean
    '''<summary>
    ''' Quando True indica che nel file json è indicato che la regola va eseguita prima.
    '''</summary>
    <DefaultValue(False), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Populate)>
    Public Property RuleExecutionBefore() As Boolean = False
    '''<summary>
    ''' Collection per raggruppare i valori degli imput da utilizzare in processi di verifica.
    '''</summary>
    Public ValueList As List(Of TS_ControlBinding)
    Public Sub AddValue(ByVal Val As Object, ValType As Type, ByVal ControlTitle As String)
        ValueList.Add(New TS_ControlBinding(Val, ValType, ControlTitle))
    End Sub
    Public Sub AddValue(BList As BindingList(Of ComboElement), val As Object, ByVal ControlTitle As String)
        ValueList.Add(New TS_ControlBinding(BList, val, ControlTitle))
    End Sub
    Public Sub AddValue(ByVal Val As Object, ValType As Type, ByVal ControlTitle As String, ByVal ControlSize As System.Drawing.Size)
        ValueList.Add(New TS_ControlBinding(Val, ValType, ControlTitle, ControlSize))
    End Sub
    Public Function ApplyRule(ByVal Value As String) As String
        ' Passes Me so the delegate can read ValueList and the flags. RuleCode must be set.
        Return RuleCode.Invoke(Value, Me)
    End Function
    Public Function Clone() As SE_Rule
        Dim rv As New SE_Rule("", Nothing)
        For Each c In Me.ValueList
            rv.ValueList.Add(c.Clone())
        Next
        rv.Name = Name
        ' Parent is shared by reference, while the bindings above are cloned one by one.
        rv.Parent = Parent
        If RuleCode IsNot Nothing Then rv.RuleCode = RuleCode.Clone()
        rv.Filter = Filter
        rv.Valid = Valid
        rv.RuleExecutionBefore = RuleExecutionBefore
        rv.RuleID = RuleID
        If IsNothing(rv.Valid) Then rv.Valid = False
        Return rv
    End Function
End Class
