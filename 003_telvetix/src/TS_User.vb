' Represents a user that loads its own schedule calendars, absences and records from MySQL and can
' renumber itself across the record tables. The file also holds a node type that decides whether a
' user or department is included, through direct flags or upper-area associations, and a log
' payload that is posted in the background. TS_User exposes its database id, number and department
' through IUserDept, so tree code can treat users and departments alike. FillCalendars and
' GetUserRecords open a connection when none is passed and close only that one. InheritanceNode
' needs GetUpperAssociations to run before State or IsValid is read.
Imports telvetix.mdlTS
Imports System.Text
Imports System.Threading
Imports CMITech.Client
Imports Newtonsoft.Json
Imports ToolKit

Public Class TS_User
    Inherits CTS_User
    Implements ITS_Rules
    Implements IUserDept

    Private ReadOnly Property IUserDept_type As UserDeptType Implements IUserDept.type
        Get
            Return UserDeptType.User
        End Get
    End Property

#Region "User Identification"
    ''' <summary>
    ''' idUser keeps its value in this field rather than in the base class, so this override alone
    ''' decides what idUser returns.
    ''' </summary>
    Private _idUser As Integer

    Public Overrides Property idUser As Integer
        Get
            Return _idUser
        End Get
        Set(value As Integer)
            _idUser = value
        End Set
    End Property

    Public Overrides Property idUser_db As Integer
        Get
            Return MyBase.idUser_db
        End Get
        Set(value As Integer)
            MyBase.idUser_db = value
        End Set
    End Property
    Public Overrides Property idDept As Integer
        Get
            Return MyBase.idDept
        End Get
        Set(value As Integer)
            MyBase.idDept = value
        End Set
    End Property

    ''' <summary>
    ''' As a tree subject a user is known by its database id; its number is the terminal user
    ''' number and its parent is its department.
    ''' </summary>
    Private Property IUserDept_id As Integer Implements IUserDept.id
        Get
            Return idUser_db
        End Get
        Set(value As Integer)
            idUser_db = value
        End Set
    End Property

    Private Property IUserDept_num As Integer Implements IUserDept.num
        Get
            Return idUser
        End Get
        Set(value As Integer)
            idUser = value
        End Set
    End Property

    Private Property IUserDept_parent_id As Integer Implements IUserDept.parent_id
        Get
            Return idDept
        End Get
        Set(value As Integer)
            idDept = value
        End Set
    End Property

#End Region

#Region "Rules Propeties"
    Private _RoundRules As TS_Rule
    ''' <summary>
    ''' JsonIgnore keeps the rule set out of JSON written by Newtonsoft. Calendars has no such
    ''' attribute and is serialized.
    ''' </summary>
    <JsonIgnore>
    Public Property RoundRules As TS_Rule
        Get
            Return _RoundRules
        End Get
        Set(value As TS_Rule)
            _RoundRules = value
        End Set
    End Property
    Public Overrides ReadOnly Property FullName As String Implements IUserDept.FullName
        Get
            Return MyBase.FullName
        End Get
    End Property

    ''' <summary>
    ''' One auto property backs both interfaces, so ITS_Rules and IUserDept callers see the same
    ''' list instance.
    ''' </summary>
    Public Property Calendars As List(Of TS_Calendar) Implements ITS_Rules.Calendars, IUserDept.Calendars

    Private _CalculationOptions As TS_CalculationSettings
    <JsonIgnore>
    Public Property CalculationOptions As TS_CalculationSettings Implements ITS_Rules.CalculationOptions
        Get
            Return _CalculationOptions
        End Get
        Set(value As TS_CalculationSettings)
            _CalculationOptions = value
        End Set
    End Property


    Private _Absences As List(Of mdlData.UserSchedulesEx)
    <JsonIgnore>
    Public Property Absences As List(Of mdlData.UserSchedulesEx) Implements IUserDept.Absences
        Get
            Return _Absences
        End Get
        Set(value As List(Of mdlData.UserSchedulesEx))
            _Absences = value
        End Set
    End Property


#End Region

#Region "Constructors"
    Sub New()
        MyBase.New()
    End Sub

    Sub New(dr As DataRow)
        MyBase.New(dr)
    End Sub

    Sub New(UserID As Integer)
        MyBase.New(UserID)
    End Sub

    Sub New(UserID As Integer, idDB As Boolean)
        MyBase.New(UserID, idDB)
    End Sub

    Sub New(UserID As Integer, idDB As Boolean, cn As Devart.Data.MySql.MySqlConnection)
        MyBase.New(UserID, idDB, cn)
    End Sub
#End Region

    Public Property IsMinimal As Boolean Implements IUserDept.IsMinimal
        Get
            Return MyBase.IsMinimal
        End Get
        Set(value As Boolean)
            MyBase.IsMinimal = value
        End Set
    End Property

    Public Sub FillCalendars(StartDate As Date, EndDate As Date) Implements IUserDept.FillCalendars
        FillCalendars(Nothing, StartDate, EndDate)
    End Sub

    ''' <summary>
    ''' Replaces Calendars with a new list built from ts_schedules rows of type User for this user's
    ''' database id. When both dates are given, only schedules overlapping the range are kept.
    ''' </summary>
    Public Sub FillCalendars(Optional ByVal Conn As Devart.Data.MySql.MySqlConnection = Nothing,
                             Optional ByVal StartDate As Nullable(Of Date) = Nothing,
                             Optional ByVal EndDate As Nullable(Of Date) = Nothing)

        ' The type filter stops a department row with the same numeric id from being loaded as
        ' this user's schedule.
        Dim Sql As String = String.Format("Select IdPlan,IdDeptUser From ts_schedules where IdDeptUser = @IdUser and TypeDeptUser = {0}", CInt(UserDeptType.User))
        Dim args As Object()
        ' If either date is missing, no date filter is applied and every schedule of the user is
        ' loaded.
        If StartDate IsNot Nothing AndAlso EndDate IsNot Nothing Then
            ' Keeps overlapping intervals. A schedule running from day 10 to day 20 matches a
            ' range from day 15 to day 25, but not a range from day 21 to day 30, because its end
            ' falls before that start.
            Sql &= " And NOT(StartDate > @EndDate or EndDate < @StartDate)"
            ' Values are listed in the order their parameters appear in the text: @IdUser,
            ' @EndDate, @StartDate.
            args = {idUser_db, EndDate, StartDate}
        Else
            args = {idUser_db}
        End If

        Calendars = New List(Of TS_Calendar)
        ' A connection passed in by the caller is left open. Only one opened here is closed in
        ' Finally, even if loading a calendar throws.
        Dim CloseConn As Boolean = Conn Is Nothing
        If Conn Is Nothing Then Conn = mysql.NewCN(True)
        Try

        With mysql.FillDT(Sql, Conn, args)
            For Each dr As DataRow In .Rows
                ' Each calendar loads through the same connection. All calendars of this user get
                ' the same Order, the department id plus one (for example 5 when idDept is 4).
                Dim c As New TS_Calendar(dr("IdPlan"), Conn)
                'To sort calendars
                c.Order = idDept + 1

                Calendars.Add(c)
            Next
        End With
        Finally
            If CloseConn Then
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        Calendars = Calendars
    End Sub

    Public Sub FillAbsences(Date1 As Date, Date2 As Date) Implements IUserDept.FillAbsences

        Using cn = mysql.NewCN(False)
            FillAbsences(cn, Date1, Date2)
        End Using
    End Sub
    ''' <summary>
    ''' Empties any existing list and adds one UserSchedulesEx covering Date1 to Date2. After the
    ''' call Absences holds exactly that one item.
    ''' </summary>
    Public Sub FillAbsences(ByRef cn As Devart.Data.MySql.MySqlConnection, Date1 As Date, Date2 As Date)
        If Absences Is Nothing Then Absences = New List(Of mdlData.UserSchedulesEx)
        Absences.Clear()
        Absences.Add(New mdlData.UserSchedulesEx(cn, idUser_db, Date1, Date2, True))
    End Sub

    Public Function GetUserRecords(PeriodStart As Date, PeriodEnd As Date, Selection As RecordDirections, ExtraData As RecordExtraInformation, Optional SqlConnection As Devart.Data.MySql.MySqlConnection = Nothing) As List(Of TS_Record)
        Dim Records As New List(Of TS_Record)
        Dim CloseConn As Boolean = False
        If SqlConnection Is Nothing Then
            SqlConnection = mysql.NewCN(False)
            CloseConn = True
        End If
        ' Finally still runs on the early empty return and after Return Records, so a connection
        ' opened here is always closed.
        Try

        'Creo la stringa della query
        Dim SqlQuery As String = mdlTS.Helper_GetRecordsQuery(Me, PeriodStart, PeriodEnd, Selection, ExtraData)

        ' If the global stop flag is already set, the query is skipped entirely. The bounds are
        ' then sent as text in yyyy-MM-dd HH:mm:ss form.
        If CModule.tsglobal.STOP_ALL Then Return New List(Of TS_Record)
        'Eseguo la Query di estrazione dei records
        With mysql.FillDT(SqlConnection, SqlQuery, PeriodStart.ToString("yyyy-MM-dd HH:mm:ss"), PeriodEnd.ToString("yyyy-MM-dd HH:mm:ss"))
            For Each dr As DataRow In .Rows
                Dim rec As New TS_Record
                ' ExtraData tells FillFromDR which optional columns the query built by
                ' Helper_GetRecordsQuery added.
                rec.FillFromDR(dr, ExtraData)
                Records.Add(rec)
                ' A stop raised mid-read ends the loop after the current row, so callers can
                ' receive a partial list.
                If CModule.tsglobal.STOP_ALL Then Exit For
            Next
        End With
        Return Records
        Finally
            If CloseConn = True Then
                SqlConnection.Close()
                SqlConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Moves this user's idUser to a new number in the records, pending, shadow, history, bio and
    ''' users tables in one batch. Returns False when no free number is found. A nonzero new_idUser
    ''' is used as given, without the lookup.
    ''' </summary>
    Public Overloads Function Update_idUser(cn As Devart.Data.MySql.MySqlConnection, Optional new_idUser As Integer = 0, Optional start_value As Integer = 1001) As Boolean

        'Update records - RECORDS - RECORDS_PENDING - RECORDS_HISTORY - RECORDS_SHADOW - USERSBIO
        'Verifico che il nuovo idUser non esista sulla tabella ts_users

        If new_idUser = 0 Then
            ' Takes the first number from start_value upward that no ts_users row uses. With 1001
            ' and 1002 taken, 1003 is chosen. The loop stops before testing 999999, so the default
            ' search covers 1001 to 999998.
            Do Until start_value >= 999999
                If common.IsDBNullOrNothing(mysql.Scalar(cn, "SELECT id FROM ts_users WHERE idUser = @id", start_value)) Then
                    new_idUser = start_value
                    Exit Do
                End If
                start_value += 1
            Loop

            'Verifica di non aver superato un valore massimmo
            If new_idUser = 0 Or new_idUser > 999999 Then Return False

        End If

        ' ts_users is updated last, after every table that refers to the old number.
        Dim sb As New Text.StringBuilder("UPDATE ts_records SET idUser = @newId WHERE idUser = @oldId;")
        sb.Append("UPDATE ts_records_pending SET idUser = @newId WHERE idUser = @oldId;")
        sb.Append("UPDATE ts_records_shadow SET idUser = @newId WHERE idUser = @oldId;")
        sb.Append("UPDATE ts_records_history SET idUser = @newId WHERE idUser = @oldId;")
        sb.Append("UPDATE ts_users_bio SET idUser = @newId WHERE idUser = @oldId;")
        sb.Append("UPDATE ts_users SET idUser = @newId WHERE idUser = @oldId;")

        ' @newId and @oldId are bound in that order, and @oldId is the idUser still held in
        ' memory.
        Dim ris = mysql.Execute(cn, sb.ToString, new_idUser, idUser)
        ' The in-memory number changes only when the batch reports success, so a failed update
        ' leaves the object matching the old rows.
        If ris Then idUser = new_idUser
        Return ris

    End Function


End Class

''' <summary>
''' Holds the inclusion decision for one user or department. It is either bound to an IUserDept
''' subject or built as a bare type with an inherit flag.
''' </summary>
Public Class InheritanceNode
    Private _UDType As UserDeptType
    Private _CanInherit As Boolean
    Private _IsAuth As Boolean
    Private _IsAuthFromUpperArea As Boolean
    Private _IsExcluded As Boolean
    Private _IsExcludedFromUpperArea As Boolean
    ''' <summary>
    ''' With a subject, its type wins and assignments are ignored. The stored type is used only for
    ''' bare nodes.
    ''' </summary>
    Public Property type As UserDeptType
        Get
            If subject IsNot Nothing Then Return subject.type
            Return _UDType
        End Get
        Set(value As UserDeptType)
            If subject Is Nothing Then
                _UDType = value
            End If
        End Set
    End Property

    Public Property CanInherit As Boolean
        Get
            Return _CanInherit
        End Get
        Set(value As Boolean)
            _CanInherit = value
        End Set
    End Property

    ''' <summary>
    ''' Clears subject first so that the type assignment below is stored rather than dropped.
    ''' </summary>
    Public Sub New(UD As UserDeptType, InHeritCheck As Boolean)
        'subit di solito non c'è quando si fa un inheritance Array per utente
        'è utile quando si faa un confronto con l'associazione di gruppi
        subject = Nothing

        type = UD
        Me.CanInherit = InHeritCheck
    End Sub

    ''' <summary>
    ''' A bare node reports id 0. GetUpperAssociations matches on this id, so it cannot find an
    ''' association whose ud_id is nonzero.
    ''' </summary>
    ReadOnly Property id As Integer
        Get
            Return If(subject Is Nothing, 0, subject.id)
        End Get
    End Property

    Public Property IsAuth As Boolean
        Get
            IsAuth = _IsAuth
        End Get
        Set(value As Boolean)
            _IsAuth = value
        End Set
    End Property


    Public Property IsAuthFromUpperArea As Boolean
        Get
            IsAuthFromUpperArea = _IsAuthFromUpperArea
        End Get
        Set(value As Boolean)
            _IsAuthFromUpperArea = value
        End Set
    End Property


    Public Property IsExcluded As Boolean
        Get
            IsExcluded = _IsExcluded
        End Get
        Set(value As Boolean)
            _IsExcluded = value
        End Set
    End Property

    Public Property IsExcludedFromUpperArea As Boolean
        Get
            IsExcludedFromUpperArea = _IsExcludedFromUpperArea
        End Get
        Set(value As Boolean)
            _IsExcludedFromUpperArea = value
        End Set
    End Property

    Public Property UpperAreaName As String = ""

    ''' <summary>
    ''' Checks flags in fixed priority: direct authorization, direct exclusion, upper-area
    ''' authorization, upper-area exclusion, then inheritance. For example, a node both authorized
    ''' and excluded directly is Valid_Forced, and one excluded from an upper area with CanInherit
    ''' True is Invalid_Forced_Upper_Area.
    ''' </summary>
    Public ReadOnly Property State As EInheritanceNodeState
        Get
            If IsAuth Then Return EInheritanceNodeState.Valid_Forced
            If IsExcluded Then Return EInheritanceNodeState.Invalid_Forced
            If IsAuthFromUpperArea Then Return EInheritanceNodeState.Valid_Forced_Upper_Area
            If IsExcludedFromUpperArea Then Return EInheritanceNodeState.Invalid_Forced_Upper_Area
            If CanInherit Then Return EInheritanceNodeState.Valid_Inherit
            Return EInheritanceNodeState.Invalid_NoInherit
        End Get
    End Property
    ''' <summary>
    ''' Valid means any Valid_ state. Both Invalid_ states and Invalid_NoInherit are not valid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return State = EInheritanceNodeState.Valid_Forced OrElse
                   State = EInheritanceNodeState.Valid_Inherit OrElse
                   State = EInheritanceNodeState.Valid_Forced_Upper_Area
        End Get
    End Property

    Public Property subject As IUserDept

    Public Sub New(subject As IUserDept)
        Me.subject = subject
    End Sub

    ''' <summary>
    ''' Applies to this node the association matching its type and id, taken from the outer area
    ''' lists. Nodes with a direct authorization or exclusion, or an empty array, are left
    ''' unchanged.
    ''' </summary>
    Public Sub GetUpperAssociations(Associations() As List(Of Tree_UD_Association), ChildrenChecked As Boolean)

        Dim ad As List(Of Tree_UD_Association)
        Dim ua As Tree_UD_Association = Nothing
        'Ricerca all'interno di AreeEsterne Forzate
        If Not IsAuth AndAlso Not IsExcluded AndAlso Associations.Count > 0 Then
            ' Scans from the second-to-last list toward index 0, and the first match found wins.
            ' With four lists, indexes 2, 1 and 0 are checked and index 3 is skipped.
            For i As Integer = UBound(Associations) - 1 To 0 Step -1
                ad = Associations(i)
                ua = ad.Where(Function(ItmC As Tree_UD_Association) ItmC.ud_type = Me.type AndAlso ItmC.ud_id = id).FirstOrDefault
                If ua IsNot Nothing Then Exit For
            Next
            If ua IsNot Nothing Then
                UpperAreaName = ua.ad_name
                ' Only the two authorizing and two excluding association kinds set a flag. Other
                ' kinds record just UpperAreaName.
                Select Case ua.assoc

                    Case AssociationType.Authorized, AssociationType.UserAdded
                        IsAuthFromUpperArea = True
                    Case AssociationType.Excluded, AssociationType.UserExcluded
                        IsExcludedFromUpperArea = True
                End Select
            End If
            ' AndAlso binds tighter than OrElse, and both direct flags are False here, so
            ' CanInherit becomes ChildrenChecked OrElse a match of kind InheritanceChecked.
            ' ChildrenChecked False with an InheritanceChecked match gives True.
            Me.CanInherit = ChildrenChecked AndAlso Not IsAuth AndAlso Not IsExcluded OrElse (ua IsNot Nothing AndAlso ua.assoc = AssociationType.InheritanceChecked)
        End If
    End Sub


    Public Overrides Function ToString() As String
        ' The id and type name are joined without a separator, for example 12User. A bare node
        ' gives type:flag, such as User:True.
        If Me.subject IsNot Nothing Then Return Me.subject.id & Me.type.ToString
        Return Me.type.ToString & ":" & Me.CanInherit.ToString
    End Function

End Class

#Region "update log"
''' <summary>
''' Payload whose public fields are serialized to JSON by Send. The action field names the operation
''' for the receiving end.
''' </summary>
Public Class UpdateLog
    Public action As String = "save_update_log"
    ''' <summary>
    ''' Field initializers run before either constructor body, so machine name and token are filled
    ''' in both cases.
    ''' </summary>
    Public pcname As String = My.Computer.Name
    Public pctoken As String = CModule.tsglobal.token
    Public version_from As Integer
    Public acc_cod As String
    Public acc_id As Integer
    Public acc_email As String


    ''' <summary>
    ''' Reads version and account from the application object. channel, cod_prod and sub_app stay 0
    ''' or Nothing on this path.
    ''' </summary>
    Public Sub New()
        version_from = mdlComune.APP.GetVersion(True).ToInt
        acc_cod = mdlComune.APP.Account.cod
        acc_id = mdlComune.APP.Account.id
        acc_email = mdlComune.APP.Account.email
    End Sub

    ''' <summary>
    ''' A null context leaves the account code and email Nothing and the id 0. Product code and
    ''' sub-app still come from the global application.
    ''' </summary>
    Public Sub New(context As AppContext, version As Integer, Optional channel As Integer = 1)
        Me.version_from = version
        Me.acc_cod = If(context IsNot Nothing, context.account.cod, Nothing)
        Me.acc_id = If(IsNothing(context), 0, context.account.id)
        Me.acc_email = If(context IsNot Nothing, context.account.email, Nothing)
        Me.channel = channel
        Me.cod_prod = CModule.tsglobal.Iapp.cod
        Me.sub_app = CModule.tsglobal.Iapp.sub_app
    End Sub

    Public channel As Integer
    Public cod_prod As String
    Public sub_app As String
    Public Sub Send(url As String)

        ' Sending runs on its own thread, so the caller returns immediately and gets no result.
        Dim t As New System.Threading.Thread(
                Sub()
                    Try
                        Dim Req = New telvetix.SecureReq(url, CModule.tsglobal.Iapp.ProxyConf.Proxy, Nothing, Nothing)
                        Req.Crypt_iv = "YOUR_CRYPT_IV"
                        Req.Crypt_key = "YOUR_CRYPT_KEY"
                        ' The object is serialized when the thread runs, not when Send is called,
                        ' so fields changed in between are sent with their new values. Any
                        ' exception is swallowed, so a failed send leaves no trace.
                        Req.Receive(common.ToJson(Me, Nothing), False)
                    Catch ex As Exception

                    End Try

                End Sub)
        ' A background thread does not keep the process alive, so a send still in progress can be
        ' cut off when the application exits.
        t.IsBackground = True
        t.Start()
    End Sub


End Class
#End Region
