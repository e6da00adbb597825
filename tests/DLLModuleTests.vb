''' <summary>The session read from the host's context string, then loaded.</summary>
Public Class DLLModuleTests
    ''' <summary>
    ''' ADLinkTests reuses these rows; the company name carries spaces, and the user's edit-date
    ''' value is 5.
    ''' </summary>
    Friend Shared ReadOnly SessionRows As String() = {
        "insert into adcompany values ('C1','ID1',' Acme ')",
        "insert into adbranches values ('1','Main'),('2','North')",
        "insert into adusers values ('ali','pw','Ali','O','WMS',30,5,7,1,0)",
        "insert into adyears values ('2026','2026-01-01','2026-12-31','26')",
        "insert into adsetup values ('1','/opt/erp/comp','CASH','BANK','COMM','h1','u1','p1','w1','h2','u2','p2','w2')"}

    <Fact>
    Sub Callform_loads_the_session_and_returns_the_form_named_in_FNAM()
        Reset(SessionRows)
        Dim shown As Form = New MAINCLASS().callform("<CTYPE>MYSQL</CTYPE><CSTR>" & MyConn & "</CSTR><CID>C1</CID><BID>1</BID>" &
                                                     "<UID>ali</UID><FNAM>showhtmlrpt</FNAM><YID>2026</YID><ACCESS>10011</ACCESS>")
        Dim visible As Boolean
        WhileShown(Sub() shown.ShowDialog(), Sub() visible = shown.Visible)
        Assert.IsType(Of ShowHTMLRpt)(shown)
        Assert.True(visible)
        ' ACCESS passes straight into sAccess, while the year tag "26" comes from adyears, since
        ' the context has no YTAG.
        Assert.Equal({"Acme", "Main", "Ali", "26", "10011"}, {sCompName, sBranDesc, sUserName, sYearTag, sAccess})
    End Sub

    <Fact>
    Sub InitSetup_loads_company_branch_user_year_and_setup()
        Reset(SessionRows)
        dsnCompType = "MYSQL" : dsnCompStr = MyConn : sCompCode = "C1" : sBranCode = "1" : sUserId = "ali" : sYearId = "2026"
        InitSetup()
        Assert.Equal({"ID1", "Acme", "Acme", "Main"}, {sCompId, sCompName, scompnameprint, sBranDesc})
        ' snoofbranches counts both branch rows, 1 and 2.
        Assert.Equal({1, 1, 1, 1, 2}, {sCompSetup, sBranSetup, sUserSetup, sYearSetup, snoofbranches})
        Assert.Equal({"pw", "Ali", "O", "WMS"}, {sUserpwd, sUserName, sUserType, sDefaModuleId})
        ' The user's stored edit-date value of 5 is expected to read as 1; the other four numbers
        ' come through as stored.
        Assert.Equal({30, 1, 7, 1, 0}, {sReportDays, sEdtdateAlow, sReportLimitDays, sdashboardalow, srestrictedaccts})
        Assert.Equal({#1/1/2026#, #12/31/2026#}, {sYearFrom, sYearTo})
        Assert.Equal({"26", "2026"}, {sYearTag, sYearId})
        Assert.Equal(1, sYearToExist)
        Assert.Equal({"CASH", "BANK", "COMM", "/opt/erp/comp"}, {sCashCode, sBankCode, sCommCode, sComponentPath})
        Assert.Equal({"h1", "u1", "p1", "w1", "h2", "u2", "p2", "w2"},
                     {MFTP_HostName_Docs, MFTP_UserName_Docs, MFTP_Password_Docs, MWeb_URL_Docs, MFTP_HostName_items, MFTP_UserName_items, MFTP_Password_items, MWeb_URL_Items})
        Assert.Equal(Environment.CurrentDirectory & "\documents", sDocPath)
        ' The VB date literal is month-first, and sDtFmtSaveTm is expected to give a 24-hour time,
        ' so 3:30 PM prints as 15:30.
        Assert.Equal("2026/01/01 15:30", Format(#1/1/2026 3:30:00 PM#, sDtFmtSaveTm))
    End Sub

    <Fact>
    Sub InitSetup_keeps_values_of_NULL_columns_and_clears_unknown_ids()
        ' Take(4) drops the full adsetup row and inserts one holding only the branch code; the
        ' user's optional columns and the year end are set to NULL.
        Reset(SessionRows.Take(4).Concat({
            "insert into adsetup (brancode, FTP_HostName_Docs) values ('1', null)",
            "update adusers set usertype=null, DefaultModule=null, ReportDays=null, edtdatealow=null, reportLimitDays=null, dashboardalow=null, restrictedaccts=null",
            "update adyears set yearto=null"}).ToArray())
        dsnCompType = "MYSQL" : dsnCompStr = MyConn : sCompCode = "C1" : sBranCode = "1" : sUserId = "ali" : sYearId = "2026"
        ' These values are set first so the test can show that NULL columns leave them unchanged.
        sReportDays = 11 : sEdtdateAlow = 1 : sReportLimitDays = 12 : sdashboardalow = 13 : srestrictedaccts = 14 : MFTP_HostName_Docs = "kept"
        InitSetup()
        Assert.Equal({"O", ""}, {sUserType, sDefaModuleId})
        Assert.Equal({11, 1, 12, 13, 14}, {sReportDays, sEdtdateAlow, sReportLimitDays, sdashboardalow, srestrictedaccts})
        ' With yearto NULL, the year still counts as set up, but sYearToExist is 0 and sYearTo
        ' falls back to today.
        Assert.Equal({0, 1}, {sYearToExist, sYearSetup})
        Assert.Equal(Today, sYearTo)
        Assert.Equal("kept", MFTP_HostName_Docs)
        ' A NULL component path falls back to the components folder under the current directory.
        Assert.Equal(Environment.CurrentDirectory & "\components", sComponentPath)

        ' Ids that match no rows clear the setup flags to 0, empty the texts and set both year
        ' dates to today.
        sCompCode = "X" : sBranCode = "9" : sUserId = "nobody" : sYearId = "1999"
        InitSetup()
        Assert.Equal({0, 0, 0, 0}, {sCompSetup, sBranSetup, sUserSetup, sYearSetup})
        Assert.Equal("", sCompName & sBranDesc & sUserName & sUserType & sYearTag & sCashCode)
        Assert.Equal({Today, Today}, {sYearFrom, sYearTo})
    End Sub

    <Fact>
    Sub Para2Var_fills_each_field_from_its_tag_and_a_missing_tag_gives_empty()
        sLinkDoc = "old" : sYearTag = "old"
        ' LINKDOC has no closing tag, so it reads as empty and replaces "old", just as YTAG
        ' replaces "old" with 26.
        Para2Var("<CTYPE>MYSQL</CTYPE><CSTR>server=x;</CSTR><CID>C1</CID><BID>1</BID><UID>ali</UID><MDES>Sales</MDES>" &
                 "<FNAM>FindWind</FNAM><FPAR>SI</FPAR><YID>2026</YID><ACCESS>10011</ACCESS><YTAG>26</YTAG><LINKDOC>no end")
        Assert.Equal({"MYSQL", "server=x;", "C1", "1", "ali", "Sales", "FindWind", "SI", "2026", "10011", "26", ""},
                     {dsnCompType, dsnCompStr, sCompCode, sBranCode, sUserId, sMenudesc, sFormname, sFormpara, sYearId, sAccess, sYearTag, sLinkDoc})
        ' An empty context clears every field, including those set by the call above.
        Para2Var("")
        Assert.Equal("", sAccess & sCompCode & dsnCompType)
    End Sub
End Class
