' Shows the progress of a smart export run. On load it starts a stopwatch and a thread-pool timer
' that refreshes the elapsed-time label every 350 ms. It also attaches the caller-supplied
' handlers to the export manager's counter and finish events and to the stop button, then starts
' the export process. A close attempt while the export's main thread is alive is cancelled; a
' background thread sets the interrupt flag, joins the worker and closes the form again, and that
' second close disposes the timer and detaches the handlers. The handler fields and SE_Proc must
' be set before the form loads.
Imports System.Threading

Public Class frmSmartExport_Dialog

    Property TimerUpdate As System.Threading.Timer
    Property Sp As Stopwatch

    Public Ev_CounterChanged As SmartExportManager.CounterChangedEventHandler
    Public Ev_ExportFinished As SmartExportManager.ExportFinishedEventHandler
    Public Ev_SendInterrupt As EventHandler
    Public SE_Proc As SmartExport_Process

    Public Sub New()
        InitializeComponent()
        Sp = New Stopwatch()
    End Sub

    Private Sub Bu_Exit_Click(sender As Object, e As EventArgs) Handles Bu_Exit.Click
        Bu_Exit.Enabled = False
        Me.Close()
    End Sub

    Private Sub frmSmartExportDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Sp.Start()
        ' The timer callback runs on a pool thread, so the label update is marshalled through
        ' Invoke; the disposed and invalid-operation exceptions are swallowed because a tick can
        ' arrive after the form's handle is gone.
        TimerUpdate = New System.Threading.Timer(Sub(x)
                                                     Try
                                                         Lb_TimeTaken.Invoke(
                                                             Sub()
                                                                 Lb_TimeTaken.Text = $"Elapsed Time: {Sp.Elapsed.ToString("hh\:mm\:ss")}"
                                                             End Sub
                                                         )
                                                     Catch ex As ObjectDisposedException
                                                     Catch ex As InvalidOperationException
                                                     End Try
                                                 End Sub, Nothing, 0, 350)

        ' Set up progress
        AddHandler SE_Proc.SE.CounterChanged, Ev_CounterChanged
        AddHandler SE_Proc.SE.ExportFinished, Ev_ExportFinished
        AddHandler Bu_Stop.Click, Ev_SendInterrupt

        Lb_CounterTest.Text = "Collecting data ..."
        la_status.Image = My.Resources.Resources.loading_spinner_32x32
        la_exitstate.Text = "Processing ..."
        la_exitstate.Visible = True
        SE_Proc.start(True)
    End Sub

    ''' <summary>
    ''' Makes repeated close attempts during an export start only one waiting thread; later attempts
    ''' are still cancelled.
    ''' </summary>
    Public close_requested As Object = False
    Private Sub frmSmartExportDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not IsNothing(SE_Proc.SE.ThMain) AndAlso SE_Proc.SE.ThMain.IsAlive Then
            If close_requested = False Then
                close_requested = True
                Bu_Exit.Enabled = False
                Dim thwait As New System.Threading.Thread(Sub()
                                                              Me.Invoke(
                                                                    Sub()
                                                                        Lb_CounterTest.Text = "Cleaning cache ..."
                                                                    End Sub
                                                                )
                                                              SE_Proc.SE.ThInterrupt = True
                                                              Me.Invoke(Sub() Me.UseWaitCursor = True)
                                                              ' Join blocks only this helper thread, so the UI
                                                              ' thread stays free to run the Invoke calls around
                                                              ' it.
                                                              SE_Proc.SE.ThMain.Join()
                                                              Me.Invoke(Sub() Me.UseWaitCursor = False)
                                                              Me.Invoke(Sub() Me.Close())
                                                          End Sub)
                thwait.IsBackground = True
                thwait.Start()
            End If
            e.Cancel = True
        Else
            ' Stops the timer ticks and detaches the handlers so the manager and button no longer
            ' call into the closed form.
            If Not IsNothing(TimerUpdate) Then
                TimerUpdate.Dispose()
                TimerUpdate = Nothing
            End If
            Sp.Stop()
            RemoveHandler SE_Proc.SE.CounterChanged, Ev_CounterChanged
            RemoveHandler SE_Proc.SE.ExportFinished, Ev_ExportFinished
            RemoveHandler Bu_Stop.Click, Ev_SendInterrupt
        End If
    End Sub
End Class
