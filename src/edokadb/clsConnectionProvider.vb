Namespace edokadb
    ''' <summary>
    ''' One SQL Server connection that callers open and close around their commands.
    ''' </summary>
    Public Class clsConnectionProvider
        Public scoDBConnection As New System.Data.SqlClient.SqlConnection

        Public Property sConnectionString As String
            Get
                Return scoDBConnection.ConnectionString
            End Get
            Set(ByVal value As String)
                scoDBConnection.ConnectionString = value
            End Set
        End Property

        Public Sub OpenConnection()
            If scoDBConnection.State <> System.Data.ConnectionState.Open Then scoDBConnection.Open()
        End Sub

        ''' <summary>bCommitPendingTransaction is kept for callers; no transaction is ever opened here.</summary>
        Public Sub CloseConnection(ByVal bCommitPendingTransaction As Boolean)
            scoDBConnection.Close()
        End Sub
    End Class
End Namespace
