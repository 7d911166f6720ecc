' Keeps one background connection to a device in shared module state and adds helpers that list
' devices, download records and load shadow records. Conn_Avvia copies the chosen device into
' myDevice and starts the worker. The worker loop then connects, reads device info and signals
' progress codes until it is cancelled or STOP_ALL is set. When the worker ends, the completion
' handler disconnects and releases that same myDevice. ScaricaRegistrazioni also reads from
' myDevice, so a device must have been set through Conn_Avvia before it runs. It then raises
' refresh flags that the views poll.
Imports System.ComponentModel
Imports CModule.Devices
Imports CModule.tsglobal
Imports ToolKit.mysql
Imports ToolKit.TSLoc
Imports Devart.Data.MySql
Imports System.Runtime.CompilerServices
Imports CModule.Devices.devices_shared

Public Module mdlDeviceConnections
    '''<summary>
    ''' States of the Communication with known devices.
    '''<list type = "bullet">
    '''<listheader>Listing States of the Communication with known devices</listheader>
    '''<item><description>not_connected: The device is not connected has been just created or is about to be disposed after a disconnection</description></item>
    '''<item><description>reading_info: Processing info from device like SN, Name etc</description></item>
    '''<item><description>connection_done: Connection has succeded</description></item>
    '''</list>
    '''</summary>
    Public Enum bgConnect_ConnState
        not_connected = 0
        reading_info = 1
        connection_done = 2
        connection_idle = 3
    End Enum
    ''' <summary>
    ''' This field is shared by the worker thread, its completion handler and ScaricaRegistrazioni.
    ''' It holds Device_.Clone() from the last Conn_Avvia call that started a run.
    ''' </summary>
    Public myDevice As IA_Device
    ''' <summary>
    ''' While this is True and the device is disconnected, each pass of the worker only sleeps 50 ms
    ''' and makes no connect attempt.
    ''' </summary>
    Public bgConnect_RetryConnection As Boolean = False
    ''' <summary>
    ''' The worker sets this to False at the start of each run. It becomes True only after both
    ''' Connect and GetInfo succeed, and nothing in this module resets it during the run.
    ''' </summary>
    Public BgConnConnected As Boolean = False
    Public ReturnVal As Integer
    ''' <summary>
    ''' Passed as the first argument of every Connect attempt made by the worker.
    ''' </summary>
    Public ClockSync As Boolean = True
    ''' <summary>
    ''' The background connection to myDevice: Conn_Avvia starts it, bgConnect_DoWork keeps the
    ''' device connected and reports progress, bgConnect_RunWorkerCompleted disconnects it.
    ''' </summary>
    Public bgConnect As BackgroundWorker = NewBgConnect()
    ''' <summary>
    ''' Set by ScaricaRegistrazioni for the views: the users list is to be reloaded from this
    ''' position when it is 0 or more (-1: nothing to reload)...
    ''' </summary>
    Public refreshUtenti As Integer = -1
    ''' <summary>
    ''' ...and the presence state is to be reloaded when new records were written.
    ''' </summary>
    Public refreshStato As Boolean = False

    ''' <summary>
    ''' Wires both handlers once, when the module initialises. Progress reporting and cancellation
    ''' support are switched on later, by Conn_Avvia, before each run.
    ''' </summary>
    Private Function NewBgConnect() As BackgroundWorker
        Dim bg As New BackgroundWorker
        AddHandler bg.DoWork, AddressOf bgConnect_DoWork
        AddHandler bg.RunWorkerCompleted, AddressOf bgConnect_RunWorkerCompleted
        Return bg
    End Function

    ''' <summary>
    ''' The devices of ts_devices that have a driver, in idDevice order; disabled ones only with
    ''' IncludeDisabled. A device whose type has no driver is left out.
    ''' </summary>
    Public Function GetDevices(cn As MySqlConnection, IncludeDisabled As Boolean) As List(Of IA_Device)
        Dim lista As New List(Of IA_Device)
        Dim dt As DataTable = FillDT("SELECT * FROM ts_devices WHERE Enabled = 1 OR @all = 1 ORDER BY idDevice", cn, IncludeDisabled)
        For Each dr As DataRow In dt.Rows
            Try
                Dim d As IA_Device = TS_Device.FromDR(dr)
                If d IsNot Nothing Then lista.Add(d)
            Catch ex As NotImplementedException
                WriteLog(String.Format("GetDevices: device {0} of type {1} has no driver", dr("idDevice"), dr("devType")), False)
            End Try
        Next
        dt.Dispose()
        Return lista
    End Function
    Public Sub bgw_WriteConnect(ByVal device As IA_Device)
        device.EReportStatus(DeviceStatusReport.Connecting, CStr(Nothing))
    End Sub
    Public Sub bgw_WriteDisconnecting(ByVal device As IA_Device)
        device.EReportStatus(DeviceStatusReport.Disconnecting, CStr(Nothing))
    End Sub
    ''' <summary>
    ''' Maps a worker outcome to the status the device reports. Any value not listed falls back to
    ''' Errore, the same as error_.
    ''' </summary>
    Public Sub bgw_WriteResult(ByVal device As IA_Device, ByVal _state As bgw_result)
        Select Case _state
            Case bgw_result.work_completed
                device.EReportStatus(DeviceStatusReport.BgThreadEnded, CStr(Nothing))
            Case bgw_result.quit_loop
                device.EReportStatus(DeviceStatusReport.ManualDisconnect, CStr(Nothing))
            Case bgw_result.error_
                device.EReportStatus(DeviceStatusReport.Errore, CStr(Nothing))
            Case bgw_result.resetting
                device.EReportStatus(DeviceStatusReport.Resetting, CStr(Nothing))
            Case Else
                device.EReportStatus(DeviceStatusReport.Errore, CStr(Nothing))
        End Select
    End Sub
#Region "Background Connect"

    ''' <summary>
    ''' If a run is already in progress the call does nothing, so myDevice cannot be swapped
    ''' mid-connection. The delay, in milliseconds, reaches DoWork as e.Argument.
    ''' </summary>
    Public Sub Conn_Avvia(ByVal Device_ As IA_Device, Optional ByVal delay As Integer = 1500)
        bgConnect.WorkerReportsProgress = True
        bgConnect.WorkerSupportsCancellation = True
        If Not bgConnect.IsBusy Then
            myDevice = Device_.Clone()
            bgConnect.RunWorkerAsync(delay) 'delay argument
        End If
    End Sub
    Public Sub bgConnect_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        BgConnConnected = False
        Dim SyncTime As Integer
        Dim initialdelay As Integer = 0
        Try
            initialdelay = CInt(e.Argument)
        Catch ex As Exception
            ' A missing or non-numeric argument gives a delay of 0, so the initial wait is
            ' skipped.
            initialdelay = 0
        End Try

        If initialdelay > 0 Then
            LogTSleep(initialdelay, NameOf(bgConnect_DoWork), NameOf(mdlDeviceConnections), Environment.StackTrace, "initial-delay", True)
        End If
        SyncTime = 0
        Dim tt As Integer = 10000
        ' Cancellation and STOP_ALL are checked only between passes, so a Connect or GetInfo call
        ' already under way finishes first.
        While Not bgConnect.CancellationPending And Not STOP_ALL
            If Not BgConnConnected Then
                ' SyncTime counts connected milliseconds since the last code-2 report, and it
                ' restarts from 0 on every disconnected pass.
                SyncTime = 0
                If bgConnect_RetryConnection Then
                    LogTSleep(50, NameOf(bgConnect_DoWork), NameOf(mdlDeviceConnections), Environment.StackTrace, "retry-delay", True)
                Else
                    Try
                        ' Codes are reported as follows: 3 right after Connect succeeds but before
                        ' GetInfo; 1 once both succeed; 0 after a failed attempt, which is then
                        ' followed by a 500 ms pause. If GetInfo throws after code 3, the flag
                        ' stays False and code 0 follows.
                        If myDevice.Connect(ClockSync, MustPingDevice, 750) Then
                            bgConnect.ReportProgress(3)
                            myDevice.GetInfo()
                            BgConnConnected = True
                        End If

                    Catch ex As Exception
                        BgConnConnected = False
                    End Try

                    If BgConnConnected Then
                        bgConnect.ReportProgress(1)
                    Else
                        bgConnect.ReportProgress(0)
                        LogTSleep(500, NameOf(bgConnect_DoWork), NameOf(mdlDeviceConnections), Environment.StackTrace, "conn-failed-delay", True)
                    End If
                End If

            Else
                ' The counter grows by 50 per pass, so code 2 is reported after 200 connected
                ' passes (10000 ms of counted sleep). The counter then restarts. Time spent
                ' outside the sleep is not counted.
                If SyncTime >= tt Then
                    SyncTime = 0
                    bgConnect.ReportProgress(2)
                End If
                Dim delayT As Integer
                delayT = 50
                SyncTime += delayT
                LogTSleep(delayT, NameOf(bgConnect_DoWork), NameOf(mdlDeviceConnections), Environment.StackTrace, "conn-report-progress-delay", True)
            End If
        End While
        ' This lets the completion handler see e.Cancelled. A stop caused only by STOP_ALL leaves
        ' it False.
        If bgConnect.CancellationPending Then
            e.Cancel = True
        End If
    End Sub
    Public Sub bgConnect_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        'e.Cancelled will be true if the BackgroundWorker is canceled.
        Try
            ' Runs whenever the worker ends, whether it was cancelled or not. A Disconnect failure
            ' is only written to the console, so FreeResource and DeleteQueue still run.
            myDevice.Disconnect(DeviceStatusReport.BgConnRuncompleted)
        Catch ex As Exception
            Console.WriteLine("EX bgConnect>Disconnessione myDevice " & myDevice.idDevice & ": " & ex.Message)
        End Try
        myDevice.FreeResource()
        myDevice.DeleteQueue()
    End Sub
#End Region
#Region "Read Records"
    Public Function ScaricaRegistrazioni(Optional ByVal nuove As Boolean = False, Optional ByVal muto As Boolean = False) As RecordResult
        Dim LastUpdate As DateTime = Nothing 'last date of records in the database
        Dim RS_T As New List(Of TS_Record)
        Dim r As RecordResult
        If nuove Then
            ' With nuove set, this reads the latest logTime stored for this device number into
            ' LastUpdate. nuove drops to False when the device has no stored records.
            Dim result As DateTime? = CType(Scalar("SELECT logTime FROM ts_records WHERE deviceNum = " & myDevice.devNum & " ORDER BY logTime DESC LIMIT 1"), DateTime?)
            If Not IsNothing(result) Then
                LastUpdate = result.Value
                nuove = True
            Else
                nuove = False
            End If
        End If
        RS_T = myDevice.GetRecords("", False)
        ' The advanced settings are reloaded before the write, so ScriviRecord receives the
        ' current Users_AutoCreate value.
        APP.Advanced.Load()

        r = APP.Services.SmartSync.ScriviRecord(RS_T, Nothing, APP.Advanced.Users_AutoCreate, Nothing)

        ' New users take precedence. refreshUtenti = 0 asks for a user reload from the start, and
        ' in that case refreshStato is left unchanged even if records were also added.
        If r.newUsers > 0 Then
            refreshUtenti = 0
        ElseIf r.newRecords > 0 Then
            refreshStato = True
        End If

        Return r
    End Function
#End Region
#Region "Shadowing"
    ''' <summary>
    ''' The table is read only when the dictionary is Nothing; a dictionary passed in already filled
    ''' is kept as it is. Rows are keyed by ShadowKey, so a later row with the same user and the
    ''' same second is dropped.
    ''' </summary>
    Sub GetShadowRecords(ByRef shadow_records As Dictionary(Of String, TS_Record), ByVal cn As MySqlConnection)
        If shadow_records Is Nothing Then
            shadow_records = New Dictionary(Of String, TS_Record)
            Dim dt As DataTable = FillDT("SELECT * FROM ts_records_shadow", cn)
            For Each dr As DataRow In dt.Rows
                Dim rec As New TS_Record
                rec.idLog = CInt(dr("idLog"))
                rec.idUser = CInt(dr("idUser"))
                rec.logTime = CDate(dr("logTime"))
                Dim key As String = New ShadowKey(rec.idUser, rec.logTime).ToString
                If Not shadow_records.ContainsKey(key) Then
                    shadow_records.Add(key, rec)
                End If

            Next
            dt.Dispose()
        End If

    End Sub


    ''' <summary>
    ''' The key text is the log time in ddMMyyHHmmss (always 12 characters) followed by the user id.
    ''' Because of this, keys of different users cannot collide, but two records of one user within
    ''' the same second share a key. The total length is 12 plus the number of digits in the id.
    ''' </summary>
    Public Structure ShadowKey
        Public iduser As Integer
        Public LogTime As DateTime

        Public Sub New(iduser As Integer, LogTime As DateTime)
            Me.iduser = iduser
            Me.LogTime = LogTime
        End Sub

        Public Overrides Function ToString() As String
            Return LogTime.ToString("ddMMyyHHmmss") & iduser.ToString() '13 chars
        End Function
    End Structure
#End Region

End Module
