' Reads a FoxPro .dbf accounting set and writes its financial data out through the shared export
' class. Loading a file builds a one-row account table whose row becomes the tree node's Tag.
' Selecting that node builds the connection string, derives the year range from the year-suffixed
' ZM tables or from the years in pz, and offers periods 1 to 12. Starting a transfer creates the
' progress bar and walks the tree for checked account leaves, setting company name and connection
' for each before calling the base batch. OnMyTranProc writes the definition file and each
' selected export file in a fixed order, and EndYear chooses between the plain zm/pz tables and
' the year-suffixed ones.
Option Explicit On
Imports CommLib.ModPub
Imports CommLib.clsExportEvent
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsProjectTran
Imports p8Form.clsForm
Imports CommLib
Imports System.Data.SqlClient
Imports CommLib.clsProgress

Public Class frmDYCWFoxp
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base form in OnP8Start, and the holder of the shared MyP8Client
    ''' used for every query below.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected account, laid out as in OnLoadDataFile: column 1 is the display name and
    ''' column 2 the .dbf path used as the database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc and passed to every export step, which checks it for a
    ''' stop request and advances it.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared globals and are re-read from them at
    ''' the start of each OnMyTranProc run.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    ''' <summary>
    ''' Last year found by OnLoadYear; when CurYear equals it, queries read the plain zm and pz
    ''' tables, otherwise the ones suffixed with the year.
    ''' </summary>
    Dim EndYear As Integer
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as FoxPro and is replaced by mFormInfo.eDataBaseType each time the tree is loaded.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    Dim m_sConn As String

    ''' <summary>
    ''' The base is first started with Nothing and then started again with the filled settings,
    ''' which limit the form to local .dbf files, the FoxPro type and the financial export set.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CInt(DBExpand.eDataBaseType.eDB_FoxProv)}
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "第一财务 (*.dbf)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim arr As New ArrayList
        Return arr
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

   
    ''' <summary>
    ''' Returns Nothing after showing the error text, so OnLoadTree adds no nodes when the collect
    ''' style is eAcct.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim vRow As DataRow
        Dim aExportData As Boolean = False
        Dim iYear As Integer
        Dim vTable As DataTable = Nothing
        On Error GoTo L0
L0:
        MsgBox(Err.Description, vbCritical, "")
        Return vTable
    End Function

    ''' <summary>
    ''' Builds a one-account table for a single .dbf file, e.g. C:\data\abc.dbf gives ZtBh 1, ZtName
    ''' abc, ZtFile C:\data\abc.dbf.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vNewRow As DataRow
        Dim aExportData As Boolean = False
        Dim iYear As Integer
        '账套
        Dim vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("ZtFile")
        vNewRow = vAcct.NewRow
        vNewRow("ZtBh") = 1
        vNewRow("ZtName") = xGetFileNameWOExt(sFile)
        vNewRow("ZtFile") = sFile
        vAcct.Rows.Add(vNewRow)
        Return vAcct

    End Function

    ''' <summary>
    ''' Finds the first and last ledger years, keeps the last in EndYear and hands both to the base;
    ''' it returns False in every case, and errors only show a message.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim vTable As DataTable
        Dim i As Integer
        Dim mSql As String
        Dim vAcctStart As Integer
        Dim vAcctEnd As Integer
        Dim iYear As Integer
        Dim vAcctData As String
        Dim aData As String
        ' Clears the base year list before the range is worked out.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        vTable = Nothing
        ' Rebuilds m_sConn from the account's file path and the server, user and password boxes,
        ' replacing the string set by OnLoadTreeItem.
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, _
vAcct(2).ToString, cobServer.Text, "", "", txtUID.Text, _
txtPWD.Text)
        Dim adoConn As Object, adoRs As Object
        Dim iCount, iAcctBeg, iAcctEnd As Integer
        Dim vYear As String
        adoConn = CreateObject("ADODB.Connection")
        adoConn.ConnectionString = m_sConn
        ' 3 is a client-side cursor, which makes RecordCount and AbsolutePosition usable in the
        ' loop below; schema 20 lists tables.
        adoConn.CursorLocation = 3
        adoConn.Open()
        adoRs = adoConn.OpenSchema(20)
        adoRs.Filter = "TABLE_TYPE = 'TABLE'"
        iCount = 0
        For i = 1 To adoRs.RecordCount
            adoRs.AbsolutePosition = i
            ' Only names starting with ZM and longer than four characters count, so a plain ZM
            ' table is skipped and ZM2019 gives the suffix 2019.
            If UCase(adoRs.Fields("Table_Name").Value) Like "ZM*" And adoRs.Fields _
               ("Table_Name").Value.ToString.Length > 4 Then
                vYear = Trim(Replace(UCase(adoRs.Fields("Table_Name").Value), "ZM", ""))
                If IsNumeric(vYear) Then
                    iCount = iCount + 1
                    ' The first numeric table sets the begin year and each later one moves the end
                    ' year. With ZM2019 and ZM2020 listed in that order, the range is 2019 to
                    ' 2021. The extra year stands for the unsuffixed current-year zm table.
                    If iCount = 1 Then
                        iAcctBeg = Mid(vYear, 1, 4)
                        iAcctEnd = Mid(vYear, 1, 4) + 1
                    Else
                        iAcctEnd = Mid(vYear, 1, 4) + 1
                    End If
                End If
            End If
        Next
        adoRs.Close()
        adoConn.Close()
        ' No ZM-year tables were found, so the distinct voucher years in pz are used instead: the
        ' first row after sorting is the begin year, the last row the end year.
        If iAcctBeg = 0 And iAcctEnd = 0 Then
            '不是表           
            '设置SQL语句，得到所有表名
            mSql = "SELECT distinct pznf"
            mSql += " FROM pz"
            mSql += " order by 1"
            '设置联接串
            '执行该语句并得到结果集
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = mSql
            Dim vTableTmp As DataTable = mFormInfo.MyP8Client.GetDataTable
            ' With no rows the range stays 0 to 0 and is still passed on to the base.
            If IsNothing(vTableTmp) OrElse vTableTmp.Rows.Count = 0 Then
                MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                iAcctBeg = vTableTmp.Rows(0).Item(0)
                iAcctEnd = vTableTmp.Rows(vTableTmp.Rows.Count - 1).Item(0)
            End If
        End If
        EndYear = iAcctEnd
        Call MyBase.OnLoadYear(iAcctBeg, iAcctEnd)
        Exit Function
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12, whatever the year, and resets BegPeriod and EndPeriod to
    ''' match; the base list is cleared first by passing Nothing.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim vTable As DataTable
        Dim vYear As Integer
        Dim arrTmp As ArrayList
        Dim i As Integer
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        arrTmp = New ArrayList
        vYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arrTmp.Add(i)
        Next
        MyBase.OnLoadPeriod(arrTmp)
        Exit Function
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the file just chosen: one node per account row, titled with column 1
    ''' and tagged with the row itself, then selects the first account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim vTable As DataTable
        Dim vNode As TreeNode
        Dim i As Integer
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        vTable = Nothing
        m_sFile = CStr(sFile)
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vTable = OnLoadDataFile(CStr(sFile))
        End If
        If Not (vTable Is Nothing) Then
            For i = 0 To vTable.Rows.Count - 1
                vNode = TVItems.Nodes.Add(vTable.Rows(i).Item(1)) '帐套名称
                vNode.Tag = vTable.Rows(i)
            Next
            TVItems.ExpandAll()
            OnSelectFristAcct(Me.TVItems)
        End If
        Exit Sub
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Only nodes tagged with an account row react. The chosen row becomes vAcct, and the
    ''' connection is built either from the stored account server or from the IP, instance and port
    ''' boxes. Years and periods are then reloaded.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim vtmp As String
        Dim i As Integer
        Dim j As Integer
        Dim vYear As Integer
        If e.Tag.GetType() = GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            '待选择业务主体名称
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, _
mFormInfo.AcctPwd)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub
    '判断是否选择了帐套
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim arr
        Dim i, j As Integer
        Dim bolTmp As Boolean
        Dim vNode As TreeNode
        For Each vNode In e.Nodes
            ' AndAlso keeps Tag from being read on nodes that are unchecked or have children.
            bolTmp = vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso (vNode.Tag.GetType() = GetType(DataRow))
            If bolTmp Then
                GetNode = True
                Call iniTranPar(vNode)
            Else
                Call GetNode(vNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        ' Takes the part after the first "|" as the company name, so "A|B" gives "B"; without "|"
        ' the whole node text is used.
        If InStr(e.Text, "|") > 0 Then
            Dim arr = Split(e.Text, "|")
            sCompanyName = Trim(arr(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, _
mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If
        ' The connection must be set before OnTranBatch so that the export queries run against
        ' this account's file.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops at once if the input check fails. Otherwise it sizes the single progress bar from the
    ''' step count and runs one batch per checked account, then calls the base completion.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim vProStep As p8Form.clsProStep
        If OnCheckInput() = False Then Exit Function
        
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        vProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp(), 0)
        Call GetNode(TVItems)
        Call MyBase.OnTranBatchOK()
    End Function

#Region "自定义事件"
    Public Overrides Function OnMyTranProc() As Boolean
        Dim vTranResult As Boolean = False
        '每次传入参数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        vTranResult = False
        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. 12 for periods 1 to 12; if the
        ' definition file fails, nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
            iExportInfo, (EndPeriod - BegPeriod) + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        ' Export order is fixed and matters: OnTranProjectType resets iMaxProjectCount before
        ' OnTranProject reads it. A selected step that fails or is stopped ends the run with
        ' False, and OnExportOK is skipped.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
    End Function
    '导出期
    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        vTranResult = False
        strSql = ""
        ' Writes twelve monthly periods for CurYear without any SQL.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        vTranResult = True
        Return vTranResult
    End Function
    '导出核算项目类型
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        vTranResult = False
        ' Resets the count that the project, account, balance and voucher exports receive.
        iMaxProjectCount = 0
        strSql = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
            mFormInfo.MyP8Client, strSql, pAvi, False, 1) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        vTranResult = True
        Return vTranResult
    End Function
    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        vTranResult = False
        '开始导出核算项目
        strSql = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        vTranResult = True
        Return vTranResult
    End Function
    '导出科目
    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        vTranResult = False
        ' Account rows are code, name, the first code character, a direction of 1 when kmyf is 'j'
        ' and -1 otherwise (as text), and 0. For a past year such as 2019 the table read is
        ' zm2019.
        If CurYear = EndYear Then
            strSql = "select kmbh,kmmc,left(kmbh,1),str(iif(kmyf='j',1,-1)),0 from zm  order by 1"
        Else
            strSql = "select kmbh,kmmc,left(kmbh,1),str(iif(kmyf='j',1,-1)),0 from zm" & CurYear & "  order by 1"
        End If


        If CurYear = EndYear Then
            strSql = "select kmbh,kmmc,left(kmbh,1),str(iif(kmyf='j',1,-1)),0 from zm  order by 1"
        Else
            strSql = "select kmbh,kmmc,left(kmbh,1),str(iif(kmyf='j',1,-1)),0 from zm" & CurYear & "  order by 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
            mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        vTranResult = True
        Return vTranResult
    End Function
    '导出科目余额
    Private Function OnTranGLBal() As Boolean
        Dim bolTmp As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        Dim i As Integer
        vTranResult = False
        ' When OnIsZZGLBal holds, one export runs per period with a blank query. The flag passed
        ' is False for the first period and True for each later one.
        If OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                strSql = " "
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, strSql, pAvi, i > BegPeriod, 1) = False Then GoTo vExit
                If pAvi.xStoped() = True Then GoTo vExit
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise one query reads the ye column numbered one below the start period, e.g.
            ' BegPeriod 1 reads ye0 and BegPeriod 4 reads ye3.
            If CurYear = EndYear Then
                strSql = "select kmbh, ye" & CStr(BegPeriod - 1) & ",0 from zm  order by 1"
            Else
                strSql = "select kmbh, ye" & CStr(BegPeriod - 1) & ",0 from zm" & CurYear & "  order by 1"
            End If

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then GoTo vExit
            If pAvi.xStoped() = True Then GoTo vExit
            pAvi.xAddStep()
        End If
        vTranResult = True
' Both failure and a stop request arrive here with vTranResult still False.
vExit:
        Return vTranResult
    End Function
    '导出会计分录
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        Dim vTranResult As Boolean
        vTranResult = False
        ' Vouchers are limited to months BegPeriod to EndPeriod inclusive, e.g. 1 and 12 give
        ' "pzyf between 1 and 12", and each row carries the fixed voucher word '记'.
        If CurYear = EndYear Then
            strSql = "select '',pzrq,pzyf,'记',pzh,pzfj,kmbh,pzzy,pzjf,pzdf,0,0,'' " & _
    "from pz" & _
    "   where pzyf between " & BegPeriod & " and " & EndPeriod & _
    " order by 1"
        Else
            strSql = "select '',pzrq,pzyf,'记',pzh,pzfj,kmbh,pzzy,pzjf,pzdf,0,0,'' " & _
    "from pz" & CurYear & _
        "  where pzyf between " & BegPeriod & " and " & EndPeriod & _
    " order by 1"
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
            mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        vTranResult = True
        Return vTranResult
    End Function

    ''' <summary>
    ''' Reports whether this file type was chosen for export, by looking up the numeric value of the
    ''' enum in the selected file-type list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region

End Class
