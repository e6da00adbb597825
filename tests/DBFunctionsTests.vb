''' <summary>The database functions: type MYSQL on MariaDB, and any other type through SqlClient on the stand-in.</summary>
Public Class DBFunctionsTests

    Private Function RefusedConn(ByVal conn_type As String) As String
        ' Only the password changes, so the user and database in the text stay the same, and
        ' "modtest" still appears in the failure messages.
        Return If(conn_type = "MYSQL", MyConn.Replace("pwd=modtest;", "pwd=wrong;"), SqlConn.Replace("Password=modtest;", "Password=wrong;"))
    End Function

    <Theory, InlineData("MYSQL"), InlineData("MSSQL")>
    Sub Reads_rows_first_cells_and_numbered_rows(ByVal conn_type As String)
        Reset("insert into adbranches values ('1','Main'),('2',null),('3','South')")
        Dim conn As String = ConnOf(conn_type)

        Dim dt As DataTable = getdata(conn_type, conn, "select brancode, brandesc from adbranches order by brancode")
        Assert.Equal(0, sDBFErr)
        Assert.Equal({"1", "2", "3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("brancode"))))

        Assert.Equal("Main", getitem(conn_type, conn, "select brandesc from adbranches where brancode='1'"))
        ' A NULL cell and a missing row both give "", so getitem's result cannot tell them apart.
        Assert.Equal("", getitem(conn_type, conn, "select brandesc from adbranches where brancode='2'"))
        Assert.Equal("", getitem(conn_type, conn, "select brandesc from adbranches where brancode='9'"))

        ' getdataseq puts a RowId column first and numbers the rows in the order they come back:
        ' with descending order, RowId 1 is branch 3, 'South'.
        dt = getdataseq(conn_type, conn, "select brandesc, brancode from adbranches order by brancode desc")
        Assert.Equal({"RowId", "brandesc", "brancode"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({1.0, 2.0, 3.0}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("RowId"))))
        Assert.Equal("South", dt.Rows(0)("brandesc"))

        ' Only text that starts with SELECT is run.
        dt = getdata(conn_type, conn, " select * from adbranches")
        ' With a leading space the text does not start with SELECT, so the result is an empty
        ' table with no columns and no error flag.
        Assert.Equal(0, dt.Rows.Count + dt.Columns.Count)
        Assert.Equal(0, sDBFErr)
    End Sub

    <Theory, InlineData("MYSQL"), InlineData("MSSQL")>
    Sub Exec_sql_runs_a_statement_and_returns_its_failure(ByVal conn_type As String)
        Reset()
        Dim conn As String = ConnOf(conn_type)
        Assert.Equal("", exec_sql(conn_type, conn, "insert into adcompany (compcode, compname) values ('C1','Acme')"))
        Assert.Equal("Acme", getitem(conn_type, conn, "select compname from adcompany where compcode='C1'"))

        ' A failing statement reports only through its returned text, which names the table;
        ' sDBFErr stays 0.
        Assert.Contains("nosuch", exec_sql(conn_type, conn, "insert into nosuch values (1)"))
        Assert.Equal(0, sDBFErr)
    End Sub

    <Theory, InlineData("MYSQL"), InlineData("MSSQL")>
    Sub Check_tranexist_tells_a_row_from_none_and_from_a_failure(ByVal conn_type As String)
        Reset("insert into adbranches values ('1','Main')")
        Dim conn As String = ConnOf(conn_type)
        Assert.True(check_tranexist(conn_type, conn, "adbranches", "brancode='1'"))
        Assert.False(check_tranexist(conn_type, conn, "adbranches", "brancode='2'"))
        Assert.Equal(0, sDBFErr)
        ' An empty condition gives False like a missing row, and only sDBFErr = 1 tells the
        ' failure apart from "no row".
        Assert.False(check_tranexist(conn_type, conn, "adbranches", ""))
        Assert.Equal(1, sDBFErr)
    End Sub

    <Theory, InlineData("MYSQL"), InlineData("MSSQL")>
    Sub Connection_checks_and_names_on_a_good_and_a_refused_connection(ByVal conn_type As String)
        Dim conn As String = ConnOf(conn_type)
        Assert.Equal("", ChckConnection(conn_type, conn))
        Assert.Equal("modtest", Get_DBName(conn_type, conn))
        Assert.Equal(If(conn_type = "MYSQL", "127.0.0.1", "127.0.0.1,14330"), Get_DSName(conn_type, conn))
        Assert.Equal(0, sDBFErr)

        Dim bad As String = RefusedConn(conn_type)
        ' The array makes all four calls before the loop starts, so each check of sDBFErr sees the
        ' value the last call left; each returned text must name modtest.
        For Each result As String In {ChckConnection(conn_type, bad), Get_DBName(conn_type, bad), Get_DSName(conn_type, bad), getitem(conn_type, bad, "select 1")}
            Assert.Equal(1, sDBFErr)
            Assert.Contains("modtest", result)
        Next
        ' Unlike the other calls, getdata returns an empty table on a refused login and leaves the
        ' text in sDBFErrMsg.
        Assert.Equal(0, getdata(conn_type, bad, "select 1").Rows.Count)
        Assert.Equal(1, sDBFErr)
        Assert.Contains("modtest", sDBFErrMsg)
    End Sub

    <Fact>
    Sub Getitem_closes_its_connection()
        ' Unpooled, in a database no other connection uses, so each one left open stays in the process list.
        Dim conn As String = New MySql.Data.MySqlClient.MySqlConnectionStringBuilder(MyConn) With {.Database = "information_schema", .Pooling = False}.ConnectionString
        ' Each count runs the same query on its own connection, so that connection is counted both
        ' before and after and cancels out.
        Dim connected As Func(Of Integer) = Function() CInt(getitem("MYSQL", conn, "select count(*) from processlist where db='information_schema'"))
        Dim before As Integer = connected()
        getitem("MYSQL", conn, "select 1")
        Assert.Equal(before, connected())
    End Sub

    <Fact>
    Sub An_empty_type_or_string_is_invalid_parameters()
        Dim calls As Action(Of String, String)() = {
            Sub(t, s) ChckConnection(t, s), Sub(t, s) getitem(t, s, "select 1"), Sub(t, s) getdata(t, s, "select 1"),
            Sub(t, s) getdataseq(t, s, "select 1"), Sub(t, s) exec_sql(t, s, "select 1"),
            Sub(t, s) check_tranexist(t, s, "adbranches", "1=1"), Sub(t, s) Get_DSName(t, s), Sub(t, s) Get_DBName(t, s)}
        For Each call_one In calls
            For Each args As String() In {New String() {"", MyConn}, New String() {"MYSQL", " "}}
                ' The flag is reset before each call, so a 1 left by an earlier call cannot
                ' satisfy the check; a type of "" and a connection string of " " must each give
                ' "Invalid Parameters".
                sDBFErr = 0
                call_one(args(0), args(1))
                Assert.Equal(1, sDBFErr)
                Assert.Equal("Invalid Parameters", sDBFErrMsg)
            Next
        Next
    End Sub
End Class
