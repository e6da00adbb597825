''' <summary>The connection file in the startup folder.</summary>
Public Class SetConnectionTests
    ''' <summary>
    ''' A fresh folder for each test instance serves as the startup path and holds only the UDL
    ''' files that test writes.
    ''' </summary>
    Private ReadOnly startup As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "udl" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>A UDL file as it is written: UTF-16, header lines, then the OLE DB init string.</summary>
    Private Sub WriteUdl(ByVal name As String, ByVal initString As String)
        File.WriteAllText(Path.Combine(startup, name), "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf & initString & vbCrLf, Text.Encoding.Unicode)
    End Sub

    <Fact>
    Sub Reads_the_connection_and_asks_the_server_its_names()
        WriteUdl("myconnection.udl", "Provider=SQLOLEDB.1;Password=modtest;Persist Security Info=True;User ID=modtest;Initial Catalog=modtest;Data Source=127.0.0.1,14330")
        sStartupPath = startup
        SetConnection()
        Assert.Equal(1, sConnSetup)
        Assert.Equal("MSSQL", dsnCompType)
        ' The connection string is expected without the Provider part and without the carriage
        ' return that ends the line.
        Assert.StartsWith("Password=modtest;Persist Security Info=True;User ID=modtest;", dsnCompStr)
        Assert.DoesNotContain(vbCr, dsnCompStr)
        ' Each server global comes from its own key of the init string: User ID, Password, Data
        ' Source and Initial Catalog.
        Assert.Equal({"modtest", "modtest", "127.0.0.1,14330", "modtest"}, {sServerUid, sServerPwd, sServerName, sDBName})
    End Sub

    <Fact>
    Sub The_local_file_wins_and_sa_is_stored_as_dbo()
        WriteUdl("myconnection.udl", "Provider=SQLOLEDB.1;Password=modtest;User ID=modtest;Initial Catalog=modtest;Data Source=127.0.0.1,14330")
        ' With both files present, the values from MyConnection_Local.udl are expected.
        WriteUdl("MyConnection_Local.udl", "Provider=SQLOLEDB.1;Password=secret;User ID=sa;Initial Catalog=other;Data Source=127.0.0.1,14330")
        sStartupPath = startup
        SetConnection()
        Assert.Equal(1, sConnSetup)
        ' User sa is kept as dbo in sServerUid, while the connection string still logs in as sa.
        Assert.Equal({"dbo", "secret"}, {sServerUid, sServerPwd})
        Assert.Contains("User ID=sa;Initial Catalog=other;", dsnCompStr)
        Assert.Equal(1, sDBFErr)
    End Sub

    <Fact>
    Sub Without_the_file_it_says_so_and_stays_unset()
        ' Presetting sConnSetup to 1 shows that a missing file resets it to 0.
        sStartupPath = startup : sConnSetup = 1
        Dim message As Form = Nothing
        ' SetConnection runs as the shown step because it opens a message box, which the next step
        ' records and dismisses.
        WhileShown(Sub() SetConnection(), Sub()
                                              message = TopForm()
                                              ClickOn("OK")
                                          End Sub)
        Assert.NotNull(message)
        Assert.Equal(0, sConnSetup)
    End Sub
End Class
