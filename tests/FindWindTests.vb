''' <summary>The search window, set up and read back as a caller does.</summary>
Public Class FindWindTests
    Sub New()
        ' The doubled quote stores O'Brien, which is used later to check that typed text
        ' containing a quote still filters.
        Reset("insert into adbranches values ('1','Main'),('2','North'),('3','O''Brien')")
        dsnCompType = "MYSQL" : dsnCompStr = MyConn
        sHelpCapt = "Branches" : sHelpQuery = "select brancode, brandesc from adbranches" : sHelpQuery2 = ""
        sHelpCond1 = "brancode<>''" : sHelpOrder = "brancode" : sHelpColName = "brandesc" : sHelpRetuCol = "brancode"
        ' The full query here reads "select brancode, brandesc from adbranches where brancode<>''
        ' order by brancode", so rows come in code order 1, 2, 3.
        sHelpRSet = sHelpQuery & " where " & sHelpCond1 & " order by " & sHelpOrder
        sHelpText = "" : sHelpSele = False : sFindAutoRefr = True
    End Sub

    Private Function Shown(ByVal f As FindWind) As String()
        ' Column 1 holds brandesc, the description shown for each row.
        Return f.DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(1).Value)).ToArray()
    End Function

    <Fact>
    Sub Lists_the_rows_filters_as_you_type_and_OK_returns_the_return_column()
        Dim f As New FindWind, all As String() = Nothing, typed As String() = Nothing, quoted As String() = Nothing, noCondition As String() = Nothing
        WhileShown(Sub() f.ShowDialog(),
            Sub() all = Shown(f),
            Sub()
                ' "orth" matches inside the brandesc column named by sHelpColName, leaving only
                ' North.
                f.TextBox1.Text = "orth" : typed = Shown(f)
                ' Emptying sHelpCond1 checks that typed filtering still works with no base
                ' condition.
                sHelpCond1 = "" : f.TextBox1.Text = "Mai" : noCondition = Shown(f)
                f.TextBox1.Text = "O'B" : quoted = Shown(f)
            End Sub,
            Sub() f.cmdOK.PerformClick())
        Assert.Equal({"Main", "North", "O'Brien"}, all)
        Assert.Equal({"North"}, typed)
        Assert.Equal({"Main"}, noCondition)
        Assert.Equal({"O'Brien"}, quoted)
        Assert.Equal("Branches", f.Text)
        Assert.True(sHelpSele)
        ' OK returns the sHelpRetuCol value of the one row left after typing "O'B", which is code
        ' 3, and sets the selection flag.
        Assert.Equal("3", sHelpText)
    End Sub

    <Fact>
    Sub Enter_and_double_click_return_the_row_and_Cancel_and_Esc_return_nothing()
        ' Code '0' sorts first, so grid row 1 is branch 1 and its double-click returns "1".
        exec_sql("MYSQL", MyConn, "insert into adbranches values ('0','Main Hall')")
        Dim f As New FindWind
        WhileShown(Sub() f.ShowDialog(), Sub() Raise(f.DataGridView1, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 1)))
        Assert.True(sHelpSele)
        Assert.Equal("1", sHelpText)

        f = New FindWind
        WhileShown(Sub() f.ShowDialog(), Sub() f.cmdCan.PerformClick())
        Assert.False(sHelpSele)
        Assert.Equal("", sHelpText)

        ' Presetting the globals shows that Esc clears them rather than leaving them untouched.
        sHelpSele = True : sHelpText = "x"
        f = New FindWind
        WhileShown(Sub() f.ShowDialog(), Sub() Raise(f.DataGridView1, "OnKeyDown", New KeyEventArgs(Keys.Escape)))
        Assert.False(sHelpSele)
        Assert.Equal("", sHelpText)

        f = New FindWind
        ' Typing "North" leaves one row, so Enter in the text box returns its code, 2.
        WhileShown(Sub() f.ShowDialog(), Sub() f.TextBox1.Text = "North", Sub() Raise(f.TextBox1, "OnKeyDown", New KeyEventArgs(Keys.Enter)))
        Assert.True(sHelpSele)
        Assert.Equal("2", sHelpText)
    End Sub

    <Fact>
    Sub Find_now_reads_the_rows_again_with_the_typed_text()
        Dim f As New FindWind, after As String() = Nothing, typed As String() = Nothing
        WhileShown(Sub() f.ShowDialog(),
            Sub()
                ' The row added while the window is open appears only through the fresh read that
                ' FindNow makes.
                exec_sql("MYSQL", MyConn, "insert into adbranches values ('4','West')")
                f.FindNow.PerformClick() : after = Shown(f)
            End Sub)
        Assert.Equal({"Main", "North", "O'Brien", "West"}, after)

        ' With auto refresh off, FindNow applies the typed "est". West, inserted earlier in this
        ' same test, is the one match.
        sFindAutoRefr = False
        f = New FindWind
        WhileShown(Sub() f.ShowDialog(),
            Sub()
                f.TextBox1.Text = "est" : f.FindNow.PerformClick() : typed = Shown(f)
            End Sub)
        Assert.Equal({"West"}, typed)
    End Sub
End Class
