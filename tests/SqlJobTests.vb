''' <summary>ExecuteSQL against the SQL Server stand-in, started here on a database file of its own.</summary>
Public Class SqlJobTests
    Shared Sub New()
        ' The file is deleted first so CREATE TABLE finds no table left from an earlier run.
        IO.File.Delete("tests.db")
        Call New Threading.Thread(Sub() SqlServer.Serve("tests.db")) With {.IsBackground = True}.Start()
        ' The server thread is given half a second to start listening on port 1433.
        Threading.Thread.Sleep(500)
    End Sub

    <Fact>
    Public Sub RowsInsertedEarlierAreSelected()
        Dim errMsg As String = ""
        Assert.NotNull(ExecuteSQL("CREATE TABLE books (id INTEGER, title NVARCHAR(50))", errMsg))
        Assert.NotNull(ExecuteSQL("INSERT INTO books VALUES (1, '山水之间'); INSERT INTO books VALUES (2, NULL)", errMsg))
        Dim rows As Data.DataRowCollection = ExecuteSQL("SELECT id, title FROM books ORDER BY id", errMsg).Tables(0).Rows
        Assert.Equal(2, rows.Count)
        ' INTEGER columns are sent as bigint, so the id values arrive as Long.
        Assert.Equal({1L, "山水之间"}, rows(0).ItemArray)
        ' A NULL title comes back as DBNull.
        Assert.Equal({2L, DBNull.Value}, rows(1).ItemArray)
        Assert.Equal("", errMsg)
    End Sub

    <Fact>
    Public Sub FailingStatementGivesNothingAndItsMessage()
        Dim errMsg As String = ""
        ' A failing statement is answered with an error token. ExecuteSQL then returns Nothing and
        ' puts the message in errMsg.
        Assert.Null(ExecuteSQL("SELECT * FROM missing", errMsg))
        Assert.Contains("missing", errMsg)
    End Sub
End Class
