Imports System.Threading
Imports MySqlConnector
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Xunit

''' <summary>
''' Runs modAlerts against the MariaDB that scripts/start-db.sh starts. The tests share one class,
''' so xunit runs them one at a time, and each starts from empty tables.
''' </summary>
Public Class AlertsTests
    ''' <summary>
    ''' The environment variable overrides the local default, as in the example program.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("RALVARIA_ALERTS_DB"), "Server=127.0.0.1;Port=3307;Database=ralvaria_alerts;User ID=ralvaria;Password=ralvaria")
    ''' <summary>
    ''' Each AlertIsAvailable raise adds its list and count here; xunit builds a new instance for
    ''' each test, so every test starts with an empty list.
    ''' </summary>
    Private ReadOnly m_batches As New List(Of (alerts As List(Of AlertData), count As Integer))

    ''' <summary>
    ''' Runs before every test; TRUNCATE also resets AUTO_INCREMENT, so rows inserted by a test get
    ''' ids 1, 2, 3 and so on.
    ''' </summary>
    Public Sub New()
        Rows("TRUNCATE TABLE alerts")
        Rows("TRUNCATE TABLE alerts_muster_activities")
    End Sub

    ''' <summary>
    ''' Runs SQL with values bound to @p0, @p1, ... and returns the rows it reads.
    ''' </summary>
    Private Shared Function Rows(sSQL As String, ParamArray values() As Object) As DataRowCollection
        ' Each call opens its own connection, so its statements are outside the handler's
        ' transactions; TRUNCATE and RENAME read no rows and return an empty collection.
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New MySqlCommand(sSQL, conn)
                For i As Integer = 0 To values.Length - 1
                    ' Values bind in order, so one value can be used more than once by repeating
                    ' its name, as the two @p0 uses in the muster-cancelled test do.
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader())
                Return dt.Rows
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A handler whose timers are stopped, so that the test drives it, and whose batches are kept.
    ''' </summary>
    Private Function NewHandler() As AlertQueueHandler
        Dim handler As New AlertQueueHandler(New cDb(ConnectionString))
        ' Closing first stops the timers, so only the test's ProcessNextAlertQueueIfPossible calls
        ' write; the later tests show the event still being raised after Close.
        handler.Close()
        AddHandler handler.AlertIsAvailable, Sub(lstAlerts, iCount) m_batches.Add((lstAlerts, iCount))
        Return handler
    End Function

    <Fact>
    Public Sub AddNewAlert_QueuesOnTheGlobalHandler_AndDropsWithoutOne()
        g_alertQueueHandler = Nothing
        ' AddNewAlert still returns True without a handler, but the alert is lost: only "Door"
        ' reaches the table.
        Assert.True(AddNewAlert("Lost", "no handler yet", "reader-1", ALERT_SOURCE_TYPES.RFID))

        g_alertQueueHandler = NewHandler()
        Assert.True(AddNewAlert("Door", "Door 3 forced", "reader-3", ALERT_SOURCE_TYPES.RFID))
        g_alertQueueHandler.ProcessNextAlertQueueIfPossible()
        g_alertQueueHandler = Nothing

        Dim written = Rows("SELECT name, description, alert_source, alert_source_type FROM alerts")
        Assert.Equal(1, written.Count)
        ' RFID is expected to be stored as 0.
        Assert.Equal(New Object() {"Door", "Door 3 forced", "reader-3", 0}, written(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ProcessNextAlertQueue_WritesTheBatch_AndRaisesItOnceWithTheReadBackIds()
        Dim handler = NewHandler()
        handler.AddNewAlert("First", "one", "reader-1", ALERT_SOURCE_TYPES.RFID, False, -1)
        handler.AddNewAlert("Second", "two", "manager", ALERT_SOURCE_TYPES.DATA_MANAGER, False, -1)
        handler.ProcessNextAlertQueueIfPossible()
        ' The second call finds the queue empty and must raise nothing, which Assert.Single
        ' checks.
        handler.ProcessNextAlertQueueIfPossible()

        Dim batch = Assert.Single(m_batches)
        Assert.Equal(2, batch.count)
        Dim written = Rows("SELECT id FROM alerts ORDER BY id")
        ' The raised ids must match the table's ids, in queue order.
        Assert.Equal({CInt(written(0)("id")), CInt(written(1)("id"))}, batch.alerts.Select(Function(a) a.id))
        Assert.Equal({"First", "Second"}, batch.alerts.Select(Function(a) a.name))
    End Sub

    <Fact>
    Public Sub ProcessNextAlertQueue_KeepsAFailingAlertAtTheHead_AndRaisesNothing()
        Dim handler = NewHandler()
        handler.AddNewAlert("Ahead", "rolled back with the failing one", "reader-1", ALERT_SOURCE_TYPES.RFID, False, -1)
        ' A 300-character name is expected to overflow the name column and make the insert fail.
        handler.AddNewAlert(New String("x"c, 300), "name too long for its column", "reader-1", ALERT_SOURCE_TYPES.RFID, False, -1)
        handler.AddNewAlert("Behind", "queued after the failing one", "reader-1", ALERT_SOURCE_TYPES.RFID, False, -1)
        handler.ProcessNextAlertQueueIfPossible()
        handler.ProcessNextAlertQueueIfPossible()

        ' None of the three alerts is written, and the second call fails again: the whole batch
        ' shares one transaction, and the failing alert stays ahead of "Behind".
        Assert.Empty(m_batches)
        Assert.Equal(0, Rows("SELECT id FROM alerts").Count)
    End Sub

    <Fact>
    Public Sub ProcessNextAlertQueue_LinksOnlyAcknowledgedMusterAlertsWithAUser()
        Dim handler = NewHandler()
        ' Only this alert meets all three conditions (MUSTER, acknowledged, user not -1); the
        ' other three each miss one.
        handler.AddNewAlert("Muster", "called", "panel-1", ALERT_SOURCE_TYPES.MUSTER, True, 7)
        handler.AddNewAlert("Muster", "not acknowledged", "panel-1", ALERT_SOURCE_TYPES.MUSTER, False, 8)
        handler.AddNewAlert("Muster", "no user", "panel-1", ALERT_SOURCE_TYPES.MUSTER, True, -1)
        handler.AddNewAlert("Door", "not a muster", "reader-1", ALERT_SOURCE_TYPES.RFID, True, 9)
        handler.ProcessNextAlertQueueIfPossible()

        Dim link = Assert.Single(Rows("SELECT alert_id, user_id FROM alerts_muster_activities").Cast(Of DataRow))
        Assert.Equal(m_batches(0).alerts(0).id, link("alert_id"))
        Assert.Equal(7, link("user_id"))

        ' A link that fails rolls its alert back, and the alert is written on a later tick.
        handler.AddNewAlert("Muster", "link fails first", "panel-1", ALERT_SOURCE_TYPES.MUSTER, True, 8)
        ' A missing table makes the link insert fail; the Finally block restores it, so later
        ' tests still find it.
        Rows("RENAME TABLE alerts_muster_activities TO muster_away")
        Try
            handler.ProcessNextAlertQueueIfPossible()
        Finally
            Rows("RENAME TABLE muster_away TO alerts_muster_activities")
        End Try
        ' The batch count and the four rows are unchanged, which shows the new alert was rolled
        ' back; the next call writes it together with its link.
        Assert.Single(m_batches)
        Assert.Equal(4, Rows("SELECT id FROM alerts").Count)
        handler.ProcessNextAlertQueueIfPossible()
        Assert.Equal(m_batches(1).alerts(0).id, Rows("SELECT alert_id FROM alerts_muster_activities WHERE user_id = 8")(0)("alert_id"))
    End Sub

    <Fact>
    Public Sub ProcessNextAlertQueue_MusterCancelledSoftDeletesOnlyThatUsersOpenRows()
        Dim before As New DateTime(2020, 1, 1)
        ' Only the first row (user 7 with a NULL activity) should be soft-deleted; the second has
        ' an activity, and the third belongs to user 8.
        Rows("INSERT INTO alerts_muster_activities (alert_id, user_id, muster_activity_id, updated_at, created_at) VALUES (1, 7, NULL, @p0, @p0), (2, 7, 5, @p0, @p0), (3, 8, NULL, @p0, @p0)", before)
        Dim handler = NewHandler()
        handler.AddNewAlert("Muster cancelled", "all clear", "panel-1", ALERT_SOURCE_TYPES.MUSTER_CANCELLED, True, 7)
        handler.ProcessNextAlertQueueIfPossible()

        ' Ordering by id gives insertion order, because the constructor truncated the table.
        Dim links = Rows("SELECT deleted_at, updated_at FROM alerts_muster_activities ORDER BY id")
        Assert.Equal(3, links.Count)
        Assert.IsType(Of DateTime)(links(0)("deleted_at"))
        Assert.True(CDate(links(0)("updated_at")) > before)
        For Each untouched As DataRow In {links(1), links(2)}
            Assert.Equal(DBNull.Value, untouched("deleted_at"))
            Assert.Equal(before, untouched("updated_at"))
        Next
        ' The cancelling alert is itself still written to alerts.
        Assert.Equal("Muster cancelled", CStr(Assert.Single(Rows("SELECT name FROM alerts").Cast(Of DataRow))("name")))
    End Sub

    <Fact>
    Public Sub SendUnProcessedAlerts_RaisesEveryUnacknowledgedRow()
        Dim queued As New DateTime(2026, 1, 2, 3, 4, 5)
        ' Inserted directly as unacknowledged, with stored type 2.
        Rows("INSERT INTO alerts (name, description, alert_source, alert_source_type, acknowledged_flags, timestamp) VALUES ('Open', 'not yet seen', 'reader-1', 2, 0, @p0)", queued)
        Dim handler = NewHandler()
        ' This alert is acknowledged when queued, so SendUnProcessedAlerts must leave it out.
        handler.AddNewAlert("Seen", "acknowledged when queued", "reader-2", ALERT_SOURCE_TYPES.RFID, True, -1)
        handler.ProcessNextAlertQueueIfPossible()
        ' The batch raised by processing is dropped, so only the batch from SendUnProcessedAlerts
        ' is counted.
        m_batches.Clear()
        handler.SendUnProcessedAlerts()

        Dim batch = Assert.Single(m_batches)
        Assert.Equal(1, batch.count)
        Dim alert = Assert.Single(batch.alerts)
        Assert.Equal(CInt(Rows("SELECT id FROM alerts WHERE name = 'Open'")(0)("id")), alert.id)
        Assert.Equal({"Open", "not yet seen", "reader-1"}, {alert.name, alert.description, alert.alert_source})
        Assert.Equal(0, alert.acknowledged_flags)
        Assert.Equal(ALERT_SOURCE_TYPES.DATA_MANAGER, alert.alert_source_type)
        ' The value has no fractional seconds, so it can be compared exactly after the round trip.
        Assert.Equal(queued, alert.timestamp)
    End Sub

    <Fact>
    Public Sub Timers_WriteTheQueueByThemselves_UntilClose()
        ' This handler keeps its timers, so only a tick can write the queued alert.
        g_alertQueueHandler = New AlertQueueHandler(New cDb(ConnectionString))
        AddNewAlert("Tick", "written by the first tick", "reader-1", ALERT_SOURCE_TYPES.RFID)
        ' Seven seconds covers the first tick at five seconds.
        Thread.Sleep(7000)
        g_alertQueueHandler.Close()
        AddNewAlert("After close", "never written", "reader-1", ALERT_SOURCE_TYPES.RFID)
        ' Gives a timer that was still running time to write the second alert; none should be
        ' written after Close.
        Thread.Sleep(6000)
        ' Cleared so that later tests start without a global handler.
        g_alertQueueHandler = Nothing

        Assert.Equal("Tick", CStr(Assert.Single(Rows("SELECT name FROM alerts").Cast(Of DataRow))("name")))
    End Sub
End Class
