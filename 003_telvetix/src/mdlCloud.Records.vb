Imports System.Windows.Forms
Imports Devart.Data.MySql
Imports ToolKit

Partial Public Module mdlCloud

    ''' <summary>
    ''' One clock record received from the cloud, staged in ts_records_pending and then turned into
    ''' a local record or set aside. The pending row's gestito column moves from 0 to 1 through
    ''' autorizza, from 0 to 2 through rifiuta, and from 2 back to 0 through ripristina. Each UPDATE
    ''' names the state it starts from, so any other move changes no row.
    ''' </summary>
    Public Class ts_web_record
        Public rec_id As Int32
        ''' <summary>
        ''' Stays 0 until the record is linked to a local log. Save queues the record only while it
        ''' is 0, and GetLocation copies it into the location it returns.
        ''' </summary>
        Public rec_idLog As Int32 = 0
        Public rec_pro_id As Int32
        Public rec_acc_id As Int32
        Public rec_pro_usernumber As Int32
        Public rec_direction As ts_directions
        Public rec_wrk_id As Int32
        Public rec_note As String
        Public rec_latitude As String
        Public rec_longitude As String
        Public rec_accuracy As String
        Public rec_date_creation As Date
        Public rec_device As String
        Public rec_state As Int32 = 0

        Public Sub New()
        End Sub

        Public Sub Save()
            If rec_idLog = 0 Then
                ' Kept under the cloud's id, which autorizza, rifiuta and ripristina look up.
                mysql.Execute("INSERT INTO ts_records_pending (id, idUser, logTime, logAction, logCode, logNote, logDevice, logLatitude, logLongitude, logAccuracy) VALUES (@id, @idUser, @logTime, @logAction, @logCode, @logNote, @logDevice, @lat, @lon, @acc)",
                              rec_id, rec_pro_usernumber, rec_date_creation, CInt(rec_direction), rec_wrk_id, rec_note, rec_device, rec_latitude, rec_longitude, rec_accuracy)
            End If
        End Sub

        ''' <summary>
        ''' Opens its own connection for this one call and disposes it when the call returns. The id
        ''' check comes first, so a record without a cloud id opens no connection.
        ''' </summary>
        Public Function autorizza() As Boolean

            If rec_id = 0 Then Return False

            Using cnAuth As MySqlConnection = mysql.NewCN(False)
                Return autorizza(cnAuth)
            End Using

        End Function

        Public Function autorizza(cn As MySqlConnection) As Boolean

            If rec_id = 0 Then Return False

            ' A row already at gestito 1 returns True without writing again, so calling autorizza
            ' twice inserts the record only once.
            If mysql.Scalar(cn, "SELECT gestito FROM ts_records_pending WHERE id = @id", rec_id) = 1 Then
                Return True
            Else

                Dim LogMe As New TS_Record With {
                    .logTime = rec_date_creation,
                    .logCode = rec_wrk_id,
                    .idUser = rec_pro_usernumber,
                    .logAction = rec_direction,
                    .logMode = TS_RecordMode.Cloud
                }

                ' When a matching record already exists, nothing is inserted, not even the
                ' location or the note. The pending row below is still marked and given LogMe's
                ' idLog.
                If Not LogMe.DoesDuplicateRecordExist(cn, LogMe.idLog, False) Then

                    If Not LogMe.SQLInsert(cn, False) Then Return False

                    Dim geoloc = GetLocation()

                    ' Gestione geoloc
                    If Not IsNothing(geoloc) Then
                        ' GetLocation fills idLog from rec_idLog, which may still be 0 here, so
                        ' the id of the record just inserted replaces it.
                        geoloc.idLog = LogMe.idLog
                        geoloc.SQLInsert(cn)
                    End If

                    ' Gestione note
                    If rec_note?.Length > 0 Then
                        LogMe.ExtraInfo = New TS_Record_extra
                        LogMe.ExtraInfo.ShowNote = False
                        LogMe.ExtraInfo.LogNote = rec_note
                        LogMe.ExtraInfo.IdLog = LogMe.idLog
                        LogMe.ExtraInfo.SQLInsert(cn)
                    End If

                End If

                ' Only a row still at gestito 0 changes, so a record that rifiuta set to 2 in the
                ' meantime stays as it is.
                Return mysql.Execute(cn, "UPDATE ts_records_pending SET gestito = 1, idLog = @idLog WHERE id = @id AND gestito = 0", LogMe.idLog, rec_id)

            End If

        End Function

        Public Function rifiuta() As Boolean
            If rec_id = 0 Then Return False
            Using cnAuth As MySqlConnection = mysql.NewCN(False)
                Return rifiuta(cnAuth)
            End Using
        End Function

        Public Function rifiuta(cn As MySqlConnection) As Boolean
            If rec_id = 0 Then Return False
            Return mysql.Execute(cn, "UPDATE ts_records_pending SET gestito = 2 WHERE id = @id AND gestito = 0", rec_id)
        End Function

        Public Function ripristina() As Boolean
            If rec_id = 0 Then Return False
            Using cnAuth As MySqlConnection = mysql.NewCN(False)
                Return ripristina(cnAuth)
            End Using
        End Function

        Public Function ripristina(cn As MySqlConnection) As Boolean
            If rec_id = 0 Then Return False
            Return mysql.Execute(cn, "UPDATE ts_records_pending SET gestito = 0 WHERE id = @id AND gestito = 2", rec_id)
        End Function

        Public Function GetLocation() As ts_geoloc

            If String.IsNullOrEmpty(rec_latitude) Or String.IsNullOrEmpty(rec_longitude) Or String.IsNullOrEmpty(rec_accuracy) Then
                Return Nothing
            End If

            Return New ts_geoloc With {
                    .Accuracy = rec_accuracy,
                    .Latitude = rec_latitude,
                    .Longitude = rec_longitude,
                    .idLog = rec_idLog
                }

        End Function

        Public Sub ShowLocation()

            If IsNothing(GetLocation()) Then
                MessageBox.Show("Record non geolocalizzato", "Richiesta fallita!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Sub

    End Class

End Module
