Imports System.Windows.Forms
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Public Class ExtensionsTests

    <Fact>
    Public Sub Extensions_OnDatesListsAndControls_AndBordersOfAWorkbookWrittenAndReadBack()
        Dim wednesday As Date = #3/6/2024 2:30:00 PM#
        ' 6 March 2024 is a Wednesday. Weeks start on Monday unless another first day is passed.
        ' The expected values are midnight dates, so the 14:30 time is dropped from the results.
        Assert.Equal(#3/4/2024#, wednesday.StartOfWeek())
        Assert.Equal(#3/3/2024#, wednesday.StartOfWeek(DayOfWeek.Sunday))
        Assert.Equal(#3/10/2024#, wednesday.EndOfWeek())
        Assert.Equal(#3/1/2024#, wednesday.StartOfMonth())
        ' 2024 is a leap year, so the month of 10 February ends on the 29th.
        Assert.Equal(#2/29/2024#, #2/10/2024#.EndOfMonth())
        ' 14:30 on 6 March lies inside the span from midnight of the 6th to midnight of the 7th,
        ' but not in the span that starts on the 7th.
        Assert.True(wednesday.Between(#3/6/2024#, #3/7/2024#))
        Assert.False(wednesday.Between(#3/7/2024#, #3/8/2024#))

        Dim names As New Dictionary(Of String, Integer)
        names.IfExistsAdd("a", 1)
        ' IfExistsAdd only adds a missing key, so the second call finds "a" and leaves its value
        ' at 1.
        names.IfExistsAdd("a", 2)
        Assert.Equal(1, names("a"))
        Dim records As New Dictionary(Of Integer, List(Of TS_Record))
        ' Without a value, the call puts a new empty list under the key.
        records.IfExistsAdd(101)
        Assert.Empty(records(101))
        Dim lists As IList(Of ArrayList) = New List(Of ArrayList) From {New ArrayList From {1}}
        Dim copies = Clone(lists)
        ' Clone gives new inner lists, not the same instances, holding the same items.
        Assert.NotSame(lists(0), copies(0))
        Assert.Equal(1, copies(0)(0))
        Assert.Equal(6, Total({1, 2, 3}))

        Using form As New Form
            Dim panel As New Panel
            panel.Controls.Add(New TextBox)
            form.Controls.AddRange({panel, New TextBox, New Label})
            ' The text box inside the panel counts along with the one placed on the form, so the
            ' search goes below the first level of controls.
            Assert.Equal(2, FindByType(Of TextBox)(form).Count)
            Dim visited As Integer = 0
            ' Five calls means the form itself is visited along with the panel, the text box
            ' inside it and the two other controls.
            RecusiveAll(form, Sub(c) visited += 1)
            Assert.Equal(5, visited)
        End Using
        Using tree As New TreeView
            Dim child As New TreeNode("Office")
            tree.Nodes.Add(New TreeNode("General", {child}))
            Assert.True(ContainsNode(tree, child))
            ' Nodes are matched as instances, so a new node with the same text is not found in the
            ' tree.
            Assert.False(ContainsNode(tree, New TreeNode("Office")))
            ' The match is the child of "General", so the search walks below the top-level nodes.
            Assert.Same(child, SerachNodeByValue(tree, Function(n) n.Text = "Office"))
        End Using

        Dim file As New FileInfo(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx"))
        Try
            Using book As New ExcelPackage()
                Dim sheet = book.Workbook.Worksheets.Add("Report")
                sheet.Cells(2, 2).Value = "Anna"
                ' With the corners 2,2 and 4,3 taken as row, column, the block spans rows 2 to 4
                ' and columns 2 to 3. The asserts below show that only its outer edge gets lines.
                ApplyBorders(sheet, 2, 2, 4, 3, ExcelBorderStyle.Thin)
                book.SaveAs(file)
            End Using
            ' Reading the saved file back checks that the borders were written into the workbook,
            ' not only held in memory.
            Using book As New ExcelPackage(file)
                Dim sheet = book.Workbook.Worksheets("Report")
                Dim border = Function(r As Integer, c As Integer) sheet.Cells(r, c).Style.Border
                Assert.Equal("Anna", sheet.Cells(2, 2).Text)
                Assert.Equal({ExcelBorderStyle.Thin, ExcelBorderStyle.Thin, ExcelBorderStyle.None, ExcelBorderStyle.None},
                             {border(2, 2).Top.Style, border(2, 2).Left.Style, border(2, 2).Right.Style, border(2, 2).Bottom.Style})
                Assert.Equal({ExcelBorderStyle.Thin, ExcelBorderStyle.Thin, ExcelBorderStyle.None, ExcelBorderStyle.None},
                             {border(4, 3).Bottom.Style, border(4, 3).Right.Style, border(4, 3).Top.Style, border(4, 3).Left.Style})
                Assert.Equal({ExcelBorderStyle.Thin, ExcelBorderStyle.Thin}, {border(3, 2).Left.Style, border(3, 3).Right.Style})
            End Using
        Finally
            file.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub GetValid_TakesTheCalendarInForceOnTheDay_AlternateWeeksThenPriorityOrderAndId()
        Dim calendar = Function(id As Integer, priority As Integer, order As Integer, weeks As String) New TS_Calendar With {
            .IdSched = id, .Priority = priority, .Order = order, .StartDate = #1/1/2024#, .EndDate = #12/31/2024#,
            .AlternateWeeks = New TS_Calendar.Set1Structure(weeks)}

        ' One week on, one week off, counted from Monday 1 January.
        Dim everyOtherWeek As New List(Of TS_Calendar) From {calendar(1, 0, 0, "211")}
        ' 1 January 2024 is a Monday, so 3, 10 and 17 January fall in the first, second and third
        ' weeks.
        Assert.NotNull(everyOtherWeek.GetValid(#1/3/2024#))
        Assert.Null(everyOtherWeek.GetValid(#1/10/2024#))
        Assert.NotNull(everyOtherWeek.GetValid(#1/17/2024#))
        ' 3 January 2025 is after the end date, so no calendar is in force.
        Assert.Null(everyOtherWeek.GetValid(#1/3/2025#))

        Dim ranked As New List(Of TS_Calendar) From {calendar(1, 1, 0, "111"), calendar(2, 2, 0, "111"), calendar(3, 2, 0, "111"), calendar(4, 2, 1, "111"), calendar(5, 1, 9, "111")}
        ' Priority is compared first, so 5 loses despite its order of 9. Order then separates the
        ' three calendars with priority 2, and 4 wins.
        Assert.Equal(4, ranked.GetValid(#5/5/2024#).IdSched)
        ranked.RemoveAt(3)
        ' With 4 removed, 2 and 3 tie on priority and order, and the higher id, 3, is taken.
        Assert.Equal(3, ranked.GetValid(#5/5/2024#).IdSched)
    End Sub

End Class
