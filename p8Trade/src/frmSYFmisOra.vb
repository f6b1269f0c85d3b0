' Exports financial data from an Oracle accounting database into the export files written by the
' shared export class. OnLoadTree connects using the server or IP settings and lists account sets
' as tree nodes. Each node's Tag holds a row of unit number, display text, unit name and schema
' name, and selecting a node loads that set's year range and its twelve periods. OnTranProc walks
' the checked leaf nodes, sets the schema and connection for each one and starts the base batch.
' OnMyTranProc then writes the main definition file, followed by the period, project, account,
' balance and voucher files. These steps share the progress bar pAvi and build table names through
' fn_TBName from the schema held in sDBName.
Imports p8Form.frmP8Form
Imports CommLib
Imports CommLib.DBExpand

Public Class frmSYFmisOra
    Inherits p8Form.frmP8Form

#Region "变量定义"
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its client MyP8Client runs every query built
    ''' here, and its connection string is reset whenever an account set is loaded or chosen for
    ''' export.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Sole entry of the list that OnTranTableProc passes to the base form, in place of the list
    ''' the caller supplied.
    ''' </summary>
    Private m_sFile As String = ""

    ''' <summary>
    ''' Tree row of the account set in use; column 0 is the unit number and column 3 the schema
    ''' name, in the layout built by OnLoadAcct.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in OnTranProc; each export step checks its stop flag and advances it,
    ''' so OnTranProc has to create it before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress  '进度条
    Private lPeriodCount As Integer  '期间记录数
    Private lDays As Integer    '天数
    '导出参数
    Private CurYear As Integer = iCurYear
    ''' <summary>
    ''' The year and period range are copied from the shared globals when the form is built, and
    ''' copied again at the start of OnMyTranProc, so the export uses the range chosen at that
    ''' moment.
    ''' </summary>
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Set from mFormInfo in OnLoadTree and used to create the separate clients in GetSQLValues,
    ''' GetSQLDataTable and fn_Check.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType   '凭证数据库类型
    ''' <summary>
    ''' List of requested export kinds; OnMyTranProc runs the financial steps only when it contains
    ''' iExportInfo_Fin.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc and passed as the count argument to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vProj As DataTable
    ''' <summary>
    ''' Built in OnLoadAcct and again in iniTranPar, from either the server name or the IP, instance
    ''' and port fields, plus the user and password.
    ''' </summary>
    Private m_sConn As String    '数据库连接

    ''' <summary>
    ''' Unit number of the current set; OnLoadYear writes it into its account-set query.
    ''' </summary>
    Private sUnitNo As String
    ''' <summary>
    ''' Schema that fn_TBName puts in front of every table name when the database is Oracle.
    ''' </summary>
    Private sDBName As String
    Private bKMDS As Boolean = False '科目是否导出到明细
#End Region

#Region "虚方法"
    ''' <summary>
    ''' Calls the base once with Nothing before filling mFormInfo, then again with the filled
    ''' settings. Those settings allow database collection only, Oracle as the only database type
    ''' and financial data as the only export kind.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        ''要求的数据采集接口
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        ''支持的数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}

        ''要求导出数据类型
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}

        ''VB.NET中调用的数据库类型
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle


        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No search results are offered: the list is created empty and returned on both the normal and
    ''' the error path.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim arrOut As ArrayList

        On Error GoTo ErrExit

        arrOut = New ArrayList

        Return arrOut

ErrExit:
        Return arrOut
    End Function

    ''' <summary>
    ''' Automatic search is not offered; False comes back whether or not an error occurs.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrExit

        Return False

ErrExit:
        Return False
    End Function

    ''' <summary>
    ''' Ignores the given dbname list and passes the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arr1 As New ArrayList
        arr1.Add(m_sFile)
        MyBase.OnTranTableProc(arr1, v)
    End Sub


    ''' <summary>
    ''' Validates the input, creates the single-bar progress with its step count, then walks the
    ''' tree so each checked account set goes through iniTranPar, and finally calls OnTranBatchOK.
    ''' It returns False on every path, including when OnCheckInput fails.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim vStep As p8Form.clsProStep  '进度条步骤

        If OnCheckInput() = False Then Exit Function


        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        vStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)  '设置进度步骤


        ' The export steps in OnMyTranProc use pAvi, which exists only once it has been created
        ' above.
        GetNode(TVItems)

        OnTranBatchOK()

        Return False

    End Function
#End Region

    ''' <summary>
    ''' Rebuilds the account-set tree. Each row from OnLoadAcct becomes a top-level node showing
    ''' column 1, with the whole row in its Tag for OnLoadTreeItem and iniTranPar to read. A missing
    ''' or empty table leaves the tree empty and skips selecting a first node.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim myReader As DataTable

        ''加载帐套树

        On Error GoTo ErrExit

        Me.TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType

        myReader = OnLoadAcct()
        If IsNothing(myReader) OrElse myReader.Rows.Count = 0 Then
            Exit Sub
        End If
        myReader.TableName = "AcctData"

        Dim myNode As TreeNode
        Dim i As Integer

        For i = 0 To myReader.Rows.Count - 1
            myNode = TVItems.Nodes.Add(myReader.Rows(i).Item(1))
            myNode.Tag = myReader.Rows(i)

            ' Overwritten for each row, so after the loop these hold the last set until a node is
            ' selected.
            sUnitNo = myReader.Rows(i).Item(0)
            sDBName = myReader.Rows(i).Item(3)

            myNode.ExpandAll()
        Next i

        OnSelectFristAcct(TVItems)
        Exit Sub
ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The company name is the second '|'-separated piece
    ''' of the node text, so 'S | N' gives 'N'; without a '|' the whole trimmed text is used. The
    ''' year range and the fixed twelve periods are then reloaded for the set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrExit

        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            sUnitNo = vAcct.Item(0)
            sDBName = vAcct.Item(3)

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))  '创建XML 公司名称
            Else
                sCompanyName = Trim(e.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If

        Exit Sub
ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''加载帐套
    Private Function OnLoadAcct() As DataTable
        '20090609  加载帐套
        On Error GoTo ErrExit
        ' Builds the table of account sets with four columns: unit number, display text, unit name
        ' and schema name. With both server and IP empty it returns an empty table without
        ' connecting. On a runtime error it shows the message and returns that same empty table.
        Dim oParas As New ArrayList
        Dim i As Integer
        Dim sqlReader As DataTable
        Dim sSQL As String
        Dim arrCol As ArrayList
        Dim TableData As New DataTable
        arrCol = New ArrayList
        '设置返回值
        sqlReader = TableData
        '如果未连接，返回
        If cobServer.Text = "" And txtIP.Text = "" Then Return sqlReader

        '考虑是否受限于数据库服务器
        If bolConWithServer Then
            ' With bolConWithServer only the server name and credentials go into the connection
            ' string; otherwise IP, instance and port are used as well.
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' The shared client keeps this connection for the later year, period and export queries.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' In account-set style the list comes from NODE_T_ACCOUNTSET, whose USERNAME column lands
        ' in column 3 and becomes the schema name.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            sSQL = "select distinct UNITNO"
            sSQL = sSQL & ",USERNAME || ' | ' || UNITNAME"
            sSQL = sSQL & ",UNITNAME "
            sSQL = sSQL & ",USERNAME"
            sSQL = sSQL & " from DBO.NODE_T_ACCOUNTSET"
            sSQL = sSQL & " ORDER BY UNITNO"

            mFormInfo.MyP8Client.CommandText = sSQL
            TableData = mFormInfo.MyP8Client.GetDataTable
        Else
            ' Otherwise each schema found holding pub_t_account_year counts as one set, and a
            ' table with the same four columns is filled by hand.
            TableData = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "pub_t_account_year", 0)(0)
            Dim sName As String
            Dim ssHOW As String
            Dim sShorName As String
            Dim sUnitNo As String
            Dim sValue As String
            Dim TData As New DataTable

            TData.Columns.Add("UNITNO")
            TData.Columns.Add("sShow")
            TData.Columns.Add("UNITNAME")
            TData.Columns.Add("USERNAME")


            ' Each row's first column is a schema name. For schema S whose top unit is named N,
            ' the row becomes ('1', 'S | N', 'N', 'S'); when no name is found, S is used in place
            ' of N. In this style the unit number column is always '1'.
            For i = 0 To TableData.Rows.Count - 1
                sName = xGetCompanyName(m_sConn, TableData.Rows(i).Item(0))
                sUnitNo = TableData.Rows(i).Item(0)
                sValue = "1"
                ssHOW = sUnitNo & " | " & IIf(sName <> "", sName, sUnitNo)
                sShorName = IIf(sName <> "", sName, sUnitNo)

                TData.Rows.Add(sValue, ssHOW, sShorName, sUnitNo)
            Next
            TableData = TData
        End If

        ' An empty result is still returned, after a warning that no account set exists.
        If Not IsNothing(TableData) AndAlso TableData.Rows.Count <> 0 Then
        Else
            MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
        End If
        Return TableData
ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return sqlReader

    End Function
    ''' <summary>
    ''' Walks the tree depth first. A checked leaf whose Tag is a DataRow is exported through
    ''' iniTranPar; any other node is searched through its children. The parameter is late bound so
    ''' that either the TreeView or a TreeNode can be passed, since both expose Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim myItem As System.Windows.Forms.TreeNode

        For Each myItem In e.Nodes

            If myItem.Checked AndAlso myItem.Nodes.Count = 0 AndAlso myItem.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(myItem)
            Else
                GetNode(myItem)
            End If
        Next
    End Function
    ''' <summary>
    ''' Makes the given node the current set in the same way as OnLoadTreeItem, setting the row,
    ''' unit number, schema, company name and a fresh connection. It then enters the base export
    ''' stage through OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        sUnitNo = vAcct.Item(0)
        sDBName = vAcct.Item(3)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))  '创建XML 公司名称
        Else
            sCompanyName = Trim(e.Text)
        End If

        '设置当前连接
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn


        ''设置进入导出阶段
        OnTranBatch()

        Return iniTranPar

    End Function

    ''' <summary>
    ''' Clears the year list through the base, then reads the smallest and largest ACCOUNTYEAR for
    ''' the current set and hands that range back to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo ErrExit
        Dim sYearBg As Integer
        Dim sYearEd As Integer

        MyBase.OnLoadYear(0, 0)
        Dim strSQL As String
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then

            strSQL = "select min(ACCOUNTYEAR),"
            strSQL = strSQL & " max(ACCOUNTYEAR)"
            strSQL = strSQL & " from DBO.NODE_T_ACCOUNTSET Where UNITNO=" & sUnitNo
            strSQL = strSQL & " order by 1"
        Else
            strSQL = "select min(accountyear),"
            strSQL = strSQL & " max(accountyear) "
            strSQL = strSQL & " from " & fn_TBName("pub_t_account_year")
            strSQL = strSQL & " order by 1"
        End If


        mFormInfo.MyP8Client.CommandText = strSQL
        ' The connection is set again so the query runs against the current set's database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' GetDataTable is called once per column, so the query runs twice; 0 is the fallback value
        ' given to xFormat.
        sYearBg = clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        sYearEd = clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)

        ' A missing year falls back to a wide range: for current year Y, the list runs from Y-20
        ' to Y+5.
        If sYearBg <= 0 Then sYearBg = Year(Today) - 20
        If sYearEd <= 0 Then sYearEd = Year(Today) + 5

        MyBase.OnLoadYear(sYearBg, sYearEd)


        Exit Function
ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Ignores its argument and always offers twelve monthly periods, '01' to '12'. It also resets
    ''' the shared iBegPeriod and iEndPeriod to 1 and 12, which OnMyTranProc later copies into
    ''' BegPeriod and EndPeriod.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrExit

        MyBase.OnLoadPeriod(Nothing)

        Dim mtAStartYear As Integer
        Dim mtAStartPeriod As Integer
        Dim mtAEndPeriod As Integer

        Dim ls As New ArrayList '带出的期间

        mtAStartYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        ' The loop runs iEndPeriod - iBegPeriod + 1 = 12 times; Format pads each value to two
        ' digits, so 3 becomes '03'.
        For i As Integer = 0 To iEndPeriod - iBegPeriod
            ls.Add(Format(iBegPeriod + i, "00"))
        Next

        MyBase.OnLoadPeriod(ls)


        Exit Function
ErrExit:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Writes the period file as twelve monthly periods of CurYear. It returns False when the
    ''' export fails or the user stopped the progress; otherwise it advances one step and returns
    ''' True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""


        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function   '中止
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function


    '导出项目类别表
    Private Function OnTranProjectType() As Boolean
        ' Same pattern as OnTranPeriod, passing an empty query to xExport_ToFile for the
        ' project-type file.
        Dim sSQL As String = ""


        OnTranProjectType = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function   '中止
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function


    '导出项目表
    Private Function OnTranProject() As Boolean
        ' Same pattern again, with an empty query, for the project file.
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function   '中止
        pAvi.xAddStep()

        OnTranProject = True
    End Function


    '导出科目
    Private Function OnTranAccount() As Boolean
        ' Exports the active accounts (status '1') of CurYear. The columns are display code, name,
        ' type, balance sign (direction 0 gives 1, anything else -1), a constant 0, the parent's
        ' display code, level and the last-level flag.
        Dim sSQL As String = ""

        OnTranAccount = False

        sSQL = " select distinct t.ACCOUNTCODESHOW,t.ACCOUNTNAME,t.ACCOUNTTYPE "
        sSQL = sSQL & ",Case when t.DIRECTION=0 then 1 else -1 end,0,m.ACCOUNTCODESHOW,t.accountlevel,t.lastaccount"
        sSQL = sSQL & " from " & fn_TBName("pub_t_account_year t")
        ' The self join on parentaccountcode and year finds each parent; top-level accounts get
        ' NULL there because the join is outer.
        sSQL = sSQL & " Left outer join " & fn_TBName("pub_t_account_year m") & " on t.parentaccountcode=m.accountcode and t.accountyear=m.accountyear "
        sSQL = sSQL & " where t.status='1' and  t.accountyear= " & CurYear
        sSQL = sSQL & " order by 1"
        ' This step runs when the iExportAccount type is selected, while the file type it writes
        ' is iExportAccount2.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function   '中止
        pAvi.xAddStep()

        OnTranAccount = True
    End Function


    '导出科目余额表
    Private Function OnTranGLBal() As Boolean
        ' Exports the balance file. When OnIsZZGLBal holds, one query per period from BegPeriod to
        ' EndPeriod gives each account its balance carried to the start of that period, plus that
        ' period's debit, credit and quantity totals. Otherwise only the signed opening balances
        ' of CurYear are written.
        Dim sSQL As String = ""
        Dim sPeriod As Integer


        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For sPeriod = BegPeriod To EndPeriod
                ' The balance is the opening balance plus debits minus credits of all entries
                ' before the period, times the sign of both the balance row's and the account's
                ' direction. Example: opening 100 with earlier debits 30 and credits 10 gives 120;
                ' with b.direction 1 and t.direction 0 it becomes -120, and with both at 1 it
                ' stays 120.
                sSQL = "Select t.accountcodeshow"
                sSQL = sSQL & " ," & sPeriod
                sSQL = sSQL & " ,(b.beginingbalance+nvl(sum(p.DebitAmount),0)-nvl(sum(p.CreditAmount),0)) "
                sSQL = sSQL & "   * case when b.direction=0 then 1 else -1 end"
                sSQL = sSQL & "   * case when t.direction=0 then 1 else -1 end"
                sSQL = sSQL & " ,(b.BeginingQuantum+nvl(sum(p.ReceiveQuantum),0)-nvl(sum(p.DeliverQuantum),0)) "
                sSQL = sSQL & "   * case when b.direction=0 then 1 else -1 end  "
                sSQL = sSQL & "   * case when t.direction=0 then 1 else -1 end"
                sSQL = sSQL & " ,sum(p.jfje)"
                sSQL = sSQL & " ,sum(p.dfje)"
                sSQL = sSQL & " ,sum(p.jfsl)"
                sSQL = sSQL & " ,sum(p.dfsl)"
                sSQL = sSQL & " from " & fn_TBName("acc_t_accountbalance", "b")
                sSQL = sSQL & " left join " & fn_TBName("pub_t_account_year", "t")
                sSQL = sSQL & " on b.accountcode=t.accountcode and b.accountyear=t.accountyear "
                sSQL = sSQL & " left join " & fn_TBName("pub_t_account_year", "k")
                ' k pairs t with itself and with every account whose display code starts with t's
                ' code, so a parent's totals include its sub-accounts' entries.
                sSQL = sSQL & " on k.accountcodeshow like t.accountcodeshow || '%' and k.accountyear =t.accountyear"

                ' Union of voucher and business entries. Rows before the period fill the debit,
                ' credit and quantity columns used for the carried balance, and rows of the period
                ' itself fill jfje, dfje, jfsl and dfsl, with zeros elsewhere so the two kinds of
                ' sums stay apart.
                sSQL = sSQL & " left join ("
                sSQL = sSQL & " select accountyear,accountmonth,accountcode,debitamount,creditamount,RECEIVEQUANTUM,DELIVERQUANTUM " 'ACC_T_ENTRY期初
                sSQL = sSQL & " ,0 as jfje,0 as dfje,0 as jfsl,0 as dfsl from " & fn_TBName("ACC_T_ENTRY")
                sSQL = sSQL & " where accountmonth < " & sPeriod
                sSQL = sSQL & " union all "
                sSQL = sSQL & " select accountyear,accountmonth,accountcode,debitamount,creditamount,RECEIVEQUANTUM,DELIVERQUANTUM " 'busi_T_Entry期初
                sSQL = sSQL & " ,0 as jfje,0 as dfje,0 as jfsl,0 as dfsl from " & fn_TBName("busi_T_Entry")
                sSQL = sSQL & " where accountmonth < " & sPeriod

                sSQL = sSQL & " union all "
                sSQL = sSQL & " select accountyear,accountmonth,accountcode,0,0,0,0"
                sSQL = sSQL & " ,debitamount,creditamount,RECEIVEQUANTUM,DELIVERQUANTUM from " & fn_TBName("ACC_T_ENTRY") '科目余额表期初后期间发生额累加
                sSQL = sSQL & " where accountmonth = " & sPeriod

                sSQL = sSQL & " union all "
                sSQL = sSQL & " select accountyear,accountmonth,accountcode,0,0,0,0"
                sSQL = sSQL & " ,debitamount,creditamount,RECEIVEQUANTUM,DELIVERQUANTUM from " & fn_TBName("busi_T_Entry") '科目余额表期初后期间发生额累加
                sSQL = sSQL & " where accountmonth = " & sPeriod

                ' Entries match by account and year; the year is tied to CurYear through t.
                sSQL = sSQL & " ) p on k.ACCOUNTCODE = p.ACCOUNTCODE and k.accountyear = p.accountyear "
                sSQL = sSQL & " Where t.ACCOUNTYEAR = " & CurYear
                sSQL = sSQL & " group by t.accountcodeshow"
                sSQL = sSQL & " ,b.accountcode"
                sSQL = sSQL & " ,b.beginingbalance"
                sSQL = sSQL & " ,b.BeginingQuantum"
                sSQL = sSQL & " ,b.direction"
                sSQL = sSQL & " ,t.direction"
                sSQL = sSQL & " order by 1"
                ' One export call per period; only the first period passes False in the sixth
                ' argument, and every later period passes True.
                If sPeriod = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, True, 1, "") Then
                        Exit Function
                    End If
                End If
            Next
            ' The whole period loop counts as a single progress step.
            pAvi.xAddStep()
        Else
            ' Without the period mode, each row carries the signed opening balance and a 0.
            sSQL = " select t.accountcodeshow,b.beginingbalance * case when b.direction=0 then 1 else -1 end  * case when t.direction=0 then 1 else -1 end,0"
            sSQL = sSQL & " from " & fn_TBName("acc_t_accountbalance b")
            sSQL = sSQL & " left join " & fn_TBName("pub_t_account_year t")
            sSQL = sSQL & " on b.accountcode=t.accountcode"
            sSQL = sSQL & " and b.accountyear=t.accountyear"
            sSQL = sSQL & " Where t.ACCOUNTYEAR = " & CurYear
            sSQL = sSQL & " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function   '中止
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    '导出凭证信息
    Private Function OnTranGLVoucher() As Boolean
        ' Exports the voucher lines of CurYear between BegPeriod and EndPeriod as one union of two
        ' sources. Both give 13 columns in the same order: an empty first column, date, month,
        ' voucher type name, number, 0, account display code, summary, debit, credit, debit and
        ' credit quantity, and maker name.
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        ' Voucher entries joined with their header, type and maker; the quantities are written as
        ' 0 in this part.
        sSQL = "SELECT NULL AS Expr1, ACC_T_DOCUMENT.CREATEDATE"
        sSQL = sSQL & ",ACC_T_DOCUMENT.ACCOUNTMONTH, PUB_T_DOCUMENTTYPE.NAME,"
        sSQL = sSQL & " ACC_T_DOCUMENT.DOCUMENTNO, 0 AS Expr2, pub_t_account_year.accountcodeshow,"
        sSQL = sSQL & " ACC_T_ENTRY.ABSTRACT, ACC_T_ENTRY.DEBITAMOUNT,"
        sSQL = sSQL & " ACC_T_ENTRY.CREDITAMOUNT, 0 AS Expr3, 0 AS Expr4,"
        sSQL = sSQL & " PUB_T_EMPLOYEE.NAME AS Expr5"
        sSQL = sSQL & " From " & fn_TBName("ACC_T_ENTRY")
        sSQL = sSQL & " left outer JOIN " & fn_TBName("pub_t_account_year")
        sSQL = sSQL & " ON pub_t_account_year.ACCOUNTCODE = ACC_T_ENTRY.ACCOUNTCODE AND"
        sSQL = sSQL & " pub_t_account_year.ACCOUNTYEAR = ACC_T_ENTRY.ACCOUNTYEAR "
        sSQL = sSQL & " left outer JOIN " & fn_TBName("ACC_T_DOCUMENT")
        sSQL = sSQL & " ON ACC_T_DOCUMENT.DOCUMENTNO = ACC_T_ENTRY.DOCUMENTNO AND"
        sSQL = sSQL & " ACC_T_DOCUMENT.ACCOUNTYEAR = ACC_T_ENTRY.ACCOUNTYEAR AND"
        sSQL = sSQL & " ACC_T_DOCUMENT.ACCOUNTMONTH = ACC_T_ENTRY.ACCOUNTMONTH"
        sSQL = sSQL & " left JOIN " & fn_TBName("PUB_T_DOCUMENTTYPE")
        sSQL = sSQL & " ON ACC_T_DOCUMENT.DOCUMENTTYPENO = PUB_T_DOCUMENTTYPE.DOCUMENTTYPENO"
        sSQL = sSQL & " left JOIN " & fn_TBName("PUB_T_EMPLOYEE")
        sSQL = sSQL & " ON ACC_T_DOCUMENT.MAKERNO = PUB_T_EMPLOYEE.EMPLOYEENO"
        ' Month bounds are two-digit strings here, for example '01' and '12'.
        sSQL = sSQL & " Where ACC_T_DOCUMENT.ACCOUNTYEAR = " & CurYear & " and ACC_T_DOCUMENT.ACCOUNTMONTH between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL = sSQL & " union all "
        ' Business entries: only documents with status '0' or '1', and only accounts whose status
        ' is '1'.
        sSQL = sSQL & " SELECT NULL"
        sSQL = sSQL & " ,e.CreateDate"
        sSQL = sSQL & " ,e.accountmonth"
        sSQL = sSQL & " ,p.name"
        sSQL = sSQL & " ,e.SerialNO"
        sSQL = sSQL & " ,0,g.AccountCodeShow"
        sSQL = sSQL & " ,f.abstract"
        ' For accounts whose columnattribute is '1', an amount on the side opposite the account's
        ' direction is moved across with its sign flipped. Example: a direction '0' account with
        ' debit 0 and credit 50 gives debit -50 and credit 0. A direction '1' account with debit
        ' 40 and credit 0 gives debit 0 and credit -40.
        sSQL = sSQL & " ,(case g.columnattribute when '1' then ( " '支持横式表，加入贷反向的处理
        sSQL = sSQL & "  case "
        sSQL = sSQL & "  when g.Direction='0' and coalesce(f.DebitAmount,0)=0  then -coalesce(f.CreditAmount,0) "
        sSQL = sSQL & "  when g.Direction='1' and coalesce(f.DebitAmount,0)<>0 then 0 "
        sSQL = sSQL & "  else coalesce(f.DebitAmount,0) "
        sSQL = sSQL & "  end )"
        sSQL = sSQL & " else coalesce(f.DebitAmount,0) "
        sSQL = sSQL & " end) as 借方金额 "
        sSQL = sSQL & " ,(case g.columnattribute "
        sSQL = sSQL & " when '1' then ( "
        sSQL = sSQL & " case "
        sSQL = sSQL & " when g.Direction='1' and coalesce(f.CreditAmount,0) = 0  then -coalesce(f.DebitAmount,0) "
        sSQL = sSQL & " when g.Direction='0' and coalesce(f.CreditAmount,0) <> 0 then 0 "
        sSQL = sSQL & " else coalesce(f.CreditAmount,0) "
        sSQL = sSQL & " end) "
        sSQL = sSQL & " else coalesce(f.CreditAmount,0) "
        sSQL = sSQL & " end) as 贷方金额 "
        sSQL = sSQL & " ,coalesce(f.ReceiveQuantum,0) as 借方数量 "
        sSQL = sSQL & " ,coalesce(f.DeliverQuantum,0) as 贷方数量 "
        sSQL = sSQL & " ,ee.name "
        sSQL = sSQL & "  FROM " & fn_TBName("busi_T_Entry", "f")
        sSQL = sSQL & "  left join " & fn_TBName("busi_t_Document", "e")
        sSQL = sSQL & "  on f.serialno = e.serialno"
        sSQL = sSQL & "  AND f.AccountYear = e.AccountYear"
        sSQL = sSQL & "  AND f.AccountMonth = e.AccountMonth"
        sSQL = sSQL & "  left join " & fn_TBName("pub_t_Account_year", "h")
        sSQL = sSQL & "  on f.OppositeAccountCode = h.AccountCode"
        sSQL = sSQL & "  and (f.accountyear = h.accountyear)"
        sSQL = sSQL & "  left join " & fn_TBName("PUB_T_DOCUMENTTYPE", "p")
        sSQL = sSQL & "  on e.documenttypeno=p.documenttypeno"
        sSQL = sSQL & "  left join " & fn_TBName("PUB_T_EMPLOYEE", "ee")
        sSQL = sSQL & "  on e.makerno=ee.employeeno"
        sSQL = sSQL & "  ," & fn_TBName("pub_T_Account_year", "g")
        sSQL = sSQL & "  where (e.status ='0' OR e.status = '1')"
        sSQL = sSQL & "  and f.AccountCode = g.AccountCode"
        sSQL = sSQL & "  and (f.accountyear = g.accountyear)"
        sSQL = sSQL & "  and g.Status='1'"  '用于排除已停用的科目，但是其他表的科目不排除
        sSQL = sSQL & "  and e.accountyear = " & CurYear
        sSQL = sSQL & "  and e.accountmonth between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00")
        ' Sorted by month, voucher type name and number.
        sSQL = sSQL & "  order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function   '中止
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    '导出主函数
    Public Overrides Function OnMyTranProc() As Boolean
        ' Refreshes the year, period range, target path and requested kinds from the shared
        ' globals. It writes the main definition file for EndPeriod - BegPeriod + 1 periods (12
        ' for periods 1 to 12), then runs each selected financial step in order. It returns True
        ' only when every selected step finishes and OnExportOK has been called.
        On Error GoTo ErrExit
        OnMyTranProc = False

        '设置当前导出变量 当前帐套号
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0

        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        ' A failing export step stops the later ones, and False is returned. Any runtime error
        ' jumps to the log entry and returns False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached after the definition file even when iExportInfo_Fin is not requested.
        mExportClass.OnExportOK()

        Return True
ErrExit:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Looks up the numeric value of the file type in the shared list of selected file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Runs a single-value query on a new client using the given connection. GetValue is called
    ''' twice, once for the DBNull test and once for the value. A NULL, an empty value or an error
    ''' gives an empty string.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        '20111115 取当前服务器上的数据库
        On Error GoTo ErrExit
        Dim tempP8Client As New P8Client(m_DataBaseType)
        Dim i As String
        GetSQLValues = ""
        tempP8Client.ConnectionString = sConn

        tempP8Client.CommandText = sSQL
        i = IIf(tempP8Client.GetValue() Is DBNull.Value, "", tempP8Client.GetValue())
        If i <> "" Then Return i
        Exit Function
ErrExit:
        Exit Function
    End Function

    ''' <summary>
    ''' Runs the query on a new client and returns its table, or a new empty table when no rows come
    ''' back or an error occurs.
    ''' </summary>
    Private Function GetSQLDataTable(ByVal sConn As String, ByVal sSQL As String) As DataTable
        '20111115 取当前服务器上的数据库
        On Error GoTo ErrExit
        Dim tempP8Client As New P8Client(m_DataBaseType)
        Dim i As New DataTable
        Dim j As New DataTable
        tempP8Client.ConnectionString = sConn

        tempP8Client.CommandText = sSQL
        i = tempP8Client.GetDataTable()
        If i.Rows.Count = 0 Or IsNothing(i) Then
            Return j
        Else
            Return i
        End If
ErrExit:
        Return j
    End Function


#Region "把数据采集作为导出的前期工作，在导出中创建数据库，不再需要直接在数据表中建立"

#Region "取连接信息"
    ''' <summary>
    ''' On Oracle, qualifies a table name with the current schema, then appends an optional alias.
    ''' Example: sDBName 'S' with ('ACC_T_ENTRY', 'f') gives 'S.ACC_T_ENTRY f'. Callers that pass
    ''' 'pub_t_account_year t' as one string get the same shape without using the alias argument.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = sDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If

    End Function


#End Region
    ''' <summary>
    ''' Reads the top unit's short name from the given schema's PUB_T_INTERNALUNIT, or its full name
    ''' when the short name is empty. An empty schema name or an error gives an empty string.
    ''' </summary>
    Private Function xGetCompanyName(ByVal sConn As String, ByVal sUserName As String) As String
        On Error GoTo ErrExit
        Dim sSQL As String
        Dim sValue As String = ""
        If sUserName = "" Then Return sValue
        '20111115 取当前连接中的数据
        sSQL = "select case when SHORTENEDFORM is null or SHORTENEDFORM='' then Name else SHORTENEDFORM end"
        sSQL = sSQL & " from " & sUserName & ".PUB_T_INTERNALUNIT"
        sSQL = sSQL & " where PARENTUNITNO =1"
        xGetCompanyName = GetSQLValues(m_sConn, sSQL)
        Exit Function
ErrExit:
        Return sValue
    End Function


    ''' <summary>
    ''' Runs 'select field from table' on a new client with the current connection and returns True
    ''' only when Exec returns an empty string. Empty arguments or an error give False.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo ErrExit
        Dim sSQL As String
        fn_Check = False
        '20111029 取当前连接中的数据
        Dim tempP8Client As New P8Client(m_DataBaseType)
        If sField = "" Or sTables = "" Then Return fn_Check
        sSQL = "select " & sField & " from " & fn_TBName(sTables)
        tempP8Client.ConnectionString = m_sConn
        tempP8Client.CommandText = sSQL

        Return (tempP8Client.Exec = "")
ErrExit:
        Exit Function
    End Function
#End Region

End Class
