Imports System.ComponentModel

''' <summary>
''' One input value shown in a form (the parameters of a work-code function, the values of a Smart
''' Export rule): its type, value, title and size, and for a list of choices the list; a TimeSpan is
''' edited as a number in NumMode with steps of Increment. GenarateControl_New makes the controls
''' that edit it.
''' </summary>
Public Class TS_ControlBinding
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Type As Type
    Private _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            If Not Object.Equals(_Value, value) Then
                _Value = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Value)))
            End If
        End Set
    End Property
    Public Property ComboElements As BindingList(Of ComboElement)
    Public Property ControlSize As Size = Size.Empty
    Public Property ControlTitle As String = ""
    Public Property Increment As Double = 1
    Public Property NumMode As ToolKit.Controls.TimeUpDownMode = ToolKit.Controls.TimeUpDownMode.TotalMinutes

    Public Sub New()
    End Sub

    Public Sub New(Val As Object, Typ As Type, ContTitle As String)
        Type = Typ
        _Value = Val
        ControlTitle = ContTitle
    End Sub

    Public Sub New(Val As Object, Typ As Type, ContTitle As String, ControlSize As Size)
        Me.New(Val, Typ, ContTitle)
        Me.ControlSize = ControlSize
    End Sub

    ''' <summary>
    ''' A choice among the elements of List; Val is the value of the chosen element.
    ''' </summary>
    Public Sub New(List As BindingList(Of ComboElement), Val As Object, ContTitle As String)
        Me.New(Val, GetType(ComboElement), ContTitle)
        ComboElements = List
    End Sub

    Public Sub New(Val As Object, Typ As Type, ContTitle As String, inc As Double, NumericMode As ToolKit.Controls.TimeUpDownMode)
        Me.New(Val, Typ, ContTitle)
        Increment = inc
        NumMode = NumericMode
    End Sub

    ''' <summary>
    ''' A copy with the same settings and value (the list of choices is shared) and no listeners.
    ''' </summary>
    Public Function Clone() As TS_ControlBinding
        Return New TS_ControlBinding(_Value, Type, ControlTitle) With {
            .ComboElements = ComboElements,
            .ControlSize = ControlSize,
            .Increment = Increment,
            .NumMode = NumMode
        }
    End Function

    ''' <summary>
    ''' A TimeSpan as the number its NumMode shows.
    ''' </summary>
    Private Function TimeToNumber(v As Object) As Decimal
        Dim ts As TimeSpan = TimeSpan.Zero
        If TypeOf v Is TimeSpan Then
            ts = DirectCast(v, TimeSpan)
        ElseIf v IsNot Nothing AndAlso Not TimeSpan.TryParse(v.ToString, ts) Then
            ts = TimeSpan.FromMinutes(ToolKit.extensions.ToInt(v))
        End If
        Return CDec(ts.TotalMinutes)
    End Function

    ''' <summary>
    ''' The controls that edit the value: a label with the title and the editor (a combo box for a
    ''' list of choices, a number box for numbers and times, a check box for a flag, a date box for a
    ''' date, a text box otherwise), named after index. Editing writes Value. When Container is given
    ''' the controls are added to it; MaxValue, when not negative, limits a number box.
    ''' </summary>
    Public Function GenarateControl_New(index As Integer, Optional Container As Control = Nothing, Optional MaxValue As Decimal = -1D) As List(Of Control)
        Dim lbl As New Label With {.Name = String.Format("lbl_param_{0}", index), .Text = ControlTitle, .AutoSize = True}
        Dim editor As Control

        If ComboElements IsNot Nothing Then
            Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "text", .ValueMember = "value"}
            cb.BindingContext = New BindingContext
            cb.DataSource = ComboElements
            Dim selected As ComboElement = ComboElements.FirstOrDefault(Function(c) Object.Equals(c.value, _Value) OrElse (c.value IsNot Nothing AndAlso _Value IsNot Nothing AndAlso c.value.ToString = _Value.ToString))
            If selected IsNot Nothing Then cb.SelectedItem = selected
            AddHandler cb.SelectedIndexChanged, Sub()
                                                    Dim el As ComboElement = TryCast(cb.SelectedItem, ComboElement)
                                                    If el IsNot Nothing Then Value = el.value
                                                End Sub
            editor = cb

        ElseIf Type Is GetType(TimeSpan) OrElse Type Is GetType(Integer) OrElse Type Is GetType(Decimal) OrElse Type Is GetType(Double) Then
            Dim nud As New NumericUpDown With {.Minimum = Decimal.MinValue, .Maximum = If(MaxValue >= 0, MaxValue, Decimal.MaxValue)}
            If Type Is GetType(TimeSpan) Then
                nud.Increment = CDec(Increment)
                nud.Minimum = 0
                nud.Value = Math.Min(nud.Maximum, Math.Max(nud.Minimum, TimeToNumber(_Value)))
                AddHandler nud.ValueChanged, Sub() Value = TimeSpan.FromMinutes(CDbl(nud.Value))
            Else
                If Type IsNot GetType(Integer) Then nud.DecimalPlaces = 2
                nud.Increment = CDec(Increment)
                nud.Value = Math.Min(nud.Maximum, Math.Max(nud.Minimum, ToolKit.extensions.ToDecimal(_Value)))
                AddHandler nud.ValueChanged, Sub() Value = Convert.ChangeType(nud.Value, Type)
            End If
            editor = nud

        ElseIf Type Is GetType(Boolean) Then
            Dim chk As New CheckBox With {.Text = "", .AutoSize = True, .Checked = ToolKit.extensions.ToBool(_Value)}
            AddHandler chk.CheckedChanged, Sub() Value = chk.Checked
            editor = chk

        ElseIf Type Is GetType(Date) Then
            Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
            If TypeOf _Value Is Date Then dtp.Value = DirectCast(_Value, Date)
            AddHandler dtp.ValueChanged, Sub() Value = dtp.Value
            editor = dtp

        Else
            Dim txt As New TextBox With {.Text = If(_Value Is Nothing, "", _Value.ToString)}
            AddHandler txt.TextChanged, Sub() Value = txt.Text
            editor = txt
        End If

        editor.Name = String.Format("param_{0}", index)
        editor.Tag = Me
        If ControlSize <> Size.Empty Then editor.Size = ControlSize

        Dim controls As New List(Of Control) From {lbl, editor}
        If Container IsNot Nothing Then Container.Controls.AddRange(controls.ToArray)
        Return controls
    End Function

End Class
