''' <summary>
''' Opens the screen for a menu entry, found either by its menu description or by its form
''' parameter, after reading that entry and the current user's rights from the menu tables. Both
''' public subs first reset the shared session values, then run a query whose shape depends on the
''' user type and use only the first matching row. From that row they build a tagged context string.
''' They then either load a plug-in assembly from the components folder and show the form its
''' MainClass returns, or create a form of this application by name. Each form is shown modally and
''' disposed once closed, and nothing opens when no row matches.
''' </summary>
Module ADLink

    ''' <summary>
    ''' Context string passed to a plug-in's callform; rebuilt from scratch on each call.
    ''' </summary>
    Private mstrPass As String
    Private mQuery As String
    ''' <summary>
    ''' Per-call choice between plug-in and built-in form; reset at the start of each sub so a
    ''' previous call's choice never carries over.
    ''' </summary>
    Private FrmExist As Boolean = False, DLLExist As Boolean = False
    ''' <summary>
    ''' Finds the menu entry whose menudesc equals mMenuName exactly and opens it.
    ''' </summary>
    Public Sub ShowSource(ByVal mMenuName As String, ByVal mlinkdoc As String)
        FrmExist = False
        DLLExist = False
        sMenuid = ""
        ' Preset to the requested name, so it keeps that value when no row matches.
        sMenudesc = mMenuName
        sFormname = ""
        sFormpara = ""
        sModuleId = ""
        sDLLName = ""
        ' Default of five 1s is left in place only when no row matches; a matching row rebuilds
        ' it.
        sAccess = "11111"
        sLinkDoc = mlinkdoc

        ' Users of type A or S skip aduserauth and get every right as a constant 1. All other
        ' users need an aduserauth row for this menu with alowview of at least 1, so a menu they
        ' may not view yields no row.
        If sUserType = "A" Or sUserType = "S" Then
            mQuery = "select a.moduleid,a.menuid,a.menulevel,a.menudesc,a.iconno,a.submenu,a.notshow,a.dllname,"
            mQuery &= "a.formtype, a.formname, a.formpara, a.iscancel,"
            mQuery &= "1 as alowview,1 as alowadd,1 as alowedt,1 as alowdel,1 as alowprnt,1 as alowchck "
            mQuery &= "from admenu a, adcompmodules b "
            mQuery &= "where (a.iscancel is null or a.iscancel<=0) and a.moduleid=b.moduleid "
            mQuery &= "and (a.notshow is null or a.notshow<=0) and a.formtype='T' "
            ' Single quotes are doubled so the name stays inside the SQL literal, e.g. Cust's List
            ' becomes Cust''s List.
            mQuery &= "and a.submenu=0 and a.menudesc='" & Replace(mMenuName, "'", "''") & "' "
            mQuery &= "order by a.menuid "
        Else
            mQuery = "select a.moduleid,a.menuid,a.menulevel,a.menudesc,a.iconno,a.submenu,a.notshow,a.dllname,"
            mQuery &= "a.formtype, a.formname, a.formpara, a.iscancel,"
            mQuery &= "b.alowview,b.alowadd,b.alowedt,b.alowdel,b.alowprnt,b.alowchck "
            mQuery &= "from admenu a, aduserauth b, adcompmodules c "
            mQuery &= "where (a.iscancel is null or a.iscancel<=0) and a.moduleid=c.moduleid "
            mQuery &= "and (a.notshow is null or a.notshow<=0) and (b.alowview is not null and b.alowview>=1) "
            mQuery &= "and a.menuid = b.menuid and b.userid='" & Replace(sUserId, "'", "''") & "' "
            mQuery &= "and a.formtype='T' and a.submenu=0 and a.menudesc='" & Replace(mMenuName, "'", "''") & "' "
            mQuery &= "order by a.menuid "
        End If
        Dim dtLink As DataTable
        dtLink = getdata(dsnCompType, dsnCompStr, mQuery)
        ' Only row 0 is used. With the ordering by menuid, the lowest menuid wins when several
        ' entries share a description.
        If dtLink.Rows.Count >= 1 Then
            sAccess = ""
            ' A NULL column becomes an empty string, so later concatenation and Trim calls never
            ' see DBNull.
            sMenuid = IIf(IsDBNull(dtLink.Rows(0)("menuid")), "", dtLink.Rows(0)("menuid"))
            sMenudesc = IIf(IsDBNull(dtLink.Rows(0)("menudesc")), "", dtLink.Rows(0)("menudesc"))
            sFormname = IIf(IsDBNull(dtLink.Rows(0)("formname")), "", dtLink.Rows(0)("formname"))
            sFormpara = IIf(IsDBNull(dtLink.Rows(0)("formpara")), "", dtLink.Rows(0)("formpara"))
            sModuleId = IIf(IsDBNull(dtLink.Rows(0)("moduleid")), "", dtLink.Rows(0)("moduleid"))
            sDLLName = IIf(IsDBNull(dtLink.Rows(0)("DLLName")), "", dtLink.Rows(0)("DLLName"))

            'rules : 1=all access, 0=No access
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowAdd").ToString) >= 1, "1", "0")
            ' Characters are appended in the order add, edit, delete, print, view. For example
            ' AlowAdd 1, AlowEdt 0, AlowDel 0, AlowPrnt 1 and AlowView 1 give "10011". A NULL
            ' right turns into an empty string, Val reads that as 0, and so it yields "0".
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowEdt").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowDel").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowPrnt").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowView").ToString) >= 1, "1", "0")
            Dim linkedForm As Object
            Dim pluginMainClass As Object
            ' Each value sits between a fixed pair of tags, giving the plug-in the connection type
            ' and string, company, branch, user, menu, form, parameter, year, access string and
            ' linked document.
            mstrPass = ""
            mstrPass &= "<CTYPE>" & dsnCompType & "</CTYPE>"
            mstrPass &= "<CSTR>" & dsnCompStr & "</CSTR>"
            mstrPass &= "<CID>" & sCompCode & "</CID>"
            mstrPass &= "<BID>" & sBranCode & "</BID>"
            mstrPass &= "<UID>" & sUserId & "</UID>"
            mstrPass &= "<MDES>" & sMenudesc & "</MDES>"
            mstrPass &= "<FNAM>" & sFormname & "</FNAM>"
            mstrPass &= "<FPAR>" & sFormpara & "</FPAR>"
            mstrPass &= "<YID>" & sYearId & "</YID>"
            mstrPass &= "<ACCESS>" & sAccess & "</ACCESS>"
            mstrPass &= "<LINKDOC>" & sLinkDoc & "</LINKDOC>"

            ' A blank or all-space DLL name loads no plug-in and sets FrmExist, so the form named in
            ' the menu row is opened instead.
            If sDLLName.Trim.Length > 0 Then
                ' The plug-in must exist as <name>.dll in the components folder under the startup
                ' path. If it is missing, both flags stay False and nothing is shown.
                If System.IO.File.Exists(sStartupPath & "\components\" & sDLLName & ".dll") = False Then

                    DLLExist = False
                Else
                    DLLExist = True
                End If
            Else
                FrmExist = True
            End If

            If DLLExist = True Then
                Dim pluginAssembly As System.Reflection.Assembly
                Dim mainClassType As Type

                ' LoadFrom takes the full path built from the same folder and name as the
                ' existence check.
                pluginAssembly = System.Reflection.Assembly.LoadFrom(sStartupPath & "\components\" & sDLLName & ".dll")

                ' The type name is upper-cased, so a DLL named Sales is searched as
                ' SALES.MAINCLASS. When no type is found, GetType returns Nothing and
                ' CreateInstance then throws.
                mainClassType = pluginAssembly.GetType(UCase(sDLLName & ".MainClass"))
                pluginMainClass = Activator.CreateInstance(mainClassType)

                ' Late-bound call. MainClass needs a callform method taking the context string,
                ' and its result needs a ShowDialog method. The dialog blocks until it is closed,
                ' then the form is disposed.
                linkedForm = pluginMainClass.callform(mstrPass)
                linkedForm.ShowDialog()
                linkedForm.Dispose()
            Else
                If FrmExist = True Then
                    ' The class name is the product name plus the stored form name, e.g. Acct and
                    ' frmInvoice give Acct.frmInvoice.
                    Dim cname As String = Application.ProductName & "." & sFormname
                    ' The True arguments make a missing type throw instead of returning Nothing,
                    ' and let the form name match in any letter case.
                    Dim formType As Type = Type.GetType(cname, True, True)

                    ' The created object must derive from Form, or the conversion throws.
                    linkedForm = CType(Activator.CreateInstance(formType), Form)
                    linkedForm.ShowDialog()
                    linkedForm.Dispose()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same flow as ShowSource, but the entry is matched on formpara equal to mDocType, and the
    ''' menu description comes only from the matched row.
    ''' </summary>
    Public Sub ShowSourceDoc(ByVal mDocType As String, ByVal mlinkdoc As String)
        FrmExist = False
        DLLExist = False
        sMenuid = ""
        ' Left empty here because the lookup key is the document type, not a description.
        sMenudesc = ""
        sFormname = ""
        sFormpara = ""
        sModuleId = ""
        sDLLName = ""
        sAccess = "11111"
        sLinkDoc = mlinkdoc

        If sUserType = "A" Or sUserType = "S" Then
            mQuery = "select a.moduleid,a.menuid,a.menulevel,a.menudesc,a.iconno,a.submenu,a.notshow,a.dllname,"
            mQuery &= "a.formtype, a.formname, a.formpara, a.iscancel,"
            mQuery &= "1 as alowview,1 as alowadd,1 as alowedt,1 as alowdel,1 as alowprnt,1 as alowchck "
            mQuery &= "from admenu a, adcompmodules b "
            mQuery &= "where (a.iscancel is null or a.iscancel<=0) and a.moduleid=b.moduleid "
            mQuery &= "and (a.notshow is null or a.notshow<=0) and a.formtype='T' "
            ' The document type is matched against formpara with quotes doubled. As in ShowSource,
            ' the lowest menuid wins among several matches.
            mQuery &= "and a.submenu=0 and a.formpara='" & Replace(mDocType, "'", "''") & "' "
            mQuery &= "order by a.menuid "
        Else
            mQuery = "select a.moduleid,a.menuid,a.menulevel,a.menudesc,a.iconno,a.submenu,a.notshow,a.dllname,"
            mQuery &= "a.formtype, a.formname, a.formpara, a.iscancel,"
            mQuery &= "b.alowview,b.alowadd,b.alowedt,b.alowdel,b.alowprnt,b.alowchck "
            mQuery &= "from admenu a, aduserauth b, adcompmodules c "
            mQuery &= "where (a.iscancel is null or a.iscancel<=0) and a.moduleid=c.moduleid "
            mQuery &= "and (a.notshow is null or a.notshow<=0) and (b.alowview is not null and b.alowview>=1) "
            ' For non-admin users the user id is quote-doubled and must own an aduserauth row with
            ' view rights for this menu.
            mQuery &= "and a.menuid = b.menuid and b.userid='" & Replace(sUserId, "'", "''") & "' "
            mQuery &= "and a.formtype='T' and a.submenu=0 and a.formpara='" & Replace(mDocType, "'", "''") & "' "
            mQuery &= "order by a.menuid "
        End If
        Dim dtLink As DataTable
        dtLink = getdata(dsnCompType, dsnCompStr, mQuery)
        ' No match leaves sAccess at its default, and no form opens.
        If dtLink.Rows.Count >= 1 Then
            sAccess = ""
            sMenuid = IIf(IsDBNull(dtLink.Rows(0)("menuid")), "", dtLink.Rows(0)("menuid"))
            sMenudesc = IIf(IsDBNull(dtLink.Rows(0)("menudesc")), "", dtLink.Rows(0)("menudesc"))
            sFormname = IIf(IsDBNull(dtLink.Rows(0)("formname")), "", dtLink.Rows(0)("formname"))
            sFormpara = IIf(IsDBNull(dtLink.Rows(0)("formpara")), "", dtLink.Rows(0)("formpara"))
            sModuleId = IIf(IsDBNull(dtLink.Rows(0)("moduleid")), "", dtLink.Rows(0)("moduleid"))
            sDLLName = IIf(IsDBNull(dtLink.Rows(0)("DLLName")), "", dtLink.Rows(0)("DLLName"))

            'rules : 1=all access, 0=No access
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowAdd").ToString) >= 1, "1", "0")
            ' Same five-character access string as ShowSource: add, edit, delete, print, view.
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowEdt").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowDel").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowPrnt").ToString) >= 1, "1", "0")
            sAccess &= IIf(Val(dtLink.Rows(0)("AlowView").ToString) >= 1, "1", "0")
            Dim linkedForm As Object
            Dim pluginMainClass As Object
            mstrPass = ""
            mstrPass &= "<CTYPE>" & dsnCompType & "</CTYPE>"
            mstrPass &= "<CSTR>" & dsnCompStr & "</CSTR>"
            mstrPass &= "<CID>" & sCompCode & "</CID>"
            mstrPass &= "<BID>" & sBranCode & "</BID>"
            mstrPass &= "<UID>" & sUserId & "</UID>"
            mstrPass &= "<MDES>" & sMenudesc & "</MDES>"
            mstrPass &= "<FNAM>" & sFormname & "</FNAM>"
            mstrPass &= "<FPAR>" & sFormpara & "</FPAR>"
            mstrPass &= "<YID>" & sYearId & "</YID>"
            mstrPass &= "<ACCESS>" & sAccess & "</ACCESS>"
            mstrPass &= "<LINKDOC>" & sLinkDoc & "</LINKDOC>"

            ' Same choice as ShowSource. A blank name opens the built-in form, and a named but
            ' missing DLL opens nothing.
            If sDLLName.Trim.Length > 0 Then
                If System.IO.File.Exists(sStartupPath & "\components\" & sDLLName & ".dll") = False Then

                    DLLExist = False
                Else
                    DLLExist = True
                End If
            Else
                FrmExist = True
            End If

            If DLLExist = True Then
                Dim pluginAssembly As System.Reflection.Assembly
                Dim mainClassType As Type

                pluginAssembly = System.Reflection.Assembly.LoadFrom(sStartupPath & "\components\" & sDLLName & ".dll")

                mainClassType = pluginAssembly.GetType(UCase(sDLLName & ".MainClass"))
                pluginMainClass = Activator.CreateInstance(mainClassType)

                ' The plug-in must expose callform taking the context string and returning an
                ' object with ShowDialog and Dispose, all resolved late-bound.
                linkedForm = pluginMainClass.callform(mstrPass)
                linkedForm.ShowDialog()
                linkedForm.Dispose()
            Else
                If FrmExist = True Then
                    ' Resolved the same way as in ShowSource, so the form's class must sit
                    ' directly under the product name.
                    Dim cname As String = Application.ProductName & "." & sFormname
                    Dim formType As Type = Type.GetType(cname, True, True)

                    linkedForm = CType(Activator.CreateInstance(formType), Form)
                    linkedForm.ShowDialog()
                    linkedForm.Dispose()
                End If
            End If
        End If

    End Sub
End Module
