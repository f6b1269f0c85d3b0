' Lists accounting sets found in SQL Server databases and exports the general-ledger data of the
' checked ones through the frmP8Form base and its mExportClass. The account tree is built by
' scanning every non-system database on the server for a Set_Company table and listing its rows.
' Selecting a node stores the database name, Company_ID and connection string in shared fields,
' then reloads the year and period choices from Set_PRCPhase. A transfer runs on an AsyncHelper
' worker that walks the checked nodes, resets those same fields for each account set and calls
' OnTranBatch. OnMyTranProc writes the definition file and then each selected section, stopping at
' the first failure.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports SysProg
Imports CommLib.ModPub
Imports System.ComponentModel
Imports p8Form
Imports System.Threading.Thread
Public Class frmFormWareSQL
    Inherits p8Form.frmP8Form


    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the one query client, and
    ''' its ConnectionString is reassigned before each group of queries.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date '期初子集
    ''' <summary>
    ''' Created in OnTranProc and used by every section export for tip text, step counting and the
    ''' Stoped check after each file.
    ''' </summary>
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' Connection string to the selected account set's database, built in OnLoadTreeItem and
    ''' iniTranPar; OnLoadYear and OnLoadPeriod query through it, so it must be set before they run.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate, sEndDate, strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and then passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Private m_sDriver As String
    Private sql As String = ""
    Private iAcctCount As Integer = 0 '列出的合法账套数
    ''' <summary>
    ''' Taken from column 6 of the selected account row and placed unquoted into every WHERE clause
    ''' as a number.
    ''' </summary>
    Private Company_ID As String = ""
    ''' <summary>
    ''' Calls the base once with Nothing, then again with the filled mFormInfo: SQL Server as the
    ''' only database type and general-ledger data as the only export info.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        ' Copied so that OnLoadAcctMore can stamp each account row with the database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Nothing is searched here; the result is always an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vTmp As New ArrayList
        Try
        Catch ex As Exception
            Return vTmp
        End Try
        Return vTmp
    End Function
    ''' <summary>
    ''' Always reports that no automatic search was done.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Try
            Return False

        Catch ex As Exception
            Return Nothing
        End Try
      
    End Function
    ''' <summary>
    ''' Runs three queries against master. The first lists user databases, the second keeps those
    ''' that have a user table named SET_COMPANY, and the third unions the Set_Company rows of the
    ''' survivors. Any empty stage shows a message and returns Nothing, so OnLoadTree stops.
    ''' Example: if databases A and B exist and only B has the table, the last query reads only B's
    ''' rows.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        Dim DtTmp As DataTable = Nothing
        Dim vPubDt As DataTable = Nothing
        Dim vData As DataTable = Nothing
        Dim sData As DataTable = Nothing
        Dim vAcctData As DataTable = Nothing
        Dim sData1 As DataTable = Nothing
        Dim vPubData As DataTable = Nothing
        Dim sData2 As DataTable = Nothing
        Dim s1 As String = ""
        Dim s2 As String = ""
        Dim s3 As String = ""

        Dim iErrCount As Integer = 0
        Dim bAvitalyTableExists As Boolean = False '账套表是否存在
        Dim bAcctInfoExists As Boolean = False '账套信息是否存在
        Dim i As Integer
        Dim j As Integer
        Dim vRow As DataRow
        Dim iRowCount As Integer


        Try
            ' Connects either by server name or by IP, instance and port, depending on
            ' bolConWithServer; the same choice is repeated wherever a connection string is built.
            If bolConWithServer Then
                s1 = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                s1 = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            s2 = " Select name "
            s2 &= " from sysdatabases "

            s2 &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            s2 &= " Order by name "
            mFormInfo.MyP8Client.ConnectionString = s1
            mFormInfo.MyP8Client.CommandText = s2
            vPubData = mFormInfo.MyP8Client.GetDataTable

            s2 = ""


            If IsNothing(vPubData) OrElse vPubData.Rows.Count = 0 Then
                MsgBox("无FormWare财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            For j = 0 To vPubData.Rows.Count - 1
                If s2 <> "" Then
                    s2 &= vbCrLf & " union all "
                End If
                ' Quotes are doubled inside the string literal and closing brackets are doubled
                ' inside the bracketed identifier, so a database named a]b is read as [a]]b].
                s2 &= " select '" & Replace(xFormat(vPubData.Rows(j)(0)), "'", "''") & "' n1"
                s2 &= " from [" & Replace(xFormat(vPubData.Rows(j)(0)), "]", "]]") & "].dbo.sysobjects "
                s2 &= " where upper(name) ='SET_COMPANY' and type ='U'"

            Next
            mFormInfo.MyP8Client.ConnectionString = s1
            mFormInfo.MyP8Client.CommandText = s2
            vData = mFormInfo.MyP8Client.GetDataTable

            s2 = ""
            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                MsgBox("无FormWare财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            For j = 0 To vData.Rows.Count - 1
                If s2 <> "" Then
                    s2 &= vbCrLf & "union all" & vbCrLf
                End If
                s2 &= "select '" & Replace(xFormat(vData.Rows(j)(0)), "'", "''") & "' DBName"
                ' Display text for the tree, e.g. Company_ID 3 and Account_Name Main give
                ' "3|Main".
                s2 &= ",CONVERT(NVARCHAR(20),Company_ID) + '|' + Account_Name"
                s2 &= ",Company_Name"
                s2 &= ",Company_ID"
                s2 &= ",Account_Name"
                s2 &= " From [" & Replace(xFormat(vData.Rows(j)(0)), "]", "]]")
                s2 &= "].dbo.Set_Company"
            Next
            If s2 = "" Then
                MsgBox("无FormWare财务软件帐套信息！", MsgBoxStyle.Information, "")
                Exit Function
            End If
            If s2 <> "" Then
                ' Applies to the whole union, so the rows are sorted by database name.
                s2 &= " order by 1"
            End If
            mFormInfo.MyP8Client.ConnectionString = s1
            mFormInfo.MyP8Client.CommandText = s2
            sData1 = mFormInfo.MyP8Client.GetDataTable

            ' Column positions matter: OnLoadTree reads item 5, and OnLoadTreeItem and iniTranPar
            ' read items 2, 6 and 7 by index.
            vAcctData = New DataTable
            vAcctData.TableName = "AcctData"
            vAcctData.Columns.Add("ZtBh")
            vAcctData.Columns.Add("ZtName")
            vAcctData.Columns.Add("Database")
            vAcctData.Columns.Add("ServerName")
            vAcctData.Columns.Add("DBType")
            vAcctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            vAcctData.Columns.Add("DispName")
            vAcctData.Columns.Add("Company_ID")
            vAcctData.Columns.Add("Company_Name")

            If IsNothing(sData1) OrElse sData1.Rows.Count = 0 Then
                MsgBox("无FormWare财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            For j = 0 To sData1.Rows.Count - 1
                ' Rows with a blank database name are skipped. ZtBh and Company_ID both come from
                ' Company_ID.
                If xFormat(sData1.Rows(j).Item(0)) <> "" Then
                    vRow = vAcctData.NewRow
                    vRow.Item("ZtBh") = xFormat(sData1.Rows(j).Item(3))
                    vRow.Item("ZtName") = xFormat(sData1.Rows(j).Item(4))
                    vRow.Item("Database") = xFormat(sData1.Rows(j).Item(0))
                    ' Filled from the server box even when the connection was made by IP.
                    vRow.Item("ServerName") = cobServer.Text
                    vRow.Item("DBType") = Me.m_DataBaseType
                    vRow.Item("DispName") = xFormat(sData1.Rows(j).Item(1))
                    vRow.Item("Company_ID") = xFormat(sData1.Rows(j).Item(3))
                    vRow.Item("Company_Name") = xFormat(sData1.Rows(j).Item(2))
                   
                    vAcctData.Rows.Add(vRow)
                End If
            Next

            OnLoadAcctMore = vAcctData


        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Function

    ''' <summary>
    ''' The arguments are ignored. The base is first reset with (0, 0), and then the distinct years
    ''' of Set_PRCPhase for the company are read in ascending order.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBeg, iEnd As Integer
        MyBase.OnLoadYear(0, 0)


        Try
            sql = "select distinct Phase_Year "
            sql &= " from Set_PRCPhase"
            sql &= " where company_ID= " & Company_ID
            sql &= " order by 1 "
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sql
            Dim pTable As DataTable = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(pTable) OrElse pTable.Rows.Count = 0 Then
                MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                ' The first row holds the smallest year and the last row the largest, so for years
                ' Y1 < Y2 < Y3 the base receives (Y1, Y3). With no rows, both stay 0 after the
                ' message.
                iEnd = pTable.Rows(0).Item(0)
                iBeg = pTable.Rows(pTable.Rows.Count - 1).Item(0)
            End If

            MyBase.OnLoadYear(iEnd, iBeg)

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try

    End Function
    ''' <summary>
    ''' The argument is ignored. Loads the distinct start months of this company's periods for the
    ''' year in mFormInfo.iBegYear, in ascending order, and hands them to the base; an empty list
    ''' follows the message when there are none.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Try

            Dim vArrP As New ArrayList
            Dim sSql As String = ""
            Dim i As Long = 0
            Dim EnablePeriod As Long = 0

            CurYear = mFormInfo.iBegYear

            sSql = "select DISTINCT MONTH(Phase_BDate) "
            sSql &= " from Set_PRCPhase "
            sSql &= " where Phase_Year = " & CurYear
            sSql &= " and company_ID= " & Company_ID
            sSql &= " order by 1"

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSql


            Dim p8Dt As DataTable = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(p8Dt) OrElse p8Dt.Rows.Count = 0 Then
                MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                For i = 0 To p8Dt.Rows.Count - 1
                    vArrP.Add(p8Dt.Rows(i).Item(0))
                Next
            End If
            MyBase.OnLoadPeriod(vArrP)
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Function
    ''' <summary>
    ''' Clears the customer name and the tree, then adds one root node per account row, labelled
    ''' with DispName and tagged with the DataRow, and selects the first.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Try
            m_DataBaseType = mFormInfo.eDataBaseType
            txtCustName.Text = ""
            TVItems.Nodes.Clear()
            MyBase.OnLoadTree(Nothing)
            Dim vAcctData As DataTable = Nothing
            Dim vRoot As TreeNode
            Dim i As Integer

            vAcctData = OnLoadAcctMore()
            If IsNothing(vAcctData) Then Exit Sub

            For i = 0 To vAcctData.Rows.Count - 1
                vRoot = TVItems.Nodes.Add(vAcctData.Rows(i).Item(5)) '以中文名展现
                vRoot.Tag = vAcctData.Rows(i)
            Next

            TVItems.ExpandAll()
            OnSelectFristAcct(TVItems)
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Sub


    ''' <summary>
    ''' Acts only on nodes tagged with an account DataRow. It sets the database, company and
    ''' connection before OnLoadYear and OnLoadPeriod, because both query through m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim s As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Company_ID = vAcct(6)

            txtCustName.Text = vAcct(7)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If


    End Sub

    ''' <summary>
    ''' Walks the tree recursively: a checked node with no children and a DataRow tag is exported
    ''' through iniTranPar, and any other node is searched through its children. OnLoadTree adds
    ''' root nodes only, so each checked root is exported in turn. True is set only when a match is
    ''' found at this level; results of the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean

        For Each m As TreeNode In e.Nodes

            If m.Checked AndAlso m.Nodes.Count = 0 AndAlso m.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(m)
            Else
                GetNode(m)
            End If
        Next

    End Function
 
    ''' <summary>
    ''' Does the same setup as OnLoadTreeItem and also sets sCompanyName, but calls OnTranBatch
    ''' instead of reloading years. Because it overwrites shared fields, account sets are handled
    ''' one after another on the worker thread.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        Company_ID = vAcct(6)
        sCompanyName = vAcct(7)
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Returns without starting anything if the input check fails.
        If Not OnCheckInput() Then Exit Function

        EnableTranStatus(False)

        ' The progress window style flags are combined with Or, so it shows time, progress, a stop
        ' button and steps together.
        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' Sets the step total before the worker starts, and shares the progress object with
        ' mFormInfo. The method returns as soon as the worker is launched.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function


    ''' <summary>
    ''' Runs on the worker thread. An exception becomes the message in e.Result, and the progress
    ''' window is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try

            GetNode(TVItems)

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub

    ''' <summary>
    ''' Re-enables the controls first. A non-Nothing result is the error text from WorkProc; it is
    ''' shown, and OnTranBatchOK is then skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' Looks up the enum value, passed through Val, in the list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim mDB As P8Client
        Dim bHaveOther As Boolean = False   '标明现金流量表、其他的(不重算现金流量表时均需要返回true)
        Dim bHaveStock As Boolean = False   '标明是否有股权变动表
        m_dbArr = Nothing
        Dim i As Integer

        ' Copies the year, period range, path and export info from the base into fields, so that
        ' the section methods use one consistent set of values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        TranPgr.SetTipText("正在创建主文件...")
        '导出主文件标定文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "-", 0, 0, "", "") Then
            Exit Function
        End If

        TranPgr.AddStep()
        ' Every section requires the general ledger export info, and each numeric code is then
        ' matched against the selected file types. A section that fails ends the export before the
        ' later ones and OnExportOK.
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


        ' Reached only when every chosen section returned True.
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Writes one row per distinct start month of the year, with the period's start and end dates.
    ''' A stop request after the file ends the method without counting a step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim s As String
        Dim iSortCount As Integer = 0
        OnTranPeriod = False


        sSql = "select DISTINCT MONTH(Phase_BDate)"
        sSql &= " ,Phase_BDate"
        sSql &= " ,Phase_EDate"
        sSql &= " from Set_PRCPhase "
        sSql &= " where Phase_Year = " & CurYear
        sSql &= " and company_ID= " & Company_ID
        sSql &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, TranPgr) Then
            Exit Function
        End If
        '-------------------------------------------------------------------------------------------------

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        '-------------------------------------------------------------------------------------------------

        Return True
    End Function
    ''' <summary>
    ''' Resets iMaxProjectCount before the project-type export, and adds a step only if the user has
    ''' not stopped.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim s As String
        Dim iSortCount As Integer = 0
        OnTranProjectType = False

        '自定义核算项目接口
        '-------------------------------------------------------------------------------------------------
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, TranPgr) Then
            Exit Function
        End If
        '-------------------------------------------------------------------------------------------------

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        '-------------------------------------------------------------------------------------------------

        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim s As String
        Dim iSortCount As Integer = 0
        OnTranProject = False

        '自定义核算项目接口
        '-------------------------------------------------------------------------------------------------
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, TranPgr) Then
            Exit Function
        End If
        '-------------------------------------------------------------------------------------------------

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        '-------------------------------------------------------------------------------------------------

        Return True
    End Function

   
    ''' <summary>
    ''' Builds up to three account levels from Tmp_Mapping by joining the codes with '-'. For
    ''' example, codes 1001, 01 and 02 give rows 1001, 1001-01 and 1001-01-02. A level is left out
    ''' when its code or name is blank. The third column is the first character of the code, and the
    ''' rest are constants.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim s As String
        Dim iSortCount As Integer = 0
        OnTranAccount = False

        '-------------------------------------------------------------------------------------------------
        sSql = "select PRC_Code1 "
        sSql &= " ,PRC_Name1"
        sSql &= " ,left(PRC_Code1,1)"
        sSql &= " ,1 "
        sSql &= " ,0,'',1,1 "
        sSql &= " from (select DISTINCT PRC_Code1,PRC_Name1 from Tmp_Mapping  "
        sSql &= " union all "
        sSql &= " select DISTINCT PRC_Code1+'-' +PRC_Code2,PRC_Name2 from Tmp_Mapping where PRC_Code2<>'' and PRC_Name2<>''"
        sSql &= " union all "
        sSql &= " select DISTINCT PRC_Code1+'-' +PRC_Code2 +'-'+ PRC_Code3,PRC_Name3 from Tmp_Mapping where PRC_Code3<>'' and PRC_Name3<>'') t"
        sSql &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, TranPgr, , iMaxProjectCount) Then
            Exit Function
        End If
        '-------------------------------------------------------------------------------------------------

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        '-------------------------------------------------------------------------------------------------

        Return True
    End Function

    ''' <summary>
    ''' OnIsZZGLBal chooses between two paths: one balance query per period from BegPeriod to
    ''' EndPeriod, or a single query for BegPeriod only.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        '-------------------------------------------------------------------------------------------------
        If OnIsZZGLBal(mFormInfo) Then
            ' Uses the class field i as the loop counter.
            For i = BegPeriod To EndPeriod
                sSql = ""
                sSql = "SELECT A.PRC_Code , "
                ' Balance is the sum of beginning debit minus beginning credit per account code
                ' for the period whose start month equals i.
                sSql &= i & ", Sum(A.PRC_PhaseBDebit - A.PRC_PhaseBCredit) "
                sSql &= ", 0 "
                sSql &= ", Sum(A.PRC_PhaseBDebit) "
                sSql &= ", Sum(A.PRC_PhaseBCredit) "
                sSql &= ", 0"
                sSql &= ", 0"
                '0输入;1发生后计算
                sSql &= " from Vouch_PRCPhaseMoney A, Set_PRCPhase B "
                sSql &= " Where A.Company_ID =B.Company_ID and A.PRC_PhaseID=B.Phase_ID"
                sSql &= " and A.Company_ID=" & Company_ID
                sSql &= " and B.Phase_Year='" & CurYear & "'"

                sSql &= " and  month(B.Phase_BDate)= " & i
                sSql &= " Group By A.PRC_Code"
                ' Drops only codes whose debit and credit sums are both zero. A code with debit
                ' 100 and credit 100 is kept, with a balance of 0.
                sSql &= " Having Sum(A.PRC_PhaseBCredit) <> 0 Or Sum(A.PRC_PhaseBDebit) <> 0 "
                sSql &= " order by 1"
                '------------------------------------------------------------------------------------------------------
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, (i > BegPeriod)) Then Exit Function

                If TranPgr.Stoped Then Exit Function
            Next
        Else
            sSql = "select A.PRC_Code,Sum(A.PRC_PhaseBDebit - A.PRC_PhaseBCredit) ,0"
            sSql &= " from Vouch_PRCPhaseMoney A, Set_PRCPhase B "
            sSql &= " Where A.Company_ID =B.Company_ID and A.PRC_PhaseID=B.Phase_ID"
            sSql &= " and A.Company_ID=" & Company_ID
            sSql &= " and B.Phase_Year='" & CurYear & "'"

            sSql &= " and  month(B.Phase_BDate)= " & BegPeriod
            sSql &= " Group By A.PRC_Code"
            sSql &= " Having Sum(A.PRC_PhaseBCredit) <> 0 Or Sum(A.PRC_PhaseBDebit) <> 0 "
            sSql &= " order by 1"
            '------------------------------------------------------------------------------------------------------
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, , iMaxProjectCount) Then Exit Function

            If TranPgr.Stoped Then Exit Function
        End If
       
        TranPgr.AddStep()
        '------------------------------------------------------------------------------------------------------

        Return True

    End Function
  
    ''' <summary>
    ''' Unions two pairs of voucher header and detail tables for the company, year and month range,
    ''' leaving out status -1. The result is ordered by date, month, type and number, with a null
    ''' first column and constants in the spare columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        '-------------------------------------------------------------------------------------------------
        sSql = ""

        sSql = "select null"
        sSql &= " ,a.Vouch_Date"
        sSql &= " ,a.Vouch_Month"
        sSql &= " ,a.Vouch_Type"
        sSql &= " ,a.Vouch_No2"
        sSql &= " ,0"
        sSql &= " ,b.Vouch_PRCAcccode"
        sSql &= " ,b.Vouch_des"
        sSql &= " ,b.Vouch_Debit"
        sSql &= " ,b.Vouch_Credit"
        sSql &= " ,0,0 ,a.Create_By"
        sSql &= " from Vouch_Head a,Vouch_Detail b  "
        sSql &= " where a.VouCh_ID=b.Vouch_ID AND Vouch_Status<>-1 "
        sSql &= " and   a.Company_ID=" & Company_ID
        sSql &= " and   a.Vouch_Year=" & CurYear
        sSql &= " and   a.Vouch_Month between " & BegPeriod & " and " & EndPeriod
        sSql &= " UNION ALL "

        sSql &= " select null"
        sSql &= " ,a.Vouch_Date"
        sSql &= " ,a.Vouch_Month"
        sSql &= " ,a.Vouch_Type"
        sSql &= " ,a.Vouch_No2"
        sSql &= " ,0"
        sSql &= " ,b.Vouch_PRCAcccode"
        sSql &= " ,b.Vouch_des"
        sSql &= " ,b.Vouch_Debit"
        sSql &= " ,b.Vouch_Credit"
        sSql &= " ,0,0 ,a.Create_By"
        sSql &= " from Vouch_Head2 a,Vouch_Detail2 b  "
        sSql &= " where a.VouCh_ID=b.Vouch_ID AND Vouch_Status<>-1 "
        sSql &= " and   a.Company_ID=" & Company_ID
        sSql &= " and   a.Vouch_Year=" & CurYear
        sSql &= " and   a.Vouch_Month between " & BegPeriod & " and " & EndPeriod
        sSql &= " order by 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, TranPgr, , iMaxProjectCount) Then Exit Function
        '-------------------------------------------------------------------------------------------------

        If TranPgr.Stoped Then Exit Function

        TranPgr.AddStep()
        '-------------------------------------------------------------------------------------------------

        Return True
    End Function
  
    ''' <summary>
    ''' Prefixes the table with the database name when the type is SQL Server, and appends the alias
    ''' after a space; "Set_Company" with alias "a" and database D gives "D.Set_Company a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        fn_TBName = IIf(mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mDBName & "." & sTableName, sTableName)
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function
End Class
