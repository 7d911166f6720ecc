Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms
Imports CModule.Devices
Imports zkemkeeper

''' <summary>
''' The VB device path: the background connection, the download stored through the SmartSync writer,
''' the VB job pool and the CMI reconnect helper, each through the stand-in of its terminal.
''' </summary>
Public Class DeviceConnectionTests
    Private Shared ReadOnly T0 As New DateTime(2024, 3, 4, 8, 0, 5)

    ''' <summary>
    ''' This runs once before the class is first used. Join blocks until devices_shared.thZK has
    ''' ended, so no test starts while that thread is still at work.
    ''' </summary>
    Shared Sub New()
        devices_shared.init_devices_sockets()
        devices_shared.thZK.Join()
    End Sub

    ''' <summary>
    ''' The ZK terminal with users 1 and 2 and three punches, and its device built from ts_devices.
    ''' </summary>
    Private Shared Function ZkDevice(online As Boolean) As IA_Device
        With CZKEM.Simulator
            .Reset()
            .Online = online
            .Users.Add(New ZkUser With {.EnrollNumber = "1", .Name = "Anna"})
            .Users.Add(New ZkUser With {.EnrollNumber = "2", .Name = "Bruno"})
            .Records.Add(New ZkRecord With {.EnrollNumber = "1", .Time = T0})
            .Records.Add(New ZkRecord With {.EnrollNumber = "2", .Time = T0.AddHours(1), .InOut = 1})
            .Records.Add(New ZkRecord With {.EnrollNumber = "1", .Time = T0.AddHours(9), .InOut = 1})
        End With
        Dim d As New TS_Device With {.devNum = 7, .devName = "Door", .devType = ts_devices.i980, .connType = ts_connection_mode.lan, .addr = "127.0.0.1", .Port = 4370}
        ' FromID reloads the device from ts_devices, so the test uses it as the program builds it;
        ' devNum 7 comes back as deviceNum on the records.
        Assert.True(d.save())
        Return TS_Device.FromID(d.idDevice)
    End Function

    Private Shared Function Count(table As String) As Integer
        Return ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM " & table)
    End Function

    ''' <summary>
    ''' Runs the background connection of the device until it connects (or the timeout), then the
    ''' action, then cancels it and waits for its end; the events the device raised.
    ''' </summary>
    Private Shared Function Connected(device As IA_Device, action As Action) As List(Of DeviceStatusReport)
        Dim events As New List(Of DeviceStatusReport)
        AddHandler device.ReportStatus, Sub(s, e)
                                            ' The lock guards the list against events raised on a
                                            ' thread other than the test's.
                                            SyncLock events
                                                events.Add(CType(e.data(0), DeviceStatusReport))
                                            End SyncLock
                                        End Sub
        Dim ended As New ManualResetEventSlim
        ' The handler is added before the worker starts, so its end is not missed. It is removed
        ' afterwards, so a later call's wait is not set by this one.
        Dim completed As RunWorkerCompletedEventHandler = Sub(s, e) ended.Set()
        AddHandler bgConnect.RunWorkerCompleted, completed
        device.OccupyResource()
        Assert.True(device.CheckQueue(True))
        BgConnConnected = False ' left set by an earlier run until the worker starts
        Conn_Avvia(device, 0)
        ' SpinUntil returns False after 3 seconds without failing the test; for a device that is
        ' off, the action then runs with BgConnConnected still False.
        SpinWait.SpinUntil(Function() BgConnConnected, 3000)
        action()
        bgConnect.CancelAsync()
        ' CancelAsync only asks the worker to stop; the test fails if RunWorkerCompleted has not
        ' arrived within 10 seconds.
        Assert.True(ended.Wait(10000))
        RemoveHandler bgConnect.RunWorkerCompleted, completed
        Return events
    End Function

    <Fact>
    Public Sub BackgroundConnection_ThenDownload_WritesEachPunchOnce_ToRecordsAndShadow_AndAnOffDeviceWritesNothing()
        Using db As New TestDatabase()
            Dim device As IA_Device = ZkDevice(True)
            Dim first As RecordResult = Nothing, again As RecordResult = Nothing
            Dim events = Connected(device, Sub()
                                               Assert.True(BgConnConnected)
                                               first = ScaricaRegistrazioni()
                                               ' The first punch is deleted from ts_records before
                                               ' downloading again, yet the second download adds
                                               ' nothing: ts_records keeps 2 rows while
                                               ' ts_records_shadow still holds all 3.
                                               ToolKit.mysql.Execute("DELETE FROM ts_records WHERE logTime = @t", T0)
                                               again = ScaricaRegistrazioni()
                                           End Sub)
            Assert.Equal((3, 2, 0, 0), (first.newRecords, first.newUsers, again.newRecords, again.newUsers))
            Assert.Equal((2, 3), (Count("ts_records"), Count("ts_records_shadow")))
            Assert.Equal(7, ToolKit.mysql.Scalar(Of Integer)("SELECT deviceNum FROM ts_records WHERE idUser = 2 AND logAction = 1"))
            ' Progress and completion events are filtered out, leaving exactly the connecting,
            ' connected and run-completed reports, in that order.
            Assert.Equal({DeviceStatusReport.Connecting, DeviceStatusReport.Connected, DeviceStatusReport.BgConnRuncompleted}, events.Where(Function(x) x <> DeviceStatusReport.GetRecordsStart AndAlso x <> DeviceStatusReport.GetRecordsStep AndAlso x <> DeviceStatusReport.Completed).ToArray())
            ' The background run must release the resource occupied in Connected and leave
            ' ts_devices_queue empty.
            Assert.True(device.IsResourceFree() AndAlso Count("ts_devices_queue") = 0)

            ' ZkDevice resets the terminal with the same punches but offline; nothing may be
            ' added, so ts_records stays at 2.
            Dim off As IA_Device = ZkDevice(False)
            Dim nothing_written As RecordResult = Nothing
            events = Connected(off, Sub()
                                        Assert.False(BgConnConnected)
                                        nothing_written = ScaricaRegistrazioni()
                                    End Sub)
            Assert.Equal(0, nothing_written.newRecords)
            Assert.Contains(DeviceStatusReport.ConnFailed, events)
            Assert.Equal(2, Count("ts_records"))
        End Using
    End Sub

    ''' <summary>
    ''' The program's SmartSync cycle (the SmartSync licence opened by the test): the terminal's
    ''' punches are written through the SmartSync writer and, at the clear-after count, cleared from
    ''' the terminal.
    ''' </summary>
    <Fact>
    Public Sub ProgramSmartSync_WritesThePunches_AndClearsTheTerminalAtTheClearAfterCount()
        Using folders As New AppFolders, db As New TestDatabase()
            Dim app As TS_Application = TestDatabase.App
            ' ClearAfter is kept here and put back in the Finally, along with the other settings
            ' changed for this run.
            Dim clearAfter As Integer = app.Services.SmartSync.ClearAfter
            ZkDevice(True)
            ' A clear-after count of 3 equals the terminal's three punches, so this single run
            ' reaches it.
            app.Services.SmartSync.ClearAfter = 3
            app.Services.SmartSync.Enabled = True
            app.Database.IsMainDB = True
            ' The module is loaded from a TS_Module carrying its own code; the argument-less Load
            ' in the Finally reloads it as before.
            app.Mods.SmartSync.Load(New TS_Module With {.cod_prod = app.Mods.SmartSync.Cod})
            Try
                TimeStudio_main.Program.RunSmartSync()
            Finally
                app.Mods.SmartSync.Load()
                app.Database.IsMainDB = False
                app.Services.SmartSync.Enabled = False
                app.Services.SmartSync.ClearAfter = clearAfter
            End Try
            Assert.Equal((3, 3), (Count("ts_records"), Count("ts_records_shadow")))
            Assert.Empty(CZKEM.Simulator.Records)
        End Using
    End Sub

    <Fact>
    Public Sub JobPool_RunsAtMostItsMaximumAtOnce_AndStartsOneQueuedJobForEachThatEnds()
        Dim pool As New mdlData.ThreadPoolForDevices
        Dim gate As New SemaphoreSlim(0)
        Dim running As Integer = 0, done As Integer = 0
        ' Seven jobs each block on the gate: five run at once and two wait in pool.Queue.
        For i As Integer = 1 To 7
            pool.NewJob(Sub(d As IA_Device, ByRef node As TreeNode)
                            Interlocked.Increment(running)
                            gate.Wait()
                            Interlocked.Decrement(running)
                            Interlocked.Increment(done)
                        End Sub, Nothing, Nothing)
        Next
        Assert.True(SpinWait.SpinUntil(Function() running = 5, 5000))
        Assert.Equal(2, pool.Queue.Count)
        ' Releasing one job lets it finish and one queued job takes its place, so running returns
        ' to 5 with one still queued; the sleep checks that no further job starts.
        gate.Release()
        Assert.True(SpinWait.SpinUntil(Function() done = 1 AndAlso running = 5, 5000))
        Thread.Sleep(200)
        Assert.Equal((5, 1), (running, pool.Queue.Count))
        ' Six releases cover the five running jobs and the one still queued, so all seven end.
        gate.Release(6)
        Assert.True(SpinWait.SpinUntil(Function() done = 7, 5000))
    End Sub
    ''' <summary>
    ''' This empty subclass gives the test an instance of CMIBase on which to call
    ''' HandleCMIConnectionStatus.
    ''' </summary>
    Private Class CmiLink
        Inherits CMIBase
    End Class

    <Fact>
    Public Sub CmiReconnect_RunsTheActionOnALiveLink_ReconnectsADroppedOne_AndGivesUpOnAnOffDevice()
        Using db As New TestDatabase()
            CMITech.Client.UMXClient.Simulator.Reset()
            Dim d As New TS_Device With {.devNum = 8, .devName = "Iris", .devType = ts_devices.iRIS170, .connType = ts_connection_mode.lan, .addr = "127.0.0.1", .Port = 9980}
            Assert.True(d.save())
            Dim device As TS_Device = CType(TS_Device.FromID(d.idDevice), TS_Device)
            Assert.True(CType(device, IA_Device).Connect(False, False))
            ' the helper's message boxes are answered as a user would
            Dim answering As Boolean = True
            ' Every 100 ms the thread closes each open form on that form's own thread through
            ' BeginInvoke; ToList copies OpenForms first, because closing forms changes it.
            Dim answer As New Thread(Sub()
                                         While answering
                                             For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                 f.BeginInvoke(New Action(AddressOf f.Close))
                                             Next
                                             Thread.Sleep(100)
                                         End While
                                     End Sub)
            answer.Start()
            Dim runs As Integer = 0
            Dim link As New CmiLink
            Try
                ' On a live link the action runs (runs = 1). After Disconnect the helper
                ' reconnects and runs it again (runs = 2). With the device offline it returns
                ' False and runs stays 2.
                Assert.True(link.HandleCMIConnectionStatus(Sub() runs += 1, device))
                devices_shared.CMI_Client.Disconnect()
                Assert.True(link.HandleCMIConnectionStatus(Sub() runs += 1, device))
                Assert.True(devices_shared.CMI_Client.IsConnected())
                devices_shared.CMI_Client.Disconnect()
                CMITech.Client.UMXClient.Simulator.Online = False
                Assert.False(link.HandleCMIConnectionStatus(Sub() runs += 1, device))
                Assert.Equal(2, runs)
            Finally
                ' The loop stops, and Join waits for the thread to end before the database is
                ' disposed.
                answering = False
                answer.Join()
            End Try
        End Using
    End Sub
End Class
