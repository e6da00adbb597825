''' <summary>
''' Holds the program's shared session state as public module fields: connection settings, company,
''' branch, user, financial year, setup codes, date formats and lookup parameters. Para2Var must run
''' first, because it fills the connection fields and the company, branch, user and year codes from
''' a tagged parameter string. InitSetup then sets the date formats and calls InitComp, InitBranch,
''' InitUser, InitYear and InitStup. Each of these reads one table through getdata and copies the
''' first matching row into the fields. GetElement extracts each tagged value.
''' </summary>
Module DLLModule
    Public sSmtpAddress, semailfrom, spassword, scompnameprint As String
    Public sAccess As String
    Public sLinkDoc As String
    Public sisDemo As Boolean
    Public sisValidity As Boolean
    Public sValidDate As Date
    Public sMenuid As String
    Public sMenudesc As String
    Public sModuleId As String
    Public sFormname As String
    Public sFormpara As String
    Public sMenuTag As String
    Public sDLLName As String

    Public sDocPath As String
    Public sCompSetup As Integer
    Public sCompCode As String
    ''' <summary>
    ''' Of these company fields, InitComp fills only sCompId and sCompName; it does not assign the
    ''' rest.
    ''' </summary>
    Public sCompId As String, sCompName As String, sCompaddr As String, sCompcity As String, sCompntnno As String, sCompgstno As String, sCompemailid As String, sComptelno As String, sCompfaxno As String, sCompContPerson As String, sCompUrl As String, sCompCountry As String
    Public sCompLocked As Integer, sCompLogo As String, sCompBg As String
    Public sBranId As String, sAddress As String, sCity As String, sNtnno As String, sGstno As String, sEmailid As String, sTelno As String, sFaxno As String, sContPerson As String, sCountry As String
    Public sBranSetup As Integer
    Public sBranCode As String, sBranDesc As String, sTranCurr As String, sBaseCurr As String
    Public sDefaExrate As Double
    Public sMobileNo As String, sPrntLogo As Integer, sDispBg As Integer
    Public sUserId As String, sUserpwd As String, sUserName As String, sUserTag As String, sUserType As String
    Public sDefaultModule As String
    ''' <summary>
    ''' Starts as "GL". InitUser replaces it with the user's DefaultModule column, or with "" when
    ''' that column is null, but only when the user row exists.
    ''' </summary>
    Public sDefaModuleId As String = "GL"
    Public sSuperUserid As String
    Public sSuperUserpwd As String
    Public sModSales As Integer, sModAccounts As Integer, sModFinancials As Integer, sModInventory As Integer, sModAdmin As Integer
    Public sEditInvRO As Integer, sEditPubRO As Integer, sGLPosting As Integer
    Public sActReminder As Double, sBranCons As Double
    Public sUserSetup As Integer
    Public sEditPeriod As Integer, sEditVochdate As Integer
    Public sUserstup As Integer
    Public sUserDesg As String, sUserDept As String, sUserDeptDesc As String
    Public sEdtdateAlow As Integer
    Public sYearId As String, sYearFrom As Date, sYearTo As Date, sYearTag As String
    Public sYearToExist As Integer, sYearAudit As Integer, sYearPosted As Integer, sYearLocked As Integer
    Public sYearSetup As Integer, sYearStup As Integer, sYearPerdExists As Integer
    Public sCashCode As String, sBankCode As String, sPetyCash As String, sServChgs As String, sServIncm As String
    Public sOpenDate As Date, sLastRelDate As Date
    Public sAgePerd1 As Integer, sAgePerd2 As Integer, sAgePerd3 As Integer, sAgePerd4 As Integer
    Public sPnlCode As String
    Public sCommPct As Double, sCommCode As String, sStaxPct As Double, sStaxAmnt As Double
    Public sMediaManager As String, sCustCtrl As String, sIncmCode As String, sNewspCtrl As String, sVendCtrl As String
    Public sMediaCost As String, siTaxPct As Double, siTaxcode As String
    Public sAdlecode As String, sPrntHeadA As Integer, sPrntHeadB As Integer
    Public sFindAutoRefr As Boolean = True
    Public sFindInvno As String
    Public sPcshCode As String, sEnaPnlExc As String
    Public sVextDays As Double, sVisaDays As Double
    Public sTicktIncm As String
    Public sFundCode As String, sIsFundActive As Integer, sFundRate As Double, sPrntSign As Integer
    Public sPostDate As String, sAcctPwd As String
    Public sProjectId As String, sProjectName As String, sProjVersion As String
    Public sRepoName As String, sRepoPara As String, sRepoTitle As String
    Public sVochType As String, sVochDesc As String, slastupDt As DateTime, sErrMessage As String
    Public sCommParameters As String
    Public sComponentPath As String = ""
    Public sTodayDate As Date, mdatefm As Date, mdateto As Date, mcalcdate As Date, sLoginDate As Date
    Public sSystChck As String
    Public mlinkvochno As String
    ''' <summary>
    ''' Both stay 0 unless InitUser finds a non-null value; InitUser does not reset them first.
    ''' </summary>
    Public sReportLimitDays As Integer = 0
    Public sReportDays As Integer = 0
    Public sInfno As String = ""
    Public SelectPickDate As Boolean = False

    Public sDtFormat As String, sDtFormatMMM As String, sDtFmtSaveTm As String, sDtFmtSave As String, sTimeFmt As String, sDtMask As String, sDtEmpty As String, sDtBlank As String, sDtString As String, sDtQuery As String
    Public sAuthPwd As Boolean

    Public sIsErrors As Double
    Public sErrMsg As String
    Public sStartupPath As String = ""
    Public sisROChanged As Boolean = False

    Public mstrPass As String
    Public dtbranches As DataTable
    Public sLoginOk As Boolean = False
    Public sisCallObj As Boolean = False
    Public sDTDefaultFMT As String, sdtqueryiso As String


    Public snoofbranches As Integer = 0, sbranlist As String = "", sPickDate As String
    Public sTopFindNumbers As String = " top 100 "
    Public sBDateEntry As Integer = 0

    Public sSperCode As String = ""
    Public sSalesPers As Integer = 0


    Public sFindVochType As String = ""
    Public sFindVochNo As String = ""
    Public sdashboardalow As Integer = 0
    Public srestrictedaccts As Integer = 0
    ''' <summary>
    ''' InitStup fills these from the branch's adsetup row and does not clear them beforehand, so a
    ''' null column keeps whatever value was there before.
    ''' </summary>
    Public MFTP_HostName_Docs As String, MFTP_UserName_Docs As String, MFTP_Password_Docs As String, MWeb_URL_Docs As String
    Public MFTP_HostName_items As String, MFTP_UserName_items As String, MFTP_Password_items As String, MWeb_URL_Items As String

    ' Set by the caller before FindWind is shown; sHelpSele and sHelpText carry the choice back.
    Public sHelpSele As Boolean
    Public sHelpText As String, sHelpCapt As String, sHelpRSet As String, sHelpRetuCol As String, sHelpCond1 As String, sHelpCond2 As String
    Public sHelpQuery As String, sHelpQuery2 As String, sHelpOrder As String, sHelpColName As String

    ''' <summary>
    ''' Holds the text of the last query built by InitComp, InitBranch or InitYear.
    ''' </summary>
    Private mQuery As String = "", mErr As String = ""

    ''' <summary>
    ''' Needs the connection fields and codes from Para2Var. It fixes the formats and dates first,
    ''' resolves the component path, then loads company, branch list, branch, user, year and setup
    ''' in that order.
    ''' </summary>
    Sub InitSetup()
        Dim dt As DataTable

        ' Strips separators from the machine name, e.g. computer "PC-01.LAB" gives
        ' "tmprepPC-01.LAB", then "tmprepPC01.LAB", then "tmprepPC01LAB".
        sUserTag = "tmprep" & My.Computer.Name
        sUserTag = Replace(sUserTag, " ", "")
        sUserTag = Replace(sUserTag, "-", "")
        sUserTag = Replace(sUserTag, ".", "")
        sUserTag = Replace(sUserTag, ",", "")
        sUserTag = Trim(sUserTag)


        ' Display formats are day-first, while the save and query formats are year-first; sDtMask,
        ' sDtEmpty and sDtBlank share the same ten-character two/two/four layout.
        sDtFormat = "dd/MM/yyyy"
        sDtFormatMMM = "dd/MMM/yyyy"
        sDtFmtSaveTm = "yyyy/MM/dd HH:mm"
        sTimeFmt = "hh:mm"
        sDtFmtSave = "yyyy/MM/dd"
        sDtMask = "##/##/####"
        sDtEmpty = "__/__/____"
        sDtBlank = "  /  /    "
        sDtQuery = "yyyy/MM/dd"
        sDtString = "YYYYMMDD"
        sDTDefaultFMT = "dd/MMM/yyyy"
        sdtqueryiso = "yyyyMMdd"
        sSuperUserid = "SUPERUSER" : sSuperUserpwd = "<SUPERUSER_PASSWORD>"
        mdatefm = Now
        mdateto = Now
        mcalcdate = Now
        sTodayDate = Now
        sStartupPath = Trim(My.Computer.FileSystem.CurrentDirectory)
        sComponentPath = ""

        ' Reads the first adsetup row of any branch. A null or blank componentpath falls back
        ' below; e.g. startup folder "C:\App" gives "C:\App\components".
        dt = getdata(dsnCompType, dsnCompStr, "select * from adsetup")
        If dt.Rows.Count > 0 Then
            If IsDBNull(dt.Rows(0)("componentpath")) Then
            Else
                sComponentPath = Trim(dt.Rows(0)("componentpath"))
            End If
        End If

        If Len(Trim(sComponentPath)) <= 0 Then sComponentPath = sStartupPath & "\components"

        ' InitComp must come before scompnameprint is copied, so the print name is the freshly
        ' loaded company name, or "" when the company code has no row.
        InitComp() : dtbranches = getdata(dsnCompType, dsnCompStr, "select * from adbranches order by brandesc") : snoofbranches = dtbranches.Rows.Count
        scompnameprint = sCompName
        ' InitStup recomputes sComponentPath with the same logic, so the value found above is
        ' replaced by an identical one.
        InitBranch() : InitUser() : InitYear() : InitStup()
    End Sub

    ''' <summary>
    ''' Blanks the core user fields, then copies the adusers row for sUserId. Null columns fall back
    ''' to defaults, and the optional columns are applied only when non-null.
    ''' </summary>
    Sub InitUser()
        Dim dt As DataTable

        ' These fields are blanked first, so an unknown user id leaves them empty and sUserSetup
        ' at 0. sUserSetup is set only when the row exists.
        sUserpwd = "" : sUserName = "" : sUserType = "" : sDefaultModule = "" : sUserSetup = 0
        sActReminder = 0 : sBranCons = 0
        sEditPeriod = 0 : sEditVochdate = 0

        ' Single quotes are doubled so the id stays inside the SQL string literal, e.g. O'Neil
        ' becomes O''Neil.
        dt = getdata(dsnCompType, dsnCompStr, "Select * from adusers where userid='" & Replace(sUserId, "'", "''") & "' ")
        ' With no row, the fields keep the blanks set above and sUserSetup stays 0.
        If dt.Rows.Count <= 0 Then Exit Sub
        sUserSetup = 1
        sUserpwd = IIf(IsDBNull(dt.Rows(0)("userpwd")), "", dt.Rows(0)("userpwd"))
        sUserName = IIf(IsDBNull(dt.Rows(0)("username")), "", dt.Rows(0)("username"))
        ' A null user type defaults to "O", unlike the other text columns, which default to "".
        sUserType = IIf(IsDBNull(dt.Rows(0)("usertype")), "O", dt.Rows(0)("usertype"))
        ' The DefaultModule column goes into sDefaModuleId, so sDefaultModule stays "" from the
        ' reset above.
        sDefaModuleId = IIf(IsDBNull(dt.Rows(0)("DefaultModule")), "", dt.Rows(0)("DefaultModule"))
        ' None of the fields handled from here down are reset at the start of InitUser, so a null
        ' column leaves the earlier value in place (initially 0).
        If IsDBNull(dt.Rows(0)("ReportDays")) Then
        Else
            sReportDays = IIf(IsDBNull(dt.Rows(0)("ReportDays")), 0, Val(dt.Rows(0)("ReportDays")))
        End If
        If IsDBNull(dt.Rows(0)("edtdatealow")) Then
        Else
            ' Collapses the column to a 0/1 flag, e.g. 5 gives 1, while 0 or -1 gives 0.
            If Val(dt.Rows(0)("edtdatealow")) <= 0 Then sEdtdateAlow = 0 Else sEdtdateAlow = 1
        End If
        If IsDBNull(dt.Rows(0)("reportLimitDays")) Then
        Else
            sReportLimitDays = IIf(IsDBNull(dt.Rows(0)("reportLimitDays")), 0, Val(dt.Rows(0)("reportLimitDays")))
        End If

        If IsDBNull(dt.Rows(0)("dashboardalow")) Then
        Else
            ' Val reads leading digits and gives 0 for non-numeric text, e.g. "3x" gives 3.
            sdashboardalow = Val(dt.Rows(0)("dashboardalow"))
        End If
        If IsDBNull(dt.Rows(0)("restrictedaccts")) Then
        Else
            srestrictedaccts = Val(dt.Rows(0)("restrictedaccts"))
        End If
    End Sub

    ''' <summary>
    ''' sCompSetup ends as 1 only when a company row for sCompCode exists. Otherwise the name and id
    ''' stay "".
    ''' </summary>
    Sub InitComp()
        Dim dt As DataTable
        sCompId = "" : sCompName = "" : sCompSetup = 0
        mQuery = "Select * from adcompany where compcode='" & Replace(sCompCode, "'", "''") & "' "
        dt = getdata(dsnCompType, dsnCompStr, mQuery)
        If dt.Rows.Count <= 0 Then Exit Sub
        sCompSetup = 1
        sCompId = IIf(IsDBNull(dt.Rows(0)("compid")), "", dt.Rows(0)("compid"))
        sCompName = Trim(IIf(IsDBNull(dt.Rows(0)("compname")), "", dt.Rows(0)("compname")))


    End Sub

    ''' <summary>
    ''' sBranSetup becomes 1 when the branch row exists. sBranId is cleared here but never filled
    ''' from the row.
    ''' </summary>
    Sub InitBranch()
        Dim dt As DataTable
        sBranId = "" : sBranDesc = "" : sBranSetup = 0
        mQuery = "Select * from adbranches where brancode='" & Replace(sBranCode, "'", "''") & "' "
        dt = getdata(dsnCompType, dsnCompStr, mQuery)
        If dt.Rows.Count <= 0 Then Exit Sub
        sBranSetup = 1
        sBranDesc = Trim(IIf(IsDBNull(dt.Rows(0)("brandesc")), "", dt.Rows(0)("brandesc")))

    End Sub

    ''' <summary>
    ''' Defaults the year range to today. Formatting to text and assigning to a Date field drops the
    ''' time of day, so the range starts at midnight.
    ''' </summary>
    Sub InitYear()
        Dim dt As DataTable
        ' Clearing sYearTag here replaces any YTAG value that Para2Var read, whether or not the
        ' year row is found.
        sYearFrom = Format(Now, sDtQuery) : sYearTo = Format(Now, sDtQuery) : sYearTag = "" : sYearLocked = 0 : sYearPosted = 0
        sYearToExist = 0 : sYearSetup = 0
        mQuery = "Select * from adyears where yearid='" & Replace(sYearId, "'", "''") & "' "
        dt = getdata(dsnCompType, dsnCompStr, mQuery)
        If dt.Rows.Count <= 0 Then Exit Sub
        sYearSetup = 1
        ' Overwrites sYearId with the id exactly as stored in the row.
        sYearId = IIf(IsDBNull(dt.Rows(0)("Yearid")), "", dt.Rows(0)("Yearid"))
        sYearFrom = If(IsDBNull(dt.Rows(0)("yearfrom")), Format(Now, sDtQuery), Format(dt.Rows(0)("yearfrom"), sDtQuery))
        sYearTo = If(IsDBNull(dt.Rows(0)("yearto")), Format(Now, sDtQuery), Format(dt.Rows(0)("yearto"), sDtQuery))
        sYearTag = IIf(IsDBNull(dt.Rows(0)("yeartag")), "", dt.Rows(0)("yeartag"))
        ' For a non-null date column, Trim of its text is never empty, so sYearToExist becomes 1
        ' whenever yearto has a value.
        If IsDBNull(dt.Rows(0)("yearto")) Then
            sYearToExist = 0
        Else
            If Len(Trim(dt.Rows(0)("yearto"))) <= 0 Then sYearToExist = 0 Else sYearToExist = 1
        End If

    End Sub

    ''' <summary>
    ''' Reads two rows. The adsetup row for sBranCode supplies cash, bank, commission and FTP
    ''' settings, then the first adsetup row supplies the component path. sDocPath is always the
    ''' startup folder plus "\documents".
    ''' </summary>
    Sub InitStup()
        Dim dt As DataTable
        sCashCode = "" : sBankCode = "" : slastupDt = Now
        sCommCode = ""
        dt = getdata(dsnCompType, dsnCompStr, "Select * from adsetup where brancode='" & Replace(sBranCode, "'", "''") & "'")
        If dt.Rows.Count > 0 Then
            sCashCode = Trim(IIf(IsDBNull(dt.Rows(0)("cashcode")), "", dt.Rows(0)("cashcode")))
            sBankCode = Trim(IIf(IsDBNull(dt.Rows(0)("bankcode")), "", dt.Rows(0)("bankcode")))
            If IsDBNull(dt.Rows(0)("CommCode")) Then
            Else
                sCommCode = Trim(dt.Rows(0)("CommCode"))
            End If

            ' Each of these columns is copied only when non-null, so a null leaves the previous
            ' field value unchanged.
            If IsDBNull(dt.Rows(0)("FTP_HostName_Docs")) Then
            Else
                MFTP_HostName_Docs = Trim(dt.Rows(0)("FTP_HostName_Docs"))
            End If
            If IsDBNull(dt.Rows(0)("FTP_UserName_Docs")) Then
            Else
                MFTP_UserName_Docs = Trim(dt.Rows(0)("FTP_UserName_Docs"))
            End If

            If IsDBNull(dt.Rows(0)("FTP_Password_Docs")) Then
            Else
                MFTP_Password_Docs = Trim(dt.Rows(0)("FTP_Password_Docs"))
            End If
            If IsDBNull(dt.Rows(0)("Web_URL_Docs")) Then
            Else
                MWeb_URL_Docs = Trim(dt.Rows(0)("Web_URL_Docs"))
            End If
            If IsDBNull(dt.Rows(0)("FTP_HostName_items")) Then
            Else
                MFTP_HostName_items = Trim(dt.Rows(0)("FTP_HostName_items"))
            End If
            If IsDBNull(dt.Rows(0)("FTP_UserName_items")) Then
            Else
                MFTP_UserName_items = Trim(dt.Rows(0)("FTP_UserName_items"))
            End If

            If IsDBNull(dt.Rows(0)("FTP_Password_items")) Then
            Else
                MFTP_Password_items = Trim(dt.Rows(0)("FTP_Password_items"))
            End If
            If IsDBNull(dt.Rows(0)("Web_URL_Items")) Then
            Else
                MWeb_URL_Items = Trim(dt.Rows(0)("Web_URL_Items"))
            End If

        End If
        ' Same fallback as InitSetup: a blank path becomes sStartupPath plus "\components".
        sComponentPath = ""
        dt = getdata(dsnCompType, dsnCompStr, "Select * from adsetup ")
        If dt.Rows.Count > 0 Then
            If IsDBNull(dt.Rows(0)("componentpath")) Then
            Else
                sComponentPath = Trim(dt.Rows(0)("componentpath"))
            End If
        End If
        If Len(Trim(sComponentPath)) <= 0 Then sComponentPath = sStartupPath & "\components"

        sDocPath = sStartupPath & "\documents"

    End Sub
    ''' <summary>
    ''' Clears every target field, then fills each from its tag. For example,
    ''' "&lt;CID&gt;01&lt;/CID&gt;&lt;UID&gt;ADMIN&lt;/UID&gt;" gives sCompCode "01" and sUserId
    ''' "ADMIN", with all other fields "".
    ''' </summary>
    Sub Para2Var(ByVal s_formtag)
        dsnCompType = "" : dsnCompStr = "" : sCompCode = "" : sBranCode = "" : sUserId = "" : sMenudesc = "" : sFormname = "" : sFormpara = "" : sYearId = "" : sAccess = "11111" : sLinkDoc = ""
        dsnCompType = GetElement(s_formtag, "<CTYPE>", "</CTYPE>")
        dsnCompStr = GetElement(s_formtag, "<CSTR>", "</CSTR>")
        sCompCode = GetElement(s_formtag, "<CID>", "</CID>")
        sBranCode = GetElement(s_formtag, "<BID>", "</BID>")
        sUserId = GetElement(s_formtag, "<UID>", "</UID>")
        sMenudesc = GetElement(s_formtag, "<MDES>", "</MDES>")
        sFormname = GetElement(s_formtag, "<FNAM>", "</FNAM>")
        sFormpara = GetElement(s_formtag, "<FPAR>", "</FPAR>")
        sYearId = GetElement(s_formtag, "<YID>", "</YID>")
        ' The "11111" default set above is overwritten here, so a string without an ACCESS tag
        ' leaves sAccess as "".
        sAccess = GetElement(s_formtag, "<ACCESS>", "</ACCESS>")
        sLinkDoc = GetElement(s_formtag, "<LINKDOC>", "</LINKDOC>")
        sYearTag = ""
        ' InitYear later clears sYearTag and reloads it from adyears, so this value does not last
        ' past InitSetup.
        sYearTag = GetElement(s_formtag, "<YTAG>", "</YTAG>")

    End Sub

    ''' <summary>
    ''' The text between the start tag and the end tag that follows it; "" when either is missing.
    ''' </summary>
    Function GetElement(ByVal s_text As String, ByVal s_start As String, ByVal s_end As String) As String
        ' InStr is 1-based, and only the first start tag counts. For "<A>xy</A>", i_start moves
        ' from 1 to 4 and i_end is 6, so Mid returns 2 characters, "xy". For "<A></A>", the length
        ' is 0 and the result is "".
        Dim i_start As Integer = InStr(s_text, s_start)
        If i_start <= 0 Then Return ""
        i_start += Len(s_start)
        Dim i_end As Integer = InStr(i_start, s_text, s_end)
        If i_end <= 0 Then Return ""
        Return Mid(s_text, i_start, i_end - i_start)
    End Function


End Module
