' Holds one function attached to a work code: the delegates to run per hook, its parameters, and
' its identifying and ordering values. Changes in the parameter collection are raised again as a
' PropertyChanged for Parameters, so anything bound to the function sees them. Clone copies a
' function onto another work code, and WorkCodeSComparer orders work codes by their Number text
' through MdlSorting.StrCmpLogicalW.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports ToolKit

''' <summary>
''' classe generica che gestisce una WorkCodeFunctionPar
''' </summary>
''' <remarks>eredita da NotifyPropertyChanged per permette l'aggiornamento del MyGrid</remarks>
Public Class TS_WorkCode_Function
    Implements INotifyPropertyChanged, IWorkCode_Function

    Public ParentWC As TS_WorkCode

    Public FunctionToRun As Dictionary(Of WorkCodeHooks, TS_WorkCode_Delegate) = New Dictionary(Of WorkCodeHooks, TS_WorkCode_Delegate)
    Public Parameters As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection

    Public Property DelegateID As Integer = -1 Implements IWorkCode_Function.DelegateID
    Public Property ID As Integer = -1 Implements IWorkCode_Function.ID
    Public Property Title As String = "" Implements IWorkCode_Function.Title
    Public Property hook As WorkCodeHooks Implements IWorkCode_Function.hook
    Public Repeatable As Boolean = False
    Public Property Order As Integer = 1 Implements IWorkCode_Function.Order

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged, IWorkCode_Function.PropertyChanged

    ''' <summary>
    ''' A function of the catalog, not attached to a work code; Clone attaches a copy to one.
    ''' </summary>
    Sub New()
        Me.New(Nothing)
    End Sub

    Sub New(Pe As TS_WorkCode)
        ParentWC = Pe
        ' The collection receives this function and its changes are forwarded by
        ' Parametri_ValueChanged.
        Parameters = New TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection(Me)
        AddHandler Parameters.PropertyChanged, AddressOf Parametri_ValueChanged
    End Sub

    Public Function Clone(Pe As IWorkCode) As IWorkCode_Function Implements IWorkCode_Function.Clone
        ' Pe is converted to TS_WorkCode for the constructor, so it must be one or Nothing.
        Dim TempRet As TS_WorkCode_Function = New TS_WorkCode_Function(Pe)
        ' The dictionary is shared, not copied, so delegates added through either function appear
        ' in both.
        TempRet.FunctionToRun = FunctionToRun
        For Each p As TS_WorkCode_Parameter In Parameters
            ' Parameters are cloned one by one with the copy as their owner.
            TempRet.Parameters.Add(p.Clone(TempRet))
        Next
        TempRet.DelegateID = DelegateID
        TempRet.ID = ID
        TempRet.Title = Title
        TempRet.hook = hook
        TempRet.Repeatable = Repeatable
        TempRet.Order = Order
        Return TempRet
    End Function

    Private Sub Parametri_ValueChanged(sender As Object, EventArgs As System.EventArgs)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Parameters"))
    End Sub

End Class

Public Class WorkCodeSComparer
    Implements IComparer(Of TS_WorkCode)

    ''' <summary>
    ''' Both arguments must be set, since Number is read from each.
    ''' </summary>
    Public Function Compare(x As TS_WorkCode, y As TS_WorkCode) As Integer Implements IComparer(Of TS_WorkCode).Compare
        Return MdlSorting.StrCmpLogicalW(x.Number, y.Number)
    End Function
End Class
