''' <summary>
''' Holds ListView comparers for column-click sorting, plus a date comparer and a natural-order
''' string comparer built on the Windows StrCmpLogicalW routine. ListViewColumnSorter is the base
''' class. It sends columns listed in DateTimeColumns to DatetimeSorter and all other columns to
''' NaturalObjectSorter, then flips the sign for descending order. Its subclasses override Compare
''' with rules for specific columns but reuse ColumnToSort, OrderOfSort and ObjectCompare. Every
''' comparer in that family returns 0 on any exception and whenever the order is None, so bad items
''' compare as equal instead of breaking the sort. simpleListviewSorter stands apart: it fixes its
''' column and order at construction and tries a numeric comparison, then a date comparison, then a
''' plain string comparison.
''' </summary>
Public Module MdlSorting

    ''' <summary>
    ''' Windows shell routine that compares strings the way Explorer does, reading runs of digits as
    ''' numbers, so "file2" sorts before "file10"; it returns a negative, zero or positive value.
    ''' </summary>
    Public Declare Auto Function StrCmpLogicalW Lib "shlwapi.dll" (ByVal psz1 As String, ByVal psz2 As String) As Integer

    ''' <summary>
    ''' Parses both values as dates in Italian culture, where numeric dates are read day first, and
    ''' returns -1, 0 or 1 by chronological order.
    ''' </summary>
    Public Class DatetimeSorter
        Implements System.Collections.IComparer
        Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("it-IT")
        Dim style As System.Globalization.DateTimeStyles = Globalization.DateTimeStyles.None
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim date1, date2 As Date
            ' And evaluates both TryParse calls; Object arguments are converted to String
            ' implicitly, so any value is parsed through its text form.
            If Date.TryParse(x, culture, style, date1) And Date.TryParse(y, culture, style, date2) Then
                ' Maps the sign of Date.Compare onto exactly -1, 0 or 1.
                If Date.Compare(date1, date2) > 0 Then
                    Compare = 1
                ElseIf Date.Compare(date1, date2) = 0 Then
                    Compare = 0
                ElseIf Date.Compare(date1, date2) < 0 Then
                    Compare = -1
                End If
            Else
                'If One of the given formats is not a date Return 0 to not change the order
                Compare = 0
            End If
        End Function
    End Class
    ''' <summary>
    ''' Base column comparer over ListViewItem objects, in the IComparer form that a ListView's
    ''' ListViewItemSorter expects.
    ''' </summary>
    Public Class ListViewColumnSorter : Implements System.Collections.IComparer
        ''' <summary>
        ''' Indexes of columns whose text is compared as dates; the list is empty after
        ''' construction, so every column starts out in natural text order.
        ''' </summary>
        Public DateTimeColumns As List(Of Integer)
        ''' <summary>
        ''' Public field behind SortColumn; the subclasses read it directly.
        ''' </summary>
        Public ColumnToSort As Integer = 0
        ''' <summary>
        ''' With the default None, Compare returns 0 for every pair, so nothing is reordered until
        ''' Order is set.
        ''' </summary>
        Public OrderOfSort As SortOrder = SortOrder.None
        Public ObjectCompare As New NaturalObjectSorter
        Public DateCompare As New DatetimeSorter
        Public Sub New()
            DateTimeColumns = New List(Of Integer)
        End Sub
        ' Return the result of the comparison "e1" to "e2", according to the form
        ' public in Icomparer: If e1 is the smaller, -1 is returned. If equal, ReturnS
        ' 0 returns, If e1 is the bigger, 1 is returned.
        Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
              Implements System.Collections.IComparer.Compare
            ' Any exception, such as an argument that is not a ListViewItem or a column index
            ' beyond an item's SubItems, makes the pair compare as equal.
            Try
                Dim listX, listY As ListViewItem
                listX = x
                listY = y
                Dim returnVal As Integer
                ' Date columns go through DatetimeSorter; every other column goes through natural
                ' order, so "10" sorts after "9".
                If DateTimeColumns.Contains(ColumnToSort) Then
                    returnVal = DateCompare.Compare(listX.SubItems(ColumnToSort).Text, listY.SubItems(ColumnToSort).Text)
                Else
                    returnVal = ObjectCompare.Compare(listX.SubItems(ColumnToSort).Text, listY.SubItems(ColumnToSort).Text)
                End If
                ' Determine Return Value-counts Based of the Sort
                ' Direction.

                If OrderOfSort = SortOrder.Ascending Then
                    Return returnVal
                ElseIf OrderOfSort = SortOrder.Descending Then
                    ' Negating the result turns ascending into descending: a 1 for "b" against "a"
                    ' becomes -1.
                    Return -returnVal
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ' Gets Or sets the column number to Sort.
        Public Property SortColumn() As Integer
            Get
                Return ColumnToSort
            End Get
            Set(ByVal Value As Integer)
                ColumnToSort = Value
            End Set
        End Property

        ' Gets Or sets the order of sort To use.
        Public Property Order() As SortOrder
            Get
                Return OrderOfSort
            End Get
            Set(ByVal Value As SortOrder)
                OrderOfSort = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Converts both objects to strings and compares them in natural order; a Nothing argument
    ''' throws on ToString, and the ListView sorters catch that and return 0.
    ''' </summary>
    Public Class NaturalObjectSorter : Implements System.Collections.Generic.IComparer(Of Object)


        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.Generic.IComparer(Of Object).Compare
            Dim xStr As String = x.ToString()
            Dim yStr As String = y.ToString()
            ' For example, "item9" against "item10" gives a negative value, so item9 comes first.
            Return StrCmpLogicalW(xStr, yStr)
        End Function

    End Class
    ''' <summary>
    ''' Uses fixed rules for columns 3, 4 and 5 and natural text order for every other column; it
    ''' never consults DateTimeColumns.
    ''' </summary>
    Public Class LPresenzeSorter : Inherits ListViewColumnSorter
        Public DateTimeSorter As DatetimeSorter
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            Try
                Dim listX, listY As ListViewItem
                listX = x
                listY = y
                Dim returnVal As Integer
                Select Case ColumnToSort
                    ' Column 4 sorts by its own text and breaks ties with column 5; column 5 does
                    ' the reverse.
                    Case 4
                        'Ora start: se ora e minuti sono uguali return è 0, altrimenti è la differenza tra i due
                        returnVal = ObjectCompare.Compare(listX.SubItems(4).Text, listY.SubItems(4).Text)
                        If returnVal = 0 Then
                            returnVal = ObjectCompare.Compare(listX.SubItems(5).Text, listY.SubItems(5).Text)
                        End If
                    Case 5
                        returnVal = ObjectCompare.Compare(listX.SubItems(5).Text, listY.SubItems(5).Text)
                        If returnVal = 0 Then
                            returnVal = ObjectCompare.Compare(listX.SubItems(4).Text, listY.SubItems(4).Text)
                        End If
                    Case 3
                        Dim x_codeType, y_codeType As Integer
                        ' The Tag of subitem 3 holds a code type number; a Tag of Nothing or 0
                        ' converts to 0 and is then treated as LoginAziendale.
                        x_codeType = listX.SubItems(3).Tag 'CodeType
                        If x_codeType = 0 Then x_codeType = (UtilTimeSheetNamespace.MY_TimeSheetClass.CodeType.LoginAziendale)
                        y_codeType = listY.SubItems(3).Tag 'CodeType
                        If y_codeType = 0 Then y_codeType = (UtilTimeSheetNamespace.MY_TimeSheetClass.CodeType.LoginAziendale)
                        'tipo record
                        returnVal = ObjectCompare.Compare(x_codeType, y_codeType)
                        If returnVal = 0 Then
                            returnVal = ObjectCompare.Compare(listX.SubItems(4).Text, listY.SubItems(4).Text)
                        End If
                    Case Else
                        returnVal = ObjectCompare.Compare(listX.SubItems(ColumnToSort).Text, listY.SubItems(ColumnToSort).Text)
                End Select
                ' Determine Return Value-counts Based of the Sort
                ' Direction.
                If OrderOfSort = SortOrder.Ascending Then
                    Return returnVal
                ElseIf OrderOfSort = SortOrder.Descending Then
                    Return -returnVal
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Compares the chosen column in natural text order only, ignoring DateTimeColumns.
    ''' </summary>
    Public Class listUtentiDBSorter : Inherits ListViewColumnSorter
        Public DateTimeSorter As DatetimeSorter
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            Try
                Dim listX, listY As ListViewItem
                listX = x
                listY = y
                Dim returnVal As Integer
                returnVal = ObjectCompare.Compare(listX.SubItems(ColumnToSort).Text, listY.SubItems(ColumnToSort).Text)
                ' Determine Return Value-counts Based of the Sort
                ' Direction.
                If OrderOfSort = SortOrder.Ascending Then
                    Return returnVal
                ElseIf OrderOfSort = SortOrder.Descending Then
                    Return -returnVal
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Column 2 may hold either one date or a range written "start - end"; only the part before the
    ''' first hyphen is compared, as a date.
    ''' </summary>
    Public Class LAssenzeSpecialSorter : Inherits ListViewColumnSorter
        Private DateSorter As New DatetimeSorter
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            Try
                Dim listX, listY As ListViewItem
                listX = x
                listY = y
                Dim returnVal As Integer
                If ColumnToSort = 2 Then
                    'Ora if date
                    Dim Date_xVal As String = listX.SubItems(2).Text
                    Dim Date_yVal As String = listY.SubItems(2).Text
                    If Date_xVal.Contains("-") Then
                        Date_xVal = Date_xVal.Split("-")(0).Trim
                    End If
                    If Date_yVal.Contains("-") Then
                        Date_yVal = Date_yVal.Split("-")(0).Trim
                    End If

                    ' If either trimmed part does not parse as a date, the pair compares as 0.
                    returnVal = DateSorter.Compare(Date_xVal, Date_yVal)
                Else
                    returnVal = ObjectCompare.Compare(listX.SubItems(ColumnToSort).Text, listY.SubItems(ColumnToSort).Text)
                End If
                ' Determine Return Value-counts Based of the Sort
                ' Direction.
                If OrderOfSort = SortOrder.Ascending Then
                    Return returnVal
                ElseIf OrderOfSort = SortOrder.Descending Then
                    Return -returnVal
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class


    'Comparer for sorting utenti in usersList/Device creation
    Public Class simpleListviewSorter
        Implements System.Collections.IComparer

        ' The column number to sort on.
        Private m_ColumnNumber As Integer
        ' Sort in ascending or descending order?
        Private m_SortOrder As SortOrder

        ' Make a sorter for a particular column and sort order.
        Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
            ' Save the values.
            m_ColumnNumber = column_number
            m_SortOrder = sort_order
        End Sub

        ' Compare the items.
        Public Function Compare(ByVal x As Object, ByVal y As Object) _
            As Integer Implements System.Collections.IComparer.Compare
            ' DirectCast throws if an argument is not a ListViewItem, and there is no catch here,
            ' unlike in the ListViewColumnSorter family.
            Dim item_x As ListViewItem = DirectCast(x, ListViewItem)
            Dim item_y As ListViewItem = DirectCast(y, ListViewItem)

            Dim string_x As String
            ' Items with too few subitems compare as empty text instead of throwing.
            If (item_x.SubItems.Count <= m_ColumnNumber) Then
                string_x = ""
            Else
                string_x = item_x.SubItems(m_ColumnNumber).Text
            End If

            Dim string_y As String
            If (item_y.SubItems.Count <= m_ColumnNumber) Then
                string_y = ""
            Else
                string_y = item_y.SubItems(m_ColumnNumber).Text
            End If

            If m_SortOrder = SortOrder.Ascending Then
                ' Both values must pass the same test: "10" against "9" compares as numbers and
                ' gives a positive result, while "5" against "abc" falls through to string
                ' comparison.
                If IsNumeric(string_x) And IsNumeric(string_y) Then
                    Return CDbl(string_x).CompareTo(CDbl(string_y))
                ElseIf IsDate(string_x) And IsDate(string_y) Then
                    Return Date.Parse(string_x).CompareTo(Date.Parse(string_y))
                Else
                    ' String.Compare uses the current culture, not the natural digit order of the
                    ' other sorters.
                    Return String.Compare(string_x, string_y)
                End If
            Else
                ' Descending order swaps the operands instead of negating the result.
                If IsNumeric(string_x) And IsNumeric(string_y) Then
                    Return CDbl(string_y).CompareTo(CDbl(string_x))
                ElseIf IsDate(string_x) And IsDate(string_y) Then
                    Return Date.Parse(string_y).CompareTo(Date.Parse(string_x))
                Else
                    Return String.Compare(string_y, string_x)
                End If
            End If
        End Function
    End Class


End Module
