''' <summary>
''' Searches vouchers of one voucher type and branch, one grid row per voucher line, and hands the
''' chosen voucher number back through shared module variables. Find_Now builds a SQL query from the
''' filter boxes, runs it through getdata and binds the result to FindGrid. It runs on load and on
''' each filter edit while AutoRefresh is checked, or when FindNow is clicked. Only the first search
''' of a form instance gets the mTopFindNumbers prefix, because mTopFindSw is set to 1 then and
''' never reset.
''' </summary>
Public Class FindWMSEntries
    Dim misErrors As VariantType
    Dim mFindQuery As String
    Dim mErrMessage As String
    Dim dtFindHelpData As DataTable
    Dim mTopFindNumbers As String = DLLModule.sTopFindNumbers
    Dim mTopFindSw As Integer = 0
    '
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' The key is read from the message's WParam rather than keyData, so modifier bits are not
        ' part of the match.
        Dim KeyCode As Keys = CType(msg.WParam.ToInt32(), Keys)
        Select Case KeyCode
            Case Keys.Return
                ' Enter in a text box, combo box or date picker becomes a Tab and is consumed, so
                ' focus moves to the next field. Other controls get normal Enter handling.
                Dim mCtrlType As String = Me.ActiveControl.GetType().Name.Trim().ToUpper()
                If mCtrlType = "TextBox".ToUpper() Then
                    SendKeys.Send("{tab}")
                    Return True
                ElseIf mCtrlType = "ComboBox".ToUpper() Then
                    SendKeys.Send("{tab}")
                    Return True
                ElseIf mCtrlType = "DateTimePicker".ToUpper() Then
                    SendKeys.Send("{tab}")
                    Return True
                Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
                End If
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub FindWMSEntries_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '
        AutoRefresh.Checked = sFindAutoRefr
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub
    Private Sub FindWMSEntries_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Resets the form's cursor when the form is disposed.
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub Find_Now()
        '
        Dim dtmCalc As Date
        ' Grid styling is reapplied on every search, before the query is built.
        With FindGrid.ColumnHeadersDefaultCellStyle
            .BackColor = Color.Navy
            .ForeColor = Color.White
            .Font = New Font(FindGrid.Font, FontStyle.Bold)
            .Alignment = DataGridViewContentAlignment.MiddleCenter
        End With
        With FindGrid
            .ReadOnly = True
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .CellBorderStyle = DataGridViewCellBorderStyle.Single
            .GridColor = Color.Black
            .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.CellSelect
            .MultiSelect = False

        End With
        ' VoucherNo must stay the first selected column, because the double-click handler reads
        ' cell 0 as the voucher number.
        mFindQuery = "select a.vochno as VoucherNo,a.vochdate as VochDate,"
        mFindQuery += "a.corrcode as PrtyCd,c.acctdesc as Description,a.PrtyName,a.refno,"
        mFindQuery += "b.tranno,b.itemcode,d.itemdesc,e.branddesc,"
        mFindQuery += "b.qty,b.rate,b.amount,b.discamnt,b.staxamnt,b.netamnt "
        ' sYearTag is appended to the year-specific table names. The left joins keep a voucher
        ' header even when it has no matching line, account or item, and the joined columns are
        ' then null.
        mFindQuery += "from glmast" & sYearTag & " a "
        mFindQuery += "left join wmstran" & sYearTag & " b on b.vochtype=a.vochtype and b.vochno=a.vochno and b.brancode=a.brancode "
        mFindQuery += "left join glaccts" & sYearTag & " c on c.acctcode=a.corrcode and c.brancode=a.brancode "
        mFindQuery += "left join icitems" & sYearTag & " d on d.itemcode=b.itemcode "
        mFindQuery += "left join icitembrands e on e.brandcode=d.brandcode "
        ' Single quotes are doubled so the text stays inside the SQL literal. Val turns a
        ' non-numeric branch code into 0.
        mFindQuery += "where a.vochtype='" & Replace(vochtype.Text, "'", "''") & "' and a.brancode=" & Val(brancode.Text) & " "

        If Not sUserType = "A" And Not sUserType = "S" Then 'if not admin or supervisor
            If Not sReportLimitDays = 0 Then
                dtmCalc = Now.AddDays(-sReportLimitDays)
                ' Style 112 turns vochdate into yyyymmdd text for the string comparison. With
                ' sReportLimitDays = 30, only vouchers from the last 30 days up to now are
                ' returned.
                mFindQuery += "and convert(varchar(8),a.vochdate,112)>='" & Format(dtmCalc, sdtqueryiso) & "' "
            End If
        End If
        If Len(Trim(FindAcct.Text)) > 0 Then
            ' One box matches either the account description or the party name.
            mFindQuery += "and ( c.acctdesc like '%" & Replace(Trim(FindAcct.Text), "'", "''") & "%' or a.PrtyName like '%" & Replace(Trim(FindAcct.Text), "'", "''") & "%' ) "
        End If
        If Len(Trim(findvoch.Text)) > 0 Then
            mFindQuery += "and a.vochno like '%" & Replace(Trim(findvoch.Text), "'", "''") & "%' "
        End If
        If Len(Trim(findrefno.Text)) > 0 Then
            mFindQuery += "and a.refno like '%" & Replace(Trim(findrefno.Text), "'", "''") & "%' "
        End If
        If Len(Trim(FindItem.Text)) > 0 Then
            mFindQuery += "and d.itemdesc like '%" & Replace(Trim(FindItem.Text), "'", "''") & "%' "
        End If
        If Len(Trim(branddesc.Text)) > 0 Then
            mFindQuery += "and e.branddesc like '%" & Replace(Trim(branddesc.Text), "'", "''") & "%' "
        End If
        mFindQuery += "order by a.vochno desc,b.tranno "
        ' Any text equal to mTopFindNumbers is removed from the freshly built query before the
        ' prefix is considered.
        If Len(Trim(mTopFindNumbers)) > 0 Then
            mFindQuery = Trim(Replace(mFindQuery, mTopFindNumbers, ""))
        End If
        If mTopFindSw <= 0 Then
            mTopFindSw = 1
            ' On the first search only, mTopFindNumbers is inserted right after "select " to limit
            ' that result. Later searches return every matching row.
            mFindQuery = Trim(Replace(mFindQuery, "select ", "select " & mTopFindNumbers) & " ")
        End If

        dtFindHelpData = getdata(dsnCompType, dsnCompStr, mFindQuery)
        ' The grid binds to the table's DefaultView, so grid sorting works on that view.
        FindGrid.DataSource = dtFindHelpData.DefaultView
    End Sub
    Private Sub FindNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindNow.Click
        Find_Now()
    End Sub
    Private Sub FindGrid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FindGrid.CellDoubleClick
        ' The shared variables are set only for a real data row. The form closes either way, so a
        ' header double-click closes it without a selection.
        If FindGrid.Rows.Count > 0 And e.RowIndex >= 0 Then ' a column header has row index -1
            With FindGrid
                sFindVochType = vochtype.Text
                sFindVochNo = CStr(.Rows(e.RowIndex).Cells(0).Value)
                sHelpSele = True
                sHelpText = sFindVochNo
            End With
        End If
        Me.Close()
    End Sub
    Private Sub FindAcct_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindAcct.TextChanged
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub
    Private Sub findvoch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findvoch.TextChanged
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub
    Private Sub findrefno_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findrefno.TextChanged
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub
    Private Sub FindItem_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindItem.TextChanged
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub
    Private Sub branddesc_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles branddesc.TextChanged
        ' Each of these handlers reruns the whole query on every keystroke while auto-refresh is
        ' on.
        If AutoRefresh.Checked Then
            Find_Now()
        End If
    End Sub

    Private Sub FindGrid_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FindGrid.CellContentClick

    End Sub
End Class
