' Shared helpers for WinForms controls, strings, arrays, dates, work schedules and worksheet
' borders; several of them are extension methods. GetValid picks the schedule that applies to a
' given day. It filters by date range and by alternate-week cycles, then ranks the candidates by
' priority. Tree searches walk every root through recursive private helpers. ListView sorting
' keeps its state in a ListViewColumnSorter attached to the list. Redraw and scroll helpers send
' Win32 messages and calls that are declared elsewhere, and SuspendDrawing must be paired with
' ResumeDrawing.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports CModule.tsglobal

Public Module mdlExtensions
    ''' <param name="container">The control whom owns the control to be found</param>
    ''' <param name="ctlName">The name of the control to find</param>
    ''' <returns>The control if found, Nothing otherwise</returns>
    Private Function GetControlByName(ByVal container As Control, ByVal ctlName As String, Optional ByVal searchAllChildren As Boolean = True) As Control
        ' Returns the first match that Controls.Find reports. Any exception, such as one caused by
        ' a null or empty name, yields Nothing.
        Try
            Dim ctls As Control() = container.Controls.Find(ctlName, searchAllChildren)
            If ctls.Length > 0 Then
                Return ctls(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function Reverse(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Dim chars As Char() = value.ToCharArray()
        Array.Reverse(chars)
        Return New String(chars)
    End Function
    <Extension()>
    Public Function TruncLeft(ByVal Str As String, ByVal Length As Integer) As String
        If String.IsNullOrEmpty(Str) Then
            Return Str
        End If
        Return If(Str.Length <= Length, Str, Str.Substring(0, Length))
    End Function
    <Extension()>
    Public Function TruncRight(ByVal Str As String, ByVal Length As Integer) As String
        If String.IsNullOrEmpty(Str) Then
            Return Str
        End If
        Return If(Str.Length <= Length, Str, Str.Substring(Str.Length - Length, Length))
    End Function
    Public Function Total(ByVal intArr As Integer()) As Integer
        ' An empty array gives 0. A sum beyond the Integer range throws OverflowException under
        ' VB's default checked arithmetic.
        Total = 0
        For Each v As Integer In intArr
            Total += v
        Next
    End Function
    Public Sub ForEach(Of T)(ByVal arr As T(), ByVal Act As Action(Of T))
        ' A null or empty array is a no-op, and Act is then never invoked.
        If Not IsNothing(arr) Then
            If arr.Length >= 1 Then
                For Each i In arr
                    Act.Invoke(i)
                Next
            End If
        End If
    End Sub
    Public Function SumIntBytes(ByVal ByteArray As Byte()) As Integer
        Dim RET As Integer = 0
        ' Bytes are added as unsigned values from 0 to 255 into an Integer, so {200, 100} gives
        ' 300 and does not wrap.
        For Each i In ByteArray
            RET += i
        Next
        Return RET
    End Function
    <Extension()>
    Public Function GetValid(ByVal SchedulesToCheck As List(Of TS_Calendar), ByRef Giorno As DateTime) As TS_Calendar
        Dim main As TS_Calendar = Nothing
        For Each item In SchedulesToCheck
            ' The full DateTime is compared, so a Giorno carrying a time after an EndDate at
            ' midnight falls outside the range.
            If Giorno < item.StartDate Or Giorno > item.EndDate Then Continue For
            If item.AlternateWeeks.Enabled Then
                Dim w As Integer = 0
                Dim cal_date As DateTime
                ' Counts the weeks from StartDate up to Giorno. The start day opens week 1, and
                ' each later Monday opens the next week. For example, a Wednesday start and a
                ' Giorno on the following Tuesday gives w = 2.
                For f = 0 To DateDiff(DateInterval.Day, item.StartDate, item.EndDate)
                    cal_date = item.StartDate.AddDays(f)
                    If w = 0 Or cal_date.DayOfWeek = DayOfWeek.Monday Then
                        w += 1
                    End If
                    If cal_date.Date = Giorno.Date Then
                        Exit For
                    End If
                Next
                Dim tot_week As Short = CShort(item.AlternateWeeks.WeekYes + item.AlternateWeeks.WeekNo)
                ' The week number is taken modulo the cycle length. With WeekYes = 2 and WeekNo =
                ' 1 the cycle is 3: weeks 1 and 2 give 1 and 2 (active), week 3 gives 0 (skipped),
                ' and week 4 gives 1 again. If both values are 0, the Mod throws
                ' DivideByZeroException.
                Dim this_week As Short = CShort(w Mod tot_week)
                If Not (this_week > 0 And this_week <= item.AlternateWeeks.WeekYes) Then
                    Continue For
                End If
                ' The first active alternate-week schedule is taken without being compared. Later
                ' candidates, alternating or not, are still ranked against it below.
                If IsNothing(main) Then
                    main = item
                    Continue For
                End If

            End If
            ' The highest Priority wins. Ties go to the higher Order, and then to the higher
            ' IdSched. For example, two schedules of priority 2 with Order 1 and Order 3 resolve
            ' to the one with Order 3.
            If SchedulesToCheck.Count > 1 Then
                If IsNothing(main) Then
                    main = item
                Else
                    If item.Priority >= main.Priority Then
                        If item.Priority = main.Priority Then
                            If item.Order > main.Order Then
                                main = item
                            ElseIf item.Order = main.Order Then
                                If item.IdSched > main.IdSched Then
                                    main = item
                                End If
                            End If
                        Else
                            main = item
                        End If
                    End If
                End If
            End If
            ' With a single schedule in the list, it is taken whenever it passes the date-range
            ' check, and also the alternate-week check when that applies.
            If SchedulesToCheck.Count = 1 Then
                main = item
            End If
        Next
        ' Nothing means that no schedule covers the day.
        If IsNothing(main) Then
            Return Nothing
        Else
            Return main
        End If

    End Function
    Public Sub SuspendDrawing(ByVal parent As Control)
        ' Sending WM_SETREDRAW with False stops the control from repainting. The painting stays
        ' off until ResumeDrawing sends True and forces a Refresh to show the changes made in
        ' between.
        SendMessage(parent.Handle, WM_SETREDRAW, False, CStr(0))
    End Sub
    Public Sub ResumeDrawing(ByVal parent As Control)
        SendMessage(parent.Handle, WM_SETREDRAW, True, CStr(0))
        parent.Refresh()
    End Sub
    Public Function Clone(Of T As ICloneable)(ByVal listToClone As IList(Of T)) As IList(Of T)
        ' Each element's own Clone is called, so the result is a new List and each item is copied
        ' only as deeply as its Clone copies.
        Return listToClone.[Select](Function(item As T) CType(item.Clone(), T)).ToList()
    End Function

    ''' <summary>
    ''' A depth-first check for the very same node instance, using reference equality.
    ''' LastNodeCollection itself is included in the check.
    ''' </summary>
    Private Function Rec_CheckNode(ByVal Tn As TreeNode, ByVal LastNodeCollection As TreeNode) As Boolean
        If IsNothing(LastNodeCollection) Then
            Return False
        ElseIf LastNodeCollection Is Tn Then
            Return True
        Else
            For Each childNode As TreeNode In LastNodeCollection.Nodes
                If Rec_CheckNode(Tn, childNode) Then Return True
            Next
            Return False
        End If
    End Function
    ''' <summary>
    ''' A pre-order search: the parent is tested before its children, and the first node for which
    ''' Func returns True is returned.
    ''' </summary>
    Private Function Rec_SerachNodeByValue(ByVal Tn As TreeNode, ByVal Func As Func(Of TreeNode, Boolean)) As TreeNode
        If IsNothing(Tn) Then
            Return Nothing
        ElseIf Func.Invoke(Tn) Then
            Return Tn
        Else
            For Each childNode As TreeNode In Tn.Nodes()
                Dim result As TreeNode = Rec_SerachNodeByValue(childNode, Func)
                If Not IsNothing(result) Then
                    Return result
                End If
            Next
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Walks every root in order and returns True only if Tn is that exact instance somewhere in
    ''' the tree.
    ''' </summary>
    Public Function ContainsNode(ByVal Tv As TreeView, ByVal Tn As TreeNode) As Boolean
        If Tv.Nodes.Count > 0 Then
            For Each childNode As TreeNode In Tv.Nodes
                If Rec_CheckNode(Tn, childNode) Then Return True
            Next
            Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the first match in pre-order across all roots, or Nothing when there is none or the
    ''' tree is empty.
    ''' </summary>
    Public Function SerachNodeByValue(ByVal Tv As TreeView, ByVal Func As Func(Of TreeNode, Boolean)) As TreeNode
        If Tv.Nodes.Count > 0 Then
            For Each childNode As TreeNode In Tv.Nodes
                Dim result As TreeNode = Rec_SerachNodeByValue(childNode, Func)
                If Not IsNothing(result) Then
                    Return result
                End If
            Next
            Return Nothing
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Outlines the rectangle only: the first row gets a top border, the last row a bottom border,
    ''' and the first and last columns left and right borders. Inner cells keep their borders.
    ''' </summary>
    Public Sub ApplyBorders(ByVal WorkSheet As ExcelWorksheet, ByVal RowStart As Integer, ByVal ColumnStart As Integer, ByVal RowEnd As Integer, ByVal ColumnEnd As Integer, ByVal BorderStyle As ExcelBorderStyle)
        Dim top As ExcelRange = WorkSheet.Cells(RowStart, ColumnStart, RowStart, ColumnEnd)
        Dim left As ExcelRange = WorkSheet.Cells(RowStart, ColumnStart, RowEnd, ColumnStart)
        Dim bottom As ExcelRange = WorkSheet.Cells(RowEnd, ColumnStart, RowEnd, ColumnEnd)
        Dim right As ExcelRange = WorkSheet.Cells(RowStart, ColumnEnd, RowEnd, ColumnEnd)
        top.Style.Border.Top.Style = BorderStyle
        left.Style.Border.Left.Style = BorderStyle
        bottom.Style.Border.Bottom.Style = BorderStyle
        right.Style.Border.Right.Style = BorderStyle
    End Sub
    ''' <summary>
    ''' Recurses into every child that has children of its own. A matching container is therefore
    ''' listed before its own matching descendants.
    ''' </summary>
    Public Function FindByType(Of T As Control)(Cont As Control) As IEnumerable(Of T)
        Dim lst As New List(Of T)
        For Each c As Control In Cont.Controls
            If TypeOf (c) Is T Then
                lst.Add(c)
            End If
            If c.Controls.Count > 0 Then lst.AddRange(FindByType(Of T)(c))
        Next
        Return lst
    End Function
    ''' <summary>
    ''' The first call installs an ascending sorter on column_number, or on column 0 when none is
    ''' given, without toggling. Once a sorter exists, Nothing re-sorts on the current column and
    ''' order. The current column flips between ascending and descending, and any other column
    ''' becomes the sort column in ascending order.
    ''' </summary>
    Public Sub SortByColumn(ByRef listview As ListView, Optional ByVal column_number As Integer? = Nothing)
        Dim toChange As Boolean = True
        Dim s As ListViewColumnSorter = CType(listview.ListViewItemSorter, ListViewColumnSorter)
        If IsNothing(s) Then
            'Se lo sorter non è ancora inizializzato, torna un qualunque numero
            s = New ListViewColumnSorter
            listview.ListViewItemSorter = s
            s.SortColumn = If(column_number Is Nothing, 0, column_number)
            column_number = s.SortColumn
            s.Order = SortOrder.Ascending
            toChange = False
        Else
            If column_number Is Nothing Then
                'Non serve Cambiare la colonna e torna la stessa colonna
                column_number = s.SortColumn
                toChange = False
            End If
        End If

        ' A column index equal to or beyond the column count skips sorting. A sorter installed
        ' above stays attached in that case. Errors raised while sorting are only written to the
        ' console.
        If Not column_number >= listview.Columns.Count Then
            Try
                If column_number = s.SortColumn Then
                    If toChange Then
                        If s.Order = SortOrder.Ascending Then
                            s.Order = SortOrder.Descending
                        Else
                            s.Order = SortOrder.Ascending
                        End If
                    End If
                Else
                    s.SortColumn = column_number
                    s.Order = SortOrder.Ascending
                End If
                listview.Sort()
            Catch ex As Exception
                Console.WriteLine(String.Format("Ex Sorting {0}: {1}", listview.Name, ex.Message))
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces any existing sorter, so the next SortByColumn call starts from this column and
    ''' order.
    ''' </summary>
    Public Sub InitSort(ByRef listview As ListView, Optional ByVal column_number As Integer = 0, Optional ByVal sorting As SortOrder = SortOrder.Ascending)
        Dim s As New ListViewColumnSorter
        s.Order = sorting
        s.SortColumn = column_number
        listview.ListViewItemSorter = s
    End Sub
    ''' <summary>
    ''' The listed column indexes are added to the sorter's DateTimeColumns, alongside the sort
    ''' column and order.
    ''' </summary>
    Public Sub InitSortWithDates(ByRef listview As ListView, ByVal column_number As Integer, ByVal sorting As SortOrder, ByVal ParamArray date_columns As Integer())
        Dim s As New ListViewColumnSorter
        s.Order = sorting
        s.SortColumn = column_number
        s.DateTimeColumns.AddRange(date_columns)
        listview.ListViewItemSorter = s
    End Sub
    ''' <summary>
    ''' SetStyle is a non-public instance method of Control, so it is invoked through reflection.
    ''' TableLayoutPanel also gets UserPaint and AllPaintingInWmPaint, TreeView gets
    ''' AllPaintingInWmPaint, and every other control gets OptimizedDoubleBuffer alone.
    ''' </summary>
    Public Sub DoubleBuffering(ByRef Control As Control, ByVal enable As Boolean)
        If TypeOf Control Is TabControl Or TypeOf Control Is TabPage Then
            SendMessage(Control.Handle, TVM_SETEXTENDEDSTYLE, TVS_EX_DOUBLEBUFFER, CStr(TVS_EX_DOUBLEBUFFER))
        End If
        Dim setStyleMethod = GetType(Control).GetMethod("SetStyle", BindingFlags.Instance Or BindingFlags.NonPublic)
        If TypeOf Control Is TableLayoutPanel Then
            setStyleMethod.Invoke(Control, New Object() {ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, enable})
        ElseIf TypeOf Control Is TreeView Then
            setStyleMethod.Invoke(Control, New Object() {ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, enable})
        Else
            setStyleMethod.Invoke(Control, New Object() {ControlStyles.OptimizedDoubleBuffer, enable})
        End If
    End Sub
    <Extension()>
    Public Sub IfExistsAdd(ByRef Dic As Dictionary(Of Integer, List(Of TS_Record)), ByVal key As Integer)
        If Not Dic.ContainsKey(key) Then Dic.Add(key, New List(Of TS_Record))

    End Sub
    Public Function GetControlScrollPos(Cont As Control) As Point
        ' The horizontal and vertical positions from Win32 GetScrollPos are returned as X and Y.
        Return New Point(GetScrollPos(Cont.Handle, SB_HORZ), GetScrollPos(Cont.Handle, SB_VERT))
    End Function
    Public Function GetControlScrollPos(Cont As ListView) As Integer
        Dim SBInfo As New SCROLLINFO
        With SBInfo
            ' GetScrollInfo needs cbSize to be filled before the call.
            .cbSize = Marshal.SizeOf(SBInfo)
            .fMask = SIF_PAGE Or SIF_RANGE Or SIF_POS Or SIF_TRACKPOS
        End With
        GetScrollPos(Cont.Handle, SB_VERT)
        GetScrollInfo(Cont.Handle, SB_VERT, SBInfo)
        ' Returns the top position plus the page size, which is the first row below the visible
        ' page in scroll units. For example, position 20 with a 15-row page gives 35.
        ' SetControlScrollPos for a ListView takes this value back.
        Return SBInfo.nPos + SBInfo.nPage
    End Function
    Public Sub SetControlScrollPos(Cont As Control, ByVal scrollPosition As Point)
        ' Only the exact ListView type is matched here, and it gets its vertical position set.
        ' Every other control, including subclasses of ListView, gets both axes.
        If Cont.GetType Is GetType(ListView) Then
            SetScrollPos(Cont.Handle, SB_VERT, scrollPosition.Y, True)
        Else
            SetScrollPos(Cont.Handle, SB_HORZ, scrollPosition.X, True)
            SetScrollPos(Cont.Handle, SB_VERT, scrollPosition.Y, True)

        End If
    End Sub
    Public Sub SetControlScrollPos(Cont As ListView, ByVal scrollPosition As Integer)
        ' Subtracting 1 turns the value from GetControlScrollPos into the last visible index, so
        ' 35 becomes item 34. EnsureVisible then scrolls that item into view. Positions at or
        ' beyond the item count do nothing.
        If scrollPosition > 0 Then scrollPosition -= 1
        If Cont.Items.Count > 0 And scrollPosition < Cont.Items.Count Then
            Cont.Items.Item(scrollPosition).EnsureVisible()
        End If
    End Sub
    <Extension()>
    Public Sub IfExistsAdd(Of T1, T2)(ByRef Dic As Dictionary(Of T1, T2), ByVal key As T1, ByVal value As T2)
        ' Adds the pair only when the key is absent, so an existing value is never replaced.
        If Not Dic.ContainsKey(key) Then Dic.Add(key, value)
    End Sub
    <Extension()>
    Public Function StartOfWeek(ByVal dt As DateTime, Optional ByVal WeekFirstDay As DayOfWeek = DayOfWeek.Monday) As DateTime
        ' diff is the number of days back to WeekFirstDay. For a Sunday (0) with a Monday start
        ' (1): (7 + (0 - 1)) Mod 7 = 6, so the date moves back 6 days. The time part is dropped.
        Dim diff As Integer = (7 + (dt.DayOfWeek - WeekFirstDay)) Mod 7
        Return dt.AddDays(-1 * diff).Date
    End Function
    <Extension()>
    Public Function EndOfWeek(ByVal dt As DateTime) As DateTime
        ' Adds 7 minus the DayOfWeek number, so the result is always a Sunday at midnight. A
        ' Monday (1) gains 6 days, but a Sunday (0) gains 7 and lands on the next Sunday.
        ' WeekFirstDay plays no part here.
        Dim diff As Integer = 7 - dt.DayOfWeek
        Return dt.AddDays(diff).Date
    End Function
    <Extension()>
    Public Function StartOfMonth(ByVal dt As DateTime) As DateTime
        ' Midnight of day 1; the time part is dropped.
        Return New DateTime(dt.Year, dt.Month, 1)
    End Function
    <Extension()>
    Public Function EndOfMonth(ByVal dt As DateTime) As DateTime
        ' Midnight of the last day, so a time later on that day compares greater than this result,
        ' for instance in Between.
        Dim DaysInMonth As Integer = DateTime.DaysInMonth(dt.Year, dt.Month)
        Return New DateTime(dt.Year, dt.Month, DaysInMonth)
    End Function
    ''' <summary>
    ''' True when the date lies from StartDate to EndDate, both included.
    ''' </summary>
    <Extension()>
    Public Function Between(ByVal dt As DateTime, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As Boolean
        Return dt >= StartDate AndAlso dt <= EndDate
    End Function
    Public Sub RecusiveAll(ByVal Control As Control, ByVal Func As Action(Of Control))
        ' Applies Func to the control first and then to all of its descendants, depth-first.
        Func.Invoke(Control)
        For Each subC As Control In Control.Controls
            RecusiveAll(subC, Func)
        Next
    End Sub

End Module
