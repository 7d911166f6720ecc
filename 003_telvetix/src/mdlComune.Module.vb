Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports CModule

''' <summary>
''' The application's globals: the running application, its log prefix, theme and profile images,
''' the pool of device jobs, and the small helpers the library calls unqualified or as mdlComune.X.
''' </summary>
Public Module mdlComune

    ''' <summary>
    ''' The running application. The program's start creates it and sets tsglobal.Iapp and
    ''' Comune.APP to the same object.
    ''' </summary>
    Public APP As TS_Application

    ''' <summary>
    ''' Prefix of the log file names; one value with CModule's Comune.Logger_Prefix.
    ''' </summary>
    Public Property Logger_Prefix As String
        Get
            Return CModule.Classes.Moduli.Comune.Logger_Prefix
        End Get
        Set(value As String)
            CModule.Classes.Moduli.Comune.Logger_Prefix = value
        End Set
    End Property

    ''' <summary>
    ''' Devices are pinged before a connection unless the program was started with "noping".
    ''' </summary>
    Public MustPingDevice As Boolean = True

    ''' <summary>
    ''' Names of the profile levels (6, 4, 3, 2) in the application language; PreparaLangs fills it.
    ''' </summary>
    Public profile_names As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Images of the five profile levels, 64x64; TS_Application.Inizializza fills it.
    ''' </summary>
    Public il_profiles As ImageList

    ''' <summary>
    ''' The two themes of the main window, told apart by their Tag, which is what the INI keeps.
    ''' </summary>
    Public il_main_black As New ImageList With {.Tag = "black", .ColorDepth = ColorDepth.Depth32Bit}
    Public il_main_blue As New ImageList With {.Tag = "blue", .ColorDepth = ColorDepth.Depth32Bit}

    ''' <summary>
    ''' Date of the running build: the time the library's file was written.
    ''' </summary>
    Public ReadOnly Property TS_build_date As Date
        Get
            Return IO.File.GetLastWriteTime(GetType(mdlComune).Assembly.Location).Date
        End Get
    End Property

    Private _thPool As ThreadPoolForDevices
    Private ReadOnly thPoolLock As New Object

    ''' <summary>
    ''' The pool of device jobs, started on first use.
    ''' </summary>
    Public ReadOnly Property thPool As ThreadPoolForDevices
        Get
            SyncLock thPoolLock
                If _thPool Is Nothing Then _thPool = New ThreadPoolForDevices
                Return _thPool
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' One entry of a combo box bound to a list: the text shown and the value it stands for.
    ''' </summary>
    Public Class ComboElement
        Public Property text As String
        Public Property value As Object

        Public Sub New(text As String, value As Object)
            Me.text = text
            Me.value = value
        End Sub

        Public Overrides Function ToString() As String
            Return text
        End Function
    End Class

    ''' <summary>
    ''' The text of the index-th &lt;tag&gt;...&lt;/tag&gt; element of xml (0 is the first), or
    ''' default_value when there is no such element.
    ''' </summary>
    Public Function checkXMLval(tag As String, xml As String, index As Integer, default_value As Object) As Object
        If String.IsNullOrEmpty(xml) Then Return default_value
        Dim found As MatchCollection = Regex.Matches(xml, String.Format("<{0}>(.*?)</{0}>", Regex.Escape(tag)), RegexOptions.Singleline)
        If index < 0 OrElse index >= found.Count Then Return default_value
        Return found(index).Groups(1).Value
    End Function

#Region "Translations and log (CModule.tsglobal)"
    Public Function GLS(section As String, key As String) As String
        Return tsglobal.GLS(section, key)
    End Function

    Public Function GPS(section As String, key As String, ParamArray args() As Object) As String
        Return tsglobal.GPS(section, key, args)
    End Function

    Public Function GFG(key As String) As String
        Return tsglobal.GFG(key)
    End Function

    Public Sub WriteLog(text As String, Optional console As Boolean = False)
        tsglobal.WriteLog(text, console)
    End Sub

    ''' <summary>
    ''' Sleeps on the calling thread, noting the wait in the asynchronous operations log.
    ''' </summary>
    Public Sub LogTSleep(milliseconds As Integer, operation As String, module_name As String, stack As String, note As String, log As Boolean)
        tsglobal.LogSleep(milliseconds, operation, module_name, stack, note, log)
    End Sub
#End Region

    Public ReadOnly Property NL As String
        Get
            Return ToolKit.common.NL
        End Get
    End Property

    ''' <summary>
    ''' Runs FuncExecute on a task and waits for its result; the task is kept in localTask so the
    ''' next call can wait for a task still running (CModule's Comune.AsyncFunc).
    ''' </summary>
    Public Function AsyncFunc(Of T)(ByRef localTask As Threading.Tasks.Task, FuncExecute As Func(Of T)) As T
        Return CModule.Classes.Moduli.Comune.AsyncFunc(localTask, FuncExecute)
    End Function

    ''' <summary>
    ''' ISO 8601 week number: weeks start on Monday and week 1 holds the year's first Thursday, so
    ''' the last days of December may be in week 1 and the first days of January in week 52 or 53.
    ''' </summary>
    Public Function GetIso8601WeekOfYear(day As Date) As Integer
        ' The Thursday of the week decides its year, and the calendar's rule counts correctly on it.
        Dim dow As DayOfWeek = CultureInfo.InvariantCulture.Calendar.GetDayOfWeek(day)
        If dow >= DayOfWeek.Monday AndAlso dow <= DayOfWeek.Wednesday Then day = day.AddDays(3)
        Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(day, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Name of a loop kind in the application language (section SmartExport, key the kind's name);
    ''' combined kinds are joined with " + ".
    ''' </summary>
    Public Function LoopTypeToString(lt As LoopType) As String
        If lt = LoopType.Custom Then Return GLS("SmartExport", LoopType.Custom.ToString)
        Dim names As New List(Of String)
        For Each single_type As LoopType In [Enum].GetValues(GetType(LoopType))
            If single_type <> LoopType.Custom AndAlso lt.HasFlag(single_type) Then
                names.Add(GLS("SmartExport", single_type.ToString))
            End If
        Next
        Return String.Join(" + ", names)
    End Function

End Module
