' A Windows form that lists accounting company databases on a SQL Server, loads the years and
' months that hold journal entries, and exports periods, partner projects, accounts, balances and
' vouchers to files through mExportClass. OnLoadTree fills the tree with databases, either from
' SRGC in Sbo-Common or from the tables found by xSQL_FindDB. OnLoadTreeItem then points the
' shared client at one database and loads its years and months. OnTranProc runs OnTranBatch once
' for each checked database, after setting the connection string and sCompanyName. OnMyTranProc
' builds a temporary account table that the account, balance and voucher exports read, runs the
' chosen export steps in a fixed order, and then drops the table.
Imports CommLib.clsComm 
Imports CommLib.DBExpand 
Imports p8Form 
Imports CommLib.ModPub 
Imports CommLib.clsFile 
Imports SysProg 
Imports CommLib.clsExportTran 
Imports CommLib 

Public Class frmSBO 
    Inherits frmP8Form 

    ''' <summary>
    ''' Form settings shared with the base form: the shared MyP8Client connection, the database
    ''' type, the chosen begin year and the progress object used by the export steps.
    ''' </summary>
    Private mFormInfo As clsForm
    ''' <summary>
    ''' Row from a tree node's Tag, taken from the table built by OnLoadAcct or OnLoadAcctMore;
    ''' column 0 is the database name used in every connection string, and column 1 is the company
    ''' name.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Passed to the base OnTranTableProc as the only entry of its database list.
    ''' </summary>
    Private m_sFile As String 
    ''' <summary>
    ''' Progress object created in OnTranProc; each export step adds one step to it and stops once
    ''' xStoped is set.
    ''' </summary>
    Private pAvi As clsProgress 
    ''' <summary>
    ''' Year and period range; New and OnMyTranProc both refresh these from iCurYear, iBegPeriod and
    ''' iEndPeriod.
    ''' </summary>
    Private CurYear As Integer 
    Private BegPeriod As Integer 
    Private EndPeriod As Integer 
    Private iExportInfo As ArrayList 
    Private m_DataBaseType As eDataBaseType 
    Private m_sConn As String 
    ''' <summary>
    ''' Count of partner columns in the account, balance and voucher exports; it is reset to 1
    ''' before loading and before exporting accounts.
    ''' </summary>
    Private iMaxProjectCount As Integer 
    ''' <summary>
    ''' Joins a parent's full code to a child's code in fFullCode, so parent 1000 and child 1010
    ''' give 1000-1010.
    ''' </summary>
    Private Const m_SplitKey As String = "-"      '全码分隔符
    ''' <summary>
    ''' Lowest OACT level copied. Rows at this level get an empty parent, and OnTranAccount exports
    ''' their level as fLevel + 1 - 2 = 1.
    ''' </summary>
    Private Const m_BegLevel As Integer = 2
    ''' <summary>
    ''' Name of the temporary account table created by OnTranAcct on each export run and dropped at
    ''' the end of OnMyTranProc.
    ''' </summary>
    Private sTempAcct As String    'TMP表

    ''' <summary>
    ''' Month numbers that have entries in the current year, as last loaded by OnLoadPeriod.
    ''' </summary>
    Private vPeriodTab As DataTable 
    ''' <summary>
    ''' Start and end of the export range as Date values converted to text in the current culture's
    ''' format; the SQL passes them to convert(datetime, ...).
    ''' </summary>
    Private sBegDate As String 
    Private sEndDate As String 

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm) 
        ' The base is called once with Nothing, and again after the collection type, export info
        ' and database type have been filled in, so the second call gets the configured settings.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.DataBase 
        mFormInfo.IntArrExportInfo = {CInt(eExportInfo.iExportInfo_Fin)}
        mFormInfo.IntArrDataBaseType = {CInt(eDataBaseType.eDB_SQLServer)}
        MyBase.OnP8Start(mFormInfo)
    End Sub 

    Public Sub New() 
        MyBase.New

        mFormInfo = New clsForm
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        
        '此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化。

    End Sub 

    Public Overrides Function OnP8Search() As System.Collections.ArrayList 
        On Error GoTo Err_Handle

        Exit Function
Err_Handle: 

    End Function '专为选单使用 

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean 

    End Function '专为选单使用 

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object) 

        ' The dbname argument is ignored; the base always receives a one-item list holding
        ' m_sFile.
        Dim DBs As New ArrayList

        DBs.Add(m_sFile)
        MyBase.OnTranTableProc(DBs, (v))
    End Sub 

    Public Overrides Function OnTranProc() As Boolean 

        ' Checks the input, prepares the progress bar, then exports each checked database in tree
        ' order and finishes with OnTranBatchOK.
        Dim pStep As clsProStep
        '检查输入文件的有效性
        If (Not MyBase.OnCheckInput) Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        '参照基类函数
        mFormInfo.TranPgr = pAvi
        pStep = New clsProStep(Me)

        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Dim iCount As Integer 

        ' Each checked node gets its own connection string, built from column 0 of its Tag row,
        ' before OnTranBatch runs for it.
        For iCount = 0 To TVItems.Nodes.Count - 1 
            If TVItems.Nodes(iCount).Checked = True Then 
                vAcct = IIf(IsNothing(TVItems.Nodes(iCount).Tag), "", TVItems.Nodes(iCount).Tag)

                ' With bolConWithServer the server comes from the combo box; otherwise it comes
                ' from the IP, instance and port boxes. The user ID and password are used either
                ' way.
                If bolConWithServer Then 
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else 
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If 
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Here the company name is the node's trimmed text, while OnLoadTreeItem takes it
                ' from column 1 of the row.
                sCompanyName = Trim(TVItems.Nodes(iCount).Text)
                OnTranBatch()
            End If 
        Next iCount
        OnTranBatchOK()

    End Function '覆盖此函数 

    Public Overrides Sub OnLoadTree(ByVal sFile As Object) 
        On Error GoTo Err_Handle

        MyBase.OnLoadTree(Nothing)

        ' Stored before the account list is loaded, because OnLoadAcctMore and GetCompanyName
        ' build their clients with this type.
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim vTab As DataTable = Nothing

        ' Style eAcct reads the company list from SRGC; any other style builds the list from the
        ' tables returned by xSQL_FindDB.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTab = OnLoadAcct()
        Else
            vTab = OnLoadAcctMore()
        End If
        MyBase.OnLoadTree(vTab)
        OnSelectFristAcct(TVItems)
        Exit Sub 
Err_Handle: 
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub 

    '利用TreeView的特点，可以实现延迟加载，减少系统加载时间 
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode) 
        ' Loads on demand when a node expands: clears its children, connects the shared client to
        ' the node's database, then loads years and months.
        On Error GoTo Err_Handle

        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        sCompanyName = CStr(vAcct(1))

        iMaxProjectCount = 1
        If bolConWithServer Then 
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else 
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If 
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Years are loaded before periods, because OnLoadPeriod reads mFormInfo.iBegYear and
        ' reuses the connection that OnLoadYear sets.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub 
Err_Handle: 
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub 

    Function OnLoadAcct() As DataTable 
        ' Reads dbName, cmpName and dbUser from SRGC in the Sbo-Common database, ordered by
        ' database name. The column order matters, because vAcct is read by position.
        On Error GoTo Err_Handle

        Dim vTab As DataTable = Nothing

        If bolConWithServer Then 
            ' This also switches the shared client to Sbo-Common, so later queries go there until
            ' a node sets a new connection.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "Sbo-Common", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else 
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "Sbo-Common", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If 

        Dim sSQL As String

        sSQL = "SELECT dbName"
        sSQL &= ",cmpName"
        sSQL &= ",dbUser"
        sSQL &= " FROM SRGC "
        sSQL &= " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTab = mFormInfo.MyP8Client.GetDataTable

        ' An empty or missing result leaves the function without a value, so the caller gets
        ' Nothing; errors show a message and also return Nothing.
        If IsNothing(vTab) OrElse vTab.Rows.Count = 0 Then Exit Function

        Return vTab
Err_Handle: 
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function 

    Function OnLoadAcctMore() As DataTable 
        ' Builds a table with the same three columns as OnLoadAcct from the first DataTable
        ' returned by xSQL_FindDB for CINF, reading the database name from column 0 of each row.
        On Error GoTo Err_handle
        Dim myarray As New ArrayList
        Dim vdtb As New DataTable
        vdtb.Columns.Add("dbName")
        vdtb.Columns.Add("cmpName")
        vdtb.Columns.Add("dbUser")

        myarray = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "CINF", 0)

        '初始化临时表
        If CType(myarray(0), DataTable).Rows.Count = 0 Then
            ' With no rows the user is told, and an empty table with the three columns is
            ' returned. On an error the rows added so far are returned.
            Call MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Return vdtb
        End If
        Dim I As Integer
        Dim d As DataRow
        For I = 0 To CType(myarray(0), DataTable).Rows.Count - 1
            d = vdtb.NewRow
            d("dbName") = CType(myarray(0), DataTable).Rows(I).Item(0)
            ' The company name is read from that database's CINF table through GetCompanyName;
            ' dbUser is always dbo.
            d("cmpName") = GetCompanyName(CType(myarray(0), DataTable).Rows(I).Item(0))
            d("dbUser") = "dbo"
            vdtb.Rows.Add(d)
        Next I
        Return vdtb
Err_Handle: 
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vdtb
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean 
        ' The passed years are ignored. The base is first called with 0, 0, then with the earliest
        ' and latest RefDate years found in OJDT of the selected database.
        MyBase.OnLoadYear(0, 0)

        ' The connection is rebuilt from vAcct, so this depends on OnLoadTreeItem or OnTranProc
        ' having set the row first.
        If bolConWithServer Then 
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else 
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(xFormat(vAcct(0), clsComm.iDataFormat.iString)), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If 


        Dim SQL As String
        Dim vTab As DataTable

        SQL = "select  min(year(RefDate)),max(year(RefDate)) "
        SQL &= " from OJDT "
        SQL &= " Order by 1"

        mFormInfo.MyP8Client.CommandText = SQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        vTab = mFormInfo.MyP8Client.GetDataTable

        ' Without a row the base is not called again, so it keeps the 0, 0 values from the first
        ' call.
        If IsNothing(vTab) OrElse vTab.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        iStartYear = CInt(xFormat(vTab.Rows(0).Item(0), clsComm.iDataFormat.iInteger))
        iEndYear = CInt(xFormat(vTab.Rows(0).Item(1), clsComm.iDataFormat.iInteger))

        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean 
        ' Lists the distinct months with OJDT entries in the begin year, such as 1, 2 and 3 when
        ' only January to March have postings, and passes them to the base.
        MyBase.OnLoadPeriod(Nothing)

        '根据所选年度进行期间
        Dim arrPeriod2 As New ArrayList
        Dim vPeriodTab As Object
        Dim SQL As String
        CurYear = mFormInfo.iBegYear

        SQL = "select distinct month(RefDate) "
        SQL &= " from OJDT "
        SQL &= " where year(RefDate)=" & CurYear
        SQL &= " Order by 1"
        ' No connection string is set here; the query runs on the database that OnLoadYear just
        ' connected to.
        mFormInfo.MyP8Client.CommandText = SQL
        vPeriodTab = mFormInfo.MyP8Client.GetDataTable

        ' The local variable hides the field, so the field is set through Me.
        Me.vPeriodTab = vPeriodTab

        ' With no months the base keeps the empty list from its first call.
        If IsNothing(vPeriodTab) OrElse vPeriodTab.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If


        Dim f As Integer
        For f = 0 To vPeriodTab.Rows.Count - 1
            arrPeriod2.Add(vPeriodTab.Rows(f).Item(0))
        Next
        MyBase.OnLoadPeriod(arrPeriod2)
    End Function

    Private Function OnTranPeriod() As Boolean 

        Dim xSQL As String = ""

        OnTranPeriod = False
        xSQL = ""

        If (Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client)) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function '账套期间  

    Private Function OnTranProjectType() As Boolean 

        Dim xSQL As String = ""

        OnTranProjectType = False
        xSQL = "SELECT distinct 'C'"
        xSQL &= ",'往来单位'"
        xSQL &= " FROM OCRD"
        xSQL &= " ORDER BY 1"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, xSQL, pAvi, False)) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function '项目类型  

    Private Function OnTranProject() As Boolean 

        Dim xSQL As String = ""

        OnTranProject = False
        xSQL = "SELECT 'C'"
        xSQL &= ",CardCode"
        xSQL &= ",CardName"
        xSQL &= ",''"
        xSQL &= ",1"
        xSQL &= ",1"
        xSQL &= " FROM OCRD"
        xSQL &= " order by 1,2"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, xSQL, pAvi, False)) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function '项目档案  

    Private Function OnTranAccount() As Boolean 

        Dim xSQL As String = ""

        OnTranAccount = False

        iMaxProjectCount = 1

        xSQL = "SELECT a.fAcctCode"
        xSQL &= ",a.fAcctName"
        xSQL &= ",a.fCate"
        xSQL &= ",a.fDC"
        xSQL &= ",1"
        xSQL &= ",case when a.fIsCust =1 then 'C' else NULL end"
        xSQL &= ",a.fParent"
        xSQL &= ",a.fLevel + 1 - " & m_BegLevel
        xSQL &= ",a.fIsDetail"
        xSQL &= " FROM " & sTempAcct & " a"
        xSQL &= " order by 1"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, xSQL, pAvi, False, iMaxProjectCount)) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function '科目  

    Private Function OnTranGLBal() As Boolean 

        Dim xSQL As String = ""
        Dim iPeriod As Integer
        Dim LC As Object
        Dim i As Integer

        OnTranGLBal = False

        ' Two sources of balances: when OnIsZZGLBal is true they come from ACCHART and VOUCHER,
        ' and otherwise from JDT1 through the temporary account table.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            'SBO期初会计科目表处理
            xSQL = "SELECT name "
            xSQL &= " from sysobjects "
            xSQL &= " where name = 'ACCHART'"
            xSQL &= " order by 1"
            mFormInfo.MyP8Client.CommandText = xSQL
            LC = mFormInfo.MyP8Client.GetDataTable

            ' One query per month from BegPeriod to EndPeriod. The first month's export call
            ' leaves out the final flag, and later months pass True.
            For iPeriod = BegPeriod To EndPeriod    '月末
                xSQL = " Select km,qj"
                xSQL &= ", sum(fAmt) "
                xSQL &= ", sum(fQty) "
                xSQL &= ", sum(jffs) "
                xSQL &= ", sum(dffs) "
                xSQL &= ", sum(jfsl) "
                xSQL &= ", sum(dfsl) "
                xSQL &= " from ("
                xSQL &= " select a.ACC_ACCODE km"
                xSQL &= "," & iPeriod & " qj"
                ' The balance before the month is ACC_BEGBAL plus voucher amounts dated before its
                ' first day. Each amount is signed +1 when VOU_CRDR is 1 and -1 otherwise, and
                ' multiplied again by the account's own ACC_CRDR sign.
                xSQL &= ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                xSQL &= ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                xSQL &= ",0 jffs"
                xSQL &= ",0 dffs"
                xSQL &= ",0 jfsl"
                xSQL &= ",0 dfsl"
                xSQL &= " FROM ACCHART a"
                xSQL &= " Left Join ACCHART q "
                xSQL &= " on a.ACC_ACCODE=q.ACC_ACCODE"
                ' The q row (ACC_FCID 0, ACC_QUID 1, inherit tag 1) supplies the opening quantity
                ' for the same account code.
                xSQL &= " and q.ACC_FCID=0"
                xSQL &= " and q.ACC_QUID=1"
                xSQL &= " and q.ACC_INHERITTAG = '1'"
                xSQL &= " Left Join ("
                xSQL &= " select VOU_ACCODE"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                xSQL &= " from VOUCHER"
                ' Period N runs from the first to the last day of month N of CurYear.
                xSQL &= " where VOU_VOUCHDATE <  convert(datetime,'" & Format(DateSerial(CurYear, iPeriod, 1), "yyyyMMdd") & "')"
                xSQL &= " and VOU_CANCELED<>'1'"
                xSQL &= " Group by VOU_ACCODE"
                xSQL &= " ) v "
                ' Prefix matching rolls child vouchers into every ancestor code, so account 1001
                ' also collects 100101 and 100102.
                xSQL &= " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                xSQL &= " where a.ACC_INHERITTAG = '0'"
                xSQL &= " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"

                ' The first half gives balances with zero movements and the second half gives
                ' movements with zero balance. The outer GROUP BY km, qj adds them into one row
                ' per account and month.
                xSQL &= " Union all"

                xSQL &= " select a.ACC_ACCODE km"
                xSQL &= "," & iPeriod & " qj"
                xSQL &= ",0 fAmt"
                xSQL &= ",0 fQty"
                xSQL &= ",SUM(fJFAmt) jffs"
                xSQL &= ",SUM(fDFAmt) dffs"
                xSQL &= ",SUM(fJFQty) jfsl"
                xSQL &= ",SUM(fDFQty) dfsl"
                xSQL &= " FROM ACCHART a"
                xSQL &= " Left Join ACCHART q "
                xSQL &= " on a.ACC_ACCODE=q.ACC_ACCODE"
                xSQL &= " and q.ACC_FCID=0"
                xSQL &= " and q.ACC_QUID=1"
                xSQL &= " and q.ACC_INHERITTAG = '1'"
                xSQL &= " Left Join ("
                xSQL &= " select VOU_ACCODE"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_AMT,0) else 0 end)) fJFAmt"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_AMT,0) end)) fDFAmt"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_QUANTITY,0) else 0 end)) fJFQty"
                xSQL &= ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_QUANTITY,0) end)) fDFQty"
                xSQL &= " from VOUCHER"
                ' DateSerial with day 0 of the next month gives the last day of the month, so
                ' month 2 ends on the last day of February and month 12 uses month 13, which
                ' becomes 31 December.
                xSQL &= " where VOU_VOUCHDATE between  convert(datetime,'" & Format(DateSerial(CurYear, iPeriod, 1), "yyyyMMdd") & "') and convert(datetime,'" & Format(DateSerial(CurYear, iPeriod + 1, 0), "yyyyMMdd") & "')"
                xSQL &= " and VOU_CANCELED<>'1'"
                xSQL &= " Group by VOU_ACCODE"
                xSQL &= " ) v "
                xSQL &= " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                xSQL &= " where a.ACC_INHERITTAG = '0'"
                xSQL &= " Group by a.ACC_ACCODE"
                xSQL &= " ) aa"
                xSQL &= " group by km,qj"
                xSQL &= " order by 1,2"
                If IsNothing(LC) OrElse LC.Rows.Count = 0 Then
                    xSQL = ""
                End If
                If iPeriod = BegPeriod Then
                    If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xSQL, pAvi)) Then
                        Exit Function
                    End If
                Else
                    If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xSQL, pAvi, True)) Then
                        Exit Function
                    End If
                End If
            Next

            If pAvi.xStoped Then
                Exit Function
            End If

            pAvi.xAddStep()

        Else


            xSQL = "select p.fAcctCode"
            xSQL &= ",'' fCustCode"
            ' Balances before sBegDate, signed (Debit - Credit) * fDC. This first part adds each
            ' descendant into every ancestor: full code 1000-1010-1011 matches both 1000- and
            ' 1000-1010-.
            xSQL &= ",SUM((isnull(v.Debit,0) - isnull(v.Credit,0)) * a.fDC) fAmt"
            xSQL &= ",0 fQty"
            xSQL &= " FROM JDT1 v, " & sTempAcct & " a, " & sTempAcct & " p"
            xSQL &= " Where a.fAcctCode = v.Account"
            xSQL &= " And v.RefDate < convert(datetime,'" & sBegDate & "')"
            xSQL &= " and a.fFullCode Like p.fFullCode + '-%'"
            xSQL &= " Group By p.fFullCode,p.fAcctCode"
            xSQL &= " Union All"
            ' The second part gives each account's own postings, and the third adds a row per
            ' partner ShortName for partner accounts.
            xSQL &= " SELECT a.fAcctCode"
            xSQL &= ",''"
            xSQL &= ",SUM((isnull(p.Debit,0) - isnull(p.Credit,0)) * a.fDC)"
            xSQL &= " ,0 "
            xSQL &= " FROM JDT1 p"
            xSQL &= " Inner Join " & sTempAcct & " a on a.fAcctCode = p.Account"
            xSQL &= " Where p.RefDate < convert(datetime,'" & sBegDate & "')"
            xSQL &= " GROUP BY a.fFullCode,a.fAcctCode"
            xSQL &= " Union All"
            xSQL &= " Select a.fAcctCode"
            xSQL &= ",p.ShortName "
            xSQL &= ",SUM((isnull(p.Debit,0) - isnull(p.Credit,0)) * a.fDC)"
            xSQL &= " ,0 "
            xSQL &= " FROM JDT1 p"
            xSQL &= " Inner Join " & sTempAcct & " a on a.fAcctCode = p.Account"
            xSQL &= " Where p.RefDate < convert(datetime,'" & sBegDate & "')"
            xSQL &= " And a.fIsCust=1"
            xSQL &= " GROUP BY a.fFullCode,a.fAcctCode,p.ShortName"
            xSQL &= " order by 1"

            ' Adds one ORDER BY position per partner column, so with iMaxProjectCount = 1 the
            ' query ends in order by 1,2.
            For i = 1 To iMaxProjectCount
                xSQL &= "," & i + 1
            Next i

            If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xSQL, pAvi, False, iMaxProjectCount)) Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If

        OnTranGLBal = True
    End Function '科目余额  

    Private Function OnTranGLVoucher() As Boolean 

        Dim xSQL As String = ""

        OnTranGLVoucher = False
        ' One row per JDT1 line with its OJDT header inside sBegDate to sEndDate. TransID serves
        ' as both voucher number and ID, and the month of RefDate is the period.
        xSQL = "SELECT m.TransID"
        xSQL &= ",m.RefDate"
        xSQL &= ",month(m.RefDate)"
        xSQL &= ",m.TransType"
        xSQL &= ",m.TransID"
        xSQL &= ",0"
        xSQL &= ",a.fAcctCode"
        ' The partner code is filled only for accounts flagged as partner accounts; because of the
        ' left join, lines whose account is missing from the temporary table get a null account
        ' code.
        xSQL &= ",(case a.fIsCust when 1 then p.ShortName else '' end)"
        xSQL &= ",p.LineMemo"
        xSQL &= ",p.Debit"
        xSQL &= ",p.Credit"
        xSQL &= ",0"
        xSQL &= ",0"
        xSQL &= ",u.U_NAME"
        xSQL &= " From OJDT m"
        xSQL &= " inner join JDT1 p on p.TransId = m.TransId"
        xSQL &= " Left Join " & sTempAcct & " a on a.fAcctCode = p.Account"
        xSQL &= " Left Join OUSR u on u.INTERNAL_K = m.UserSign"
        xSQL &= " Where m.RefDate Between convert(datetime,'" & sBegDate & "') And convert(datetime,'" & sEndDate & "')"
        ' Sorting by period, date, transaction and line keeps each voucher's lines together and in
        ' order.
        xSQL &= " Order by m.FinncPriod, m.RefDate, m.TransID,p.Line_ID"

        If (Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, xSQL, pAvi, False, iMaxProjectCount)) Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function '凭证  

    Public Overrides Function OnMyTranProc() As Boolean 
        On Error GoTo Err_Handle


        OnMyTranProc = False

        ' The global year, period range, export path and export list are read again, because they
        ' can change after New ran.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' With begin period 3 and end period 5 the range runs from the 1st of March to the day
        ' before the 1st of June, which is 31 May.
        sBegDate = CDate("" & CurYear & "-" & BegPeriod & "-" & "01")

        ' Month 12 is handled apart, because month 13 would not parse; the range then ends on the
        ' day before 1 January of the next year.
        If EndPeriod = 12 Then
            sEndDate = DateAdd(DateInterval.Day, -1, CDate("" & CurYear + 1 & "-01-01"))
        Else
            sEndDate = DateAdd(DateInterval.Day, -1, CDate("" & CurYear & "-" & EndPeriod + 1 & "-01"))
        End If

        pAvi.xSetTipText("正在创建主文件...")
        '创建主文件
        If (Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod)) Then Exit Function
        pAvi.xAddStep()

        '+++ Tran File To Disk +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '导出账套信息
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            'TMP表
            sTempAcct = OnTranAcct()

            ' Each step runs only if its file type is in the selected export list. A step that
            ' returns False skips the later ones; the temporary table is still dropped.
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo L1
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo L1
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo L1
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then GoTo L1
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then GoTo L1
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then GoTo L1

            OnMyTranProc = True
L1:
            ' The table is dropped on a separate client through m_sConn, whether the steps passed
            ' or one returned False.
            If sTempAcct <> "" Then
                fn_Execute("Drop Table " & sTempAcct)
            End If
            ' OnExportOK runs only when every selected step succeeded, or when financial export
            ' was not selected.
            If Not OnMyTranProc Then Exit Function
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True
        Exit Function
' Errors are written to the export log and the function returns False.
Err_Handle: 
        Call xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function 

    Function CheckExportFile(ByVal i As eExportFileType) As Boolean 
        ' True when the file type is in the list of selected export file types.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function 

    Private Function GetCompanyName(ByVal DB As String) As String 
        ' Reads CompnyName from the named database's CINF through a second client on the shared
        ' connection. A ] in the name is doubled so the bracketed name stays one identifier.
        On Error GoTo Err_Handle

        Dim pClient As New CommLib.P8Client(m_DataBaseType)

        Dim sCompanyName As String = ""

        Dim xSql As String = "SELECT CompnyName "
        xSql &= " from [" & Replace(DB, "]", "]]") & "].dbo.CINF"

        pClient.ConnectionString = mFormInfo.MyP8Client.ConnectionString
        pClient.CommandText = xSql

        Dim sTemp As String = CStr(xFormat(pClient.GetValue.ToString, clsComm.iDataFormat.iString))
        ' Returns empty text when no name is found; on an error it returns without a value.
        If sTemp <> "" Then
            Return sTemp
        Else
            Return sCompanyName
        End If
        Exit Function
Err_Handle: 
        Exit Function
    End Function 

    '原始数据导入至TMP表
    Private Function OnTranAcct() As String 

        ' Copies OACT into a new temporary table and builds each account's full code path from its
        ' chain of parents.
        Dim DD, MM As Long

        OnTranAcct = ""

        ' The name carries a timestamp to the second, so runs in different seconds use different
        ' tables. The field is set here as well as returned.
        sTempAcct = "_TMP_" & Format(Now, "yyyyMMddHHmmss") & "_TAX_"

        Dim xsql As String
        xsql = "Create Table " & sTempAcct
        xsql &= "(fAcctCode nvarchar(255)"
        xsql &= ",fFullCode nvarchar(255)"
        xsql &= ",fAcctName nvarchar(255)"
        xsql &= ",fParent   nvarchar(255)"
        xsql &= ",fLevel    int"
        xsql &= ",fDC       int"
        xsql &= ",fCate     tinyint"
        xsql &= ",fIsCust   tinyint"
        xsql &= ",fIsDetail tinyint"
        ' fAcctCode is the primary key, so each account code may appear only once.
        xsql &= ",CONSTRAINT PK_" & sTempAcct & " PRIMARY KEY (fAcctCode)"
        xsql &= ")"

        mFormInfo.MyP8Client.CommandText = xsql
        mFormInfo.MyP8Client.Exec()

        '插入第一层科目
        xsql = "Insert Into " & sTempAcct
        xsql &= " Select a.AcctCode"
        xsql &= ",a.AcctCode"
        xsql &= ",a.AcctName"
        xsql &= ",(case a.Levels when " & m_BegLevel & " then '' else a.FatherNum end)"
        xsql &= ",a.Levels"
        ' GroupMask 1 and 4 count as debit-side accounts (+1) and the rest as credit-side (-1);
        ' non-postable accounts get fIsDetail 0.
        xsql &= ",(case a.GroupMask when 1 then 1 when 4 then 1 else -1 end)"
        xsql &= ",a.GroupMask"
        xsql &= ",1"
        xsql &= ",(case a.Postable when N'N' then 0 else 1 end)"
        xsql &= " From OACT a"
        ' fFullCode starts as the account's own code, and this is the final value for level 2
        ' accounts.
        xsql &= " Where a.Levels >= " & m_BegLevel

        mFormInfo.MyP8Client.CommandText = xsql
        mFormInfo.MyP8Client.Exec()

        '插入下层科目copy
        MM = m_BegLevel
        ' Levels are updated in ascending order, so each child reads its parent's finished path:
        ' 1000, then 1000-1010, then 1000-1010-1011. The loop stops at the first level whose
        ' update touches no rows.
        Do
            MM = MM + 1

            xsql = "Update " & sTempAcct & " Set "
            xsql &= " fFullCode = p.fFullCode + '" & m_SplitKey & "' + " & sTempAcct & ".fAcctCode"
            xsql &= " From " & sTempAcct
            xsql &= " Inner Join " & sTempAcct & " p On " & sTempAcct & ".fParent = p.fAcctCode"
            xsql &= " Where " & sTempAcct & ".fLevel = " & MM

            mFormInfo.MyP8Client.CommandText = xsql
            DD = mFormInfo.MyP8Client.GetRowCount

        Loop While DD <> 0

        OnTranAcct = sTempAcct

    End Function '原始科目表 

    Private Function fn_Execute(ByVal sql As String) As Boolean 
        ' Runs one statement on a new client through m_sConn. It returns True when Exec returns
        ' empty text; errors show a message and return False.
        On Error GoTo Err_Handle

        Dim pclient As New CommLib.P8Client(m_DataBaseType)

        fn_Execute = False
        pclient.ConnectionString = m_sConn
        pclient.CommandText = sql

        fn_Execute = (pclient.Exec = "")

        Exit Function
Err_Handle: 
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function 

End Class
