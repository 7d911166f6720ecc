''' <summary>
''' One editable value with what is needed to show it in a form: its type, a title, a size, the
''' choices of a combo box or the step of a time editor. GenarateControl_New builds the controls
''' and writes what the user enters back into Value. Base of the work-code function parameters;
''' the Smart Export rules keep their inputs in it.
''' </summary>
Public Class TS_ControlBinding
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>The type of Value, which decides the editor.</summary>
    Public Property Type As System.Type
    ''' <summary>Choices of a combo box; Value holds the value of the one chosen.</summary>
    Public Property ComboElements As System.ComponentModel.BindingList(Of mdlComune.ComboElement)
    ''' <summary>Size of the editor; an empty size keeps the editor's own.</summary>
    Public Property ControlSize As Size
    Public Property ControlTitle As String
    ''' <summary>Step of a numeric or time editor.</summary>
    Public Property Increment As Double = 1
    ''' <summary>How a time editor shows and keeps its value.</summary>
    Public Property NumMode As ToolKit.Controls.TimeUpDownMode = ToolKit.Controls.TimeUpDownMode.TotalMinutes

    Private _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal Val As Object, ByVal Typ As System.Type, ByVal Title As String)
        _Value = Val
        Type = Typ
        ControlTitle = Title
    End Sub

    Public Sub New(ByVal Val As Object, ByVal Typ As System.Type, ByVal Title As String, ByVal Size As Size)
        Me.New(Val, Typ, Title)
        ControlSize = Size
    End Sub

    ''' <summary>
    ''' A choice among Elements; Val is the value of the element chosen.
    ''' </summary>
    Public Sub New(ByVal Elements As System.ComponentModel.BindingList(Of mdlComune.ComboElement), ByVal Val As Object, ByVal Title As String)
        Me.New(Val, If(Val Is Nothing, GetType(Object), Val.GetType), Title)
        ComboElements = Elements
    End Sub

    ''' <summary>
    ''' A numeric or time value edited in steps of inc; Mode says how a time is kept.
    ''' </summary>
    Public Sub New(ByVal Val As Object, ByVal Typ As System.Type, ByVal Title As String, ByVal inc As Double, ByVal Mode As ToolKit.Controls.TimeUpDownMode)
        Me.New(Val, Typ, Title)
        Increment = inc
        NumMode = Mode
    End Sub

    ''' <summary>
    ''' A copy with the same settings and value; the choice list is shared.
    ''' </summary>
    Public Function Clone() As TS_ControlBinding
        Dim Copy As New TS_ControlBinding(_Value, Type, ControlTitle)
        Copy.ComboElements = ComboElements
        Copy.ControlSize = ControlSize
        Copy.Increment = Increment
        Copy.NumMode = NumMode
        Return Copy
    End Function

    ''' <summary>
    ''' Builds a label with the title and, below it, the editor for Value: a combo box when there
    ''' are choices, a check box for a Boolean, a numeric editor for numbers and times (a time kept
    ''' as its total minutes), a text box otherwise. Index places the pair in a column of rows and
    ''' names its controls. With a Container the controls are added to it. A MaxValue of 0 or
    ''' less leaves the numeric editor its default maximum (a day, for a time).
    ''' </summary>
    Public Function GenarateControl_New(ByVal Index As Integer, Optional ByVal Container As Control = Nothing, Optional ByVal MaxValue As Decimal = -1D) As List(Of Control)
        Const RowHeight As Integer = 50
        Dim Title As New Label With {.Name = "lbl_param" & Index, .Text = ControlTitle, .AutoSize = True, .Left = 3, .Top = Index * RowHeight}
        Dim Editor As Control

        If ComboElements IsNot Nothing Then
            Dim Combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "text", .ValueMember = "value", .DataSource = ComboElements}
            AddHandler Combo.HandleCreated, Sub(s, e) If _Value IsNot Nothing Then Combo.SelectedValue = _Value
            AddHandler Combo.SelectionChangeCommitted, Sub(s, e) Value = Combo.SelectedValue
            Editor = Combo
        ElseIf Type Is GetType(Boolean) Then
            Dim Check As New CheckBox With {.Checked = CBool(If(_Value, False)), .AutoSize = True}
            AddHandler Check.CheckedChanged, Sub(s, e) Value = Check.Checked
            Editor = Check
        ElseIf Type Is GetType(TimeSpan) OrElse Type Is GetType(Integer) OrElse Type Is GetType(Long) OrElse Type Is GetType(Short) OrElse
               Type Is GetType(Decimal) OrElse Type Is GetType(Double) OrElse Type Is GetType(Single) Then
            Dim IsTime As Boolean = Type Is GetType(TimeSpan)
            Dim IsWhole As Boolean = IsTime OrElse Type Is GetType(Integer) OrElse Type Is GetType(Long) OrElse Type Is GetType(Short)
            Dim Numeric As New NumericUpDown With {.Minimum = If(IsTime, 0D, Decimal.MinValue),
                                                  .Maximum = If(MaxValue > 0, MaxValue, If(IsTime, 1440D, Decimal.MaxValue)),
                                                  .DecimalPlaces = If(IsWhole, 0, 2),
                                                  .Increment = CDec(If(Increment > 0, Increment, 1))}
            Dim Current As Decimal = 0D
            If TypeOf _Value Is TimeSpan Then
                Current = CDec(CType(_Value, TimeSpan).TotalMinutes)
            ElseIf _Value IsNot Nothing AndAlso IsNumeric(_Value) Then
                Current = CDec(_Value)
            End If
            Numeric.Value = Math.Min(Numeric.Maximum, Math.Max(Numeric.Minimum, Current))
            AddHandler Numeric.ValueChanged, Sub(s, e)
                                                 If IsWhole Then
                                                     Value = CInt(Numeric.Value)
                                                 ElseIf Type Is GetType(Decimal) Then
                                                     Value = Numeric.Value
                                                 Else
                                                     Value = CDbl(Numeric.Value)
                                                 End If
                                             End Sub
            Editor = Numeric
        Else
            Dim Box As New TextBox With {.Text = If(_Value Is Nothing, "", _Value.ToString)}
            If Type Is GetType(Char) Then Box.MaxLength = 1
            AddHandler Box.TextChanged, Sub(s, e)
                                            If Type Is GetType(Char) Then
                                                Value = If(Box.Text.Length > 0, Box.Text(0), Nothing)
                                            Else
                                                Value = Box.Text
                                            End If
                                        End Sub
            Editor = Box
        End If

        Editor.Name = "ctl_param" & Index
        Editor.Left = 3
        Editor.Top = Title.Top + 20
        If Not ControlSize.IsEmpty Then Editor.Size = ControlSize

        Dim Result As New List(Of Control) From {Title, Editor}
        If Container IsNot Nothing Then Container.Controls.AddRange(Result.ToArray)
        Return Result
    End Function
End Class
