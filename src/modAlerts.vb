' Buffers alerts raised anywhere in the program in an in-memory queue, writes them to the alerts
' table in batches from a background timer, and hands each committed batch to subscribers of
' AlertIsAvailable. Callers use the module-level AddNewAlert, which forwards to the shared
' g_alertQueueHandler. Every five seconds ProcessNextAlertQueueIfPossible drains the queue inside
' one transaction, adding or soft-deleting muster activity rows for acknowledged user alerts of
' the two muster source types. A second timer rereads unacknowledged alerts from the database
' every 30 seconds and raises the same event with them. The queue is shared between enqueuing
' callers and the timer threads and is guarded by SyncLock on itself.
Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Module modAlerts

    ''' <summary>
    ''' Values are stored as integers in the alert_source_type column; only MUSTER and
    ''' MUSTER_CANCELLED change how a queued alert is written.
    ''' </summary>
    Enum ALERT_SOURCE_TYPES
        NONE = -1
        RFID = 0
        MUSTER = 1
        DATA_MANAGER = 2
        MUSTER_CANCELLED = 3
    End Enum

    ''' <summary>
    ''' Each combination has its own value rather than being a bit flag: SMS Or EMAIL gives 1, not
    ''' EMAIL_AND_SMS (3), so values must be compared for equality.
    ''' </summary>
    Enum ALERT_OUTPUT_TYPES
        NONE = -1
        SMS = 0
        EMAIL = 1
        POPUP = 2
        EMAIL_AND_SMS = 3
        EMAIL_AND_POPUP = 4
        SMS_AND_POPUP = 5
        ALL = 6
    End Enum

    ''' <summary>
    ''' Construction starts both timers immediately, and Close stops them.
    ''' </summary>
    Public Class AlertQueueHandler
        ''' <summary>
        ''' Raised from timer callbacks on thread-pool threads, so handlers do not run on the thread
        ''' that queued the alert.
        ''' </summary>
        Public Event AlertIsAvailable(ByVal lstAlerts As List(Of AlertData), ByVal iQueueCount As Integer)
        ''' <summary>
        ''' Filled by AddNewAlert on any thread and drained by the timer callback.
        ''' </summary>
        Private alertQueue As New Queue(Of AlertData)
        Private m_db As cDb = Nothing
        ''' <summary>
        ''' Each command is built once, on first use, with whatever connection is open at that
        ''' moment, and is rebound to each run's connection and transaction before it executes.
        ''' </summary>
        Private ds_AlertInsert As DbCommand = Nothing
        Private ds_AlertMusterInsert As DbCommand = Nothing
        Private ds_AlertMusterUpdate As DbCommand = Nothing
        Public tmr_alertQueue As System.Threading.Timer = Nothing
        Public tmr_unprocessedAlerts As System.Threading.Timer = Nothing

        ''' <summary>
        ''' Only copies the values into a new AlertData and enqueues it; the database write happens
        ''' later on the timer, so a write error never reaches this caller.
        ''' </summary>
        Public Function AddNewAlert(ByVal sName As String, ByVal sDescription As String, ByVal sSource As String, ByVal iSourceType As ALERT_SOURCE_TYPES, ByVal bAcknowledged As Boolean, ByVal iUserId As Integer) As Boolean
            Dim alertData As New AlertData

            alertData.alert_source = sSource
            alertData.alert_source_type = iSourceType
            alertData.name = sName
            alertData.description = sDescription
            ' True becomes 1 and False becomes 0; a 1 together with a user id above -1 is what
            ' later triggers the muster table work.
            alertData.acknowledged_flags = CInt(IIf(bAcknowledged, 1, 0))
            ' Taken at enqueue time, so the stored timestamp reflects when the alert was raised,
            ' not when the timer wrote it.
            alertData.timestamp = cDb.UtcNowForDBInsert()
            alertData.user_id = iUserId
            SyncLock alertQueue
                alertQueue.Enqueue(alertData)
            End SyncLock
            Return True
        End Function

        Public Sub New(db As cDb)
            m_db = db
            CreateAlertQueueTimer()
        End Sub

        Private Sub CreateAlertQueueTimer()
            If (tmr_alertQueue Is Nothing) Then
                ' First tick after 5 seconds, then every 5 seconds; the lambda discards the
                ' timer's state argument.
                tmr_alertQueue = New Threading.Timer(Sub() ProcessNextAlertQueueIfPossible(), Nothing, 5000, 5000)
            End If

            If (tmr_unprocessedAlerts Is Nothing) Then
                ' First rescan after 5 seconds, then every 30 seconds.
                tmr_unprocessedAlerts = New Threading.Timer(Sub() SendUnProcessedAlerts(), Nothing, 5000, 30000)
            End If

        End Sub

        ''' <summary>
        ''' Writes the queued alerts in one transaction, commits only if every write succeeds, and
        ''' then raises AlertIsAvailable with the committed alerts; on any failure the queue is
        ''' restored and nothing is raised.
        ''' </summary>
        Public Sub ProcessNextAlertQueueIfPossible()
            ' A Static local in an instance method is kept per instance; while it is set, a later
            ' tick returns at once instead of running a second drain.
            Static bProcessingAlerts As Boolean = False

            If (bProcessingAlerts = True) Then
                Return
            Else
                bProcessingAlerts = True
            End If

            Dim bProcessed As Boolean = True
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Dim lstProcessed As New List(Of AlertData)

            'read events from queue
            SyncLock alertQueue
                If alertQueue.Count = 0 Then
                    ' The flag must be cleared before this early return, or every later tick would
                    ' skip.
                    bProcessingAlerts = False
                    Return
                End If
            End SyncLock

            Try
                conn = m_db.CreateDbConnection("")
                conn.Open()

                ' The transaction is opened only when there is something to write, and all writes
                ' of this run share it so they commit or roll back together.
                If alertQueue.Count > 0 Then
                    If bProcessed = True Then
                        trans = conn.BeginTransaction
                    End If
                End If

                SyncLock alertQueue
                    ' Peek, then Dequeue only after a successful insert. A failing alert stays
                    ' at the head of the queue, stops this run, and is retried first on the
                    ' next tick, behind the alerts of this run that it rolls back.
                    Do While (alertQueue.Count > 0) AndAlso (bProcessed <> False)
                        Dim LogEvent As AlertData = alertQueue.Peek
                        Dim iLastinsertedId As Integer = -1
                        ' On success iLastinsertedId comes back ByRef holding the identity of the
                        ' new alerts row; on failure it stays -1.
                        bProcessed = ProcessAlertQueueInsertion(LogEvent, conn, trans, iLastinsertedId)

                        If bProcessed = True Then
                            ' Muster rows are handled only for acknowledged alerts bound to a
                            ' user; the -1 default means no user.
                            If LogEvent.user_id > -1 And LogEvent.acknowledged_flags = 1 Then
                                If LogEvent.alert_source_type = ALERT_SOURCE_TYPES.MUSTER Then
                                    ' If this step fails, the alert is still dequeued and added to
                                    ' lstProcessed below, the loop stops, and the restore path
                                    ' puts it back in place, so it is retried whole, alert row
                                    ' included.
                                    bProcessed = ProcessMusterAlertInsertion(LogEvent, conn, trans, iLastinsertedId)
                                ElseIf LogEvent.alert_source_type = ALERT_SOURCE_TYPES.MUSTER_CANCELLED Then
                                    bProcessed = ProcessMusterAlertDeletion(LogEvent, conn, trans)
                                End If
                            End If
                            ' Replaces the queued value with the database identity, which is what
                            ' subscribers receive.
                            LogEvent.id = iLastinsertedId
                            lstProcessed.Add(LogEvent)
                            alertQueue.Dequeue()
                        End If
                    Loop
                End SyncLock

                ' bProcessed is still True here only if the loop ended because the queue was
                ' empty.
                If bProcessed = False Then
                    If trans IsNot Nothing Then
                        trans.Rollback()
                    End If
                Else
                    If trans IsNot Nothing Then
                        trans.Commit()
                    End If
                End If
            Catch ex As Exception
                ' A failure such as the connection not opening leaves lstProcessed empty, so the
                ' queue is left as it was and nothing is raised.
                bProcessed = False
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
            Finally
                ' Runs after commit, rollback or exception, so each run releases its connection
                ' before the next tick opens a new one.
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If

                If (conn IsNot Nothing) Then
                    If (conn.State = ConnectionState.Open) Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            If (bProcessed = False) Then
                ' Nothing of this run was committed, so its alerts go back to the head of the
                ' queue, in their order, and are not raised.
                SyncLock alertQueue
                    ' Example: the queue holds A, B, C; A and B are inserted and dequeued, then C
                    ' fails, so lstProcessed is A, B and the queue is C, and the rebuilt queue is
                    ' A, B, C.
                    lstProcessed.AddRange(alertQueue)
                    alertQueue.Clear()
                    lstProcessed.ForEach(AddressOf alertQueue.Enqueue)
                End SyncLock
                ' Emptying the list keeps the rolled-back alerts from being raised below.
                lstProcessed.Clear()
            End If

            'fire new alerts available
            If (lstProcessed.Count > 0) Then
                ' Handlers receive the list itself, with ids filled in from the database.
                RaiseEvent AlertIsAvailable(lstProcessed, lstProcessed.Count)
            End If

            bProcessingAlerts = False
        End Sub

        ''' <summary>
        ''' Each 30-second tick rereads every row with acknowledged_flags 0 and raises them all, so
        ''' the same alert is raised again on every tick until that column changes in the database.
        ''' </summary>
        Public Sub SendUnProcessedAlerts()
            Static bSending As Boolean = False
            If (bSending) Then
                Return
            Else
                bSending = True
            End If
            Dim conn As DbConnection = Nothing
            Dim lstUnProcessed As New List(Of AlertData)

            Try
                conn = m_db.CreateDbConnection("")
                conn.Open()
                ' Reads from the database rather than the queue, so alerts still waiting in the
                ' queue are not included.
                Dim dtAlerts As DataRowCollection = m_db.GetDataRowsBySQL("SELECT * from alerts where acknowledged_flags=0", conn, Nothing, "")
                If (dtAlerts IsNot Nothing) Then
                    For Each drow As DataRow In dtAlerts
                        Dim LogEvent As AlertData = New AlertData(drow)
                        If (LogEvent IsNot Nothing) Then
                            lstUnProcessed.Add(LogEvent)
                        End If
                    Next
                End If

            Catch ex As Exception
            Finally
                If (conn IsNot Nothing) Then
                    If (conn.State = ConnectionState.Open) Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            'fire new alerts available
            If (lstUnProcessed.Count > 0) Then
                ' Any exception above is swallowed; alerts collected before it are still raised,
                ' and an empty list raises nothing.
                RaiseEvent AlertIsAvailable(lstUnProcessed, lstUnProcessed.Count)
            End If
            bSending = False
        End Sub

        ''' <summary>
        ''' Inserts one alert row and reads back its identity on the same connection and
        ''' transaction, so the id belongs to this insert; on error it traces the message and
        ''' returns False instead of throwing.
        ''' </summary>
        Private Function ProcessAlertQueueInsertion(le As AlertData, conn As DbConnection, trans As DbTransaction, ByRef iLastinsertedId As Integer) As Boolean
            Dim bReturn As Boolean = False
            Try
                If (ds_AlertInsert Is Nothing) Then
                    ds_AlertInsert = m_db.NewDbCommand("INSERT INTO alerts (name,description,alert_source,alert_source_type,acknowledged_flags,timestamp,updated_at,created_at) VALUES(@name,@description,@alert_source,@alert_source_type,@acknowledged_flags,@timestamp,@updated_at,@created_at)", conn)
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("name", DbType.String, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("description", DbType.String, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("alert_source", DbType.String, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("alert_source_type", DbType.Int32, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("acknowledged_flags", DbType.Int32, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("timestamp", DbType.DateTime, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                    ds_AlertInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime, Nothing))
                End If
                ' Rebinding is needed on every call because a command cached from an earlier run
                ' still refers to that run's disposed connection.
                ds_AlertInsert.Connection = conn
                ds_AlertInsert.Transaction = trans

                ds_AlertInsert.Parameters("name").Value = le.name
                ds_AlertInsert.Parameters("description").Value = le.description
                ds_AlertInsert.Parameters("alert_source").Value = le.alert_source
                ds_AlertInsert.Parameters("alert_source_type").Value = le.alert_source_type
                ds_AlertInsert.Parameters("acknowledged_flags").Value = le.acknowledged_flags
                ds_AlertInsert.Parameters("timestamp").Value = le.timestamp
                ' updated_at mirrors the enqueue time while created_at is the write time; an alert
                ' enqueued at t and written 4 seconds later gets updated_at t and created_at t
                ' plus 4 seconds.
                ds_AlertInsert.Parameters("updated_at").Value = le.timestamp
                ds_AlertInsert.Parameters("created_at").Value = cDb.UtcNowForDBInsert()

                ds_AlertInsert.ExecuteNonQuery()
                iLastinsertedId = m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

                bReturn = True
            Catch ex As Exception
                Dim sMsg As String = "Error adding to alerts log:" & ex.Message & ControlChars.CrLf &
                                      le.alert_source & ControlChars.CrLf &
                                      le.description
                Trace.TraceError(sMsg)
                bReturn = False
            Finally
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Links the new alert id to the user in alerts_muster_activities; the identity read back
        ''' afterwards is not kept.
        ''' </summary>
        Private Function ProcessMusterAlertInsertion(le As AlertData, conn As DbConnection, trans As DbTransaction, iLastInsertedAlert As Integer) As Boolean
            Dim bReturn As Boolean = False
            Try
                If (ds_AlertMusterInsert Is Nothing) Then
                    ds_AlertMusterInsert = m_db.NewDbCommand("INSERT INTO alerts_muster_activities (alert_id,user_id,updated_at,created_at) VALUES(@alert_id,@user_id,@updated_at,@created_at)", conn)
                    ds_AlertMusterInsert.Parameters.Add(m_db.NewDbParameter("alert_id", DbType.Int32, Nothing))
                    ds_AlertMusterInsert.Parameters.Add(m_db.NewDbParameter("user_id", DbType.Int32, Nothing))
                    ds_AlertMusterInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                    ds_AlertMusterInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime, Nothing))
                End If
                ds_AlertMusterInsert.Connection = conn
                ds_AlertMusterInsert.Transaction = trans

                ds_AlertMusterInsert.Parameters("alert_id").Value = iLastInsertedAlert
                ds_AlertMusterInsert.Parameters("user_id").Value = le.user_id
                ds_AlertMusterInsert.Parameters("updated_at").Value = cDb.UtcNowForDBInsert()
                ds_AlertMusterInsert.Parameters("created_at").Value = cDb.UtcNowForDBInsert()

                ds_AlertMusterInsert.ExecuteNonQuery()
                m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

                bReturn = True
            Catch ex As Exception
                Dim sMsg As String = "Error adding to Alerts Muster Activities:" & ex.Message & ControlChars.CrLf &
                                      "Alert id: " & iLastInsertedAlert & ControlChars.CrLf &
                                      "User id: " & le.user_id
                Trace.TraceError(sMsg)
                bReturn = False
            Finally
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Soft-deletes the user's pending muster rows, those with no muster_activity_id, by
        ''' setting deleted_at and updated_at to now; matching zero rows still counts as success.
        ''' </summary>
        Private Function ProcessMusterAlertDeletion(le As AlertData, conn As DbConnection, trans As DbTransaction) As Boolean
            Dim bReturn As Boolean = False
            Try
                If (ds_AlertMusterUpdate Is Nothing) Then
                    ds_AlertMusterUpdate = m_db.NewDbCommand("UPDATE alerts_muster_activities SET deleted_at=@deleted_at,updated_at=@updated_at WHERE muster_activity_id IS NULL AND user_id=@user_id", conn)
                    ds_AlertMusterUpdate.Parameters.Add(m_db.NewDbParameter("user_id", DbType.Int32, Nothing))
                    ds_AlertMusterUpdate.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                    ds_AlertMusterUpdate.Parameters.Add(m_db.NewDbParameter("deleted_at", DbType.DateTime, Nothing))
                End If
                ds_AlertMusterUpdate.Connection = conn
                ds_AlertMusterUpdate.Transaction = trans

                ds_AlertMusterUpdate.Parameters("user_id").Value = le.user_id
                ds_AlertMusterUpdate.Parameters("updated_at").Value = cDb.UtcNowForDBInsert()
                ds_AlertMusterUpdate.Parameters("deleted_at").Value = cDb.UtcNowForDBInsert()
                ds_AlertMusterUpdate.ExecuteNonQuery()
                m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

                bReturn = True
            Catch ex As Exception
                Dim sMsg As String = "Error adding to Alerts Muster Activities:" & ex.Message & ControlChars.CrLf &
                                      "User id: " & le.user_id
                Trace.TraceError(sMsg)
                bReturn = False
            Finally
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Stops further ticks, then disposes both timers; a callback already running is not waited
        ''' for, and alerts still queued are not written here.
        ''' </summary>
        Public Sub Close()
            If (tmr_alertQueue IsNot Nothing) Then
                tmr_alertQueue.Change(Timeout.Infinite, Timeout.Infinite)
                tmr_alertQueue.Dispose()
                tmr_alertQueue = Nothing
            End If

            If (tmr_unprocessedAlerts IsNot Nothing) Then
                tmr_unprocessedAlerts.Change(Timeout.Infinite, Timeout.Infinite)
                tmr_unprocessedAlerts.Dispose()
                tmr_unprocessedAlerts = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Must be assigned before the module-level AddNewAlert has any effect.
    ''' </summary>
    Public g_alertQueueHandler As AlertQueueHandler = Nothing

    ''' <summary>
    ''' Returns True in every case; when g_alertQueueHandler is Nothing the alert is dropped without
    ''' being queued.
    ''' </summary>
    Public Function AddNewAlert(ByVal sName As String, ByVal sDescription As String, ByVal sSource As String, ByVal iSourceType As ALERT_SOURCE_TYPES, Optional ByVal bAcknowledged As Boolean = False, Optional ByVal iUserId As Integer = -1) As Boolean
        If (g_alertQueueHandler IsNot Nothing) Then
            ' Locking on the handler serializes callers of this function, while the enqueue itself
            ' also locks the queue against the timer thread.
            SyncLock g_alertQueueHandler
                g_alertQueueHandler.AddNewAlert(sName, sDescription, sSource, iSourceType, bAcknowledged, iUserId)
            End SyncLock
        End If
        Return True
    End Function

End Module
