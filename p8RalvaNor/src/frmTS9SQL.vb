' Lists SQL Server databases that contain an SDEP table, shows the top-level DEPT rows of each as
' selectable account sets in a tree, and writes the checked sets out through the shared export
' class as period, dimension type, dimension, account, opening balance and voucher files.
' OnLoadTree builds the two-level tree. OnLoadTreeItem reloads the year and period ranges when a
' set node is selected. OnTranProc walks the checked set nodes through GetNode. For each one,
' iniTranPar points the shared client at that set's database and names the company before the base
' batch routine runs. OnMyTranProc writes the master file and then each enabled export file in a
' fixed order, reading shared state such as the connection string, CurYear and the period range.
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports SysProg
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports CommLib.clsReadConfigData
Imports CommLib
Imports P8Form
Imports CommLib.clsExportTran

Public Class frmTS9SQL
    Inherits P8Form.frmP8Form
    ''' <summary>
    ''' Passed to the base form in OnP8Start. Its MyP8Client runs every query in this form, and its
    ''' connection string is overwritten whenever a different database is used.
    ''' </summary>
    Private mFormInfo As New P8Form.clsForm       '表单信息
    ''' <summary>
    ''' The DataRow behind a set node, as returned by OnLoadAcct: column 0 is the DEP code, column 1
    ''' is "DEP|NAME" and column 2 is NAME.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String      '主文件名
    Private pAvi As clsProgress
    ''' <summary>
    ''' These start from the globals when the form is created; OnMyTranProc copies the globals again
    ''' before each run, so the queries use the latest selection.
    ''' </summary>
    Dim CurYear As Integer = iCurYear  '处理中的年
    Dim BegPeriod As Integer = iBegPeriod  '起始期间
    Dim EndPeriod As Integer = iEndPeriod  '截至期间
    Dim iExportInfo As ArrayList = mArrExportInfo  '导出信息数组

    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Connection string for the database in use. OnLoadTree, OnLoadTreeItem and iniTranPar rebuild
    ''' it, and OnLoadAcct and OnLoadYear apply it to the client before querying.
    ''' </summary>
    Dim m_sConn As String
    Dim iMaxProjectCount As Integer   '核算项目叠加数
    ''' <summary>
    ''' Database name taken from the parent node's tag; OnLoadAcct returns Nothing while it is
    ''' empty.
    ''' </summary>
    Dim sDBName As String
    ''' <summary>
    ''' DEP code of the current set; fn_TBName appends it to table names.
    ''' </summary>
    Dim mAcct As String
    Dim colParent As String
    Dim strCATEGORY As String
    Dim dictData

    ''' <summary>
    ''' The base form is called first with Nothing and again with the filled settings, which allow
    ''' only the financial export and only SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As P8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '表单信息设置
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase   '采集类型为帐套
        '导出信息， 1.主文件
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        '支持数据库版本        
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err

        Exit Function
Err:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' The incoming database list is ignored; the base receives a list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim strTable As New ArrayList
        strTable.Add(m_sFile)
        MyBase.OnTranTableProc(strTable, v)
    End Sub

    ''' <summary>
    ''' Input is checked first, then one progress bar is sized from clsProStep. After that each
    ''' checked set is processed in turn, and OnTranBatchOK runs once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim x As New p8Form.clsProStep(Me)
        Call pAvi.xSetProgressStep(x.OnGetSetp(), 0)

        Call GetNode(Me.TVItems)

        Call OnTranBatchOK()
    End Function
    ''' <summary>
    ''' A node counts as a set when it is checked, has no children and carries a DataRow tag; any
    ''' other node is searched recursively. The result is True only when a set is found directly in
    ''' this node's collection, because results from deeper calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim o As TreeNode

        For Each o In e.Nodes()
            If o.Checked = True AndAlso o.Nodes.Count = 0 AndAlso _
                o.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(o)
            Else
                Call GetNode(o)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one checked set and then starts the base batch for it, so the connection, sDBName,
    ''' mAcct and sCompanyName all describe that set while it is exported.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        ' Database nodes are tagged with the database name in OnLoadTree.
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)
        '创建连接字符串，需要循环
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Set nodes show "DEP|NAME", so "A01|Head office" yields "Head office"; text without "|"
        ' is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))      '选择账套时创建的临时变量
        Else
            sCompanyName = Trim(e.Text)      '选择账套时创建的临时变量
        End If

        Call OnTranBatch()
    End Function
    ''' <summary>
    ''' Builds one node per database, tagged with its name, and under it one node per top-level DEPT
    ''' row, tagged with that DataRow.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err

        Dim arrDBName As ArrayList, dtbAcct As DataTable

        Call TVItems.Nodes.Clear()

        arrDBName = OnLoadDB()

        ' OnLoadDB returns an empty list when no database is found or an error occurs.
        If arrDBName.Count = 0 Then Exit Sub

        '查找数据库及帐套
        Dim tblDBName As DataTable = arrDBName(0)
        If tblDBName.Rows.Count = 0 Then Exit Sub

        Dim i As Integer, j As Integer, tNodeDB As TreeNode, tNodeData As TreeNode
        For i = 0 To tblDBName.Rows.Count - 1
            tNodeDB = Me.TVItems.Nodes.Add(tblDBName.Rows(i)(0))    '帐套名称
            tNodeDB.Tag = tblDBName.Rows(i)(0)              '帐套标识

            ' sDBName and m_sConn must be set before OnLoadAcct, which reads both.
            sDBName = tblDBName.Rows(i)(0)
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            dtbAcct = OnLoadAcct()
            ' A database without top-level DEPT rows keeps its node, but the node has no children.
            If IsNothing(dtbAcct) OrElse dtbAcct.Rows.Count = 0 Then Continue For
            ' This table name marks the rows as sets; OnLoadTreeItem checks it before reloading
            ' years.
            dtbAcct.TableName = "AcctData"
            For j = 0 To dtbAcct.Rows.Count - 1
                tNodeData = tNodeDB.Nodes.Add(dtbAcct.Rows(j)(1))   '帐套取全称
                tNodeData.Tag = dtbAcct.Rows(j)             '帐套编号全部
            Next
            tNodeDB.Expand()
        Next i
        iCompanyLevel = 1
        ' OnSelectFristAcct receives the tree only after every database and set node has been
        ' added.
        Call OnSelectFristAcct(Me.TVItems)
        Exit Sub

Err:
    End Sub
    ''' <summary>
    ''' Only set nodes trigger a reload, meaning nodes tagged with a DataRow from the "AcctData"
    ''' table; database nodes carry a string tag and are skipped. The base routine is called both
    ''' before and after the reload.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err

        Call MyBase.OnLoadTreeItem(Nothing)

        '根据帐套读取会计期间表
        If e.Tag.GetType Is GetType(DataRow) Then
            If DirectCast(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

                ' Children are cleared so that repeated selections do not stack nodes under a set.
                e.Nodes.Clear()

                sDBName = e.Parent.Tag
                mAcct = vAcct(0)
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If

                '创建连接字符串，需要循环
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                '==============start==================
                Call OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
                '===============end=====================
            End If
        End If

        Call MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' 读取包含会计科目数据表的数据库
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err

        Dim arrReturn As New ArrayList, strConn As String
        ' Assigned early so that the error path, which falls through to End Function, returns this
        ' empty list.
        OnLoadDB = arrReturn

        '创建连接字符串，需要循环
        If bolConWithServer Then
            strConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            strConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn

        arrReturn = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SDEP", 0)
        If arrReturn.Count = 0 Then MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")

        Return arrReturn
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns the DEPT rows that have no UP value, ordered by code. It returns Nothing when
    ''' sDBName is empty, when no rows are found, or when an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err

        Dim strSQL As String = "", dtbAcct As DataTable = Nothing
        OnLoadAcct = dtbAcct

        If sDBName = "" Then Exit Function

        strSQL = "select DEP"
        strSQL += ",DEP + '|' + NAME"
        strSQL += ",NAME "
        strSQL += " FROM DEPT "
        strSQL += " where UP is null"
        strSQL += " order by 1"
        
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtbAcct = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dtbAcct) OrElse dtbAcct.Rows.Count = 0 Then Exit Function

        OnLoadAcct = dtbAcct

        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The arguments are ignored. The base is cleared with 0, 0 and then given the smallest and
    ''' largest YEARS found in SDEP.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim strSQL As String = "", TableData As DataTable

        strSQL = "Select distinct min(YEARS),max(YEARS)"
        strSQL += " from SDEP"
        strSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = strSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        TableData = mFormInfo.MyP8Client.GetDataTable()

        ' An aggregate without GROUP BY always returns one row, and that row holds nulls when SDEP
        ' is empty, so the IsDBNull test is what catches an empty table.
        If IsNothing(TableData) OrElse TableData.Rows.Count = 0 OrElse _
            IsDBNull(TableData.Rows(0)(0)) Then '没有选择
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iStartYear = xFormat(TableData.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndYear = xFormat(TableData.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)

            Call MyBase.OnLoadYear(iStartYear, iEndYear)
        End If

    End Function
    ''' <summary>
    ''' The argument is ignored. The list is always months 1 to 12, because the loop runs i from 0
    ''' to 11 and adds iBegPeriod + i.
    ''' </summary>
    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Call MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer, arrMonth As New ArrayList
        CurYear = mFormInfo.iBegYear      '上月要导出信息的年
        ' The global period range is reset to a full year each time periods load.
        iBegPeriod = 1      '起始期间
        iEndPeriod = 12      ' 截至期间


        For i = 0 To iEndPeriod - iBegPeriod
            arrMonth.Add(iBegPeriod + i)
        Next i

        Call MyBase.OnLoadPeriod(arrMonth)
    End Function
    ''' <summary>
    ''' 导入期间表文件
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        '2. 导入期间表
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        Call pAvi.xAddStep()

        bError = True

        Return bError
    End Function

    ''' <summary>
    ''' 导入核算项目类型总表
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        ' Two dimension types are exported, CS and P. The account, balance and voucher exports
        ' pass this count, which OnMyTranProc also sets for runs that skip this step.
        iMaxProjectCount = 2
        ' One row per dimension type, giving its code and its name.
        sSql = "SELECT 'CS','单位往来' "
        sSql += "UNION ALL SELECT 'P','个人'"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1L, "") = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        Call pAvi.xAddStep()

        bError = True

        Return bError
    End Function

    ''' <summary>
    ''' 导入基本档案文件
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        sSql = "SELECT 'CS',CUS_NO,SNM,'',1,1 FROM CUST "
        sSql += "UNION ALL SELECT 'P',SAL_NO,NAME,'',1,1 FROM SALM "
        sSql += "ORDER BY 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1L, "") = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        Call pAvi.xAddStep()

        bError = True

        Return bError
    End Function

    ''' <summary>
    ''' 导入会计科目表
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        sSql = "SELECT a.ACC_NO,"
        sSql += "a.NAME,"
        sSql += "a.SW_ARP,"
        sSql += "CASE WHEN a.DC='D' THEN 1 ELSE -1 END,"
        sSql += "(CASE WHEN a.SW_OBJ is not null THEN 1 ELSE 0 END),"
        sSql += "(CASE WHEN a.SW_OBJ=2 THEN 'CS' ELSE '' END),"
        sSql += "(CASE WHEN a.SW_OBJ=3 THEN 'P' ELSE '' END),"
        sSql += "a.ACC_NO_UP,"
        sSql += "a.REL_CLS,"
        ' Leaf flag: an account that some other account names in ACC_NO_UP counts one or more
        ' children, so it gets 0; an account with no children gets 1.
        sSql += "(SELECT case when count(*)=0 then 1 else 0 end FROM ACCN WHERE ACC_NO_UP=a.ACC_NO)"
        sSql += "FROM ACCN a "
        sSql += "ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        Call pAvi.xAddStep()

        bError = True

        Return bError
    End Function
    ''' <summary>
    ''' 导入期初余额文件
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSql = ""
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1L, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            Call pAvi.xAddStep()
        Else
            ' Part one totals AMTN_INT per account from SDEP for CurYear, with both dimension
            ' columns left blank and nulls counted as 0.
            sSql = "SELECT a.ACC_NO,"
            sSql += "'',"
            sSql += "'',"
            sSql += "sum(isnull(a.AMTN_INT,0)),"
            sSql += " 0  " '会计科目
            sSql += " FROM SDEP a "
            sSql += " WHERE a.YEARS=" & CurYear
            sSql += " GROUP BY a.ACC_NO"
            sSql += " UNION ALL "
            ' Parts two and three total SOBJ per object for SW_OBJ 2 and SW_OBJ 3 accounts
            ' respectively, placing OBJ in the first or second dimension column. For example, an
            ' account of 100 split into objects of 60 and 40 gives three rows: 100, 60 and 40.
            sSql += " SELECT a.ACC_NO,"
            sSql += " b.OBJ,"
            sSql += " '',"
            sSql += " sum(b.AMTN_INT),"
            sSql += " 0" '客户科目
            sSql += " FROM ACCN a "
            sSql += " LEFT JOIN SOBJ b ON a.ACC_NO=b.ACC_NO "
            ' Filtering on b.YEARS drops accounts that have no SOBJ rows, since their joined
            ' values are null.
            sSql += " WHERE b.YEARS=" & CurYear & " AND a.SW_OBJ=2 "
            sSql += " GROUP BY a.ACC_NO ,b.OBJ having isnull(sum(b.AMTN_INT),0)<>0"
            sSql += " UNION ALL "
            sSql += " SELECT a.ACC_NO,"
            sSql += "'',"
            sSql += "b.OBJ,"
            sSql += "sum(b.AMTN_INT),"
            sSql += "0 "
            sSql += "FROM ACCN a "
            sSql += "LEFT JOIN SOBJ b ON a.ACC_NO=b.ACC_NO "
            sSql += "WHERE b.YEARS=" & CurYear & " AND a.SW_OBJ=3 "
            sSql += " GROUP BY a.ACC_NO ,b.OBJ having isnull(sum(b.AMTN_INT),0)<>0 "
            sSql += " ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            Call pAvi.xAddStep()
        End If

        bError = True

        Return bError
    End Function
    ''' <summary>
    ''' 导入凭证文件
    ''' </summary>
    ''' <returns>bolean</returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = "", bError As Boolean = False

        bError = False
        sSql = ""

        sSql = "SELECT NULL,"
        sSql += "convert(varchar(10),"
        sSql += "VHED.VOH_DAT,23),"
        sSql += "month(VHED.VOH_DAT),"
        sSql += "VHED.VOH_ID,"
        sSql += "VHED.VOH_NO,"
        sSql += "0,"
        sSql += "VDTL.ACC_NO,"
        sSql += "(CASE WHEN b.SW_OBJ=2 THEN c.CUS_NO ELSE '' END),"
        sSql += "(CASE WHEN b.SW_OBJ=3 THEN d.SAL_NO ELSE '' END),"
        sSql += "VDTL.ACC_REM,"
        sSql += "case when VDTL.DC='D' then VDTL.AMTN else 0 end,"
        sSql += "case when VDTL.DC='C' then VDTL.AMTN else 0 end,"
        sSql += "0,"
        sSql += "0,"
        sSql += "VHED.USR "
        sSql += "FROM VHED "
        sSql += "LEFT JOIN VDTL ON VHED.MAK_NO = VDTL.MAK_NO "
        sSql += "LEFT JOIN ACCN b ON VDTL.ACC_NO=b.ACC_NO "
        sSql += "LEFT JOIN CUST c ON VDTL.OBJ=c.CUS_NO "
        sSql += "LEFT JOIN SALM d ON VDTL.OBJ=d.SAL_NO "

        ' VOH_ID is compared as text. Months are bounded inclusively, so BegPeriod 3 and EndPeriod
        ' 5 take months 3, 4 and 5 of CurYear.
        sSql = sSql & "WHERE (VHED.VOH_ID >='2') AND (VHED.VOH_ID <='8') and YEAR(VHED.VOH_DAT)=" & CurYear & " AND MONTH(VHED.VOH_DAT) BETWEEN " & BegPeriod & " AND " & EndPeriod
        sSql += "ORDER BY 3,4,5,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        Call pAvi.xAddStep()

        bError = True

        Return bError
    End Function

    '到导出程序中，每个月分表导出
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err

        CurYear = iCurYear  '处理中的年
        BegPeriod = iBegPeriod  '起始期间
        EndPeriod = iEndPeriod  '截至期间
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo  '导出信息数组

        Call pAvi.xSetTipText("正在创建主文件...")
        ' The master file gets EndPeriod - BegPeriod + 1 periods, so 1 to 12 gives 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1L, 0L, "", "") = False Then Exit Function
        Call pAvi.xAddStep()

        ' Steps run in this order because later files use values set by earlier ones, such as
        ' iMaxProjectCount. The account, balance and voucher queries carry two dimension columns,
        ' so the count is set here too, for runs that do not export the project types.
        iMaxProjectCount = 2
        ' Each file is written only when it was selected. The first step that fails or is stopped
        ' ends the run before OnExportOK, so a partial run is never marked finished.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If OnTranPeriod() = False Then Exit Function    '1. 导入期间表文件

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If OnTranProjectType() = False Then Exit Function   '2. 导入核算项目类型总表

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If OnTranProject() = False Then Exit Function   '3. 导入基本档案文件

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If OnTranAccount() = False Then Exit Function   '4. 导入会计科目

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If OnTranGLBal() = False Then Exit Function     '5. 导入会计科目余额

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher() = False Then Exit Function '8. 导入凭证文件

            End If
        End If

        Call mExportClass.OnExportOK()
        OnMyTranProc = True

        Exit Function
Err:
        Call clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Val turns the enum into its numeric value, which is then looked up in the list of file types
    ''' chosen for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Trailing spaces are trimmed before mAcct is appended, so "ACCN " with mAcct "01" and alias
    ''' "a" gives "ACCN01 a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
End Class
