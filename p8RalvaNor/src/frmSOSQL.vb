' Lets the user pick SQL Server databases that hold a TRIOKCW1 table and exports each picked
' database's financial data to files through the inherited mExportClass. OnP8Start limits the form
' to SQL Server and financial export. OnLoadTree asks OnLoadAcctMore for the databases and builds
' one tree node per database. Selecting a node makes OnLoadTreeItem build m_sConn for that
' database and reload its years and periods. OnTranProc walks the checked nodes; for each one,
' iniTranPar repoints the shared client and calls OnTranBatch. OnMyTranProc writes the define file
' and then runs the selected export steps in a fixed order, all sharing m_sConn,
' mFormInfo.MyP8Client and CurYear, BegPeriod and EndPeriod.
Option Strict Off
Option Explicit On
Imports CommLib
Public Class frmSOSQL
	Inherits p8Form.frmP8Form
	'********************************************************************************
	'程序说明:  石基V4 SQL Server数据库导出条件设置窗体
	'创建日期:  2009-09-10
	'********************************************************************************
#Region "变量定义"
    ''' <summary>
    ''' Handed to the base form in OnP8Start; its MyP8Client is the single query client, and every
    ''' query sets its ConnectionString and CommandText before running.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the currently selected account database. OnLoadTreeItem and iniTranPar
    ''' set it, and OnLoadYear, OnLoadPeriod and fn_Check read it, so it must be built before those
    ''' run.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""    '数据库名称
    ''' <summary>
    ''' One row of the AcctData table built in OnLoadAcctMore; code reads it by position, with index
    ''' 1 as ZtName and index 2 as Database.
    ''' </summary>
    Private vAcct As System.Data.DataRow           '帐套信息
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' Set back to Nothing at the start of each OnMyTranProc run.
    ''' </summary>
    Private m_dbArr As System.Collections.ArrayList() = Nothing
    Private sBegDate As String, sEndDate As String
    Private strDate As String
    ''' <summary>
    ''' OnLoadPeriod sets CurYear from mFormInfo.iBegYear, and OnMyTranProc overwrites CurYear,
    ''' BegPeriod and EndPeriod from the inherited settings; the export SQL filters are built from
    ''' these three.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As System.Collections.ArrayList        '记当前输出条件
    Private SvAcct As New System.Collections.ArrayList
    ''' <summary>
    ''' OnTranProjectType sets this to 0, and it is passed as an argument to the account,
    ''' opening-balance and voucher exports; no shown code raises it again.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter; OnTranGLBal uses it as its loop variable, while the methods that
    ''' declare their own local i shadow it.
    ''' </summary>
    Dim i As Integer
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  底层方法重载
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "底层方法重载"
    ''' <summary>
    ''' The base is first started with Nothing; only after the collect type, allowed database types
    ''' and export info are filled in is it started again with mFormInfo.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        ' Kept in step with mFormInfo so that OnLoadAcctMore can write it into the DBType column.
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
	End Sub
	''' <summary>
	''' Returns an empty list, so this form adds no search results of its own.
	''' </summary>
	Public Overrides Function OnP8Search() As System.Collections.ArrayList
		OnP8Search = New System.Collections.ArrayList
	End Function
	''' <summary>
	''' Does nothing and returns the default False.
	''' </summary>
	Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Ren
        Exit Function
Err_Ren:
	End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  取得石基数据库信息
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "当标激活时，加载帐套项目"
    ''' <summary>
    ''' Finds the account databases in two queries. The first lists the database names from master,
    ''' and the second keeps only those that contain a user table TRIOKCW1. The result is returned
    ''' as an AcctData table with one row per match.
    ''' </summary>
    Public Function OnLoadAcctMore() As System.Data.DataTable
        On Error GoTo Err_Ren

        Dim sSQL As String = ""
        Dim sConn As String
        Dim rsData As System.Data.DataTable = Nothing
        Dim rsData2 As System.Data.DataTable = Nothing
        Dim rsData3 As System.Data.DataTable = Nothing
        Dim i As Integer
        ' The result stays Nothing on every early exit, including the one after rsData3 is built;
        ' OnLoadTree reads Nothing as no accounts.
        OnLoadAcctMore = rsData3
        ' The database list is read from master using the same server, or IP, instance and port,
        ' choice as OnLoadTreeItem.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = ""
        sSQL = " Select name "
        sSQL = sSQL & " from sysdatabases "
        ' upper() makes the exclusion case-insensitive, so a database named msdb or Tempdb is
        ' skipped as well.
        sSQL = sSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL = sSQL & " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rsData = mFormInfo.MyP8Client.GetDataTable()


        sSQL = ""
        If IsNothing(rsData) = True OrElse rsData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无石基财务帐套信息!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' Builds one UNION ALL query with one branch per database, and each branch returns that
        ' database's name in four columns only when its sysobjects holds TRIOKCW1. For databases A
        ' and B the query is "select 'A' n1,… from [A].dbo.sysobjects where … union all select 'B'
        ' …".
        For i = 0 To rsData.Rows.Count - 1
            If sSQL <> "" Then
                sSQL = sSQL & vbCrLf _
                         & " union all "
            End If
            ' Single quotes are doubled for the string literal and "]" is doubled for the
            ' bracketed name, so O'Hara becomes 'O''Hara' and a]b becomes [a]]b].
            sSQL = sSQL & " select '" & Replace(clsComm.xFormat(rsData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(rsData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(rsData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            sSQL = sSQL & ",'" & Replace(clsComm.xFormat(rsData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n4"
            sSQL = sSQL & " from [" & Replace(clsComm.xFormat(rsData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSQL = sSQL & " where upper(name) like 'TRIOKCW1' and type ='U'"
        Next i
        If sSQL <> "" Then
            ' A trailing ORDER BY in a union applies to the whole combined result, so the matching
            ' names come back sorted.
            sSQL = sSQL & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rsData2 = mFormInfo.MyP8Client.GetDataTable()
        rsData3 = New DataTable
        rsData3.TableName = "AcctData"
        ' Column order matters because other methods read by position: OnLoadTree uses index 5
        ' (DispName), and OnLoadTreeItem and iniTranPar use indexes 1 and 2.
        rsData3.Columns.Add("ZtBh")
        rsData3.Columns.Add("ZtName")
        rsData3.Columns.Add("Database")
        rsData3.Columns.Add("ServerName")
        rsData3.Columns.Add("DBType") '数据库服务器类型
        rsData3.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        rsData3.Columns.Add("DispName")
        If IsNothing(rsData2) = True OrElse rsData2.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无石基财务帐套信息!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim rowData As System.Data.DataRow
        For i = 0 To rsData2.Rows.Count - 1
            If clsComm.xFormat(rsData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                rowData = rsData3.NewRow
                ' The number comes from the row index of rsData2, so a skipped blank name leaves a
                ' gap. Row 0 gives "001", and DispName becomes "001|name", which iniTranPar splits
                ' on "|" to get the name back.
                rowData.Item("ZtBh") = Format(i + 1, "000")
                rowData.Item("ZtName") = clsComm.xFormat(rsData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                rowData.Item("Database") = clsComm.xFormat(rsData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                ' Always filled from cobServer.Text, whichever connection mode is in use.
                rowData.Item("ServerName") = cobServer.Text
                rowData.Item("DBType") = m_DataBaseType
                rowData.Item("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(rsData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) '拼接序号与帐套名称  辅助核算项目显示用
                rsData3.Rows.Add(rowData)
            End If
        Next
        OnLoadAcctMore = rsData3
        Exit Function
Err_Ren:
        ' After the error message the function returns whatever was last assigned, which is
        ' Nothing unless the final assignment had already run.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  初始化帐套年度内容
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "始化帐套年度内容"
    ''' <summary>
    ''' The base is reset with 0, 0 first. The enabled year-months are then read from triokcw3, and
    ''' the first and last rows of the sorted distinct years give the range; for the rows 2008,
    ''' 2009, 2010 the range is 2008 to 2010.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim vBegYear As Integer, vEndYear As Integer
        Call MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Ren
        Dim sSQL As String = ""
        sSQL = "select distinct left(ym,4) from dbo.triokcw3 where bz='启用' order by 1"
        ' Runs on the selected account's m_sConn, so OnLoadTreeItem has to set that first.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim rsData As System.Data.DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rsData) = True OrElse rsData.Rows.Count = 0 Then
            ' If there are no rows, vBegYear and vEndYear keep their default 0, and the base is
            ' called again with 0, 0.
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' With Option Strict Off the text is converted to Integer implicitly; a value that is
            ' not numeric raises an error, which goes to Err_Ren.
            vBegYear = rsData.Rows(0).Item(0)
            vEndYear = rsData.Rows(rsData.Rows.Count - 1).Item(0)
        End If
        Call MyBase.OnLoadYear(vBegYear, vEndYear)
        Exit Function
Err_Ren:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  初始化帐套月份内容
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "始化帐套月份内容"
    ''' <summary>
    ''' The arrPeriod argument is ignored. The months come from the enabled ym values of the year in
    ''' mFormInfo.iBegYear; right(ym,2) takes the month part, so '200903' gives '03'.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim lMaxCount As Long, lTranIndex As Long
        Dim sSQL As String
        Dim rsData As System.Data.DataTable
        Dim arrMonth As New System.Collections.ArrayList
        sSQL = ""
        lMaxCount = 0
        lTranIndex = 0
        CurYear = mFormInfo.iBegYear
        sSQL = "select distinct right(ym,2) "
        sSQL = sSQL & " from triokcw3 "
        sSQL = sSQL & " where bz='启用' "
        ' CurYear is added without quotes, so SQL Server compares left(ym,4) with an integer by
        ' implicit conversion.
        sSQL = sSQL & " and left(ym,4)= " & CurYear
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rsData = mFormInfo.MyP8Client.GetDataTable()
        ' There is no error handler here, so a failing query throws to the caller; if no rows come
        ' back, a message is shown and the base gets an empty list.
        If IsNothing(rsData) = True OrElse rsData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To rsData.Rows.Count - 1
                arrMonth.Add(rsData.Rows(i).Item(0))
            Next i
        End If
        Call MyBase.OnLoadPeriod(arrMonth)
    End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  初始化帐套连接
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "始化帐套连接"
    ''' <summary>
    ''' Clears the tree and resets the base. Then it adds one top-level node per AcctData row, with
    ''' DispName as the text and the DataRow as the Tag, which OnLoadTreeItem and GetNode later test
    ''' for.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Ren
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)

        Dim rsData As System.Data.DataTable = Nothing
        rsData = OnLoadAcctMore()
        If rsData Is Nothing Then Exit Sub
        Dim i As Integer
        Dim rowData As System.Data.DataRow
        For i = 0 To rsData.Rows.Count - 1
            rowData = rsData.Rows(i)
            Dim nodx As System.Windows.Forms.TreeNode
            nodx = TVItems.Nodes.Add(rowData(5))
            nodx.Tag = rsData.Rows(i)
        Next i
        TVItems.ExpandAll()

        ' Called after ExpandAll so that the full list of nodes is in place.
        Call OnSelectFristAcct(TVItems)
        Exit Sub
Err_Ren:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
	''' <summary>
	''' Acts only on nodes whose Tag is a DataRow. It builds the connection string for that database
	''' in the same server or IP mode as OnLoadAcctMore, then reloads years and then periods on it.
	''' </summary>
	Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
		Dim sSQL As String = ""
		If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = vAcct(1)

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  判断帐套目录是否有选定的帐套
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "判断帐套目录是否有选定的帐套"
    ''' <summary>
    ''' Takes an untyped argument, so the same late-bound call works on the TreeView and on a
    ''' TreeNode, since both have Nodes. A checked leaf tagged with a DataRow triggers an export
    ''' through iniTranPar; any other node is searched recursively. The result is True only for a
    ''' match at this level, because results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Node As System.Windows.Forms.TreeNode
        For Each Node In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(Node)
            Else
                Call GetNode(Node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Points every piece of shared state (vAcct, mDBName, sCompanyName, m_sConn and the client) at
    ''' one checked account before it calls OnTranBatch. Each checked account overwrites this state
    ''' in turn, so the accounts are exported one after another.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Recovers the name from DispName: "001|Acme" gives "Acme", and text without "|" is used
        ' whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  执行转换
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "执行转换"
    ''' <summary>
    ''' Stops at once if OnCheckInput fails. The progress bar is created with this form as owner and
    ''' sized from clsProStep, and it must exist before GetNode, because the export steps call pAvi.
    ''' OnTranBatchOK runs once, after all checked accounts are done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim oStep As p8Form.clsProStep
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me) '加上窗体的目的是登陆的时候不至于乱窜
        mFormInfo.TranPgr = pAvi
        oStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(oStep.OnGetSetp, 0)
        GetNode(TVItems)
        Call OnTranBatchOK()
    End Function
#End Region
    ''' <summary>
    ''' Copies the inherited year, period, path and export-info settings into the fields that the
    ''' step methods read. It then writes the define file with the period count EndPeriod -
    ''' BegPeriod + 1; periods 3 to 5 give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        Call pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        Call pAvi.xAddStep()
        ' The steps run in this order, and only those chosen in the file-type list run. The first
        ' one that fails or is stopped ends the run with False, and OnExportOK is skipped. Project
        ' type comes before the account, balance and voucher steps because it resets
        ' iMaxProjectCount.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
	''' <summary>
	''' Exports 12 monthly periods for CurYear. A failure or a user stop returns False; otherwise
	''' one progress step is added.
	''' </summary>
	Private Function OnTranPeriod() As Boolean '先转期间，如果目标没有，则转入
		Dim sSQL As String = ""
		OnTranPeriod = False
		If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
			Exit Function
		ElseIf pAvi.xStoped Then
			Exit Function
		Else
			Call pAvi.xAddStep()
		End If
		OnTranPeriod = True
	End Function
	''' <summary>
	''' Passes an empty sSQL to the export class for the project-type file; like the other steps it
	''' returns False on failure or stop.
	''' </summary>
	Private Function OnTranProjectType() As Boolean '转项目大类的信息
		Dim sSQL As String = ""
		iMaxProjectCount = 0
		OnTranProjectType = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            Call pAvi.xAddStep()
        End If
        OnTranProjectType = True
	End Function
	Private Function OnTranProject() As Boolean '转项目的信息
		Dim sSQL As String = ""
		OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            Call pAvi.xAddStep()
        End If
        OnTranProject = True
	End Function
	''' <summary>
	''' Builds the account list as dotted codes, with one UNION branch per level joining kmbh and
	''' km2 to km5. For kmbh '1002', km2 'A' and km3 'B' the rows are '1002', '1002.A' and
	''' '1002.A.B', named by km1, km2 and km3.
	''' </summary>
	Private Function OnTranAccount() As Boolean '转账户的信息
		Dim sSQL As String = ""
		OnTranAccount = False
		sSQL = " select distinct kmbh,km1,LEFT(kmbh,1) kmxz ,1 jdfx,0 hsxm from triokkm2 "
		sSQL = sSQL & " union "
		' Levels whose segment is blank, or for km3 to km5 is just '.', produce no row; UNION also
		' removes duplicate rows that come from the repeated segment combinations in triokkm2.
		sSQL = sSQL & " select distinct rtrim(kmbh)+'.'+km2,km2,LEFT(kmbh,1),1,0 from triokkm2 where km2<>'' "
		sSQL = sSQL & " union "
		sSQL = sSQL & " select distinct rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3),km3,LEFT(kmbh,1),1,0 from triokkm2 where rtrim(km3)<>'' and rtrim(km3)<>'.' "
		sSQL = sSQL & " union "
		sSQL = sSQL & " select distinct rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4),km4,LEFT(kmbh,1),1,0 from triokkm2 where rtrim(km4)<>'' and rtrim(km4)<>'.' "
		sSQL = sSQL & " union "
		sSQL = sSQL & " select distinct rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4)+'.'+RTRIM(km5),km5,LEFT(kmbh,1),1,0 from triokkm2 where rtrim(km5)<>'' and rtrim(km5)<>'.' "
		sSQL = sSQL & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        ElseIf pAvi.xStoped Then
            Exit Function
        Else
            Call pAvi.xAddStep()
        End If
        OnTranAccount = True
	End Function
	''' <summary>
	''' Works in one of two modes, chosen by clsFormExpand.OnIsZZGLBal. The per-period mode writes
	''' one query per period, with opening balances and that period's sums. The other mode writes
	''' only opening balances up to the year before CurYear.
	''' </summary>
	Private Function OnTranGLBal() As Boolean '转科目余额表
		Dim sSQL As String = ""
		OnTranGLBal = False
		If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
			For i = BegPeriod To EndPeriod
				' For each level, rows before the period's year-month add jfje minus dfje to QCYE,
				' and rows in that month add their sums to JFLJJE and DFLJJE. The outer GROUP BY
				' then merges both parts into one row per code.
				sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
				sSQL = sSQL & " FROM ( "
				sSQL = sSQL & " select kmbh as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", sum(jfje)-sum(dfje) AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", 0 AS JFLJJE "
				sSQL = sSQL & ", 0 AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				' The year-month key is CurYear followed by the two-digit period, so CurYear 2009
				' and i = 3 give ym < 200903 for the opening part and ym = 200903 for the month.
				sSQL = sSQL & " FROM triokcw1 where ym<" & CurYear & Format(i, "00") & " group by kmbh "
				sSQL = sSQL & " UNION ALL "
				sSQL = sSQL & " select kmbh as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", 0 AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", sum(jfje) AS JFLJJE "
				sSQL = sSQL & ", sum(dfje) AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " FROM triokcw1 where ym=" & CurYear & Format(i, "00") & " group by kmbh "
				sSQL = sSQL & " UNION ALL"
				sSQL = sSQL & " select rtrim(kmbh)+'.'+km2 as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", sum(jfje)-sum(dfje) AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", 0 AS JFLJJE "
				sSQL = sSQL & ", 0 AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where km2<>'' and ym<" & CurYear & Format(i, "00") & " group by kmbh,km2 "
				sSQL = sSQL & " UNION ALL "
				sSQL = sSQL & " select  rtrim(kmbh)+'.'+km2 as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", 0 AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", sum(jfje) AS JFLJJE "
				sSQL = sSQL & ", sum(dfje) AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where km2<>'' and ym=" & CurYear & Format(i, "00") & " group by kmbh,km2 "
				sSQL = sSQL & " UNION ALL"
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", sum(jfje)-sum(dfje) AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", 0 AS JFLJJE "
				sSQL = sSQL & ", 0 AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km3)<>'' and rtrim(km3)<>'.' and ym<" & CurYear & Format(i, "00") & " group by kmbh,km2,km3 "
				sSQL = sSQL & " UNION ALL "
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", 0 AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", sum(jfje) AS JFLJJE "
				sSQL = sSQL & ", sum(dfje) AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km3)<>'' and rtrim(km3)<>'.' and ym=" & CurYear & Format(i, "00") & " group by kmbh,km2,km3 "
				sSQL = sSQL & " UNION ALL"
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", sum(jfje)-sum(dfje) AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", 0 AS JFLJJE "
				sSQL = sSQL & ", 0 AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km4)<>'' and rtrim(km4)<>'.' and ym<" & CurYear & Format(i, "00") & " group by kmbh,km2,km3,km4 "
				sSQL = sSQL & " UNION ALL "
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", 0 AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", sum(jfje) AS JFLJJE "
				sSQL = sSQL & ", sum(dfje) AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km4)<>'' and rtrim(km4)<>'.' and ym=" & CurYear & Format(i, "00") & " group by kmbh,km2,km3,km4  "
				sSQL = sSQL & " UNION ALL"
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4)+'.'+RTRIM(km5) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", sum(jfje)-sum(dfje) AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", 0 AS JFLJJE "
				sSQL = sSQL & ", 0 AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km5)<>'' and rtrim(km5)<>'.' and ym<" & CurYear & Format(i, "00") & " group by kmbh,km2,km3,km4,km5 "
				sSQL = sSQL & " UNION ALL "
				sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4)+'.'+RTRIM(km5) as KMDM," & i & " AS QJ "
				sSQL = sSQL & ", 0 AS QCYE"
				sSQL = sSQL & ", 0 AS QCSL "
				sSQL = sSQL & ", sum(jfje) AS JFLJJE "
				sSQL = sSQL & ", sum(dfje) AS DFLJJE "
				sSQL = sSQL & ", 0 AS JFLJSL "
				sSQL = sSQL & ", 0 AS DFLJSL "
				sSQL = sSQL & " from triokcw1 where rtrim(km5)<>'' and rtrim(km5)<>'.' and ym=" & CurYear & Format(i, "00") & " group by kmbh,km2,km3,km4,km5 "
				sSQL = sSQL & " )V "
				sSQL = sSQL & " GROUP BY V.KMDM"
				sSQL = sSQL & " order by 1,2"
				' The append flag is False only for the first period, so the first period starts
				' the file and each later period is added to it.
				If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") = False Then
					Exit Function
				ElseIf pAvi.xStoped Then
					Exit Function
				End If
			Next i
		Else
			' Only rows with yy before CurYear count, so each code gets its balance at the start
			' of the year and a fixed 0 in the third column.
			sSQL = "select kmbh,sum(jfje)-SUM(dfje),0 from triokcw1 where yy<" & CurYear & " group by kmbh "
			sSQL = sSQL & " union "
            sSQL = sSQL & " select rtrim(kmbh)+'.'+km2,sum(jfje)-SUM(dfje),0 from triokcw1 where km2<>'' and yy<" & CurYear & " group by kmbh,km2 "
            sSQL = sSQL & " union "
            sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3),sum(jfje)-SUM(dfje),0 from triokcw1 where rtrim(km3)<>'' and rtrim(km3)<>'.' and yy< " & CurYear & " group by kmbh,km2,km3 "
            sSQL = sSQL & " union "
            sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4),sum(jfje)-SUM(dfje),0 from triokcw1 where rtrim(km4)<>'' and rtrim(km4)<>'.' and yy< " & CurYear & " group by kmbh,km2,km3,km4 "
            sSQL = sSQL & " union "
            sSQL = sSQL & " select rtrim(kmbh)+'.'+rtrim(km2)+'.'+rtrim(km3)+'.'+RTRIM(km4)+'.'+RTRIM(km5),sum(jfje)-SUM(dfje),0 from triokcw1 where rtrim(km5)<>'' and rtrim(km5)<>'.' and yy< " & CurYear & " group by kmbh,km2,km3,km4,km5 "
            sSQL = sSQL & " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            ElseIf pAvi.xStoped Then
                Exit Function
            End If
		End If
		' The progress step is added once per call, whichever mode ran, not once per period.
		Call pAvi.xAddStep()
		OnTranGLBal = True
	End Function
	''' <summary>
	''' Exports every line of triokcw1 in the chosen year and month range as a voucher row, sorted
	''' by pzrq, month, pzz and pzhm; the first column is null and the last three are constants.
	''' </summary>
	Private Function OnTranGLVoucher() As Boolean '转凭证表信息
		Dim sSQL As String = ""
		OnTranGLVoucher = False
        sSQL = ""
		sSQL = "select null,"
		sSQL = sSQL & " pzrq,"
		sSQL = sSQL & " right(ym,2),"
        sSQL = sSQL & " pzz,pzhm,"
		sSQL = sSQL & " fjs,"
		' Joins the code the same way as OnTranAccount. SQL Server's LEN ignores trailing spaces,
		' so an all-space segment counts as empty and adds no '.'; for km3 to km5 a lone '.' is
		' dropped as well.
		sSQL = sSQL & " rtrim(kmbh)+case when LEN(km2) = 0 then '' else '.'"
		sSQL = sSQL & " +rtrim(km2) end + case when len(km3) = 0 or rtrim(km3) = '.' then '' else '.'"
		sSQL = sSQL & " +rtrim(km3) end + case when len(km4) = 0 or rtrim(km4) = '.' then '' else '.'"
        sSQL = sSQL & " +rtrim(km4) end + case when len(km5) = 0 or rtrim(km5) = '.' then '' else '.'"
        sSQL = sSQL & " +rtrim(km5) end,"
		sSQL = sSQL & " sm,"
		sSQL = sSQL & " jfje,"
        sSQL = sSQL & " dfje,"
        sSQL = sSQL & " 0,"
        sSQL = sSQL & " 0,"
		sSQL = sSQL & " '' "
		sSQL = sSQL & " from triokcw1 "
		' The two-digit month is compared with the period range, so periods 1 to 3 select the
		' months '01' to '03' of CurYear.
		sSQL = sSQL & " where yy = '" & CurYear & "' and right(ym,2) between " & BegPeriod & " and '" & EndPeriod & "'"
		sSQL = sSQL & " order by 2,3,4,5"
		If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
			Exit Function
		ElseIf pAvi.xStoped Then
			Exit Function
		Else
			Call pAvi.xAddStep()
		End If
		OnTranGLVoucher = True
	End Function
#Region "执行转换"
    ''' <summary>
    ''' True when the user's chosen file-type list holds this type's numeric value, which is taken
    ''' with Val.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
	End Function
#End Region
    '########################################################################################################################
    '********************************************************************************
    '功能说明:  检查帐套数据库是否符合要求
    '参数说明:  
    '返回说明:  
    '创建日期:  2009-08-20
    '修改日期:  2009-08-20
    '********************************************************************************
#Region "检查帐套数据库是否符合要求"
    ''' <summary>
    ''' Returns True only when selecting sField from sTable on the current account returns at least
    ''' one row. An empty table gives False, and so does a query error, because Err_Ren falls
    ''' through without setting a result.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo Err_Ren
        Dim sSQL As String = ""
        Dim rsData As System.Data.DataTable

        fn_Check = False
        sSQL = " select " & sField & " from " & sTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rsData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rsData) = True OrElse rsData.Rows.Count = 0 Then
            Exit Function
        End If
        Return True
Err_Ren:
    End Function
#End Region
End Class
