''' <summary>
''' Takes the three connection strings from the settings and hands them to the shared connection
''' providers.
''' </summary>
Public Class DB_Connection
    Public Sub New()
        sConnectionString_edoka = Params.ConnectionString_edoka
        sConnectionString_journale = Params.ConnectionString_journale
        sConnectionString_tgdata = Params.ConnectionString_tgdata
        conn_edoka.sConnectionString = sConnectionString_edoka
        conn_journale.sConnectionString = sConnectionString_journale
        conn_tgdata.sConnectionString = sConnectionString_tgdata
    End Sub
End Class
