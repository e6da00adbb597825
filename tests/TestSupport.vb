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
        Dim failure As Exception = Nothing, done As Boolean = False
        Dim nextStep As Action = Nothing
        nextStep = Sub()
                       ' A timer does not tick again while its own Tick runs, so each step gets a new one.
                       Dim timer As New Timer With {.Interval = 100}
                       AddHandler timer.Tick, Sub()
                                                  timer.Dispose()
                                                  If done Then Return
                                                  If queue.Count = 0 Then
                                                      For Each open As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
                                                          open.Close()
                                                      Next
                                                      Return
                                                  End If
                                                  Dim act As Action = queue.Dequeue()
                                                  nextStep()
                                                  Try
                                                      act()
                                                  Catch ex As Exception
                                                      failure = ex : queue.Clear()
                                                  End Try
                                              End Sub
                       timer.Start()
                   End Sub
        nextStep()
        show()
        done = True
        If failure IsNot Nothing Then Throw New Exception("A step failed", failure)
    End Sub

    ''' <summary>Clicks the button of the dialog on top that shows this text.</summary>
    Sub ClickOn(ByVal text As String)
        TopForm().Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>The text of the message box on top.</summary>
    Function MessageText() As String
        Dim box As Form = TopForm()
        Return CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
    End Function

    ''' <summary>Types the file name into the save dialog on top and saves.</summary>
    Sub SaveAs(ByVal fileName As String)
        TopForm().Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
        ClickOn("Save")
    End Sub
End Module
