Imports System.Threading
Imports Ralvaria.Models
Imports Ralvaria.Utilities

''' <summary>
''' The library's caller: queues the alerts read from standard input, one a line as
''' name|description|source|SOURCE_TYPE[|acknowledged|user id], and prints every batch raised.
''' </summary>
Module Program
    Private WithEvents handler As AlertQueueHandler

    Sub Main()
        handler = New AlertQueueHandler(New cDb(If(Environment.GetEnvironmentVariable("RALVARIA_ALERTS_DB"), "Server=127.0.0.1;Port=3307;Database=ralvaria_alerts;User ID=ralvaria;Password=ralvaria")))
        g_alertQueueHandler = handler

        Dim sLine As String = Console.ReadLine()
        Do While sLine IsNot Nothing
            Dim fields As String() = sLine.Split("|"c)
            Dim sourceType As ALERT_SOURCE_TYPES
            Dim bAcknowledged As Boolean = False
            Dim iUserId As Integer = -1
            Dim bRead As Boolean = (fields.Length = 4 OrElse fields.Length = 6) AndAlso [Enum].TryParse(fields(3), sourceType) AndAlso sourceType.ToString() = fields(3)
            If bRead AndAlso fields.Length = 6 Then
                bAcknowledged = (fields(4) = "1")
                bRead = (fields(4) = "1" OrElse fields(4) = "0") AndAlso Integer.TryParse(fields(5), iUserId)
            End If

            If bRead Then
                AddNewAlert(fields(0), fields(1), fields(2), sourceType, bAcknowledged, iUserId)
            Else
                Console.Error.WriteLine("Skipped, not name|description|source|SOURCE_TYPE[|acknowledged|user id]: " & sLine)
            End If
            sLine = Console.ReadLine()
        Loop

        ' Both timers first tick at 5 s.
        Thread.Sleep(7000)
        handler.Close()
    End Sub

    Private Sub handler_AlertIsAvailable(lstAlerts As List(Of AlertData), iQueueCount As Integer) Handles handler.AlertIsAvailable
        ' Both timers raise on their own threads, so each batch is written in one call.
        Console.Write(iQueueCount & " alert(s) available:" & Environment.NewLine & String.Concat(lstAlerts.Select(Function(alert) _
            $"  id {alert.id} | {alert.name} | {alert.description} | {alert.alert_source} | {alert.alert_source_type} | acknowledged {alert.acknowledged_flags} | user {alert.user_id} | {alert.timestamp:u}{Environment.NewLine}")))
    End Sub
End Module
