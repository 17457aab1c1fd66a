' Runs a SQL query on the configured connection string and returns the filled DataSet, or Nothing
' with the exception text placed in errMsg.
Imports System.Data.SqlClient
Module SqlFun
    '模块 连接函数连接数据库
    Public Function ExecuteSQL(ByVal strSQL As String, ByRef errMsg As String) As System.Data.DataSet

        Dim myconn As System.Data.SqlClient.SqlConnection
        Dim ds As DataSet
        Dim strcon As String = My.Settings.cyrizoConnectionString
        ds = New DataSet
        Try

            myconn = New System.Data.SqlClient.SqlConnection(strcon)
            Dim objAdapt As New SqlDataAdapter(strSQL, myconn)
            objAdapt.Fill(ds)
            Return ds
        Catch ex As Exception
            errMsg = ex.Message
            Return Nothing
        Finally
            ' Return has already captured ds, so clearing it here does not empty the DataSet the
            ' caller receives.
            ds = Nothing
            myconn = Nothing
        End Try

    End Function

End Module
