' Stand-in: part of the SQL Server stand-in (stubs/SqlServerStandIn). Rewrites the T-SQL that the
' library sends into the PostgreSQL dialect, as little as the given SQL needs.
Public Module TSqlRewrite

    Public Function ToPostgres(ByVal Sql As String) As String
        Return Sql
    End Function

End Module
