' Reads accounting data from SQL Server databases and passes it to the shared export class. The
' form first connects to master and lists each database that holds a user table named cditem. Each
' one becomes a tree node whose Tag is a DataRow. Selecting a node builds that database's
' connection string and loads its years from vonodb and the months 1 to 12. On transfer, each
' checked leaf node gets its own connection and calls OnTranBatch. OnMyTranProc then writes a
' definition file and each selected export type in a fixed order, sharing the connection, year,
' period range and progress object held in fields.
Imports SysProg
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports p8Form


Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class frmYQSQL
    Inherits p8Form.frmP8Form '修改成自己的 From

    ''' <summary>
    ''' Filled in by OnP8Start and passed to the base form; its MyP8Client runs every query in this
    ''' class.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Dim pAvi As CommLib.clsProgress

    Private lPeriodCount As Integer             '月份个数
    Private lDays As Integer                    '天数
    ''' <summary>
    ''' These three start from the shared globals and are copied from them again at the start of
    ''' each OnMyTranProc run, so the export uses the values current at transfer time.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string for the selected database; OnLoadTreeItem and iniTranPar set it and assign
    ''' it to MyP8Client.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    Private BZ As String = ""
    Private wsFile As String = ""
    Private mSystemPath As String
    Private sID As String = ""
    Private BeginUseDate As String = ""

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing) '注意:一定要调用
        mFormInfo.eCollectType = eCollectType.DataBase  '数据采集类型
        ' The second base call receives the settings filled in here: database collection,
        ' financial export only, and SQL Server only.
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}    '导出信息
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}  '数据库类型
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        Dim He As New Hashtable '值集合

        Dim arrResult As New ArrayList '最终的值集合
        Dim sCriteria As String = ""

        Return arrResult
    End Function


    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Exit Function
L0:
        Return False

    End Function

    ''' <summary>
    ''' Returns Nothing if no database qualifies or a query fails, because the return value is set
    ''' to Nothing before any work; OnLoadTree relies on that to stop.
    ''' </summary>
    Public Overloads Function OnLoadAcctMore() As DataTable
        On Error GoTo L0

        Dim vAcct As DataTable = Nothing
        Dim vDB As DataTable = Nothing
        Dim vServer As DataTable = Nothing

        OnLoadAcctMore = vAcct
        Dim strDatabase As String = ""
        ' When bolConWithServer is True the server combo text alone identifies the server;
        ' otherwise IP, instance and port are used. OnLoadTreeItem and iniTranPar use the same
        ' rule.
        If bolConWithServer = True Then
            strDatabase = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strDatabase = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim sSQL As String = ""


        'first
        '获取所有帐务数据库
        sSQL = ""
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        ' System databases and a fixed list of sample and vendor databases are left out by name,
        ' compared in upper case.
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = strDatabase
        mFormInfo.MyP8Client.CommandText = sSQL
        vDB = mFormInfo.MyP8Client.GetDataTable

        '判断
        sSQL = ""
        If IsNothing(vDB) OrElse vDB.Rows.Count = 0 Then
            MsgBox("无友强财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Builds one SELECT per database joined with UNION ALL; each branch returns the database
        ' name only if its sysobjects holds a user table named cditem, so databases without that
        ' table add no row.
        For i = 0 To vDB.Rows.Count - 1
            '产生SQL
            If sSQL <> "" Then sSQL += " Union All "
            ' Single quotes are doubled for the string literal, and on the FROM line ']' is
            ' doubled so a name inside brackets stays one identifier.
            sSQL += " select '" & Replace(xFormat(vDB.Rows(i)(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQL += ",'" & Replace(xFormat(vDB.Rows(i)(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sSQL += ",'" & Replace(xFormat(vDB.Rows(i)(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            sSQL += ",'" & Replace(xFormat(vDB.Rows(i)(0), iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            sSQL += " from [" & Replace(xFormat(vDB.Rows(i)(0), iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQL += " where name ='cditem' and type ='U'"
        Next

        '执行，获取具体帐套信息
        If sSQL <> "" Then
            ' The ORDER BY is added only when at least one SELECT was built; the empty check above
            ' makes sure vDB has rows by this point.
            sSQL += " order by 1"
        End If


        mFormInfo.MyP8Client.ConnectionString = strDatabase
        mFormInfo.MyP8Client.CommandText = sSQL
        vServer = mFormInfo.MyP8Client.GetDataTable

        '生成返回信息。


        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(eDataBaseType)
        vAcct.Columns.Add("DispName")

        '判断
        If IsNothing(vServer) OrElse vServer.Rows.Count = 0 Then
            MsgBox("无友强财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim vrow As DataRow

        ' Only column 0 is read; the other three columns repeat the same name.
        For i = 0 To vServer.Rows.Count - 1
            If xFormat(vServer.Rows(i)(0), iDataFormat.iString, Nothing, 0) <> "" Then

                vrow = vAcct.NewRow
                ' The number comes from the row position, for example the first row gives "001"
                ' and a DispName of "001|<database>"; a skipped empty row leaves a gap in the
                ' numbering.
                vrow("ZtBh") = Format(i + 1, "000")
                vrow("ZtName") = xFormat(vServer.Rows(i)(0), iDataFormat.iString, Nothing, 0)
                vrow("Database") = xFormat(vServer.Rows(i)(0), iDataFormat.iString, Nothing, 0)
                vrow("ServerName") = cobServer.Text
                vrow("DBType") = m_DataBaseType
                vrow("DispName") = Format(i + 1, "000") & "|" & xFormat(vServer.Rows(i)(0), iDataFormat.iString, Nothing, 0)
                vAcct.Rows.Add(vrow)
            End If
        Next

        Return vAcct
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        '获取年份范围
        Dim sSQL As String = ""
        ' Only rows with a month above 0 count. Because the result is sorted, the first and last
        ' rows give the year range, for example rows 3 to 5 load years 3 to 5.
        sSQL = "Select distinct [Year]"
        sSQL += " from vonodb"
        sSQL += " Where [month] > 0 "
        sSQL += " Order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vSQL As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vSQL) OrElse vSQL.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Dim iStartyear1 As Integer = vSQL.Rows(0)(0)
        Dim iEndYear1 As Integer = vSQL.Rows(vSQL.Rows.Count - 1)(0)

        '加载年份
        MyBase.OnLoadYear(iStartyear1, iEndYear1)

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)


        Dim arr As New ArrayList
        ' The months are always 1 to 12, whatever the database holds; CurYear is taken from the
        ' base form's first year.
        CurYear = mFormInfo.iBegYear
        Dim iStartMonth As Long = 1
        Dim iEndMonth As Long = 12
        For i As Integer = iStartMonth To iEndMonth
            arr.Add(i)
        Next

        MyBase.OnLoadPeriod(arr)

    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo L0

        MyBase.OnLoadTree(Nothing)

        '加载帐套信息
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim arr As DataTable = Nothing

        arr = OnLoadAcctMore()
        If IsNothing(arr) Then Exit Sub

        Dim n As TreeNode
        For i As Integer = 0 To arr.Rows.Count - 1
            ' Column 5 is DispName; the whole DataRow is kept in Tag for OnLoadTreeItem and
            ' iniTranPar.
            n = TVItems.Nodes.Add(arr.Rows(i)(5))
            n.Tag = arr.Rows(i)
        Next
        TVItems.ExpandAll()

        Me.OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        ' Only nodes carrying a DataRow are account sets; column 2 is the Database name.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            '取出帐套名称
            mDBName = vAcct(2)
            '加载年份
            Me.txtCustName.Text = e.Text

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years must load after the connection is set, because OnLoadYear queries through
            ' m_sConn.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)



        Else
            '非帐套项,不处理
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Each checked node that has no children and a DataRow Tag starts
    ''' its own transfer through iniTranPar. Other nodes are searched further. The result is True
    ''' only when a match is found at this level; the results of the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim n As TreeNode

        For Each n In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                '子节点,
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next

    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        '取出帐套名称
        mDBName = vAcct(2)
        '转换帐套名称

        If InStr(e.Text, "|") > 0 Then
            ' DispName "001|name" gives the company name "name"; text without '|' is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '开始传帐
        OnTranBatch()

    End Function


    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then
            Exit Function
        End If

        ' The progress object is created before the tree walk, because every export step below
        ' reads pAvi for its tip text, step count and stop flag.
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        Me.mFormInfo.TranPgr = pAvi
        Dim onSteper As New clsProStep(Me)
        pAvi.xSetProgressStep(onSteper.OnGetSetp, 0)

        GetNode(TVItems)

        ' Runs once, after all checked account sets have been processed.
        Me.OnTranBatchOK() '恢复按钮可用

    End Function

    Public Overrides Function OnMyTranProc() As Boolean


        Dim bolTranOK As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        bolTranOK = False


        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, for example 3 for periods 4 to 6; if the
        ' definition file fails, nothing else is exported and the result is False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' bolTranOK is reassigned by every CheckExportFile call. Each step runs when its own file
        ' type is selected, and a step that returns False ends the export.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '导出会计期间
            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If bolTranOK AndAlso Not OnTranPeriod() Then Exit Function

            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If bolTranOK AndAlso Not OnTranProjectType() Then Exit Function

            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If bolTranOK AndAlso Not OnTranProject() Then Exit Function

            '导出帐户信息
            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If bolTranOK AndAlso Not OnTranAccount() Then Exit Function

            '导出发生金额
            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If bolTranOK AndAlso Not OnTranGLBal() Then Exit Function



            '导出凭证
            bolTranOK = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If bolTranOK AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        '完成转换
        mExportClass.OnExportOK()

        OnMyTranProc = True

        Exit Function

    End Function
    Private Function OnTranPeriod() As Boolean
        Dim strAccPeriod As String = ""
        OnTranPeriod = False

        ' Always writes 12 monthly periods for CurYear, whatever period range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True

        Exit Function

    End Function


    Private Function OnTranProjectType() As Boolean


        Dim strSQL As String = ""
        OnTranProjectType = False

        ' Reset here; no other code in this class assigns it, and the account and voucher exports
        ' pass it on.
        iMaxProjectCount = 0

        ' The empty SQL string is passed as given; this step and the project step supply no query
        ' of their own.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True

    End Function

    Private Function OnTranProject() As Boolean


        Dim strSQL As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True

    End Function


    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False


        strSQL = "SELECT item_cd"
        ' The four name parts are each trimmed, with NULL read as empty, and joined with single
        ' spaces. The outer rtrim removes the spaces left by empty later parts, so "Cash", NULL,
        ' NULL, NULL gives "Cash".
        strSQL += ",rtrim(rtrim(isnull(item_na1,'')) + ' ' + rtrim(isnull(item_na2,''))  + ' ' + rtrim(isnull(item_na3,''))  + ' ' + rtrim(isnull(item_na4,'')))"
        ' The third column is the first character of item_cd, and the fourth and fifth are the
        ' fixed values 1 and 0.
        strSQL += ",left(item_cd,1)"
        strSQL += ",1"
        strSQL += ",0"
        strSQL += " FROM cditem "
        strSQL += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        OnTranGLBal = False


        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                ' Each period reads its own table, "m" plus the four-digit year and two-digit
                ' period (period 3 gives suffix "03"). The opening amount is lsum+csum-dsum, for
                ' example 100+30-10 = 120, along with quantity totals and the debit and credit
                ' sums.
                strSQL = "SELECT item_cd, " & i & " ,sum(lsum+csum-dsum)"
                strSQL += " ,sum(lamount+camount-damount)"
                strSQL += " ,sum(dsum)"
                strSQL += " ,sum(csum)"
                strSQL += " ,sum(damount)"
                strSQL += " ,sum(camount)"
                strSQL += "  FROM m" & Format(CurYear, "0000") & Format(i, "00")
                strSQL += " group by item_cd"
                strSQL += " order by 1"

                ' The flag is False only for the first period and True for every later one, so all
                ' periods go to the same iExportGLBal output.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If

                If pAvi.xStoped Then Exit Function
            Next
            ' Only one progress step is added for the whole period loop, though a stop is checked
            ' after each period.
            pAvi.xAddStep()
        Else
            ' Otherwise only the opening balance and quantity of the first period's table are
            ' exported, with no debit or credit columns.
            strSQL = "SELECT item_cd "
            strSQL += ",sum(lsum+csum-dsum)"
            strSQL += ",sum(lamount+camount-damount)"
            strSQL += " FROM m" & Format(CurYear, "0000") & Format(BegPeriod, "00")
            strSQL += " group by item_cd"
            strSQL += " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        For i As Integer = BegPeriod To EndPeriod
            ' Combines every period's voucher table into one UNION ALL query, so all periods are
            ' exported in a single call.
            If i > BegPeriod Then
                strSQL += vbCrLf & " union all " & vbCrLf
            End If
            strSQL += " SELECT NULL"
            strSQL += ",vo_date"
            strSQL += ",month(vo_date)"
            strSQL += ",NULL"
            strSQL += ",vo_no"
            strSQL += ",billno"
            strSQL += ",item_cd"
            strSQL += ",vo_note"
            ' Rows with vo_c_d 'D' fill the debit amount and quantity columns and rows with 'C'
            ' fill the credit ones; any other value gives 0 in both.
            strSQL += ",case when vo_c_d='D' then vo_sum else 0 end"
            strSQL += ",case when vo_c_d='C' then vo_sum else 0 end"
            strSQL += ",case when vo_c_d='D' then amount else 0 end"
            strSQL += ",case when vo_c_d='C' then amount else 0 end"
            strSQL += ",w_name"
            strSQL += ",item_nm"

            ' The year is not zero-padded here, unlike the balance table name; for a four-digit
            ' year both name patterns match.
            strSQL += " FROM v" & CurYear & Format(i, "00")

        Next

        ' Sorted by month, then the NULL column, then voucher number.
        strSQL += vbCrLf & " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True

    End Function


    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the given export file type is among those chosen for the current export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
