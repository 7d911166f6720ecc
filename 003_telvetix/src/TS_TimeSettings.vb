Imports telvetix.mdlComune.APP
Imports ToolKit
Imports CModule
''' <summary>
''' Settings for one subject (a user or a department). Rounding values are stored as a row in
''' ts_rules. Time format, record gaps and saldo flags share the single ts_settings row with Cod =
''' 2. ScrollFormat is kept in the local ini file.
''' </summary>
Public Class TS_TimeSettings
    Public MinTimeBetweenRecords As Integer = 0
    ''' <summary>
    ''' These two are not set by the default constructor, so they keep these values until Load or
    ''' LoadFromCurrentDefault changes them.
    ''' </summary>
    Public MaxTimeBetweenRecords As Integer = 1080

    ''' <summary>
    ''' Built-in defaults for every field except MinTimeBetweenRecords and MaxTimeBetweenRecords,
    ''' with subject 1 of type User when no arguments are given.
    ''' </summary>
    Sub New(Optional ByVal _subject_id As Integer = 1, Optional ByVal _subject_type As UserDeptType = UserDeptType.User)
        subject_id = _subject_id
        subject_type = _subject_type
        TimeFormat = TimeFormats.HourMinute
        ScrollFormat = ScrollFormats.ScrollPeriod
        Round = 0
        RoundOver = 0

        Overtime_UseSpecialRound = False
        Overtime_Round = 0
        Overtime_RoundOver = 0
        FlipRange = 30
        RoundIn = 0
        RoundIn_Over = 0
        RoundOut = 0
        RoundOut_Over = 0
        RoundingCompensation = RoundingRuleCompensation.CompensateParityDay

        Saldo_UseExcusedAbsence = False
        Saldo_UseOverTime = True
        Saldo_UseUnexcusedAbsence = True
    End Sub

    ''' <summary>
    ''' The Boolean only selects this overload; the values always come from APP.TimeSettings.
    ''' </summary>
    Sub New(ByVal LoadDeault As Boolean, ByVal _subject_id As Integer, ByVal _subject_type As UserDeptType)
        subject_id = _subject_id
        subject_type = _subject_type
        LoadFromCurrentDefault()
    End Sub

    Private Sub LoadFromCurrentDefault()
        ' APP.TimeSettings must already be created and loaded, since every field is copied from
        ' it.
        With APP.TimeSettings
            Round = .Round
            RoundOver = .RoundOver

            Overtime_UseSpecialRound = .Overtime_UseSpecialRound
            Overtime_Round = .Overtime_Round
            Overtime_RoundOver = .Overtime_RoundOver
            RoundIn = .RoundIn
            RoundIn_Over = .RoundIn_Over
            RoundOut = .RoundOut
            RoundOut_Over = .RoundOut_Over
            ' This is set to CompensateParityDay rather than copied, whatever the global value is.
            RoundingCompensation = RoundingRuleCompensation.CompensateParityDay
            FlipRange = .FlipRange
            MinTimeBetweenRecords = .MinTimeBetweenRecords
            MaxTimeBetweenRecords = .MaxTimeBetweenRecords
            TimeFormat = .TimeFormat
            ScrollFormat = .ScrollFormat

            Saldo_UseExcusedAbsence = .Saldo_UseExcusedAbsence
            Saldo_UseOverTime = .Saldo_UseOverTime
            Saldo_UseUnexcusedAbsence = .Saldo_UseUnexcusedAbsence
        End With
    End Sub



#Region "PROPERTIES"
    ''' <summary>ID dell'entità a cui sono assegnate le presenti impostazioni</summary>
    Public subject_id As Integer
    ''' <summary>tipo (utente o dipartimento) al quale le impostazioni sono applicate</summary>
    Public subject_type As Integer

#End Region
#Region "PROPERTIES: Common"
    Enum ScrollFormats
        ScrollPeriod = 0
        DateSelect = 1
    End Enum
    Enum TimeFormats
        HourMinute
        HourPercent
    End Enum

    'Formattazione data 
    Public TimeFormat As TimeFormats
    'Scroll 
    Public ScrollFormat As ScrollFormats
#End Region
#Region "PROPERTIES: Rounding rule"
    Public RoundRule As TS_Rule
    Enum RoundingRuleCompensation
        None = 0
        CompensateParityDay = 1
        CompensateParityNight = 2
        ''' <summary>
        ''' No compensation: the day and night parts are rounded each on its own.
        ''' </summary>
        KeepSeparate = None
    End Enum

    ''' <summary>regola arrotonamento ordinario</summary>
    Public Round As Integer
    ''' <summary>Meno XX prima oe doipo di YY,ZZ</summary>
    Public RoundOver As Integer
    ''' <summary>abilita la modalità speciale per lo straordinario</summary>
    Public Overtime_UseSpecialRound As Boolean
    ''' <summary>regola arrotonamento straordinari</summary>
    Public Overtime_Round As Integer
    ''' <summary>Meno XX prima oe doipo di YY,ZZ per lo straooinario</summary>
    Public Overtime_RoundOver As Integer

    ReadOnly Property OT_UseSpecialRound As Boolean
        Get


            ' The special overtime rounding applies only in Demo or when the Planner module is
            ' active; otherwise the stored flag is ignored.
            Return Overtime_UseSpecialRound AndAlso (APP.Demo OrElse APP.Mods.Planner.Active)
        End Get
    End Property

    ''' <summary>Idonea regola arrotondamento da applicare per lo straordinario. in funzione del flag Overtime_UseSpecialRound restituisce il valore speciale straordianri, oppure quello standard </summary>
    ReadOnly Property OT_Round As Integer
        Get
            Return If(OT_UseSpecialRound, Overtime_Round, Round)
        End Get
    End Property
    ''' <summary>Regole speciali arrotondamenti eccezioni</summary>
    Public FlipRange As Integer

    ''' <summary>Idonea regola arrotondamento over da applicare per lo straordinario. in funzione del flag Overtime_UseSpecialRound restituisce il valore speciale straortionario Overtime_RoundOver, oppure quello standard RoundOver </summary>
    ReadOnly Property OT_RoundOver As Integer
        Get
            Return If(OT_UseSpecialRound, Overtime_RoundOver, RoundOver)
        End Get
    End Property

    ''' <summary>regola arrotondamento sulle timbrature di entrata</summary>
    Public RoundIn As Integer
    ''' <summary>Meno XX prima oe doipo di YY,ZZ sulle timbrature di entrata</summary>
    Public RoundIn_Over As Integer
    ''' <summary>regola arrotondamento sulle timbrature di uscita</summary>
    Public RoundOut As Integer
    ''' <summary>Meno XX prima oe doipo di YY,ZZ sulle timbrature di uscita. Questa impostazione influenza anche il saldo giornaliero: il tempo compensato inoltre sarà usato come saldo del giorno successivo. 
    ''' Un flip di portata maggiore suggerisce la necessità di arrotondamenti del tipo " arrotondamento nel quale il minuto 16 viene arrotondato al 30, ed il minuto 46 all'ora successiva"
    ''' In questo caso la correzione eccessive verrà detratta dal saldo tempi del giorno successivo. 
    ''' Si badi bene che questo flip di portata maggiore NON è compatibile con un arrontondamento standard di tipo "al quarto d'ora più vicino", in quanto tenderebbe ad alterare il saldo del giorno seguente quando il tempo delle entrate decende espressamente da deroghe di alcune ore, 
    ''' qui infatti la cifra registrata in difetto/eccesso non è riportabile nè dal concetto non descrivibile di "straordinario in difetto", nè può essere attribuito ad eccezione (es maggiori permessi presi) nè può essere sommata al saldo generale come ritardo accumulato(in quanto lo è solo di poche unità)
    ''' Per questo motivo se il flip dovesse avvenire su una timbratura di entrata e portare ad un anticipo, il tempo verrà perso poichè non influenzabile nè sul giorno corrente ( non essendoci nella classica continuità oraria una porzione da togliere, ma puro tempo aggiunto) nè su quello successivo (poichè non si può accumulare tempo che si è straordinariamente perso per garantire un anticipo del giorno precedente )
    ''' Per evitare questo comportamento è possibile usare il flip compensativo </summary>
    Public RoundOut_Over As Integer
    ''' <summary>abilita il flip compensativo, ovvero il flip che avviene in ingesso ha un effetto opposto su quello di uscita.
    ''' Es: se la tolleranza in ingresso svolta lo straordinario (es:30 min prima dopo 60 min) con un RoundIn_Over = 60 e succede che un soggetto entri 60 min in anticipo, alla timbrature di uscita nel medesimo giorno, potrà avvenire un ritardo compensativo di (massimo) 60 minuti. 
    ''' Attenzione questa imporstazione ha effetto solo uder un regime data range (quando cioè la data di inizio/fine siano entrambe presenti, a meno che non siano aggiunte le seguenti settings
    ''' MinTimeBetweenRecords
    ''' MaxTimeBetweenRecords
    ''' i valori vanno da 0 a 1440 in senso assoluto, ed I minuti trascorsi dalla timbratura d'inizio  vengono riportate ad una giornata (media)
    ''' es1 48 ore di tempo da media = 1440
    ''' es2 24 ore di tempo da media = 720
    '''  il valore mx arriva al limite di 72 ore (ovvero il tempo massimo addebitabile ad un inizio stampo 
    ''' </summary>

    Public RoundingCompensation As RoundingRuleCompensation
#End Region

#Region "PROPERTIES: Saldo" ' Elementi aggiuntivi di alterazione del saldo
    ''' <summary>utilizza il raggruppamento appositamente creato "ESONERO DALLE TIMBRATURE". (nb tale concetto si espande a qualsiasi causale di assenza limitrofa ad una pausa (es riposo, malattia, ferie x ore). Di base quando questo flag è abilitato, qualsiasi causale (non contenuta invece nel raggruppamento malattia) caratterizzata dalla presenza di una turnazione fittizia di giornata senza alcuna timbratura contestuale che caratterizza proprio il concetto di causale ad esonaro timbrature stesso, verrà considerata compresa nell'orario di lavoro teorico, e quindi il debito relativo non caluterà al saldo finale dell'impiegato. Quindi tale concetto è di fatto espanso, e comprendendo le casuali limitrofe ad una turnazione fittizia o reale allo stesso modo.</summary>
    Public Saldo_UseExcusedAbsence As Boolean
    ''' <summary>abilita il raggruppamento "RIPOSO PROLUNGATO", utile per correzioni strutturali a periodi nei quali non vi siano state timbrature al fine di superare massimi e medi prestabiliti</summary>
    Public Saldo_UseUnexcusedAbsence As Boolean
    ''' <summary>utilizza il raggruppamento appositamente creato "STRAORDINARI". quando abilitato il flag i minuti degenti ad overtime saranno riportati NON nel saldo ferie (upostazione base bensi in quello straordinari)</summary>
    Public Saldo_UseOverTime As Boolean

#End Region

#Region "FUNCTIONS&SUBS"

    Public Sub Load()
        Using cn As New Devart.Data.MySql.MySqlConnection(ToolKit.mysql.ConnectionString)
            Load(cn)
        End Using
    End Sub
    Public Sub Load(ByVal Cn As Devart.Data.MySql.MySqlConnection)
        ' The rounding rule is read for this instance's subject, the keys Save_Rounding writes it
        ' under.
        Dim rounder As New TS_Rule(TS_Rules_Codes.Rounding, subject_id, subject_type, Cn)
        Dim Rd As Devart.Data.MySql.MySqlDataReader = mysql.Reader("SELECT * FROM ts_settings WHERE Cod = 2 LIMIT 1", Cn)


        ' With no Cod = 2 row, nothing is loaded, rounding included, and every field keeps its
        ' current value.
        If Rd.Read Then
            TimeFormat = CInt(Rd("Val1"))
            Dim arr As String() = DecodeSetting(Rd("Val3").ToString)
            ' Val3 needs at least two parts. Empty parts read as zero, so ";1080" gives 0 and
            ' 1080.
            MinTimeBetweenRecords = CInt(arr(0))
            MaxTimeBetweenRecords = CInt(arr(1))


            Dim c As String() = DecodeSetting(Rd("Val5").ToString())
            Load_Rounding(rounder)

            ' A short Val5 leaves the later flags unchanged. For example, "1;0" sets the first two
            ' flags and then fails on the third.
            Try


                Saldo_UseExcusedAbsence = CInt(c(0)).ToBool
                Saldo_UseOverTime = CInt(c(1)).ToBool
                Saldo_UseUnexcusedAbsence = CInt(c(2)).ToBool
            Catch ex As Exception
                tsglobal.WriteLog("Ex[TimeSettings.Load]:" & ex.Message, False)
            End Try

            ' Read from the local ini file, so each machine keeps its own scroll format.
            ScrollFormat = CInt(CModule.IniCommands.Read("main", "ScrollFormat", ScrollFormats.ScrollPeriod.ToInt, ""))
            Rd.Close()
        End If
        Rd.Dispose()

    End Sub
    ''' <summary>
    ''' The value1 string holds five parts in the order of encoded_Round, and value2 holds four in
    ''' the order of encoded_RoundInOut. When either is Nothing, a new default instance supplies
    ''' "0;0;0;0;0" or "0;0;0;0".
    ''' </summary>
    Public Sub Load_Rounding(ByVal RoundRule As TS_Rule, Optional ByVal DefaultSettings As TS_TimeSettings = Nothing)


        'verifica la nullità dell'eventuale impostazione di default da passare a parametro ed in caso crea una nuova impostazione globale.
        'questa condizione di verifica è necessaria per chiarire che o una regola, o un set di impostazioni di dafault deve esistere
        If RoundRule.value1 Is Nothing Or RoundRule.value2 Is Nothing Then
            If DefaultSettings Is Nothing Then
                DefaultSettings = New TS_TimeSettings(RoundRule.subject_id, CType(RoundRule.subject_type, UserDeptType))
            End If
        End If


        ' Fields are assigned in order, so a parse failure leaves the ones before it already
        ' changed. The error is only logged.
        Try
            'prendo il val1 che sarà l'Overtime o lo standard
            Dim Arr As String()

            Arr = If(RoundRule.value1 Is Nothing, DecodeSetting(DefaultSettings.encoded_Round), DecodeSetting(RoundRule.value1))
            'prendo il val2 che sarà il rounding dell IN/OUT
            Dim Arr2 As String()
            Arr2 = If(RoundRule.value2 Is Nothing, DecodeSetting(DefaultSettings.encoded_RoundInOut), DecodeSetting(RoundRule.value2))
            Round = CInt(Arr(0))
            RoundOver = CInt(Arr(1))
            Overtime_UseSpecialRound = CInt(Arr(2)).ToBool
            Overtime_Round = CInt(Arr(3))
            Overtime_RoundOver = CInt(Arr(4))

            RoundIn = CInt(Arr2(0))
            RoundIn_Over = CInt(Arr2(1))
            RoundOut = CInt(Arr2(2))
            RoundOut_Over = CInt(Arr2(3))
        Catch ex As Exception
            tsglobal.WriteLog("Ex[TimeSettings.Load_Rounding]:" & ex.Message, False)

        End Try



    End Sub

    Sub Save()
        Using cn = mysql.NewCN(False)
            Save(cn)
        End Using
    End Sub
    Public Sub Save(ByVal cn As Devart.Data.MySql.MySqlConnection)
        ' The rounding rule is written for this instance's subject; the ts_settings row that
        ' follows is shared.
        Save_Rounding(cn)


        Dim saldo As String = EncodeSetting(Saldo_UseExcusedAbsence, Saldo_UseOverTime, Saldo_UseUnexcusedAbsence)


        Dim TimeBetweenRecords As String = EncodeSetting(MinTimeBetweenRecords, MaxTimeBetweenRecords)

        ' TimeFormat is taken from APP.TimeSettings, not from this instance. This is an UPDATE
        ' only, so nothing is written if no Cod = 2 row exists.
        mysql.Execute("UPDATE ts_settings SET Val1 = @timeformat, Val3 = @timebetweenrecords, val5 = @saldo WHERE Cod = 2", cn, APP.TimeSettings.TimeFormat, TimeBetweenRecords, saldo)

        ' Written to the ini file to match where Load reads it.
        CModule.IniCommands.Write("main", "ScrollFormat", ScrollFormat, "")
    End Sub
    Public Sub Save_Rounding(ByVal cn As Devart.Data.MySql.MySqlConnection)
        ' With id 0, save first looks up an existing row for this code and subject and updates it;
        ' otherwise it inserts one.
        Dim rounder As New TS_Rule() With {
        .subject_id = subject_id,
        .subject_type = subject_type,
        .code = TS_Rules_Codes.Rounding,
        .value1 = encoded_Round,
        .value2 = encoded_RoundInOut
        }

        rounder.save(cn)
    End Sub
    Public Sub Save_Rounding()
        Using cn = mysql.NewCN(False)
            Save_Rounding(cn)

        End Using
    End Sub

    ''' <summary>
    ''' The part order must match the indexes in Load_Rounding. For example, 15, 5, True, 30, 10
    ''' gives "15;5;1;30;10".
    ''' </summary>
    Public ReadOnly Property encoded_Round As String
        Get
            Return (EncodeSetting(Round, RoundOver, Overtime_UseSpecialRound, Overtime_Round, Overtime_RoundOver))
        End Get
    End Property

    ''' <summary>
    ''' The order is RoundIn, RoundIn_Over, RoundOut, RoundOut_Over. For example, 15, 5, 10, 0 gives
    ''' "15;5;10;0".
    ''' </summary>
    Public ReadOnly Property encoded_RoundInOut As String
        Get
            Return (EncodeSetting(RoundIn, RoundIn_Over, RoundOut, RoundOut_Over))
        End Get
    End Property

    ''' <summary>Riceve una stringa che pu contenere la regola arrotondamento da interpretare</summary>
    Private Function DecodeSetting(ByVal Str_setting As Object) As String()
        ' The argument must not be Nothing, since Split is called on it.
        Dim Res As String() = Str_setting.Split({";"c})
        If IsNothing(Res) OrElse Res.Count = 0 Then Return Nothing
        For i = 0 To Res.Count - 1
            ' Empty parts become "0" so CInt does not fail. For example, "5;;10" gives 5, 0 and
            ' 10, and "" gives a single "0".
            If IsNothing(Res(i)) OrElse Res(i).Length = 0 Then Res(i) = "0"
        Next
        Return Res
    End Function
    ''' <summary>Riceve un set elementi di diverso formato da accodare in una stringa che pu contenere la regola arrotondamento da restituire</summary>
    Private Function EncodeSetting(ByVal ParamArray Args As Object()) As String
        ' Only String, Integer and Boolean values are written, with Booleans as 0 or 1. Any other
        ' type, including enums, is skipped without a separator, which shifts every later
        ' position. A Nothing argument throws in GetType. A ";" inside a string becomes an extra
        ' part when decoded.
        Dim Res As String = ""
        Dim TypeC As Type

        For Each co In Args
            TypeC = co.GetType()
            If TypeC = GetType(String) Then
                If Res.Length > 0 Then Res &= ";"
                Res &= co.ToString
            ElseIf TypeC = GetType(Integer) Then
                If Res.Length > 0 Then Res &= ";"
                Res &= CInt(co).ToString()
            ElseIf TypeC = GetType(Boolean) Then
                If Res.Length > 0 Then Res &= ";"
                Res &= CBool(co).ToInt.ToString()

            End If


        Next

        Return Res
    End Function
#End Region

End Class
