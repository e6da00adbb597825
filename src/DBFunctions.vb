' Wraps three database providers behind one set of helpers: a connection type of "MSACCESS97" uses
' OleDb, "MYSQL" uses the MySQL client, and any other value uses SqlClient. Each public function
' takes the type and connection string, opens its own connection, does one job (test the
' connection, read one value, fill a table, run a statement, check for a row, or read the server
' or database name), then closes it. All of them first reset and then report through the shared
' sDBFErr and sDBFErrMsg fields, so a caller has to read those right after the call, before any
' other call here overwrites them. SetConnection reads a connection file from the startup folder
' and fills dsnCompType, dsnCompStr and the server fields, which have the same shape as the type
' and string the other functions take.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient


''' <summary>
''' Every member is Public in a Module, so each field is one process-wide value shared by every
''' caller and every function in the module.
''' </summary>
Module DBFunctions

    Public sConnName As String = ""
    ''' <summary>
    ''' Set to "MSSQL" by SetConnection; any value other than "MSACCESS97" or "MYSQL" selects the
    ''' SqlClient branch in every function below.
    ''' </summary>
    Public dsnCompType As String = ""
    ''' <summary>
    ''' Holds the connection text that SetConnection extracts from the .udl file, after the Provider
    ''' segment and line breaks have been removed.
    ''' </summary>
    Public dsnCompStr As String = ""

    Public sRelDTTM As String = ""

    ''' <summary>
    ''' These four are filled only by SetConnection; they stay Nothing until it gets past the file
    ''' check.
    ''' </summary>
    Public sServerName As String
    Public sServerUid As String
    Public sServerPwd As String
    Public sDBName As String


    ''' <summary>
    ''' Stays 0 until SetConnection reaches its last step, and is reset to 0 at the start of each
    ''' SetConnection call.
    ''' </summary>
    Public sConnSetup As Integer = 0

    ''' <summary>
    ''' The error flag is 0 for success and 1 for failure, and each function resets it on entry.
    ''' Several functions also return their result through sDBFErrMsg, so the flag is the only
    ''' reliable way to tell an error text from a real value.
    ''' </summary>
    Public sDBFErr As Integer = 0
    Public sDBFErrMsg As String = ""

    '---------------------------------------------------------------------------------------------
    '   Function	        : ChckConnection  
    '   Purpose             : Function is used to check connection to database server 
    '                         based on the given connection type and connection string 
    '   Function Parameters : Connection Type, Connection String
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function ChckConnection(ByVal conn_type, ByVal conn_str) As String

        ' The reset happens first, so a failure left over from an earlier call never leaks into
        ' this result.
        sDBFErr = 0 : sDBFErrMsg = ""

        ' Or evaluates both sides. A blank or whitespace-only type or string sets the error, and
        ' every provider branch below is then skipped.
        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            ' The string comparisons pick the provider. Each branch repeats the same
            ' open-and-close pattern against its own connection class.
            If conn_type = "MSACCESS97" Then
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                ' Close also runs after a failed Open. Closing a connection that never opened does
                ' not raise an error in ADO.NET, so the only result that matters is the message
                ' captured in the Catch.
                mdb_conn.Close()

            ElseIf conn_type = "MYSQL" Then
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                mdb_conn.Close()
            Else
                ' Any type other than the two named ones falls through to SQL Server, including
                ' "MSSQL" and misspelled values.
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                mdb_conn.Close()
            End If
        End If

        ' Returns "" when the connection opened, and the exception text or "Invalid Parameters"
        ' when it did not.
        Return sDBFErrMsg

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : getitem  
    '   Purpose             : Function is used to get a value of field in database table 
    '                         based on the given connection type, connection string
    '                         and the given SQL query 
    '   Function Parameters : Connection Type, Connection String, SQL Query
    '                       : Field Value
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function getitem(ByVal conn_type, ByVal conn_str, ByVal m_query) As String

        sDBFErr = 0 : sDBFErrMsg = ""

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                '   Connection Parameters
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' When the open fails, the error text is returned where a field value is expected,
                ' so the caller has to check sDBFErr to tell the two apart.
                If sDBFErr > 0 Then Return sDBFErrMsg

                '   Select Parameters
                Dim mdb_ds As New OleDb.OleDbDataAdapter(m_query, mdb_conn)
                mdb_ds.SelectCommand.CommandType = CommandType.Text
                Dim mdb_dt As New DataTable("dtTable00")
                ' A CommandTimeout of 0 tells the ADO.NET command to wait with no limit, so a slow
                ' query blocks the caller until it finishes.
                mdb_ds.SelectCommand.CommandTimeout = 0
                ' The rows are in the table once Fill returns, so the connection is closed here,
                ' also when the query fails.
                Try
                    mdb_ds.Fill(mdb_dt)
                Finally
                    mdb_conn.Close()
                End Try

                ' No rows and a DBNull first cell both give "". An empty string value read from
                ' the database also gives "", so all three cases look the same to the caller.
                If mdb_dt.Rows.Count <= 0 Then Return ""
                If IsDBNull(mdb_dt.Rows(0).Item(0)) Then Return ""

                ' Only the first column of the first row is used, converted to String on return.
                ' For example, "select count(*) from t" with 42 rows returns "42", and any other
                ' rows or columns are ignored.
                Return mdb_dt.Rows(0).Item(0)

            ElseIf conn_type = "MYSQL" Then

                '   Connection Parameters
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' Same flow as the OleDb branch: a failed open returns its message, and a Fill
                ' exception is not caught here, so it reaches the caller once the Finally has
                ' closed the connection.
                If sDBFErr > 0 Then Return sDBFErrMsg

                '   Select Parameters
                Dim mdb_ds As New MySqlDataAdapter(m_query, mdb_conn)
                mdb_ds.SelectCommand.CommandType = CommandType.Text
                Dim mdb_dt As New DataTable("dtTable00")
                mdb_ds.SelectCommand.CommandTimeout = 0
                Try
                    mdb_ds.Fill(mdb_dt)
                Finally
                    mdb_conn.Close()
                End Try

                If mdb_dt.Rows.Count <= 0 Then Return ""
                If IsDBNull(mdb_dt.Rows(0).Item(0)) Then Return ""

                Return mdb_dt.Rows(0).Item(0)
            Else

                '   Connection Parameters
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' The SqlClient branch follows the same pattern as the other two branches.
                If sDBFErr > 0 Then Return sDBFErrMsg

                '   Select Parameters
                Dim mdb_ds As New SqlClient.SqlDataAdapter(m_query, mdb_conn)
                mdb_ds.SelectCommand.CommandType = CommandType.Text
                Dim mdb_dt As New DataTable("dtTable00")
                mdb_ds.SelectCommand.CommandTimeout = 0
                Try
                    mdb_ds.Fill(mdb_dt)
                Finally
                    mdb_conn.Close()
                End Try

                If mdb_dt.Rows.Count <= 0 Then Return ""
                If IsDBNull(mdb_dt.Rows(0).Item(0)) Then Return ""

                Return mdb_dt.Rows(0).Item(0)
            End If
        End If

        ' Reached only when the parameter check failed, so the result here is always "Invalid
        ' Parameters".
        Return sDBFErrMsg

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : getdata  
    '   Purpose             : Function is used to get a DataTable  
    '                         based on the given connection type, connection string
    '                         and the given SQL query 
    '   Function Parameters : Connection Type, Connection String, SQL 
    '                       : Data Table
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function getdata(ByVal conn_type, ByVal conn_str, ByVal m_query) As DataTable

        sDBFErr = 0 : sDBFErrMsg = ""
        ' The table is created before validation so that a DataTable, never Nothing, is returned
        ' on every path, including errors.
        Dim m_dt As New DataTable("dtTable00")

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                '   Connection Parameters
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' A successful open leaves sDBFErr at 0, so this guard means "the connection is
                ' open".
                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New OleDb.OleDbDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    ' Only text that begins with SELECT, after upper-casing and with no leading
                    ' blank, is run. Anything else, such as " SELECT" or a WITH query, returns the
                    ' empty table with sDBFErr still 0. The connection is closed also when the
                    ' query fails.
                    Try
                        ' And does not short-circuit, so Left is still evaluated on a query
                        ' shorter than six characters. Left simply returns the shorter text, and
                        ' the length test then rejects it.
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            ' Fill adds the query's columns to the empty table and loads every
                            ' result row into it.
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If

            ElseIf conn_type = "MYSQL" Then
                '   Connection Parameters
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' The MySQL branch behaves like the OleDb one, including the SELECT-prefix check
                ' and the silent empty result for other text.
                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New MySqlDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    Try
                        ' With "select a from t" the upper-cased prefix is "SELECT", so Fill runs.
                        ' With "update t set a=1" nothing runs and no error is reported.
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If
            Else
                '   Connection Parameters
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New SqlClient.SqlDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    Try
                        ' The SqlClient branch uses the same prefix rule as the other two
                        ' branches.
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If
            End If
        End If

        ' An empty table can mean no matching rows, a non-SELECT query or a failure. Only sDBFErr
        ' and sDBFErrMsg separate these cases.
        Return m_dt

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : getdataseq  
    '   Purpose             : Function is used to get a DataTable  
    '                         based on the given connection type, connection string
    '                         and the given SQL query 
    '   Function Parameters : Connection Type, Connection String, SQL 
    '                       : Data Table
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function getdataseq(ByVal conn_type, ByVal conn_str, ByVal m_query) As DataTable

        ' Differs from getdata only in the numbering column added before the fill. The validation,
        ' the SELECT-prefix rule and the error handling are the same.
        sDBFErr = 0 : sDBFErrMsg = ""
        Dim m_dt As New DataTable("dtTable00")

        ' RowId numbers the rows 1, 2, 3 and so on as Fill adds them. Its caption "SNo" is the
        ' text a bound grid header can show instead of the column name.
        Dim sDtCol As New DataColumn()
        With sDtCol
            .Caption = "SNo" : .ColumnName = "RowId"
            .DataType = GetType(Double)
            .AutoIncrement = True : .AutoIncrementStep = 1
            .AutoIncrementSeed = 1
        End With : m_dt.Columns.Add(sDtCol)

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                '   Connection Parameters
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New OleDb.OleDbDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    Try
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            ' Fill only supplies values for the query's columns. RowId is filled
                            ' in for each new row by the auto-increment, so a query that itself
                            ' returns a column named RowId would load into this Double column.
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If

            ElseIf conn_type = "MYSQL" Then
                '   Connection Parameters
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New MySqlDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    Try
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If
            Else
                '   Connection Parameters
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select Command
                    Dim mdb_ds As New SqlClient.SqlDataAdapter(m_query, mdb_conn)
                    mdb_ds.SelectCommand.CommandType = CommandType.Text

                    Try
                        If Len(m_query) >= 6 And Left(m_query.toupper, 6) = "SELECT" Then
                            mdb_ds.SelectCommand.CommandTimeout = 0
                            mdb_ds.Fill(m_dt)
                        End If
                    Finally
                        mdb_conn.Close()
                    End Try
                End If
            End If
        End If

        ' Even on error the table comes back with the RowId column and no rows.
        Return m_dt

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : exec_sql  
    '   Purpose             : Function is used to execute SQL Query
    '                         based on the given connection type, connection string
    '                         and the given SQL query   
    '   Function Parameters : Connection Type, Connection String, SQL Query
    '                       : Error Message
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function exec_sql(ByVal conn_type, ByVal conn_str, ByVal m_query) As String

        ' The return value is the signal here: "" after the statement runs, otherwise the error
        ' text.
        sDBFErr = 0 : sDBFErrMsg = ""

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                '   Connection Parameters
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' A CommandType is not set, so the command keeps the default Text type and runs
                ' m_query as written.
                If sDBFErr <= 0 Then
                    '   Execute SQL
                    Dim MDBCmd As New OleDb.OleDbCommand
                    MDBCmd.Connection = mdb_conn
                    MDBCmd.CommandText = m_query
                    MDBCmd.CommandTimeout = 0
                    Try
                        ' The number of affected rows from ExecuteNonQuery is discarded. Success
                        ' is judged only by whether an exception was raised.
                        MDBCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        ' Only the message is set here and sDBFErr stays 0, so an execution
                        ' failure shows up only in the returned text. Callers that test sDBFErr
                        ' alone treat it as success.
                        sDBFErrMsg = ex.Message
                    End Try
                    ' The connection is closed on both the success path and the failure path,
                    ' because the Catch above handles the exception.
                    mdb_conn.Close()
                End If

            ElseIf conn_type = "MYSQL" Then
                '   Connection Parameters
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Execute SQL
                    Dim MDBCmd As New MySqlCommand
                    MDBCmd.Connection = mdb_conn
                    MDBCmd.CommandText = m_query
                    MDBCmd.CommandTimeout = 0
                    Try
                        ' The MySQL and SqlClient branches run the statement in the same way, and
                        ' their failures also change only the message.
                        MDBCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        sDBFErrMsg = ex.Message
                    End Try
                    mdb_conn.Close()
                End If
            Else
                '   Connection Parameters
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Execute SQL
                    Dim MDBCmd As New SqlClient.SqlCommand
                    MDBCmd.Connection = mdb_conn
                    MDBCmd.CommandText = m_query
                    MDBCmd.CommandTimeout = 0
                    Try
                        MDBCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        sDBFErrMsg = ex.Message
                    End Try
                    mdb_conn.Close()
                End If
            End If
        End If

        ' Returns "" after a successful run, the open or execution error text, or "Invalid
        ' Parameters".
        Return sDBFErrMsg

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : check_tranexist  
    '   Purpose             : Function is used to check if record exist in given table
    '                         based on the given connection type, connection string. 
    '                         table name and the given condition string  
    '   Function Parameters : Connection Type, Connection String, Table Name, Condition String      
    '                       : Existance True (Yes) False (No)
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function check_tranexist(ByVal conn_type, ByVal conn_str, ByVal m_tablename, ByVal m_cond) As Boolean

        sDBFErr = 0 : sDBFErrMsg = ""

        ' False is set before any other step, so every error path, including a failed parameter
        ' check, ends with False.
        check_tranexist = False

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                '   Connection Parameters
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select SQL
                    Dim s_sql As String = ""
                    ' The query is built by joining strings. For example, table "orders" and
                    ' condition "id = 5" give "select 1 from orders where id = 5 ", so m_cond must
                    ' already be a complete SQL condition.
                    s_sql = "select 1 from " & m_tablename & " "
                    s_sql = s_sql & "where " & m_cond & " "
                    Dim mdb_cmd As New OleDb.OleDbCommand
                    mdb_cmd.Connection = mdb_conn
                    mdb_cmd.CommandText = s_sql
                    Dim mdb_dr As OleDb.OleDbDataReader = Nothing
                    Try
                        ' ExecuteReader runs the built query. Bad table names or conditions fail
                        ' here, and the Catch records them in sDBFErrMsg.
                        mdb_dr = mdb_cmd.ExecuteReader()
                    Catch ex As Exception
                        sDBFErr = 1 : sDBFErrMsg = ex.Message
                    End Try
                    ' The message is tested rather than the flag. It is empty only when both the
                    ' open and the query succeeded, so Read runs only on a live reader.
                    If Len(Trim(sDBFErrMsg)) <= 0 Then
                        ' One Read is enough: any single row makes the result True, whatever the
                        ' row holds.
                        If mdb_dr.Read() Then
                            check_tranexist = True
                        End If
                    End If
                    ' The reader is closed before its connection. It can still be Nothing when
                    ' ExecuteReader failed, which is why it is tested first.
                    If mdb_dr IsNot Nothing Then mdb_dr.Close()
                    mdb_conn.Close()
                End If
            ElseIf conn_type = "MYSQL" Then
                '   Connection Parameters
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select SQL
                    Dim s_sql As String = ""
                    ' The MySQL branch builds the same "select 1 from ... where ..." text and
                    ' applies the same one-row test.
                    s_sql = "select 1 from " & m_tablename & " "
                    s_sql = s_sql & "where " & m_cond & " "
                    Dim mdb_cmd As New MySqlCommand
                    mdb_cmd.Connection = mdb_conn
                    mdb_cmd.CommandText = s_sql
                    Dim mdb_dr As MySqlDataReader = Nothing
                    Try
                        mdb_dr = mdb_cmd.ExecuteReader()
                    Catch ex As Exception
                        sDBFErr = 1 : sDBFErrMsg = ex.Message
                    End Try
                    If Len(Trim(sDBFErrMsg)) <= 0 Then
                        If mdb_dr.Read() Then
                            check_tranexist = True
                        End If
                    End If
                    If mdb_dr IsNot Nothing Then mdb_dr.Close()
                    mdb_conn.Close()
                End If
            Else
                '   Connection Parameters
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                If sDBFErr <= 0 Then
                    '   Select SQL
                    Dim s_sql As String = ""
                    ' The SqlClient branch repeats the same query shape and the same row test.
                    s_sql = "select 1 from " & m_tablename & " "
                    s_sql = s_sql & "where " & m_cond & " "
                    Dim mdb_cmd As New SqlClient.SqlCommand
                    mdb_cmd.Connection = mdb_conn
                    mdb_cmd.CommandText = s_sql
                    Dim mdb_dr As SqlClient.SqlDataReader = Nothing
                    Try
                        mdb_dr = mdb_cmd.ExecuteReader()
                    Catch ex As Exception
                        sDBFErr = 1 : sDBFErrMsg = ex.Message
                    End Try
                    If Len(Trim(sDBFErrMsg)) <= 0 Then
                        If mdb_dr.Read() Then
                            check_tranexist = True
                        End If
                    End If
                    ' Here too the reader is closed before its connection.
                    If mdb_dr IsNot Nothing Then mdb_dr.Close()
                    mdb_conn.Close()
                End If
            End If
        End If

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : Get_DSName   
    '   Purpose             : Function is used to get Database Server Name 
    '                         based on the given connection type and connection string      
    '   Function Parameters : Connection Type, Connection String, DSN Name
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function Get_DSName(ByVal conn_type, ByVal conn_str) As String

        ' The server name is returned through sDBFErrMsg, so a success and a failure both come
        ' back as text and only sDBFErr separates them.
        sDBFErr = 0 : sDBFErrMsg = ""

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    ' DataSource is read after the open succeeds, so the result reflects the
                    ' connection that actually opened.
                    sDBFErrMsg = mdb_conn.DataSource
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                ' This Close runs whether or not the open succeeded.
                mdb_conn.Close()

            ElseIf conn_type = "MYSQL" Then
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    ' Each provider reports DataSource in its own way; this function returns
                    ' whatever the connection class gives.
                    sDBFErrMsg = mdb_conn.DataSource
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                mdb_conn.Close()
            Else
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    sDBFErrMsg = mdb_conn.DataSource
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try

                mdb_conn.Close()
            End If
        End If

        ' Returns the data source on success, and the exception text or "Invalid Parameters"
        ' otherwise.
        Return sDBFErrMsg

    End Function


    '---------------------------------------------------------------------------------------------
    '   Function	        : Get_DBName   
    '   Purpose             : Function is used to get Database Name
    '                         based on the given connection type and connection string       
    '   Function Parameters : Connection Type, Connection String, DB Name
    '   Global Effects      : sDBFErr, sDBFErrMsg
    '---------------------------------------------------------------------------------------------
    Public Function Get_DBName(ByVal conn_type, ByVal conn_str) As String

        ' Follows the same pattern as Get_DSName but reports the connection's Database property
        ' instead of its data source.
        sDBFErr = 0 : sDBFErrMsg = ""

        If Len(Trim(conn_type)) <= 0 Or Len(Trim(conn_str)) <= 0 Then
            sDBFErr = 1 : sDBFErrMsg = "Invalid Parameters"
        End If

        If sDBFErr = 0 Then
            If conn_type = "MSACCESS97" Then
                Dim mdb_conn As New OleDb.OleDbConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    ' Database is read after the open, so it gives the database the connection is
                    ' actually using.
                    sDBFErrMsg = mdb_conn.Database
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                mdb_conn.Close()

            ElseIf conn_type = "MYSQL" Then
                Dim mdb_conn As New MySqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    sDBFErrMsg = mdb_conn.Database
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                ' Each branch closes its connection after reading the property or recording the
                ' failure.
                mdb_conn.Close()
            Else
                Dim mdb_conn As New SqlClient.SqlConnection
                mdb_conn.ConnectionString = conn_str
                Try
                    mdb_conn.Open()
                    sDBFErrMsg = mdb_conn.Database
                Catch ex As Exception
                    sDBFErr = 1 : sDBFErrMsg = ex.Message
                End Try
                mdb_conn.Close()
            End If
        End If

        ' A database name, an error text, or "Invalid Parameters"; the caller checks sDBFErr to
        ' know which.
        Return sDBFErrMsg

    End Function

    '---------------------------------------------------------------------------------------------
    '   Function	        : SetConnection   
    '   Purpose             : Sub is used to set the DB String Connection Value      
    '   Function Parameters : None
    '   Global Effects      : sDBFErr, sDBFErrMsg, sConnSetup
    '---------------------------------------------------------------------------------------------
    Public Sub SetConnection()

        ' sConnSetup returns to 0 here, so a failed rerun does not keep reporting an earlier
        ' successful setup.
        sDBFErr = 0 : sDBFErrMsg = "" : sConnSetup = 0

        ' The type is fixed, so the parsed string is always used through the SqlClient branch of
        ' Get_DSName and Get_DBName.
        dsnCompType = "MSSQL"

        ' When the main file is missing, the sub shows the message box and exits with sConnSetup
        ' still 0, leaving dsnCompStr and the server fields as they were.
        If Not System.IO.File.Exists(sStartupPath & "\myconnection.udl") Then
            MsgBox("Connection String File [MYCONNECTION.UDL] does not exist in current directory," & vbCr & _
                    "please copy the file and re-execute system!")
            Exit Sub
        Else
            dsnCompStr = System.IO.File.ReadAllText(sStartupPath & "\myconnection.udl")
            ' The main file must exist even when the local file is present, because the check
            ' above runs first. If both exist, the local file's text replaces the main file's.
            If System.IO.File.Exists(sStartupPath & "\MyConnection_Local.udl") Then dsnCompStr = System.IO.File.ReadAllText(sStartupPath & "\MyConnection_Local.udl")

            ' Everything before the last "Provider" is dropped, so any earlier lines in the file
            ' are ignored and only the final connection line is kept.
            dsnCompStr = dsnCompStr.Substring(dsnCompStr.LastIndexOf("Provider"))
            ' This drops the "Provider=...;" segment up to its first semicolon. "Provider=X;Data
            ' Source=srv;Initial Catalog=db" becomes "Data Source=srv;Initial Catalog=db", a
            ' string that SqlClient can take.
            If dsnCompStr.StartsWith("Provider") Then dsnCompStr = dsnCompStr.Substring(dsnCompStr.IndexOf(";") + 1)
            ' Carriage returns, line feeds and form feeds are removed here, and Trim removes spaces.
            If dsnCompStr.Contains(vbCr) Then dsnCompStr = Trim(Replace(dsnCompStr, vbCr, ""))
            If dsnCompStr.Contains(vbLf) Then dsnCompStr = Trim(Replace(dsnCompStr, vbLf, ""))
            If dsnCompStr.Contains(vbFormFeed) Then dsnCompStr = Trim(Replace(dsnCompStr, vbFormFeed, ""))
            ' A final Trim covers text that contained none of the characters removed above.
            dsnCompStr = Trim(dsnCompStr)

            If dsnCompStr.Contains("User ID") Then
                ' 8 is the length of "User ID=". The value runs to the next semicolon or the end,
                ' so "User ID=app;Password=x;" gives "app".
                sServerUid = dsnCompStr.Substring(dsnCompStr.IndexOf("User ID=") + 8)
                sServerUid = Split(sServerUid, ";")(0)
            End If
            ' A user ID of exactly "sa" is stored as "dbo". This test also runs when no User ID
            ' was found, and then it compares the previous value.
            If sServerUid = "sa" Then sServerUid = "dbo"

            ' The password value is taken after "Password=" in the same way as the user ID, ending
            ' at the next semicolon or at the end of the string.
            If dsnCompStr.Contains("Password") Then
                ' 9 is the length of "Password=". The value runs to the next semicolon or the end.
                sServerPwd = dsnCompStr.Substring(dsnCompStr.IndexOf("Password=") + 9)
                sServerPwd = Split(sServerPwd, ";")(0)
            End If

            ' Both calls open a real connection with the parsed string. A failure leaves that
            ' call's error text in sServerName or sDBName instead of a name.
            sServerName = Get_DSName(dsnCompType, dsnCompStr)
            ' Each call resets the error fields, so after this line sDBFErr and sDBFErrMsg
            ' describe only the Get_DBName result.
            sDBName = Get_DBName(dsnCompType, dsnCompStr)

            ' This is reached whenever the file existed, even if the two lookups above failed, so
            ' 1 means the setup ran, not that the connection works.
            sConnSetup = 1
        End If
    End Sub

End Module
