' Exports accounting data from an Oracle schema into export files. OnLoadTree lists each database
' found with an AVOUCHER table as a node and puts one child row per account set and branch under
' it. Selecting a child fills the shared state vAcct, mCompanyCode, mAmnyCode, sDBName and
' m_sConn, then loads the year and period lists. OnTranProc walks the checked leaves through
' GetNode, and iniTranPar resets that same state for each one before calling MyBase.OnTranBatch.
' OnMyTranProc copies the chosen year and period range, writes the define file and runs the
' selected export steps, whose SQL names tables through fn_TBName, so sDBName must already be set.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports sysprg
Imports CommLib

#Region " T8->oracle 数据移植，适用于 CW,ORACLE TO ORACLE "
Partial Public Class frmJHXOra

    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is the one client every query here uses,
    ''' and its ConnectionString is swapped each time the target database changes.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Starts as an empty string and is the only entry OnTranTableProc forwards to the base.
    ''' </summary>
    Dim m_sFile As String = ""

#Region "实现基类中的OnStart方法"

    ''' <summary>
    ''' The base is called first with Nothing, then again with mFormInfo once it is set for database
    ''' collection, Oracle only, and financial export info.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer(0) {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list; the error path returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo NoProc
        Dim iViewData As New ArrayList()
        Return iViewData
NoProc:
    End Function
    ''' <summary>
    ''' The error label is the very next statement, so the function falls straight through and
    ''' returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_
err_:
    End Function

#End Region

#Region ""
    ''' <summary>
    ''' The dbname list is ignored; the base receives a one-element list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim a As New ArrayList
        a.Add(m_sFile)
        MyBase.OnTranTableProc(a, v)
    End Sub
    ''' <summary>
    ''' If the base input check fails, nothing is created and no export runs.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not MyBase.OnCheckInput Then Exit Function
        '创建进度条
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' The progress bar is stored both in pAvi and in mFormInfo.TranPgr, so the export steps
        ' and the base advance the same bar.
        mFormInfo.TranPgr = pAvi
        '计算进度条步长
        '---------------------
        Dim clsProStep As New p8Form.clsProStep(Me)
        ' The step size must be set before any step calls xAddStep during the tree walk.
        pAvi.xSetProgressStep(clsProStep.OnGetSetp)

        '---------------------
        GetNode(Me.TVItems)
        ' Runs once, after every checked leaf has been handed to OnTranBatch.
        MyBase.OnTranBatchOK()
    End Function
#End Region

#Region "装入单位帐套,和期间数据"

    ''' <summary>
    ''' Builds a two-level tree: database nodes whose Tag is the database name, each with
    ''' account-set children whose Tag is the DataRow from OnLoadAcct.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo NoProc
        Dim AccData As New DataTable
        TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim dbs As ArrayList
        Dim dtDB As New DataTable

        dbs = OnLoadDB()
        ' If OnLoadDB failed and returned an empty list, indexing raises here, and the error
        ' handler shows the message.
        dtDB = dbs(0)

        For i As Integer = 0 To dtDB.Rows.Count - 1
            Dim nodeDB As TreeNode = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            nodeDB.Tag = dtDB.Rows(i)(0)

            sDBName = dtDB.Rows(i)(0)                   '数据库名称赋值,以便后续OnLoadAcct加载Dbname使用

            AccData = OnLoadAcct()
            ' A database with no account rows keeps its node but gets no children.
            If IsNothing(AccData) OrElse AccData.Rows.Count = 0 Then Continue For
            AccData.TableName = "AcctData"
            For j As Integer = 0 To AccData.Rows.Count - 1
                ' Column 1 is the display text, for example MNY 01, BRANCH_NO 3, BRANCH_NAME HQ,
                ' MNYNAME Main gives "01-3——HQ(Main)".
                Dim node As TreeNode = nodeDB.Nodes.Add(AccData.Rows(j)(1))
                node.Tag = AccData.Rows(j)           ''对每个节点中的Tag属性，保存每个单位帐套中包含的表
            Next
            nodeDB.Expand()
        Next
        iCompanyLevel = 1

        OnSelectFristAcct(TVItems)

        Exit Sub
NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Runs when a node is selected: it points the client at that node's database and reloads the
    ''' year and period lists for its account set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo NoProc
        ' Database nodes carry a string Tag, so only account-set leaves get past this check.
        If e.Tag.GetType IsNot GetType(System.Data.DataRow) Then Exit Sub
        vAcct = e.Tag
        ' Columns follow the OnLoadAcct query: 4 is BRANCH_NO, 3 is MNY.
        mCompanyCode = xFormat(vAcct(4))
        mAmnyCode = xFormat(vAcct(3))             '获取帐套代码,以便后续装入期间期间
        '数据库名称
        sDBName = e.Parent.Tag
        ' With bolConWithServer the server name comes from cobServer; otherwise IP, instance and
        ' port are used.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The name is the trimmed text after the first "|", for example "A | B" gives "B";
        ' otherwise the whole text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Periods are then looked up for the year held in mFormInfo.iBegYear once the year range
        ' is loaded.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        Exit Sub
NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Connects to "master" and asks xSQL_FindDB for the databases that contain an avoucher table.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        '装入数据库
        On Error GoTo NoProc
        Dim DB As New ArrayList
        ' Setting the return value first means the error path returns an empty list rather than
        ' Nothing.
        OnLoadDB = DB

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        DB = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "avoucher", 0)
        ' The message is only a warning; the empty result is still returned.
        If DB(0).Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return DB

NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Reads one row per account set and branch from the database in sDBName, which the caller must
    ''' set first.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        '装入单位帐套
        On Error GoTo NoProc

        Dim tmpStr As ArrayList = New ArrayList
        Dim ds As DataTable
        Dim tmpSQL As String
        Dim ds1 As DataTable = New DataTable
        Dim Index1 As ArrayList = New ArrayList

        ' ds keeps the first empty table, so after an error an empty table is returned instead of
        ' Nothing.
        ds = ds1

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Column order matters because callers index by position: 0 is "MNY-BRANCH_NO", 1 the
        ' display text, 2 the name, 3 MNY, 4 BRANCH_NO.
        tmpSQL = "SELECT A.MNY||'-'||B.BRANCH_NO"
        tmpSQL += ",A.MNY||'-'||B.BRANCH_NO||'——'||B.BRANCH_NAME||'('||A.MNYNAME||')'"
        tmpSQL += ",B.BRANCH_NAME||'('||A.MNYNAME||')'"
        tmpSQL += ",A.MNY"
        tmpSQL += ",B.BRANCH_NO"

        ' The FROM clause has no WHERE condition, so each AMNY row is paired with each CB_BRANCH
        ' row, giving one tree node per pair.
        tmpSQL += " from " & fn_TBName("AMNY") & " A , " & fn_TBName("CB_BRANCH") & " B "
        tmpSQL += " ORDER BY 1"

        mFormInfo.MyP8Client.CommandText = tmpSQL
        ds1 = mFormInfo.MyP8Client.GetDataTable()

        ' An empty result only shows a message; the table is still returned.
        If Not IsNothing(ds1) AndAlso ds1.Rows.Count <> 0 Then
        Else
            MsgBox("帐套不存在!", MsgBoxStyle.Critical)
        End If

        Return ds1

NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return ds


    End Function


#End Region

    ''' <summary>
    ''' Recurses depth-first; a checked leaf tagged with a DataRow is exported, and every other node
    ''' is descended into, which does nothing for leaves. The return value is set only at the level
    ''' where a leaf is exported, and the results of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            If node.Checked AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(System.Data.DataRow) Then
                '数据库导出核心部分
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function

#Region "数据转换过程"

    ''' <summary>
    ''' Sets the same shared state as OnLoadTreeItem for the given leaf, without reloading years or
    ''' periods, then starts the base batch with that state.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        '初始化参数
        vAcct = e.Tag
        mCompanyCode = xFormat(vAcct(4))
        mAmnyCode = xFormat(vAcct(3))               '获取帐套名、帐套辅助代码，以便后续装入期间期间
        '数据库名称
        sDBName = e.Parent.Tag
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' The parameters are ignored; the base list is cleared with (0, 0), then filled from the MIN
    ''' and MAX of YR in AYEAR.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear, iEndYear1 As Integer
        On Error GoTo NoProc
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String
        Dim ds As New DataTable()

        sSQL = "SELECT min(YR)"
        sSQL += " ,max(YR)"
        sSQL += " From " & fn_TBName("AYEAR")
        sSQL += " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        ' Uses the connection chosen for the current account set.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ds = mFormInfo.MyP8Client.GetDataTable
        If Not ((ds Is Nothing) OrElse (ds.Rows.Count = 0)) Then
            '首先赋初值
            iBegYear = ds.Rows(0)(0)
            iEndYear1 = ds.Rows(0)(1)
        End If
        ' Missing years fall back to a window around today, for example an empty table gives the
        ' current year minus 20 through the current year plus 5.
        If iBegYear <= 0 Then iBegYear = Year(Today) - 20
        If iEndYear1 <= 0 Then iEndYear1 = Year(Today) + 5
        MyBase.OnLoadYear(iBegYear, iEndYear1)

        Exit Function
NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' The argument is ignored; the base list is cleared first, then filled with the distinct PRD
    ''' values found in AVOUCHER for that year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo NoProc
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        Dim arrData As New ArrayList
        Dim sSQL As String
        Dim ds As Object

        iYear = mFormInfo.iBegYear


        sSQL = "SELECT DISTINCT PRD"
        sSQL += " From " & fn_TBName("AVOUCHER")
        sSQL += " where YR=" & iYear
        sSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        ds = mFormInfo.MyP8Client.GetDataTable
        ' On no rows the base keeps the list from the Nothing call, and the function returns
        ' False.
        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function

        End If
        For i As Integer = 0 To ds.Rows.Count - 1
            '添加日期期间定义
            arrData.Add(ds.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(arrData)
        Exit Function
NoProc:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

#End Region
#Region "数据导出过程"
    '导出日期期间
    Private Function OnTranPeriod() As Boolean
        ' Writes a monthly period definition of 12 periods for CurYear. Like each step below, it
        ' returns False on export failure or when the user stops the bar, and otherwise adds one
        ' progress step.
        Dim sSQL As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '核算项目分类
    Private Function OnTranProjectType() As Boolean
        ' An empty SQL string is passed, so xExport_ToFile gets only the file type and the client.
        Dim sSQL As String = ""
        OnTranProjectType = False
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '核算项目
    Private Function OnTranProject() As Boolean
        ' Same pattern as the project-type step, with the project file type.
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '导出科目
    Private Function OnTranAccount() As Boolean
        ' Columns: account code, name, its first character, direction with 2 mapped to -1 and any
        ' other DIR kept, and a constant 0.
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT KM "
        sSQL += ",KMNAME "
        sSQL += ",SUBSTR(KM,1,1) "
        sSQL += ",CASE WHEN  DIR=2 THEN -1 ELSE  DIR END"
        sSQL += ",0"
        sSQL = sSQL & " FROM " & fn_TBName("AKM")
        sSQL = sSQL & " WHERE YR= " & CurYear
        ' Val keeps the leading number, for example "007" becomes 7.
        sSQL = sSQL & " AND   BRNO= " & Val(mCompanyCode)
        sSQL += " Order By 1"
        ' iMaxProjectCount is 0 here, as OnMyTranProc sets it.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '导出余额
    Private Function OnTranGLBal() As Boolean
        Dim iPeriod As Integer
        Dim sSQL As String = ""
        OnTranGLBal = False
        ' When OnIsZZGLBal is true, each period gets an opening balance plus that period's
        ' movements; otherwise only period-0 opening balances are exported.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iPeriod = BegPeriod To EndPeriod
                ' The inner UNION gives two rows per account, one holding the opening total from
                ' earlier periods and one holding this period's sums; the outer GROUP BY adds them
                ' into one row. Example: a DIR=2 account with earlier JVAL 100 and DVAL 300 opens
                ' at (100-300)*-1 = 200.
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL += " FROM ( "
                sSQL += " SELECT A.KM AS KMDM, "
                sSQL = sSQL & iPeriod & " AS QJ "
                sSQL += " ,(SUM(A.JVAL)-SUM(A.DVAL))*MAX(CASE WHEN B.DIR=2 THEN -1 ELSE B.DIR END) AS QCYE "
                sSQL += " ,(SUM(A.JQTY)-SUM(A.DQTY))*MAX(CASE WHEN B.DIR=2 then -1 ELSE  B.DIR END) AS QCSL "
                sSQL += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSQL = sSQL & " from " & fn_TBName("AINITVAL") & " A," & fn_TBName("AKM") & " B"
                sSQL += " Where A.KM=B.KM AND A.YR=B.YR AND A.BRNO=B.BRNO "
                sSQL = sSQL & " AND A.PRD <" & iPeriod
                sSQL = sSQL & " AND  A.YR=" & CurYear
                ' Quotes are doubled, so a code O'B is sent as 'O''B'.
                sSQL = sSQL & " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
                sSQL = sSQL & " AND A.BRNO=" & Val(mCompanyCode)
                sSQL += " GROUP BY A.KM"
                sSQL += " UNION ALL "
                sSQL += " SELECT A.KM AS KMDM, "
                sSQL = sSQL & iPeriod & " AS QJ "
                sSQL += " ,0 AS QCYE "
                sSQL += " ,0 AS QCSL "
                sSQL += " ,SUM(A.JVAL) AS JFLJJE ,SUM(A.DVAL) AS DFLJJE ,SUM(A.JQTY) AS JFLJSL ,SUM(A.DQTY) AS DFLJSL "
                sSQL = sSQL & " from " & fn_TBName("AINITVAL") & " A," & fn_TBName("AKM") & " B"
                sSQL += " Where A.KM=B.KM AND A.YR=B.YR AND A.BRNO=B.BRNO "
                sSQL = sSQL & " AND A.PRD =" & iPeriod
                sSQL = sSQL & " AND  A.YR=" & CurYear
                sSQL = sSQL & " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
                sSQL = sSQL & " AND A.BRNO=" & Val(mCompanyCode)
                sSQL += " GROUP BY A.KM"
                sSQL += " )V "
                sSQL += " GROUP BY V.KMDM"
                sSQL += " order by 1,2"
                ' The flag is False only for the first period, so each later period is written
                ' with it set to True against the same export file.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (iPeriod > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' Only one progress step is added for the whole period loop.
            pAvi.xAddStep()
        Else
            sSQL = "select A.KM,(SUM(A.JVAL)-SUM(A.DVAL))*MAX(CASE WHEN B.DIR=2 THEN -1 ELSE B.DIR END)"
            sSQL += ", (SUM(A.JQTY)-SUM(A.DQTY))*MAX(CASE WHEN B.DIR=2 then -1 ELSE  B.DIR END) "
            sSQL = sSQL & " from " & fn_TBName("AINITVAL") & " A," & fn_TBName("AKM") & " B"
            sSQL += " Where A.KM=B.KM AND A.YR=B.YR  AND A.BRNO=B.BRNO AND A.PRD=0 "
            sSQL = sSQL & " AND  A.YR=" & CurYear
            sSQL = sSQL & " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
            sSQL = sSQL & " AND A.BRNO=" & Val(mCompanyCode)
            sSQL += " GROUP BY A.KM"
            sSQL += " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    '导出凭证
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String = ""
        ' The first column is an empty string. Amounts and quantities go to the debit columns when
        ' DIR=1 and to the credit columns when DIR=2, with 0 on the other side.
        sSQL = " SELECT '' ,A.VDATE ,A.PRD,C.VGNAME,A.VNO,A.APPENDIX,KM,B.EXPLAIN "
        sSQL += " ,CASE WHEN B.DIR=1 THEN B.VAL ELSE 0 END "
        sSQL += " ,CASE WHEN B.DIR=2 THEN B.VAL ELSE 0 END"
        sSQL += " ,CASE WHEN B.DIR=1 THEN B.QTY ELSE 0 END"
        sSQL += " ,CASE WHEN B.DIR=2 THEN B.QTY ELSE 0 END"
        sSQL += " ,A.CREATOR "
        sSQL = sSQL & " FROM  " & fn_TBName("AVOUCHER") & " A," & fn_TBName("AVCHITEM") & " B," & fn_TBName("AVCHGRP") & " C"
        ' Voucher groups are matched on VGNO and YR only; items are matched on VID, YR and BRNO.
        sSQL += " WHERE A.VID=B.VID AND A.YR=B.YR  AND A.VGNO=C.VGNO AND A.YR=C.YR AND A.BRNO=B.BRNO "
        sSQL = sSQL & " AND A.BRNO=" & Val(mCompanyCode)
        sSQL = sSQL & " AND A.YR=" & CurYear
        sSQL = sSQL & " AND A.PRD BETWEEN " & BegPeriod & " AND " & EndPeriod
        sSQL = sSQL & " AND A.MNY='" & Replace(mAmnyCode, "'", "''") & "'"
        ' Rows are ordered by period, group name, then voucher number.
        sSQL += " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Copies the base form's year, period range, path and export selection into fields, so every
    ''' step reads one consistent set of values.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo NoProc
        '导出数据参数设置
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0
        pAvi.xSetTipText("正在创建主文件...")
        '创建多个主文件
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, ".", 0, 0, "", "")) Then Exit Function
        pAvi.xAddStep()
        ' Steps run in this fixed order. A step that returns False stops the later ones, and
        ' False is returned.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '根据页面条件设置，有选择地导出相关数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function                 '导出日期期间
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function       '核算项目分类
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function               '核算项目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function               '导出科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function                   '导出余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function             '导出凭证
        End If
        '完成导出
        mExportClass.OnExportOK()
        Return True
NoProc:
        ' Any runtime error is logged to the export path, and the function returns False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the user's selected list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Qualifies the table with the current database name, for example sDBName FIN and AKM give
    ''' "FIN.AKM".
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String) As String
        Return sDBName & "." & sTable
    End Function
    ''' <summary>
    ''' Builds its own client each call; it returns False for empty arguments or on an error, and
    ''' True when running the select makes Exec return an empty string.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo NoProc
        Dim fn_return As Boolean = False
        Dim ds As P8Client
        Dim sSQL As String
        ds = New P8Client(m_DataBaseType)
        If sField = "" Or sTables = "" Then Return fn_return
        sSQL = "select " & sField & " from " & fn_TBName(sTables)
        ds.ConnectionString = m_sConn
        ds.CommandText = sSQL
        fn_Check = (ds.Exec = "")
        Exit Function
NoProc:

    End Function
    ''' <summary>
    ''' Returns the formatted scalar result of sSQL on sConn, or "" when there is no result or an
    ''' error occurs.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo NoProc
        Dim mP8Ds As P8Client
        Dim ret As String

        mP8Ds = New P8Client(m_DataBaseType)
        ret = ""
        mP8Ds.ConnectionString = sConn
        mP8Ds.CommandText = sSQL
        Dim sYear As String = xFormat(mP8Ds.GetValue.ToString)
        If sYear <> "" Then Return sYear
        Return ret
NoProc:
        Return ret
    End Function

#Region " 提取数据成员 "

    ''' <summary>
    ''' The account-set row from the selected or exported leaf; columns 3 and 4 give the set and
    ''' branch codes.
    ''' </summary>
    Private vAcct As DataRow            '采集的单位帐套,用于查找相关数据
    Private pAvi As clsProgress           '''进度条
    Private lPeriodCount As Integer      ''''年度期间总数
    Private lDays As Integer             ''''每年天数

    ''' <summary>
    ''' These take the base values when the form is built and are reassigned in OnMyTranProc before
    ''' each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear      ''''当前年度
    Private BegPeriod As Integer = iBegPeriod    ''开始期间
    Private EndPeriod As Integer = iEndPeriod    ''结束期间
    Private m_DataBaseType As eDataBaseType                '数据库类型
    Private iExportInfo As ArrayList = mArrExportInfo           '导出信息  科目、凭证或科目平衡

    '导出项目型号
    Private iMaxProjectCount As Integer
    Private m_sConn As String                '连接字符串
    Private sDBName As String               '帐套数据库名称

    ''' <summary>
    ''' BRANCH_NO of the current row; it is used through Val in the BRNO filters.
    ''' </summary>
    Private mCompanyCode As String
    ''' <summary>
    ''' MNY of the current row; it is quoted into the MNY filters.
    ''' </summary>
    Private mAmnyCode As String

#End Region

#End Region

End Class
#End Region
