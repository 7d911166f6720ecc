Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Public Class ScreenHelpersTests

    ''' <summary>
    ''' A panel the test presses with the mouse, as the user does.
    ''' </summary>
    Private Class Grip : Inherits Panel
        Public Sub Mouse(kind As String)
            ' The event carries position 0,0, so the drag has to follow Cursor.Position, which the
            ' test sets before each call.
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
            Select Case kind
                Case "down" : OnMouseDown(e)
                Case "move" : OnMouseMove(e)
                Case "up" : OnMouseUp(e)
            End Select
        End Sub
    End Class

    <Fact>
    Public Sub DraggableForm_FollowsTheCursorWhileAListedControlIsPressed()
        Using form As New DraggableForm With {.StartPosition = FormStartPosition.Manual, .Location = New Point(300, 200)}
            Dim grip As New Grip
            form.Controls.Add(grip)
            form.ApplyMouseDrag(grip)
            form.Show()
            Cursor.Position = New Point(500, 400)
            grip.Mouse("down")
            Cursor.Position = New Point(520, 430)
            grip.Mouse("move")
            ' The cursor moved by 20, 30 while the grip was pressed, so the form moved from 300,
            ' 200 by the same amount.
            Assert.Equal(New Point(320, 230), form.Location)
            grip.Mouse("up")
            Cursor.Position = New Point(600, 460)
            grip.Mouse("move")
            ' After the button is released, cursor moves leave the form where it is.
            Assert.Equal(New Point(320, 230), form.Location)
        End Using
    End Sub

    <Fact>
    Public Sub ControlPositioner_LaysOutTheVisibleControls_DownOrAcrossWithCheckBoxesCentred()
        Dim first As New Button With {.Size = New Size(80, 30)}
        Dim hidden As New Label With {.Size = New Size(50, 50), .Visible = False}
        Dim second As New Button With {.Size = New Size(60, 40)}
        Dim check As New CheckBox With {.Size = New Size(20, 14)}
        Dim positioner As New ControlPositioner
        For Each c As Control In {first, hidden, second, check}
            positioner.AddControl(c)
        Next

        ' The hidden label takes no space. The first button at 10, 10 is 30 high, so the second
        ' sits at 10 + 30 + 5 = 45 and the check box at 45 + 40 + 5 = 90, a gap of 5 each time.
        positioner.RepositionFromPoint(10, 10)
        Assert.Equal({New Point(10, 10), New Point(10, 45), New Point(10, 90)}, {first.Location, second.Location, check.Location})

        positioner.FlowDirection = PositionDirecton.LeftRight
        ' ReSize lays the controls out again from the same starting point, now across: 10 + 80 + 5
        ' = 95 and 95 + 60 + 5 = 160.
        positioner.ReSize()
        ' The check box sits on the middle of the button before it: 10 + 40 / 2 - (14 / 2 - 1) = 24.
        Assert.Equal({New Point(10, 10), New Point(95, 10), New Point(160, 24)}, {first.Location, second.Location, check.Location})
    End Sub

    <Fact>
    Public Sub TS_Ads_IsShownUntilItsIniEntrySaysOtherwise()
        Dim ini As String = Path.GetTempFileName()
        Try
            Dim ad As New TS_Ads With {.cod = "spring", .valid = True}
            ' When given a path, validate checks the ad's cod in that file, and with no entry
            ' there the ad is shown. Later calls without a path, and save_ini, use the same file.
            Assert.True(ad.validate(ini))
            ' save_ini writes the value under the cod, seen below as spring=0. A value of 0 hides
            ' the ad and 1 shows it again.
            ad.save_ini(0)
            Assert.False(ad.validate())
            Assert.Contains("spring=0", File.ReadAllText(ini))
            ad.save_ini(1)
            Assert.True(ad.validate())
            ' A false valid hides the ad whatever the INI says.
            ad.valid = False
            Assert.False(ad.validate())
        Finally
            File.Delete(ini)
        End Try
    End Sub

    Private Class ClickablePicture : Inherits myPictureBox
        Public Sub ClickIt()
            ' OnClick is protected, so the subclass calls it to stand for a user click.
            OnClick(EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub MyPictureBox_ClickTogglesTheHighlight_AndItsBorder()
        Using form As New Form, box As New ClickablePicture With {.Size = New Size(40, 30), .BackColor = Color.White}
            form.Controls.Add(box)
            form.Show()
            Using normal As New Bitmap(40, 30), highlighted As New Bitmap(40, 30)
                box.DrawToBitmap(normal, New Rectangle(0, 0, 40, 30))
                ' A click swaps the white back colour for light grey, and a second click further
                ' down brings white back.
                box.ClickIt()
                Assert.Equal(Color.LightGray, box.BackColor)
                box.DrawToBitmap(highlighted, New Rectangle(0, 0, 40, 30))
                ' The corner pixel is the border: green before the click and gray after. The
                ' middle pixel shows the light grey fill.
                Assert.Equal(Color.Green.ToArgb, normal.GetPixel(0, 0).ToArgb)
                Assert.Equal(Color.Gray.ToArgb, highlighted.GetPixel(0, 0).ToArgb)
                Assert.Equal(Color.LightGray.ToArgb, highlighted.GetPixel(20, 15).ToArgb)
            End Using
            box.ClickIt()
            Assert.Equal(Color.White, box.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ListViewColumnSorter_SortsInNaturalOrder_AndDateColumnsAsDates()
        Using form As New Form, list As New ListView With {.View = View.Details}
            form.Controls.Add(list)
            form.Show()
            list.Columns.Add("Name")
            list.Columns.Add("Day")
            For Each row In {({"item10", "15/06/2023"}), ({"item2", "02/01/2024"}), ({"Item1", "10/12/2023"})}
                list.Items.Add(New ListViewItem(row))
            Next
            Dim names = Function() list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray

            InitSortWithDates(list, 0, SortOrder.Ascending, 1)
            ' Natural order ignores case and compares numbers by value, so 2 comes before 10.
            Assert.Equal({"Item1", "item2", "item10"}, names())
            SortByColumn(list, 1)
            ' The date column is read day first: 15 June 2023, 10 December 2023, 2 January 2024.
            ' Sorted as plain text, "02/01/2024" would have come first.
            Assert.Equal({"item10", "Item1", "item2"}, names())
            SortByColumn(list, 1)
            ' A second sort on the same column reverses the order.
            Assert.Equal({"item2", "Item1", "item10"}, names())
        End Using
    End Sub

    ''' <summary>
    ''' The first sort of a list without a sorter takes its first column; the simple sorter reads
    ''' numbers in the culture's format (Italian: "1.000" is a thousand).
    ''' </summary>
    <Fact>
    Public Sub ListSorters_FirstSortTakesTheFirstColumn_SimpleSorterReadsNumbersInTheCulturesFormat()
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Using form As New Form, list As New ListView With {.View = View.Details}
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
            form.Controls.Add(list)
            form.Show()
            list.Columns.Add("Hours")
            For Each Hours In {"20", "1.000", "5"}
                list.Items.Add(Hours)
            Next
            Dim texts = Function() list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
            SortByColumn(list)
            ' The default sort puts "1.000" before 5 and 20, so it does not read it as a thousand.
            Assert.Equal({"1.000", "5", "20"}, texts())
            list.ListViewItemSorter = New simpleListviewSorter(0, SortOrder.Ascending)
            list.Sort()
            ' The simple sorter reads "1.000" in Italian format as 1000, placing it last.
            Assert.Equal({"5", "20", "1.000"}, texts())
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = Culture
    End Sub

    <Fact>
    Public Sub Check_SAP_version_AcceptsTheRuntimeFromP22_InTheAssemblyCache()
        Dim root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim oldRoot As String = Environment.GetEnvironmentVariable("systemroot")
        ' Pointing systemroot at an empty temporary folder makes the check look in an assembly
        ' cache that the test builds itself.
        Environment.SetEnvironmentVariable("systemroot", root)
        Try
            Dim engine As String = Path.Combine(root, "assembly", "GAC_MSIL", "CrystalDecisions.CrystalReports.Engine")
            ' With no engine folder present, no runtime is found.
            Assert.False(Check_SAP_version())
            Directory.CreateDirectory(Path.Combine(engine, "13.0.2000.0__692fbea5521e1304"))
            Assert.False(Check_SAP_version())
            ' GetAssembly returns the folder whose version part matches, here the only one
            ' present.
            Assert.Equal("13.0.2000.0__692fbea5521e1304", Path.GetFileName(GetAssembly(GACKey.SAP_CR.CR_X86_Engine, "13.0.2000.0")))
            ' A build of the base with a longer last part is still below P22.
            Directory.CreateDirectory(Path.Combine(engine, "13.0.2000.10__692fbea5521e1304"))
            Assert.False(Check_SAP_version())
            Directory.CreateDirectory(Path.Combine(engine, "13.0.4000.0__692fbea5521e1304"))
            ' Raising the third part to 4000 is what makes the check pass. The folders stay empty,
            ' so their names alone decide.
            Assert.True(Check_SAP_version())
        Finally
            Environment.SetEnvironmentVariable("systemroot", oldRoot)
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub WinApiHelpers_Mono_DrawingPausedAndResumed_DoubleBuffered_ListScrolledToARow()
        Using form As New Form With {.Size = New Size(300, 200)}, list As New ListView With {.View = View.Details, .Dock = DockStyle.Fill}
            form.Controls.Add(list)
            form.Show()
            list.Columns.Add("Row")
            SuspendDrawing(list)
            For i As Integer = 0 To 99
                list.Items.Add("row " & i)
            Next
            ResumeDrawing(list)
            DoubleBuffering(list, True)
            ' GetStyle is protected, so it is called through reflection to read the style that
            ' DoubleBuffering set.
            Dim getStyle = GetType(Control).GetMethod("GetStyle", BindingFlags.Instance Or BindingFlags.NonPublic)
            Assert.True(getStyle.Invoke(list, New Object() {ControlStyles.OptimizedDoubleBuffer}))

            ' The 300 by 200 form shows far fewer than 100 rows, so scrolling to 60 brings index
            ' 59 into view and takes the first row out.
            SetControlScrollPos(list, 60)
            Assert.True(list.ClientRectangle.IntersectsWith(list.Items(59).Bounds))
            Assert.False(list.ClientRectangle.IntersectsWith(list.Items(0).Bounds))
        End Using
    End Sub

End Class
