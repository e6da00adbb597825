''' <summary>The WMS entry search, through the SQL Server stand-in.</summary>
Public Class FindWMSEntriesTests
    Sub New()
        ' Dates five and ten days back keep these rows on either side of a seven-day limit
        ' whenever the test runs. The fixed 2020 date of the third voucher lies outside any such
        ' limit.
        Dim recent As String = Format(Today.AddDays(-5), "yyyy-MM-dd"), older As String = Format(Today.AddDays(-10), "yyyy-MM-dd")
        ' PI-001 and SI-004 never appear in the expected results. The first has another voucher
        ' type, and the second carries 2 where every other row carries 1, as in the branch box set
        ' to 1. SI-001 has two item lines, so it shows as SI-001/1 and SI-001/2.
        Reset("insert into glmast values ('SI','SI-001','" & recent & "','C100','Walk-in','PO-77',1),('SI','SI-002','" & older & "','C200',null,'PO-88',1)," &
              "('SI','SI-003','2020-01-01','C100','Alpha Shop','PO-99',1),('PI','PI-001','" & recent & "','C100','x','PO-1',1),('SI','SI-004','" & recent & "','C100','x','PO-2',2)",
              "insert into wmstran values ('SI','SI-001',1,1,'I1',1,10,10,0,0,10),('SI','SI-001',1,2,'I2',2,5,10,0,0,10),('SI','SI-002',1,1,'I1',1,10,10,0,0,10)," &
              "('SI','SI-003',1,1,'I2',1,5,5,0,0,5),('PI','PI-001',1,1,'I1',1,1,1,0,0,1),('SI','SI-004',2,1,'I1',1,1,1,0,0,1)",
              "insert into glaccts values ('C100','Customer Alpha',1),('C200','Beta Traders',1)",
              "insert into icitems values ('I1','Blue Widget','B1'),('I2','Red Gadget','B2')",
              "insert into icitembrands values ('B1','Acme'),('B2','Zenith')")
        dsnCompType = "MSSQL" : dsnCompStr = SqlConn : InitSetup()
        ' With auto refresh on, the expected grids below follow from typing alone, without a click
        ' on FindNow.
        sYearTag = "" : sFindAutoRefr = True
        ' Clearing the returned globals here means the final assertions show only what this test's
        ' double-click wrote.
        sFindVochType = "" : sFindVochNo = "" : sHelpText = "" : sHelpSele = False
    End Sub

    Private Function Found(ByVal f As FindWMSEntries) As String()
        ' Each row becomes "voucher/tranno", for example "SI-001/2", and the grid's blank new row
        ' is skipped.
        Return f.FindGrid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(0).Value) & "/" & CStr(r.Cells("tranno").Value)).ToArray()
    End Function

    <Fact>
    Sub Finds_by_each_filter_and_double_click_returns_the_voucher()
        ' With " top 2 " the first load holds two rows, oldest first (SI-003 from 2020, then
        ' SI-002), while FindNow returns all four. User type "A" still sees the 2020 voucher
        ' beyond 30 report days.
        sUserType = "A" : sReportLimitDays = 30 : sTopFindNumbers = " top 2 "
        Dim f As New FindWMSEntries, seen As New List(Of String())
        f.vochtype.Text = "SI" : f.brancode.Text = "1"
        ' Clearing the box after each search lets every filter act alone on the next call.
        Dim search = Sub(box As TextBox, text As String)
                         box.Text = text : seen.Add(Found(f)) : box.Text = ""
                     End Sub
        WhileShown(Sub() f.ShowDialog(),
            Sub()
                seen.Add(Found(f))
                f.FindNow.PerformClick() : seen.Add(Found(f))
                ' "shop" matches only SI-003, whose glmast row holds "Alpha Shop", although its
                ' account C100 is named "Customer Alpha". "alpha" matches both C100 vouchers.
                search(f.FindAcct, "alpha") : search(f.FindAcct, "shop") : search(f.findvoch, "002") : search(f.findrefno, "PO-99")
                ' Item and brand filters select item lines: Red Gadget is I2 (SI-003/1, SI-001/2),
                ' and Acme is brand B1 of I1 (SI-002/1, SI-001/1).
                search(f.FindItem, "gadget") : search(f.branddesc, "acme")
            End Sub,
            Sub() Raise(f.FindGrid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 1)))
        Assert.Equal({"SI-003/1", "SI-002/1"}, seen(0))
        Assert.Equal({"SI-003/1", "SI-002/1", "SI-001/1", "SI-001/2"}, seen(1))
        Assert.Equal({"SI-003/1", "SI-001/1", "SI-001/2"}, seen(2))
        Assert.Equal({"SI-003/1"}, seen(3))
        Assert.Equal({"SI-002/1"}, seen(4))
        Assert.Equal({"SI-003/1"}, seen(5))
        Assert.Equal({"SI-003/1", "SI-001/2"}, seen(6))
        Assert.Equal({"SI-002/1", "SI-001/1"}, seen(7))
        ' Row 1 is SI-002 in both the first order and the full order, so the double-click returns
        ' its type and number and puts the number in sHelpText.
        Assert.Equal({"SI", "SI-002", "SI-002"}, {sFindVochType, sFindVochNo, sHelpText})
        Assert.True(sHelpSele)
    End Sub

    <Fact>
    Sub Other_users_see_only_the_vouchers_of_their_report_days()
        ' Five days back falls inside seven report days and ten days back does not, so only the
        ' two lines of SI-001 remain. Top 100 keeps the row limit out of the way.
        sUserType = "O" : sReportLimitDays = 7 : sTopFindNumbers = " top 100 "
        Dim f As New FindWMSEntries, seen As String() = Nothing
        f.vochtype.Text = "SI" : f.brancode.Text = "1"
        WhileShown(Sub() f.ShowDialog(), Sub() seen = Found(f))
        Assert.Equal({"SI-001/1", "SI-001/2"}, seen)
    End Sub

    <Fact>
    Sub Double_click_on_a_column_header_returns_no_voucher()
        sUserType = "A" : sTopFindNumbers = " top 100 "
        Dim f As New FindWMSEntries
        f.vochtype.Text = "SI" : f.brancode.Text = "1"
        ' Mono's grid fails on a header before raising the event; the handler gets what .NET's grid sends.
        Dim handler As Reflection.MethodInfo = f.GetType().GetMethod("FindGrid_CellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        WhileShown(Sub() f.ShowDialog(), Sub() handler.Invoke(f, {f.FindGrid, New DataGridViewCellEventArgs(0, -1)}))
        ' Header row index -1 must leave the selection flag and the voucher number at the values
        ' the constructor set.
        Assert.False(sHelpSele)
        Assert.Equal("", sFindVochNo)
    End Sub
End Class
