' Lets the user pick accounting databases from a tree and export their period, project, account,
' balance and voucher data through the p8Form framework. OnLoadTree lists the databases found over
' a master connection and adds one account row per database, built by OnLoadAcct; selecting that
' row in OnLoadTreeItem rebuilds the connection and fills the years and periods. OnTranProc walks
' the checked leaves with GetNode, and iniTranPar points the shared client at each one before
' starting the framework batch. OnMyTranProc writes the define file and runs each selected export
' in order. sDBName, m_sConn, vAcct and the client's ConnectionString are shared state that these
' methods overwrite, so a connection is rebuilt before querying.
Imports CommLib

Public Class frmSWSQL
    Inherits p8Form.frmP8Form

    Dim mFormInfo As New p8Form.clsForm
    Dim vAcct As DataRow
    Dim m_sFile As String
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These start from the module-wide year and period values when the form is created, and
    ''' OnMyTranProc reads them again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing before mFormInfo is filled, and again at the end
        ' with the finished settings.
        MyBase.OnP8Start(Nothing)
        '识别文件类型
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access, DBExpand.eDataBaseType.eDB_SQLServer}
        ' Access is the default until OnLoadTree copies the type the user chose from mFormInfo.
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access
        '账套
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "SWConfig.ini"
        mFormInfo.AcctFileCaption = "账房先生帐套文件(SWConfig.ini)"
        '数据文件
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "账房先生数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHand
        Return Nothing
ErrHand:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Ignores the list the framework passes in and hands the base a one-entry list holding
    ''' m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim vDBNameArr As New ArrayList
        vDBNameArr.Add(m_sFile)
        MyBase.OnTranTableProc(vDBNameArr, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' When the input check fails, the function returns its default False and nothing is
        ' exported.
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi '将进度条传给框架
        Dim clsStep As New p8Form.clsProStep(Me)
        ' The progress bar is sized from the framework's step count before any export calls
        ' xAddStep.
        pAvi.xSetProgressStep(clsStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    Dim sDBName As String
    Dim m_Owner As String
    Dim mAcct, colParent As String
    Dim strCATEGORY As String
    Dim dictData
    Dim m_sConn As String
    Dim m_DataBaseType As DBExpand.eDataBaseType

    ''' <summary>
    ''' Recurses through the tree. Only checked leaves whose Tag is a DataRow (the account rows from
    ''' OnLoadTree) are exported; every other node is searched for such leaves.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Trn As TreeNode
        For Each Trn In e.Nodes
            If Trn.Checked = True AndAlso Trn.Nodes.Count = 0 AndAlso Trn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Trn)
            Else
                GetNode(Trn)
            End If
        Next
    End Function


    ''' <summary>
    ''' Repeats the connection setup from OnLoadTreeItem for each checked leaf, so each batch
    ''' queries that leaf's own database rather than the last one clicked.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
        ' The parent node's Tag is the database name stored by OnLoadTree.
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' A node text such as "code | name" gives "name" as the company name; text without "|" is
        ' used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '导出表定义
        OnTranBatch()
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' Any error ends the load silently and leaves whatever nodes were already added.
        On Error GoTo ExitHand
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim arrDB As ArrayList = OnLoadDB()
        If arrDB.Count = 0 Then Exit Sub
        Dim vDB As DataTable = arrDB(0)
        If vDB.Rows.Count = 0 Then Exit Sub

        Dim iRow As Integer
        For iRow = 0 To vDB.Rows.Count - 1
            ' Each database name becomes a top node whose Tag is that same name, which iniTranPar
            ' and OnLoadTreeItem later read back as sDBName.
            Dim NodTopItems As TreeNode = TVItems.Nodes.Add(vDB.Rows(iRow)(0))
            NodTopItems.Tag = vDB.Rows(iRow)(0)
            sDBName = vDB.Rows(iRow)(0)
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            Dim vAcct As DataTable = OnLoadAcct()
            ' A database with no account row gets no children and the loop moves on to the next
            ' database.
            If IsNothing(vAcct) = True OrElse vAcct.Rows.Count = 0 Then GoTo ExitHand1
            vAcct.TableName = "AcctData"
            Dim i As Integer
            For i = 0 To vAcct.Rows.Count - 1
                Dim NodAcctItems As TreeNode = NodTopItems.Nodes.Add(vAcct.Rows(i)(1))
                ' The child's Tag is the DataRow itself, so its table name "AcctData" tells
                ' OnLoadTreeItem and GetNode that this is an account node.
                NodAcctItems.Tag = vAcct.Rows(i)
            Next
            NodTopItems.Expand()
ExitHand1:
        Next
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
ExitHand:
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrHand
        MyBase.OnLoadTreeItem(Nothing)
        ' Only account rows react to selection; clicking a database node just runs the base
        ' handler.
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
                e.Nodes.Clear()
                sDBName = e.Parent.Tag
                mAcct = vAcct(0)
                '公司名称
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If
                If bolConWithServer = True Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Years are loaded first because OnLoadPeriod reads the start year that OnLoadYear
                ' passes to the base.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If
        Exit Sub
ErrHand:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrHand
        Dim arrDBName As New ArrayList
        ' The return value is bound to this empty list. If an error happens after arrDBName is
        ' replaced, the caller still gets an empty list and OnLoadTree stops.
        OnLoadDB = arrDBName
        Dim sConn As String
        If bolConWithServer = True Then
            ' Connects to the master database so databases can be listed before any one is chosen.
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        ' Asks DBExpand.xSQL_FindDB for matching databases, passing ZWYMFPMX as the search name.
        arrDBName = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZWYMFPMX", 0)
        If arrDBName.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return arrDBName
ErrHand:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Builds a one-row table describing the current sDBName. Returns Nothing when sDBName is empty
    ''' or an error occurs, and OnLoadTree then skips that database.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHand
        Dim sSql As String = ""
        OnLoadAcct = Nothing
        If sDBName = "" Then Exit Function
        If sDBName = "" Then Exit Function
        Dim vAcct As New DataTable
        Dim drAcct As DataRow
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcct.Columns.Add("DispName")
        drAcct = vAcct.NewRow
        ' The code column takes the first five characters of the database name, or the whole name
        ' if it is shorter.
        drAcct("ZtBh") = Strings.Left(sDBName, 5)
        drAcct("ZtName") = sDBName
        drAcct("Database") = sDBName
        drAcct("ServerName") = cobServer.Text
        drAcct("DBType") = m_DataBaseType
        drAcct("DispName") = sDBName
        vAcct.Rows.Add(drAcct)
        OnLoadAcct = vAcct
        Exit Function
ErrHand:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the base year range before the years are read again.
        MyBase.OnLoadYear(0, 0)
        Dim vYear As Object, i As Long, sSql As String
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' Year-specific tables are named ZWPZHZ plus four digits, so the smallest and largest
            ' four-character suffixes give the first and last years.
            sSql = "select min(right(name,4)),max(right(name,4)) from sysobjects where xtype='U' and name like 'ZWPZHZ%'"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSql
            vYear = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
            i = UBound(vYear, 1)
        Else
            ReDim vYear(0, 0)
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, "", "", "", "", "", "", "", "")
            ' In the file-based case each year is a separate ZWPZHZ????.db file in the sDBName
            ' folder, and its last four name characters are collected as a year.
            Dim sFile As String = Dir(sDBName & "\ZWPZHZ????.db", vbNormal)
            While sFile <> ""
                If System.IO.File.Exists(sDBName & "\" & sFile) And Len(sFile) > 9 Then
                    ReDim Preserve vYear(0, i)
                    vYear(0, i) = Strings.Right(clsComm.xGetFileNameWOExt(sFile), 4)
                    i = i + 1
                End If
                sFile = Dir()
            End While
        End If
        ' The first row supplies the start year from the first column and the end year from the
        ' second, converted to integers with 0 as the fallback.
        If i > 0 Then iStartYear = clsComm.xFormat(vYear(0, 0), clsComm.iDataFormat.iInteger, Nothing, 0) : iEndYear = clsComm.xFormat(vYear(1, 0), clsComm.iDataFormat.iInteger, Nothing, 0) : MyBase.OnLoadYear(iStartYear, iEndYear)
        ' With no year found, the user is told the year data is missing and the base range stays
        ' cleared.
        If i <= 0 Then ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String, vPeriod
        Dim Period As New ArrayList
        ' Periods are read for the start year the base recorded in OnLoadYear, and CurYear keeps
        ' that value until OnMyTranProc resets it.
        CurYear = mFormInfo.iBegYear
        sSql = "select distinct month0 "
        sSql += " From " & fn_TBName("ZWPZHZ") & CurYear
        ' Month 0 is left out, so only real periods are offered, in ascending order.
        sSql += " where month0<>'0'"
        sSql += " order by 1"
        mFormInfo.MyP8Client.CommandText = sSql
        vPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vPeriod) = True OrElse vPeriod.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To vPeriod.Rows.Count - 1
            Period.Add(vPeriod.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(Period)
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        sSql = ""
        ' Exports a twelve-month layout for CurYear. A failed export or a stop request returns
        ' False before the progress step is counted.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' Reset here, so the later exports get 0 when this export runs.
        iMaxProjectCount = 0
        sSql = ""
        ' An empty SQL string is passed, so the export class produces this file without a query
        ' from this form.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        sSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "select a.subjectcode0"
        sSql += ",a.subjectname0"
        ' The category is the first character of the code, so "1001" falls in category "1".
        sSql += ",left(a.subjectcode0,1)"
        ' Balance direction 0 maps to 1 and any other value maps to -1.
        sSql += ",case when a.balancedirection0=0 then 1 else -1 end"
        sSql += ",0"
        ' The parent is the account one level up whose code, with spaces removed, is a prefix of
        ' this code. For example "100101" at level 2 gets the level-1 account "1001".
        sSql += ",(select b.subjectcode0 from " & fn_TBName("ZWXTKM" & CurYear, "b") & " where replace(a.subjectcode0,' ','') like replace(b.subjectcode0,' ','') + '%'  and  a.level0-1= b.level0)"
        sSql += ",a.level0"
        ' Leaf flag: 0 when some longer code starts with this code (for example "1001" has
        ' "100101"), otherwise 1, because a NULL minimum fails the comparison.
        sSql += ",case when (select min(c.subjectcode0) from " & fn_TBName("ZWXTKM" & CurYear, "c") & " where replace(c.subjectcode0,' ','') like replace(a.subjectcode0,' ','')+ '%' and len(c.subjectcode0) > len(a.subjectcode0))<>'' then 0 else 1 end"
        sSql += " from " & fn_TBName("ZWXTKM" & CurYear, "a") & ""
        sSql += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Each period from BegPeriod to EndPeriod is exported separately; the flag argument is
            ' False only for the first period and True for the rest.
            For i = BegPeriod To EndPeriod
                sSql = ""
                '期初可以任意导出
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i <> BegPeriod, 1, "") Then Exit Function
            Next
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            sSql = "select a.subjectcode"
            ' Opening amount is debit minus credit, signed by the account's balance direction. For
            ' example, debit 500 and credit 200 on a direction-1 account give 300 × -1 = -300.
            sSql += ",(a.B_debitbalance-a.B_creditbalance)*case when b.balancedirection0=0 then 1 else -1 end"
            sSql += ",(a.B_debitquantity-a.B_creditquantity)*case when b.balancedirection0=0 then 1 else -1 end"
            sSql += " from  " & fn_TBName("ZWKMYE" & CurYear, "a") & ""
            sSql += " left join " & fn_TBName("ZWXTKM" & CurYear, "b") & " on a.subjectcode=b.subjectcode0"
            ' Only the BegPeriod row is read, which serves as the opening balance.
            sSql += " where month0=" & BegPeriod & ""
            sSql += " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        ' Column positions follow the export layout: empty or fixed values fill columns this
        ' source does not provide, and every voucher gets the same type text.
        sSql = "select Null 标志号"
        sSql += " ,vouchertime"
        sSql += " ,month0"
        sSql += " ,'记账凭证'"
        sSql += " ,voucherNo"
        sSql += " ,''"
        sSql += " ,subjectcode"
        sSql += " ,legend"
        sSql += " ,isnull(debitmoney,0)"
        sSql += " ,isnull(creditmoney,0)"
        sSql += " ,isnull(debitquantity,0)"
        sSql += " ,isnull(creditquantity,0)"
        sSql += " ,''"
        sSql += " from " & fn_TBName("ZWPZMX" & CurYear)
        ' The range is inclusive. For periods 3 to 5, months 3, 4 and 5 are exported, sorted by
        ' time, month and voucher number.
        sSql += " where month0 between " & BegPeriod & " and " & EndPeriod
        sSql += " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrHand
        OnMyTranProc = False
        ' Reloads the shared selection each run, so the exports use the latest year, periods and
        ' export choices.
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath : iExportInfo = mArrExportInfo
        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count as an inclusive span. For periods 1 to 12 that is
        ' 12 - 1 + 1 = 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Each table is exported only when business data is chosen and that file type is selected.
        ' A failed step stops the ones after it and the function returns False.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            '期间表导出
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '项目类型表导出
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '账户表导出
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '科目余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '账务明细表导出
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached only when every selected export succeeded; any runtime error instead jumps past
        ' it, logs the message and returns False.
        mExportClass.OnExportOK()
        Return True
ErrHand:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number so it matches the values stored in the selected
        ' file-type list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Builds a table reference for the SQL text, adding an owner prefix and an alias when given.
    ''' For example, owner "dbo", table " ZWKMYE" and alias "a" give "dbo.ZWKMYE a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sSql As String
        sTableName = Trim(sTableName)
        sSql = sTableName
        If m_Owner <> "" Then
            sSql = m_Owner & "." & sTableName
        End If
        If sAliasName <> "" Then
            sSql = sSql & " " & sAliasName
        End If
        fn_TBName = sSql
    End Function
End Class
