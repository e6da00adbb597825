''' <summary>Jobs 1 and 2: the session read from the host's context string, then loaded.</summary>
Public Class DLLModuleTests
    <Fact>
    Sub Para2Var_fills_each_field_from_its_tag_and_a_missing_tag_gives_empty()
        sLinkDoc = "old" : sYearTag = "old"
        Para2Var("<CTYPE>MYSQL</CTYPE><CSTR>server=x;</CSTR><CID>C1</CID><BID>1</BID><UID>ali</UID><MDES>Sales</MDES>" &
                 "<FNAM>FindWind</FNAM><FPAR>SI</FPAR><YID>2026</YID><ACCESS>10011</ACCESS><YTAG>26</YTAG><LINKDOC>no end")
        Assert.Equal({"MYSQL", "server=x;", "C1", "1", "ali", "Sales", "FindWind", "SI", "2026", "10011", "26", ""},
                     {dsnCompType, dsnCompStr, sCompCode, sBranCode, sUserId, sMenudesc, sFormname, sFormpara, sYearId, sAccess, sYearTag, sLinkDoc})
        Para2Var("")
        Assert.Equal("", sAccess & sCompCode & dsnCompType)
    End Sub
End Class
