' Lists SQL Server databases as tree nodes and exports the finance data of the checked ones into
' export files through mExportClass. OnLoadTree fills the tree from OnLoadAcct, which queries
' through a connection to master built from either the server box or the IP, instance and port
' boxes. Picking a node points the connection at that database and reloads its year range and
' periods. OnTranProc walks the checked leaves with GetNode, and each leaf goes through
' iniTranPar, which resets the connection and calls the base OnTranBatch. OnMyTranProc writes the
' define file and then the period, project type, project, account, balance and voucher files in
' that order. Every step shares m_sConn, vAcct, mDBName, pAvi and the period fields.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.modPath
Imports CommLib.clsExportTran
Imports CommLib.ModPub

Public Class frmJZCWSQL
#Region "变量定义"
    ''' <summary>
    ''' Carries the collect type, export info, database type and the client whose ConnectionString
    ''' every query in this form uses.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' vAcct is the tree row of the database being loaded or exported. pAvi is created in
    ''' OnTranProc, and every export step reads xStoped from it and calls xAddStep on it.
    ''' </summary>
    Dim vAcct As DataRow, pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer, lDays As Integer           '会计期数 会计天数
    ''' <summary>
    ''' These start from the shared globals. OnLoadPeriod overwrites BegPeriod and EndPeriod with 1
    ''' and 12, and OnMyTranProc copies the globals back before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear               '当期会计年
    Dim BegPeriod As Integer = iBegPeriod           '起始会计期
    Dim EndPeriod As Integer = iEndPeriod           '截至会计期
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Set to 0 by OnTranProjectType and passed unchanged to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Rebuilt from the connection boxes each time a database is listed, selected or exported.
    ''' </summary>
    Dim m_sConn As String                '连接数据库信息
    Dim mDBName As String = ""
#End Region

#Region "基础框架"
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs first with Nothing and again with mFormInfo once the collect type,
        ' the fin export info and the single SQL Server database type are set.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo err_
        Dim ArrRtn As New ArrayList
        Return ArrRtn
err_:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_
        Exit Function
err_:
    End Function

#End Region

    ''' <summary>
    ''' Builds a connection string against master from the server box when bolConWithServer is set,
    ''' otherwise from IP, instance and port. It then asks xSQL_FindDB, passing KMDM and 0, for the
    ''' database list and returns the first table of its result.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo LoadData_Error
        Dim Rtn As New DataTable
        Dim ArrRtn As ArrayList
        ' The return value is fixed to this empty table here. Because of that, the early exit on
        ' zero rows and the error path both hand back an empty table, not Nothing.
        OnLoadAcct = Rtn

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' Must be set before xSQL_FindDB, which reads the connection from MyP8Client.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ArrRtn = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "KMDM", 0)
        Rtn = ArrRtn(0)
        If Rtn.Rows.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
            Exit Function
        End If
        Return Rtn
LoadData_Error:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Function OnLoadAcctMore() As DataTable

        On Error GoTo err_

        ' Delegates unchanged to OnLoadAcct.
        OnLoadAcctMore = OnLoadAcct()

        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the base year range first. It is set again below once the range is known.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        Dim SQL As String = ""

        ' Takes the year span from the voucher dates in PZ of the selected database. This relies
        ' on m_sConn already pointing at that database, which OnLoadTreeItem arranges.
        SQL = "select min(year(rq)),max(year(rq)) from PZ "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL
        Dim tbl As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' min and max return one row even when PZ is empty, so this fallback to the last ten years
        ' runs when no table comes back or the years are NULL.
        If IsNothing(tbl) OrElse tbl.Rows.Count = 0 OrElse IsDBNull(tbl.Rows(0)(0)) OrElse IsDBNull(tbl.Rows(0)(1)) Then
            iMinYear = Year(Now) - 10
            iMaxYear = Year(Now)
        Else
            iMinYear = CInt(tbl.Rows(0)(0))
            iMaxYear = CInt(tbl.Rows(0)(1))
        End If
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        Dim i As Integer
        Dim tmpArr As New ArrayList
        iYear = mFormInfo.iBegYear

        ' Periods are always 1 to 12, whatever year is chosen.
        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            tmpArr.Add(i)
        Next
        MyBase.OnLoadPeriod(tmpArr)
        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_
        MyBase.OnLoadTree(Nothing)
        Dim i As Integer
        Dim Rtn As DataTable = Nothing
        Dim TmpNode As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        If m_eLoadType = eLoadType.Acct Then
            Rtn = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            Rtn = OnLoadAcct()
        End If
        Rtn.TableName = "AcctData"
        For i = 0 To Rtn.Rows.Count - 1
            ' The node shows the first column of the row. The whole row goes into Tag, where
            ' OnLoadTreeItem and iniTranPar read it back.
            TmpNode = TVItems.Nodes.Add(Rtn.Rows(i)(0))
            TmpNode.Tag = Rtn.Rows(i)
        Next

        OnSelectFristAcct(TVItems)
        Exit Sub
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It switches the connection to that database and
    ''' then reloads the years from its PZ table and the periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim SQL As String = ""
        If (e.Tag.GetType() Is GetType(DataRow)) Then
            vAcct = CType(e.Tag, DataRow) '0库别 1科目名称 3账套名称
            mDBName = vAcct(0)
            ' The company name is the text after the first "|". For example, "A01 | Main Co" gives
            ' "Main Co". Text without "|" is used whole after trimming.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively, starting from the TreeView. Checked leaves tagged with a DataRow
    ''' are exported one after another through iniTranPar, and every other node is searched for
    ''' children. True is returned only when a match is found directly at this level, because the
    ''' result of the recursive call is ignored.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim tNode As TreeNode
        For Each tNode In e.Nodes
            If tNode.Checked AndAlso tNode.Nodes.Count = 0 AndAlso (tNode.Tag.GetType() Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(tNode)
            Else
                GetNode(tNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats the connection setup of OnLoadTreeItem for one node and then runs the base
    ''' OnTranBatch. Each checked database is therefore exported under its own connection and
    ''' company name.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow) '0库别 1科目名称 3账套名称
        mDBName = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing starts, no progress bar and no tree walk, unless the input check passes.
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim iStep As New p8Form.clsProStep(Me)
        ' The step total comes from clsProStep and is set before any export adds steps.
        pAvi.xSetProgressStep(iStep.OnGetSetp)

        GetNode(TVItems)
        ' Called once, after every checked node has gone through its batch.
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' If the define file fails, False is returned and none of the data files are written. The
        ' period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then

        Else
            pAvi.xAddStep()
            If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) = True Then
                ' Each file is written only if its type is selected. The first failure or user
                ' stop leaves the function returning False, and OnExportOK is then skipped.
                If CheckExportFile(eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
                If CheckExportFile(eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
                If CheckExportFile(eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
                If CheckExportFile(eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
                If CheckExportFile(eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
                If CheckExportFile(eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
            End If
            mExportClass.OnExportOK()
            OnMyTranProc = True
        End If
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim SQL As String = ""
        OnTranPeriod = False
        ' Exports 12 monthly periods for CurYear through the current client.
        If mExportClass.xExportPeriod(sExportPath, _
                                            ePeriodType.iPeriodMonth, 12, 0, _
                                            CurYear, pAvi, mFormInfo.MyP8Client _
                                             ) = False Then
        Else
            '1.期间表
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
        Exit Function
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim SQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' The SQL passed here is empty.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, pAvi, False) = False Then
        Else
            '3.项目大类
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    Private Function OnTranProject() As Boolean
        Dim SQL As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, pAvi, False) = False Then
        Else
            '4.项目
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""
        OnTranAccount = False
        ' One row per kmbh. The balance direction is 1 when yefx is '1' and -1 for any other
        ' value, NULL included. The last column is always 0.
        SQL = "select distinct kmbh"     '科目编号
        SQL += " ,kmmc"                 '科目名称
        SQL += " ,left(kmbh,1)"                 '科目级次
        SQL += " ,case when yefx='1' then 1 else -1 end"                   '余额方向
        SQL += " ,0 "
        SQL += " from KMDM "
        SQL += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount) = False Then
        Else
            '6.会计科目
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim SQL As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' OnIsZZGLBal picks between one balance query per period and a single query for the
        ' opening balance only.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' The opening column of period i is the prior period's bqye/slye, or ncye/slncye for
            ' period 1, and the movements come from the columns of period i itself. For i = 3 the
            ' query reads bqye02, slye02, jfje03, dfje03, sljf03 and sldf03.
            For i = BegPeriod To EndPeriod
                SQL = "select kmbh"
                SQL += "," & i
                If i = 1 Then
                    SQL += " ,sum(ncye)"
                    SQL += " ,sum(slncye) "
                Else
                    SQL += " ,sum(bqye" & Format(i - 1, "00") & ")"
                    SQL += " ,sum(slye" & Format(i - 1, "00") & ")"
                End If

                SQL += " ,sum(jfje" & Format(i, "00") & ")"
                SQL += " ,sum(dfje" & Format(i, "00") & ")"
                SQL += " ,sum(sljf" & Format(i, "00") & ")"
                SQL += " ,sum(sldf" & Format(i, "00") & ")"
                SQL += " from KMYE "
                ' Only KMYE rows whose bmbh, rybh, khbh and gcbh are all empty are summed, one
                ' total per kmbh.
                SQL += " where bmbh='' and rybh='' and khbh='' and gcbh='' "
                SQL += " group by kmbh "
                SQL += " order by 1"
                ' The sixth argument is False for the first period in the range and True for each
                ' later one. All the periods go to the same iExportGLBal file type.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, pAvi, i > BegPeriod) = False Then
                    Exit Function
                Else
                    '8.会计科目余额
                    If pAvi.xStoped = True Then Exit Function
                End If
            Next
            ' Counts as one progress step however many periods were written.
            pAvi.xAddStep()
        Else
            SQL = ""
            SQL = "select kmbh"
            ' With BegPeriod = 4 this reads bqye03 and slye03. With BegPeriod = 1 it reads ncye
            ' and slncye.
            If BegPeriod = 1 Then
                SQL += " ,sum(ncye)"
                SQL += " ,sum(slncye) "
            Else
                SQL += " ,sum(bqye" & Format(BegPeriod - 1, "00") & ")"
                SQL += " ,sum(slye" & Format(BegPeriod - 1, "00") & ")"
            End If
            SQL += " from KMYE "
            SQL += " where bmbh='' and rybh='' and khbh='' and gcbh='' "
            SQL += " group by kmbh "
            SQL += " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            Else
                '8.会计科目余额
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
            End If
        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean

        Dim SQL As String = ""
        OnTranGLVoucher = False
        '9.会计凭证
        SQL = ""

        ' The columns are a NULL, the date, its month, the voucher category name, the voucher
        ' number, fjzs, kmbh, zy, debit, credit, two zeros and zd. The left join keeps vouchers
        ' whose pzlb has no PZLB row, and those get a NULL name.
        SQL = "select NULL"
        SQL += " ,a.rq"
        SQL += " ,month(a.rq)"
        SQL += " ,b.lbmc"
        SQL += " ,a.pzbh"
        SQL += " ,a.fjzs"
        SQL += " ,a.kmbh"
        SQL += " ,a.zy"
        SQL += " ,a.jfje"
        SQL += " ,a.dfje"
        SQL += " ,0"
        SQL += " ,0"
        SQL += " ,zd "
        SQL += " from pz a left join PZLB b on a.pzlb=b.pzlb "
        SQL += " where year(a.rq)=" & CurYear
        ' The year and period numbers are appended as integers. For example, periods 1 to 3 give
        ' "between 1 and 3", and the rows are sorted by date, month, category and number.
        SQL += " and month(a.rq) between " & BegPeriod & " and " & EndPeriod
        SQL += " order by 2,3,4,5"


        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Val turns the enum value into a Double before the Contains lookup in mArrExportFileType.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
