''' <summary>A linked screen of a plug-in in components\, opened by menu name or document type.</summary>
Public Class ADLinkTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder under the temp
    ''' path, named with a fresh GUID.
    ''' </summary>
    Private ReadOnly startup As String = Path.Combine(Path.GetTempPath(), "adlink" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oldDirectory As String = Environment.CurrentDirectory

    Sub New()
        Directory.CreateDirectory(Path.Combine(startup, "components"))
        ' The test assembly itself is copied in as the plug-in, so menu rows naming
        ' MODGLUPDTRV_IXVOTIA find a file in components, while 'NOSUCHDLL' finds none.
        File.Copy(GetType(MAINCLASS).Assembly.Location, Path.Combine(startup, "components", "MODGLUPDTRV_IXVOTIA.dll"))
        Environment.CurrentDirectory = startup
        ' Menu 10 names the copied DLL, 11 a DLL with no file, and 12 no DLL at all; aduserauth
        ' has rows for ali and bob on menu 10 only.
        Reset(DLLModuleTests.SessionRows.Concat({
            "insert into admenu values ('WMS',10,1,'WMS Preview',0,0,0,'MODGLUPDTRV_IXVOTIA','T','showhtmlrpt','PRV',0)",
            "insert into admenu values ('WMS',11,1,'Old Preview',0,0,0,'NOSUCHDLL','T','showhtmlrpt','OLD',0)",
            "insert into admenu values ('WMS',12,1,'Own Preview',0,0,0,null,'T','showhtmlrpt','OWN',0)",
            "insert into adcompmodules values ('WMS')",
            "insert into aduserauth values ('ali',10,1,1,0,0,2,0),('bob',10,0,1,1,1,1,1)"}).ToArray())
        dsnCompType = "MYSQL" : dsnCompStr = MyConn : sCompCode = "C1" : sBranCode = "1" : sYearId = "2026"
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' This puts back the process-wide current directory that the constructor changed.
        Environment.CurrentDirectory = oldDirectory
    End Sub

    ''' <summary>Runs the call as the given user; gives the form it opened (Nothing if none) and that module's session.</summary>
    Private Function Open(ByVal user As String, ByVal userType As String, ByVal showIt As Action, ByRef session As Dictionary(Of String, Object)) As Form
        sUserId = user : sUserType = userType : sStartupPath = startup
        Dim opened As Form = Nothing, fields As New Dictionary(Of String, Object)
        WhileShown(showIt, Sub()
                               opened = TopForm()
                               ' The fields are read from DLLModule in the assembly the opened
                               ' form came from, not from the module this test references; the
                               ' tests that open nothing check the referenced module's fields
                               ' directly.
                               For Each field In opened.GetType().Assembly.GetType("MODGLUPDTRV_IXVOTIA.DLLModule").GetFields()
                                   fields(field.Name) = field.GetValue(Nothing)
                               Next
                           End Sub)
        session = fields
        Return opened
    End Function

    <Fact>
    Sub ShowSource_opens_the_menu_screen_with_all_rights_for_an_admin()
        Dim session As Dictionary(Of String, Object) = Nothing
        ' An admin ("A") gets "11111" without an aduserauth row being needed, and the company name
        ' stored as ' Acme ' comes back trimmed.
        Dim opened As Form = Open("ali", "A", Sub() ShowSource("WMS Preview", "DOC1"), session)
        Assert.Equal("ShowHTMLRpt", opened.GetType().Name)
        Assert.Equal({"11111", "DOC1", "WMS Preview", "showhtmlrpt", "PRV", "Acme", "Ali"},
                     {"sAccess", "sLinkDoc", "sMenudesc", "sFormname", "sFormpara", "sCompName", "sUserName"}.Select(Function(k) CStr(session(k))))
    End Sub

    <Fact>
    Sub ShowSourceDoc_opens_the_screen_of_the_document_type_with_the_users_rights()
        Dim session As Dictionary(Of String, Object) = Nothing
        ' For a user of type "O", the rights "10011" come from ali's aduserauth row for menu 10,
        ' which ShowSourceDoc reaches through the document type PRV.
        Dim opened As Form = Open("ali", "O", Sub() ShowSourceDoc("PRV", "DOC2"), session)
        Assert.Equal("ShowHTMLRpt", opened.GetType().Name)
        Assert.Equal({"10011", "DOC2", "WMS Preview"}, {"sAccess", "sLinkDoc", "sMenudesc"}.Select(Function(k) CStr(session(k))))
    End Sub

    <Fact>
    Sub An_entry_without_a_DLL_opens_the_form_it_names()
        Dim session As Dictionary(Of String, Object) = Nothing
        For Each showIt As Action In {Sub() ShowSource("Own Preview", "D4"), Sub() ShowSourceDoc("OWN", "D5")}
            Dim opened As Form = Open("ali", "A", showIt, session)
            Assert.Equal("ShowHTMLRpt", opened.GetType().Name)
        Next
    End Sub

    <Fact>
    Sub No_row_no_view_right_or_no_DLL_opens_nothing()
        Dim session As Dictionary(Of String, Object) = Nothing
        ' No admenu row has this name, so only the admin rights and the passed name and document
        ' are set; the menu id and form name stay empty.
        Assert.Null(Open("ali", "A", Sub() ShowSource("Nothing Here", "D1"), session))
        Assert.Equal({"11111", "Nothing Here", "", "", "D1"}, {sAccess, sMenudesc, sMenuid, sFormname, sLinkDoc})

        Assert.Null(Open("bob", "O", Sub() ShowSourceDoc("PRV", "D2"), session))
        Assert.Equal({"11111", "", "", "D2"}, {sAccess, sMenudesc, sDLLName, sLinkDoc})

        ' Menu 11 is found and its DLL name is set, but components holds no NOSUCHDLL, so no form
        ' opens.
        Assert.Null(Open("ali", "S", Sub() ShowSource("Old Preview", "D3"), session))
        Assert.Equal({"11", "NOSUCHDLL"}, {sMenuid, sDLLName})
    End Sub
End Class
