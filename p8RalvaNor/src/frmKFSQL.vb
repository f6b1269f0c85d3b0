' Connects to a SQL Server with the form's login fields, lists the databases that contain a CWMC
' table as account sets in TVItems, and exports the checked sets to files through mExportClass.
' OnLoadTree fills the tree from OnLoadAcctMore. Selecting a node in OnLoadTreeItem builds m_sConn
' for that database and then loads years and periods. OnTranProc walks the checked nodes through
' GetNode and iniTranPar, and each node hands off to OnTranBatch. OnMyTranProc writes the define
' file and then runs the period, project type, project, account, balance and voucher steps in that
' order, stopping at the first one that fails. The steps share m_sConn, mCurrentYear, CurYear,
' BegPeriod, EndPeriod and the pAvi progress object.
Option Explicit On

Imports CommLib
Imports SysProg.API
Imports SysProg

Public Class frmKFSQL
    Inherits p8Form.frmP8Form

#Region "变量"
    '**Form 信息*************
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' Row of the account set being shown or exported, taken from a tree node's Tag; column 2 holds
    ''' the database name.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; every export step calls xAddStep and returns early
    ''' once xStoped is set, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    '**循环控制用的日期,月份,天数,年度,账号起止**********
    '***********************************************
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared values and are refreshed in
    ''' OnMyTranProc; OnLoadPeriod also resets the two periods to 1 and 12.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Written into each account row's DBType column; OnLoadTree overwrites it from mFormInfo
    ''' before the rows are built.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed on to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Dim vItem As DataTable

    Dim sItemValue As String
    ''' <summary>
    ''' Connection string for the selected account set's database, built by OnLoadTreeItem and
    ''' iniTranPar and used by OnLoadYear and every export query.
    ''' </summary>
    Private m_sConn As String
    Dim BegDate As String
    Dim EndDate As String
    Private mDBName As String = ""
    Private mCurrentYear As Integer
#End Region

    ''' <summary>
    ''' The base is called first with Nothing, then again once mFormInfo says the data comes from a
    ''' database, with financial export info only and SQL Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        '**导出信息数组
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        '**支持数据库类型,和导出类型
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim mArr As New ArrayList
        Return mArr
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_Renamed
        Return False

err_Renamed:
    End Function

    ''' <summary>
    ''' Runs two queries against master. The first lists user databases, leaving out the system and
    ''' named databases. The second is a UNION ALL over each database's sysobjects that keeps only
    ''' the databases holding a user table CWMC. Returns the "AcctData" table, or Nothing after a
    ''' message box when nothing is found or an error occurs.
    ''' </summary>
    Public Function OnLoadAcctMore() As System.Data.DataTable
        Dim MyData As DataTable
        Dim dtZt As DataTable = Nothing
        Dim sConnectionString As String
        Dim SQL As String
        Dim vSave As DataTable
        Dim dr As DataRow
        Dim i As Integer
        Dim j As Integer

        On Error GoTo err_Renamed

        MyData = Nothing
        ' The return value is preset to Nothing, so each early Return OnLoadAcctMore yields
        ' Nothing.
        OnLoadAcctMore = dtZt

        ' bolConWithServer chooses between connecting by the server name in cobServer or by IP,
        ' instance and port.
        If bolConWithServer Then
            sConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
                "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
                "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        SQL = ""

        '**获取它有多少帐套,一个帐套一般就是一个数据库.一般数据库时SQLSERVER的
        '**得到所有的数据库信息
        SQL = " Select name "
        SQL += " from sysdatabases "
        SQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        SQL += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConnectionString
        mFormInfo.MyP8Client.CommandText = SQL

        MyData = mFormInfo.MyP8Client.GetDataTable

        '**组成新的SQL
        SQL = ""
        If IsNothing(MyData) = False AndAlso MyData.Rows.Count <> 0 Then
        Else
            MsgBox("无科发通用财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If

        For i = 0 To MyData.Rows.Count - 1
            '** CWMC 是一个财务软件的主要账表
            If SQL <> "" Then SQL += " Union All "

            SQL = SQL & " select '" & Replace(clsComm.xFormat(MyData.Rows(i).Item(0), clsComm.iDataFormat.iString), "'", "''") & "' n1"
            SQL = SQL & ",'" & Replace(clsComm.xFormat(MyData.Rows(i).Item(0), clsComm.iDataFormat.iString), "'", "''") & "' n2"

            SQL = SQL & " from [" & Replace(clsComm.xFormat(MyData.Rows(i).Item(0), clsComm.iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
            SQL += " where upper(name) ='CWMC' and type ='U'"
        Next

        ' Added once after the loop, so the sort applies to the whole union and orders the rows by
        ' database name.
        If SQL <> "" Then SQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConnectionString
        mFormInfo.MyP8Client.CommandText = SQL
        dtZt = mFormInfo.MyP8Client.GetDataTable


        '** 填充数据, 保存
        vSave = New DataTable
        vSave.TableName = "AcctData"

        vSave.Columns.Add("ZtBh")
        vSave.Columns.Add("ZtName")
        vSave.Columns.Add("Database")
        vSave.Columns.Add("ServerName")
        vSave.Columns.Add("DBType")
        ' The DBType column is typed as the enum so that rows carry m_DataBaseType as that type.
        vSave.Columns.Item("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        vSave.Columns.Add("DispName")

        If IsNothing(dtZt) = False AndAlso dtZt.Rows.Count <> 0 Then
        Else
            MsgBox("无科发通用财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If

        For j = 0 To dtZt.Rows.Count - 1
            ' Rows with an empty name are skipped, but numbering still uses j + 1, so a skipped
            ' row leaves a gap. The third row "Acc" gets ZtBh "003" and DispName "003|Acc";
            ' iniTranPar later reads the text after "|".
            If clsComm.xFormat(dtZt.Rows(j).Item(0), clsComm.iDataFormat.iString) <> "" Then
                dr = vSave.NewRow
                dr.Item("ZtBh") = Format(j + 1, "000")
                dr.Item("ZtName") = clsComm.xFormat(dtZt.Rows(j).Item(0), clsComm.iDataFormat.iString)
                dr.Item("Database") = clsComm.xFormat(dtZt.Rows(j).Item(0), clsComm.iDataFormat.iString)
                ' ServerName comes from cobServer even when the connection was made by IP.
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = Format(j + 1, "000") & "|" & clsComm.xFormat(dtZt.Rows(j).Item(0), clsComm.iDataFormat.iString)
                vSave.Rows.Add(dr)
            End If
        Next
        Return vSave

err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctMore
    End Function


    ''' <summary>
    ''' Ignores its arguments. It first clears the base year list, then queries the selected
    ''' database through m_sConn, so OnLoadTreeItem must set that connection first.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iLastYear As Integer
        Dim iFirstYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_Renamed

        Dim SQL As String
        Dim vDS_Year As DataTable

        SQL = ""
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '*获取第一年与最后一年
        SQL = "select distinct Year(n3) from CWMC"
        mFormInfo.MyP8Client.CommandText = SQL
        vDS_Year = mFormInfo.MyP8Client.GetDataTable
        ' mCurrentYear is the first year returned from CWMC, or 0 while CWMC has no rows. A chosen
        ' year that differs from it sends later queries to a table named with the year appended.
        mCurrentYear = 0
        If vDS_Year.Rows.Count <> 0 Then mCurrentYear = clsComm.xFormat(vDS_Year.Rows(0).Item(0), clsComm.iDataFormat.iInteger)

        ' UNION ALL may repeat years; only the first and last rows of the sorted result are used.
        ' For example, CWMC 2020 with PreAccount 2018 and 2019 gives the range 2018 to 2020.
        SQL = "select distinct Year(n3) from CWMC union all select Year from PreAccount order by 1 "
        mFormInfo.MyP8Client.CommandText = SQL

        vDS_Year = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vDS_Year) = False AndAlso vDS_Year.Rows.Count <> 0 Then
            iFirstYear = vDS_Year.Rows(0).Item(0)
            iLastYear = vDS_Year.Rows(vDS_Year.Rows.Count - 1).Item(0)
        Else
            ' With no rows, iFirstYear and iLastYear stay 0, and the base is given 0 and 0.
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function


err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Ignores arrPeriod and offers months 1 to 12. It also sets the BegPeriod and EndPeriod fields
    ''' that the exports read.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_Renamed
        MyBase.OnLoadPeriod(Nothing)

        Dim arrMonth As System.Collections.ArrayList
        Dim i As Integer
        Dim Year As Integer

        Year = mFormInfo.iBegYear

        '**从当前年度的1月份开始,考虑到系统内置年度与各软件自定义年度的不一样的月度问题,该处不予考虑
        BegPeriod = 1
        EndPeriod = 12

        arrMonth = New System.Collections.ArrayList
        For i = BegPeriod To EndPeriod
            arrMonth.Add(i)
        Next

        MyBase.OnLoadPeriod(arrMonth)
        Exit Function


err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Adds one root node per account row, showing DispName (column 5) and tagged with the DataRow;
    ''' OnLoadTreeItem and GetNode recognise account nodes by that tag type.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_Renamed

        '**帐套选择树加载

        MyBase.OnLoadTree(Nothing)

        ' Copied before OnLoadAcctMore runs so that the new rows carry the current database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim mAcct As DataTable = Nothing
        mAcct = OnLoadAcctMore()
        Dim k As Integer
        If IsNothing(mAcct) Then Exit Sub
        For k = 0 To mAcct.Rows.Count - 1
            Dim mTreeNode As TreeNode = TVItems.Nodes.Add(mAcct.Rows(k).Item(5))
            mTreeNode.Tag = mAcct.Rows(k)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub

err_Renamed:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It builds m_sConn for that database and then
    ''' reloads years before periods, because OnLoadYear needs the new connection.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sConn As String = ""
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
                    mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
                    mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf tagged with a DataRow is exported through
    ''' iniTranPar, and every other node is searched for children. It returns True only when such a
    ''' leaf sits directly under e; the results of the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNode As System.Windows.Forms.TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked = True AndAlso _
                vNode.Nodes.Count = 0 AndAlso _
                vNode.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points vAcct, mDBName and m_sConn at the node's database and sets sCompanyName from the text
    ''' after "|" ("002|KF2019" gives "KF2019"), then starts OnTranBatch. mCurrentYear is not
    ''' reloaded here and keeps the value from the last OnLoadYear call.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        Dim subStr As String()
        If InStr(e.Text, "|") > 0 Then
            subStr = Split(e.Text, "|")
            sCompanyName = Trim(subStr(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
            mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
            mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns False when OnCheckInput fails. Otherwise it sizes the progress bar from clsProStep,
    ''' exports every checked account set, then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Return Nothing

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim SetpNumber As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(SetpNumber.OnGetSetp, 0)

        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    '****封闭frmP8Export.vb的直接调用
    Public Overrides Function OnMyTranProc() As Boolean
        ' Refreshes year, periods, path and export info from the shared values, then writes the
        ' define file for EndPeriod - BegPeriod + 1 periods (1 to 12 gives 12). OnExportOK runs
        ' only when every enabled step succeeds.
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")

        If (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
           iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Only the financial export info enables the file steps, and each one runs only when
        ' CheckExportFile lists its type.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim Sql As String = ""

        OnTranPeriod = False


        ' Exports 12 monthly periods for CurYear whatever BegPeriod and EndPeriod are.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim Sql As String = ""

        OnTranProjectType = False

        iMaxProjectCount = 0

        ' The empty SQL leaves the content of this file to xExport_ToFile; OnTranProject does the
        ' same for projects.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, Sql, pAvi, False, , "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim Sql As String = ""

        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, Sql, pAvi, False, , "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim Sql As String = ""

        OnTranAccount = False

        ' Columns are code dm, trimmed name dmm, the code's first character, direction 1 when tz1
        ' is 0 and -1 otherwise, and 0. When mCurrentYear is 2021 and CurYear is 2019, the table
        ' becomes cwl2019.
        Sql = "SELECT dm,ltrim(dmm),left(dm,1),case when tz1=0 then 1 else -1 end ,0 from cwl"
        If CurYear <> mCurrentYear Then
            Sql &= clsComm.xFormat(CurYear, clsComm.iDataFormat.iString)
        End If
        Sql += " order by dm"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim Sql As String = ""

        OnTranGLBal = False

        ' When OnIsZZGLBal is true, one query runs per period. For i = 3 it reads yek02, yea03 and
        ' yeb03. The flag passed to xExport_ToFile is False for the first period and True for the
        ' later ones.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                Sql = " SELECT dm , "
                Sql += CStr(i)
                Sql += " ,yek" & Format(i - 1, "00")
                Sql += " ,ncsl"
                Sql += " ,yea" & Format(i, "00")
                Sql += " ,yeb" & Format(i, "00")
                Sql += " ,jfsl"
                Sql += " ,dfsl"
                Sql += " from cwl"
                If CurYear <> mCurrentYear Then
                    Sql &= clsComm.xFormat(CurYear, clsComm.iDataFormat.iString)
                End If

                Sql += " order by 1,2 "

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, i > BegPeriod, , "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise only the balance before BegPeriod is read: BegPeriod 1 reads yek00.
            Sql = " SELECT dm,yek" & Format(BegPeriod - 1, "00") & _
                       ",ncsl from cwl"
            If CurYear <> mCurrentYear Then
                Sql &= clsComm.xFormat(CurYear, clsComm.iDataFormat.iString)
            End If
            Sql += " order by dm"


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        OnTranGLBal = True

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim Sql As String = ""

        OnTranGLVoucher = False

        ' The date is built as year-month-day without zero padding, for example 2019-3-5. The
        ' quantity sl goes to jfsl when n6 is nonzero and to dfsl when n7 is nonzero. Rows are
        ' limited to CurYear and months BegPeriod through EndPeriod, sorted by N3 then N4.
        Sql = "SELECT NULL"
        Sql += ",convert(varchar,year(n3))+'-'+convert(varchar,month(n3))+'-'+convert(varchar,day(n3))"
        Sql += ",MONTH(N3) AS qj"
        Sql += ",''"
        Sql += ",n4"
        Sql += ",0"
        Sql += ",n1"
        Sql += ",n5"
        Sql += ",n6"
        Sql += ",n7"
        Sql += ",case when n6<>0 then sl else 0 end  AS jfsl"
        Sql += ",case when n7<>0 then sl else 0 end  AS dfsl"
        Sql += ",''"
        Sql += " FROM CWMC"
        If CurYear <> mCurrentYear Then
            Sql &= clsComm.xFormat(CurYear, clsComm.iDataFormat.iString)
        End If
        Sql += " where year(N3) = " & CurYear
        Sql += " and MONTH(N3) between " & BegPeriod & " and " & EndPeriod
        Sql += " ORDER BY N3, N4"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True

    End Function

    '*****其他函数******
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Wraps sField in the null-replacement expression for m_DataBaseType, defaulting to "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, _
    Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
