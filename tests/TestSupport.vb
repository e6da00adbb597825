<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test databases (MariaDB, and the SQL Server stand-in on it), and a user at the keyboard.
''' </summary>
Module TestSupport
    Public ReadOnly MyConn As String = If(Environment.GetEnvironmentVariable("MODTEST_MYSQL"), "server=127.0.0.1;port=3306;database=modtest;uid=modtest;pwd=modtest;SslMode=None;")
    Public ReadOnly SqlConn As String = If(Environment.GetEnvironmentVariable("MODTEST_MSSQL"), "Data Source=127.0.0.1,14330;Initial Catalog=modtest;User ID=modtest;Password=modtest;Encrypt=false;")

    Function ConnOf(ByVal conn_type As String) As String
        Return If(conn_type = "MYSQL", MyConn, SqlConn)
    End Function

    Function RepoPath(ByVal ParamArray parts() As String) As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "db", "schema.sql"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return Path.Combine({dir}.Concat(parts).ToArray())
    End Function

    ''' <summary>Recreates every table of db/schema.sql, then runs the given statements.</summary>
    Sub Reset(ByVal ParamArray statements() As String)
        Using conn As New MySql.Data.MySqlClient.MySqlConnection(MyConn)
            conn.Open()
            For Each statement In {File.ReadAllText(RepoPath("db", "schema.sql"))}.Concat(statements)
                Call New MySql.Data.MySqlClient.MySqlCommand(statement, conn).ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>What a key press or a double-click raises on a control.</summary>
    Sub Raise(ByVal control As Control, ByVal onEvent As String, ByVal args As EventArgs)
        control.GetType().GetMethod(onEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(control, {args})
    End Sub

    ''' <summary>The dialog on top: the last form opened that is still open.</summary>
    Function TopForm() As Form
        Return Application.OpenForms(Application.OpenForms.Count - 1)
    End Function

    ''' <summary>
    ''' Runs show, which opens a dialog, and does each step in turn while it waits, as a user would. A step
    ''' that opens another dialog waits there, and the next step acts on that dialog. Once the steps
    ''' are done, whatever is still open is closed, so a form that fails to close fails its test.
    ''' </summary>
    Sub WhileShown(ByVal show As Action, ByVal ParamArray steps() As Action)
        Dim queue As New Queue(Of Action)(steps)
        Dim failure As Exception = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       If queue.Count = 0 Then
                                           timer.Stop()
                                           For Each open As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
                                               open.Close()
                                           Next
                                           Return
                                       End If
                                       Try
                                           queue.Dequeue()()
                                       Catch ex As Exception
                                           failure = ex : queue.Clear()
                                       End Try
                                   End Sub
            timer.Start()
            show()
        End Using
        If failure IsNot Nothing Then Throw New Exception("A step failed", failure)
    End Sub
End Module
