' Holds the state of one export schema: its name, date range, selected objects, cached object,
' rule and export lists, and nine untyped memo slots. It is serialized with Newtonsoft.Json, and
' members marked JsonIgnore are left out. Bindable properties raise PropertyChanged by name.
' Progress, completion and change are reported through the CounterChanged, ExportFinished and
' ExportChanged events, which public Raise methods let outside code fire. The constructor treats
' an id of -1 as a new schema, giving it a default name, the current month as its range and an
' initialization call.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports telvetix.SMManager

Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' The form, the worker thread and its interrupt flag are runtime-only and are excluded from
    ''' the JSON.
    ''' </summary>
    <JsonIgnore>
    Public Property MainForm As Form
    <JsonIgnore>
    Public ThMain As Threading.Thread
    <JsonIgnore>
    Public ThInterrupt As Boolean = False
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Delegate Sub CounterChangedEventHandler(sender As Object, e As CounterChangedEventArgs)
    Public Delegate Sub ExportFinishedEventHandler(sender As Object, e As SEFinishedEventArgs)
    Public Delegate Sub ExportChangedEventHandler(sender As Object, e As EventArgs)
    Public Event CounterChanged As CounterChangedEventHandler
    Public Event ExportFinished As ExportFinishedEventHandler
    Public Event ExportChanged As ExportChangedEventHandler
#Region "Istanza e Proprietà"

    ''' <summary>
    ''' Events can only be raised from inside the declaring class, so these wrappers let callers
    ''' elsewhere fire them with this instance as the sender.
    ''' </summary>
    Public Sub RaiseCounterChanged(EventArgs As CounterChangedEventArgs)
        RaiseEvent CounterChanged(Me, EventArgs)
    End Sub
    Public Sub RaiseExportFinished(EventArgs As SEFinishedEventArgs)
        RaiseEvent ExportFinished(Me, EventArgs)
    End Sub
    Public Sub RaiseExportChanged(EventArgs As EventArgs)
        RaiseEvent ExportChanged(Me, EventArgs)
    End Sub
    Dim _ObjectTabItems As TabControlDataContainer
    Public ReadOnly Property ObjectTabItems As TabControlDataContainer
        Get
            Return _ObjectTabItems
        End Get
    End Property
    Dim _ExportCounter As Integer

    Private Property ExpCounter As Integer
        Get
            Return _ExportCounter
        End Get
        Set(value As Integer)
            ' Every assignment raises CounterChanged, even when the value is unchanged. Increment
            ' is the old value minus the new one, so going from 3 to 5 reports Counter 5 and
            ' Increment -2.
            Dim NewCounter As New CounterChangedEventArgs
            Dim Increment As Integer = _ExportCounter - value
            _ExportCounter = value
            NewCounter.Counter = _ExportCounter
            NewCounter.Increment = Increment
            Me.RaiseCounterChanged(NewCounter)
        End Set
    End Property
    ''' <summary>
    ''' These fields have no declared type, so they are Object. Their properties store any value
    ''' without raising PropertyChanged and are included in the JSON.
    ''' </summary>
    Dim _MemoOne
    Dim _MemoTwo
    Dim _MemoThree
    Dim _MemoFour
    Dim _MemoFive
    Dim _MemoSix
    Dim _MemoSeven
    Dim _MemoEight
    Dim _MemoNine

    Public Property MemoOne() As Object
        Get
            Return _MemoOne
        End Get
        Set(ByVal value As Object)
            _MemoOne = value
        End Set
    End Property

    Public Property MemoTwo() As Object
        Get
            Return _MemoTwo
        End Get
        Set(ByVal value As Object)
            _MemoTwo = value
        End Set
    End Property
    Public Property MemoThree() As Object
        Get
            Return _MemoThree
        End Get
        Set(ByVal value As Object)
            _MemoThree = value
        End Set
    End Property

    Public Property MemoFour() As Object
        Get
            Return _MemoFour
        End Get
        Set(ByVal value As Object)
            _MemoFour = value
        End Set
    End Property

    Public Property MemoFive() As Object
        Get
            Return _MemoFive
        End Get
        Set(ByVal value As Object)
            _MemoFive = value
        End Set
    End Property

    Public Property MemoSix() As Object
        Get
            Return _MemoSix
        End Get
        Set(ByVal value As Object)
            _MemoSix = value
        End Set
    End Property

    Public Property MemoSeven() As Object
        Get
            Return _MemoSeven
        End Get

        Set(ByVal value As Object)
            _MemoSeven = value
        End Set
    End Property

    Public Property MemoEight() As Object
        Get
            Return _MemoEight
        End Get
        Set(ByVal value As Object)
            _MemoEight = value
        End Set
    End Property

    Public Property MemoNine() As Object
        Get
            Return _MemoNine
        End Get
        Set(ByVal value As Object)
            _MemoNine = value
        End Set
    End Property


    'Controlla se il Tipo passato è selezionato nei Loop Type Selected
    Dim _LoopSelection As List(Of LoopType)
    ''' <summary>
    ''' Only a getter is exposed, but callers can still add or remove entries in the returned list.
    ''' </summary>
    Public ReadOnly Property LoopSelection As List(Of LoopType)
        Get
            Return _LoopSelection
        End Get
    End Property
    <JsonIgnore>
    Public Property Subject() As IUserDept
        Get
            Return _Subject
        End Get
        Set(value As IUserDept)
            _Subject = value
            ' The name string must match the property exactly or bound controls will not refresh.
            ' The event fires on every set, even when the value is the same.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Subject"))
        End Set
    End Property
    <JsonIgnore>
    Dim _Subject As IUserDept
    ''' <summary>
    ''' Questo Oggeto rappresenta l'oggetto presente nel Template di Export associato 
    ''' </summary>
    ''' <remarks>
    ''' Ad Ogni ISERepeatableContainer associo anche un oggetto di tipo Con i seguenti Comportamenti:
    ''' Non Editabile col doppio clic
    ''' E una foto spazza tutto quello che c'era delle modifiche Sull'ISERepeatableContainer
    ''' Si usa la foto perchè non devo editare l'orginale nel NodeSystem decreterebbe la sua sostituzione nel database
    ''' </remarks>

    Public Property SelectedInternalExportObject() As SE_Object
        Get
            Return _SelectedInternalExportObject
        End Get
        Set(value As SE_Object)
            _SelectedInternalExportObject = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedInternalExportObject"))
        End Set
    End Property
    Dim _SelectedInternalExportObject As SE_Object

    Public Property SelectedExportObject() As ISERepeatable
        Get
            Return _SelectedExportObject
        End Get
        Set(value As ISERepeatable)
            _SelectedExportObject = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedExportObject"))
        End Set
    End Property
    Dim _SelectedExportObject As ISERepeatable
    Public Property SchemaName() As String
        Get
            Return _SchemaName
        End Get
        Set(value As String)
            _SchemaName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SchemaName"))
        End Set
    End Property
    Dim _SchemaName As String
    ''' <summary>
    ''' Unlike the properties above, the two dates raise no PropertyChanged, so bindings see new
    ''' values only when they read them again.
    ''' </summary>
    <JsonIgnore>
    Public Property DateStart() As DateTime
        Get
            Return _DateStart
        End Get
        Set(ByVal value As DateTime)
            _DateStart = value
        End Set
    End Property
    Dim _DateStart As DateTime
    <JsonIgnore>
    Public Property DateEnd() As DateTime
        Get
            Return _DateEnd
        End Get
        Set(ByVal value As DateTime)
            _DateEnd = value
        End Set
    End Property
    Dim _DateEnd As DateTime
    <JsonIgnore>
    Public Property SelectedLoop As ISERepeatableContainer
    Private Property LoopDataNumber As Integer
    Public Property StaticCounter As Integer = 0
#End Region
#Region "Per Cache"
    ''' <summary>
    ''' -1 is the id the constructor treats as a new schema.
    ''' </summary>
    Public id_db As Integer = 0
    ''' <summary>
    ''' Of the list fields, InternalObject_List and ObjectExport_List go into the JSON, while
    ''' Object_List, Rule_List, LinkGetter and FilterDelegates are skipped. ObjectExport_List is a
    ''' BindingList, so bound controls are told of adds and removals.
    ''' </summary>
    <JsonIgnore>
    Public Object_List As New List(Of SE_Object)
    Public InternalObject_List As New List(Of SE_Object)
    Public ObjectExport_List As New BindingList(Of ISERepeatable)
    <JsonIgnore>
    Public Rule_List As New List(Of SE_Rule)
    <JsonIgnore>
    Public LinkGetter As Dictionary(Of LoopType, List(Of LoopType))
    <JsonIgnore>
    Public FilterDelegates As Dictionary(Of String, DelFilterData)
#End Region

    Public ExportFileSettings As SE_File
    ''' <summary>
    ''' Section argument for the GLS lookup of the default schema name.
    ''' </summary>
    Dim languageSection = "SmartExport"

    Public Sub New(Optional id_se_schema As Integer = -1, Optional Name As String = "")
        ' An empty name falls back to the text GLS returns for the key NewSchema in this section.
        If Name = "" Then
            Name = GLS(languageSection, "NewSchema")
        End If
        ' The name is set through the property, so PropertyChanged is raised, but nothing can be
        ' subscribed yet during construction.
        Me.SchemaName = Name
        id_db = id_se_schema
        If id_se_schema = -1 Then
            ' A new schema covers the current calendar month. The end is day 1 plus one month
            ' minus one day, so a 30-day month ends on day 30 and a 31-day month on day 31, both
            ' at midnight.
            DateStart = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
            DateEnd = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1).AddMonths(1).AddDays(-1)
        End If
        ' Init_SmartExportMethods runs only for new schemas, after the name and dates are set.
        ' With any other id the dates keep DateTime's default value.
        If id_se_schema = -1 Then Init_SmartExportMethods()


    End Sub

End Class
