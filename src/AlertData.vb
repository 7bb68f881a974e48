Imports Ralvaria.Alerts

Namespace Global.Ralvaria.Models

    ''' <summary>
    ''' One alert, as queued by AddNewAlert or read back from a row of alerts.
    ''' </summary>
    Public Class AlertData
        ''' <summary>
        ''' Filled from the id column by the DataRow constructor; the tests compare it with ids read
        ''' back from the alerts table.
        ''' </summary>
        Public id As Integer
        Public name As String
        Public description As String
        Public alert_source As String
        Public alert_source_type As ALERT_SOURCE_TYPES = ALERT_SOURCE_TYPES.NONE
        Public acknowledged_flags As Integer
        Public timestamp As DateTime
        ''' <summary>
        ''' The DataRow constructor never sets this, so every alert read from a row keeps -1.
        ''' </summary>
        Public user_id As Integer = -1

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Field(Of T) throws on a missing column, and on DBNull when T is Integer or DateTime.
        ''' </summary>
        Public Sub New(drow As DataRow)
            id = drow.Field(Of Integer)("id")
            name = drow.Field(Of String)("name")
            description = drow.Field(Of String)("description")
            alert_source = drow.Field(Of String)("alert_source")
            ' The integer is cast without a range check; the tests expect a stored 2 to read back
            ' as DATA_MANAGER.
            alert_source_type = CType(drow.Field(Of Integer)("alert_source_type"), ALERT_SOURCE_TYPES)
            acknowledged_flags = drow.Field(Of Integer)("acknowledged_flags")
            timestamp = drow.Field(Of DateTime)("timestamp")
        End Sub
    End Class

End Namespace
