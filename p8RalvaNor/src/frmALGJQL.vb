' Lists SQL Server databases that hold account sets in a tree and exports the finance data of the
' checked ones through the shared export class. Loading works in two modes chosen by m_eLoadType.
' OnLoadAcct and OnLoadAcctMore each build an AcctData table whose rows become tree nodes, with
' column 2 holding the database name and column 5 the display text. Selecting a node points
' m_sConn and the shared client at that database and refills the year and period choices from
' WarrentForm dates. OnTranProc walks the tree, and for each checked leaf iniTranPar reconnects
' and starts the base batch. OnMyTranProc writes the definition file and each selected export file
' in a fixed order, stopping at the first failure.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports CommLib
Imports CommLib.clsExportTran
Imports CommLib.clsComm

Public Class frmALGJQL

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one connection object
    ''' every query here reuses, so each method sets ConnectionString before CommandText.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table behind the selected or checked node; column 2 is read as the
    ''' database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared globals and are read from them again
    ''' in OnMyTranProc. OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server and is replaced by mFormInfo.eDataBaseType in OnLoadTree. It fills the
    ''' DBType column of each account row and drives N2Z.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Export categories chosen for the run, reloaded from mArrExportInfo in OnMyTranProc; only the
    ''' finance category leads to data files here.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer

    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string to the selected account database, built by OnLoadTreeItem or iniTranPar.
    ''' OnLoadYear and OnLoadPeriod query through it, so one of those must run first.
    ''' </summary>
    Private m_sConn As String
    Private BegDate, EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Filled by DBExpand.xSQL_FindDB in OnLoadAcct. Only its first element is used, as a DataTable
    ''' whose column 0 holds database names.
    ''' </summary>
    Private SvAcct As New ArrayList

#Region "--- Tran"
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called with Nothing before the settings are filled. It is then called
        ' again with mFormInfo once collection by database, the finance export category and SQL
        ' Server as the only database type are set.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' Returns an empty list, so this form offers no search results.
        Dim tmpArray As New ArrayList


        Return tmpArray
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Try

        Catch ex As Exception
            ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        End Try
    End Function

    '加载帐套
    Public Function OnLoadAcct() As DataTable
        ' Connects to master and asks DBExpand for databases that have a WarrentForm table. It
        ' then reads each one's database_inComeAndGo rows with maincrop=1 in a single UNION ALL
        ' query, and each result row with a database name becomes an AcctData row. When no
        ' database is found it shows a message and returns Nothing.
        Dim tmpDt As DataTable = Nothing
        Dim count, I As Integer
        Dim mTclsData As DataTable
        Dim SqlTmp As String
        Dim tmpConstr, tmpSql As String

        Try
            tmpDt = Nothing
            ' With bolConWithServer, the server name from cobServer is used alone; otherwise IP,
            ' instance and port build the address. The same choice recurs wherever a connection
            ' string is made.
            If bolConWithServer = True Then
                tmpConstr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                tmpConstr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = tmpConstr
            SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "WarrentForm")
            ' count is the number of databases found; zero leads to the message branch below.
            count = CType(SvAcct(0), DataTable).Rows.Count

            mTclsData = New DataTable
            mTclsData.TableName = "AcctData"
            mTclsData.Columns.Add("ZtBh")
            mTclsData.Columns.Add("ZtName")
            mTclsData.Columns.Add("Database")
            mTclsData.Columns.Add("ServerName")
            mTclsData.Columns.Add("DBType")
            mTclsData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            mTclsData.Columns.Add("DispName")

            If count > 0 Then

                Dim tmpRow As DataRow
                tmpSql = ""
                ' With two databases A and B found, this gives "select distinct 'A',name from
                ' [A].dbo.database_inComeAndGo where maincrop=1 Union All select distinct 'B',name
                ' from [B]...". The " order by 1" added after the loop sorts the whole union by
                ' database name. Quotes are doubled in the literal and ']' in the bracketed name,
                ' so such names stay inside their literal or identifier.
                For I = 0 To count - 1
                    If I <> 0 Then tmpSql = tmpSql + vbCrLf + " Union All " + vbCrLf
                    tmpSql = tmpSql + " select distinct '" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(I)(0)), "'", "''") & "',name "
                    tmpSql = tmpSql + " from [" & Replace(CStr(CType(SvAcct(0), DataTable).Rows(I)(0)), "]", "]]") & "].dbo.database_inComeAndGo where maincrop=1"
                Next

                tmpSql = tmpSql + " order by 1"
                mFormInfo.MyP8Client.ConnectionString = tmpConstr
                mFormInfo.MyP8Client.CommandText = tmpSql
                tmpDt = mFormInfo.MyP8Client.GetDataTable

                If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
                    ModPub.MsgBox("无安粮国际财务软件帐套信息!", MsgBoxStyle.Information)
                    Return tmpDt
                End If

                ' Rows with an empty database name are skipped. Every row gets the fixed number
                ' 001, so DispName is "001|" plus the name read from database_inComeAndGo.
                ' ServerName always takes cobServer.Text, even when the connection was made by IP.
                For I = 0 To tmpDt.Rows.Count - 1
                    If clsComm.xFormat(tmpDt.Rows(I)(0)) <> "" Then
                        tmpRow = mTclsData.NewRow
                        tmpRow.Item("ZtBh") = "001"
                        tmpRow.Item("ZtName") = clsComm.xFormat(tmpDt.Rows(I)(1))
                        tmpRow.Item("Database") = clsComm.xFormat(tmpDt.Rows(I)(0))
                        tmpRow.Item("ServerName") = cobServer.Text
                        tmpRow.Item("DBType") = m_DataBaseType
                        tmpRow.Item("DispName") = "001|" & clsComm.xFormat(tmpDt.Rows(I)(1))
                        mTclsData.Rows.Add(tmpRow)
                    End If
                Next
                Return mTclsData
            Else
                ModPub.MsgBox("无安粮国际财务软件帐套信息!", MsgBoxStyle.Critical)
                Return tmpDt
            End If
        Catch ex As Exception
            ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return tmpDt
        End Try

    End Function

    '加载帐套
    Public Function OnLoadAcctMore() As DataTable
        ' Lists every non-system database from master's sysdatabases, then keeps those whose
        ' sysobjects hold a user table (type 'U') named DATABASE_INCOMEANDGO, in one UNION ALL
        ' query over all of them. Unlike OnLoadAcct, the database name also serves as the account
        ' name, and numbering follows result order.
        Dim mDt As DataTable = Nothing
        Dim tmpDt As DataTable = Nothing
        Dim mTclsData As DataTable
        Dim tmpConstr, tmpSql As String
        Dim tmpRow As DataRow

        Try
            mDt = Nothing
            tmpDt = Nothing
            If bolConWithServer = True Then
                tmpConstr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                tmpConstr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            'get DataBase
            tmpSql = " Select name "
            tmpSql = tmpSql + " from sysdatabases "
            ' The name is upper-cased before comparing, so the six excluded names match in any
            ' case.
            tmpSql = tmpSql + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            tmpSql = tmpSql + " Order by name "

            mFormInfo.MyP8Client.ConnectionString = tmpConstr
            mFormInfo.MyP8Client.CommandText = tmpSql
            mDt = mFormInfo.MyP8Client.GetDataTable
            tmpSql = ""

            If IsNothing(mDt) OrElse mDt.Rows.Count = 0 Then
                ModPub.MsgBox("无安粮国际财务软件帐套信息!", MsgBoxStyle.Information)
                Return tmpDt
            End If

            For I As Integer = 0 To mDt.Rows.Count - 1
                ' The separator goes before every branch except the first.
                If tmpSql <> "" Then
                    tmpSql = tmpSql + vbCrLf + " union all "
                End If

                ' The database name appears three times as literals n1 to n3, with quotes doubled,
                ' and once bracketed with ']' doubled. Only column 0 is read back.
                tmpSql = tmpSql + " select '" & Replace(clsComm.xFormat(mDt.Rows(I)(0)), "'", "''") & "' n1"
                tmpSql = tmpSql + ",'" & Replace(clsComm.xFormat(mDt.Rows(I)(0)), "'", "''") & "' n2"
                tmpSql = tmpSql + ",'" & Replace(clsComm.xFormat(mDt.Rows(I)(0)), "'", "''") & "' n3"

                tmpSql = tmpSql + " from [" & Replace(clsComm.xFormat(mDt.Rows(I)(0)), "]", "]]") & "].dbo.sysobjects "
                tmpSql = tmpSql + " where upper(name) like 'DATABASE_INCOMEANDGO' and type ='U'"
            Next

            ' order by 1 is added once, after the last branch, so it sorts the whole union.
            If tmpSql <> "" Then
                tmpSql = tmpSql + " order by 1"
            End If

            If tmpSql = "" Then
                ModPub.MsgBox("无安粮国际财务软件帐套信息！", MsgBoxStyle.Information)
                Return mDt
            End If

            mFormInfo.MyP8Client.ConnectionString = tmpConstr
            mFormInfo.MyP8Client.CommandText = tmpSql
            tmpDt = mFormInfo.MyP8Client.GetDataTable

            mTclsData = New DataTable
            mTclsData.TableName = "AcctData"
            mTclsData.Columns.Add("ZtBh")
            mTclsData.Columns.Add("ZtName")
            mTclsData.Columns.Add("Database")
            mTclsData.Columns.Add("ServerName")
            mTclsData.Columns.Add("DBType")
            mTclsData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            mTclsData.Columns.Add("DispName")

            If IsNothing(tmpDt) OrElse tmpDt.Rows.Count = 0 Then
                ModPub.MsgBox("无安粮国际财务软件帐套信息!", MsgBoxStyle.Information)
                Return mDt
            End If

            ' ZtBh is the row position plus one in three digits, so the third row gets "003" and
            ' DispName "003|" plus the name. A skipped empty row still uses up its number, which
            ' leaves a gap.
            For I As Integer = 0 To tmpDt.Rows.Count - 1
                If clsComm.xFormat(tmpDt.Rows(I)(0)) <> "" Then
                    tmpRow = mTclsData.NewRow
                    tmpRow.Item("ZtBh") = Format(I + 1, "000")
                    tmpRow.Item("ZtName") = clsComm.xFormat(tmpDt.Rows(I)(0))
                    tmpRow.Item("Database") = clsComm.xFormat(tmpDt.Rows(I)(0))
                    tmpRow.Item("ServerName") = cobServer.Text
                    tmpRow.Item("DBType") = m_DataBaseType
                    tmpRow.Item("DispName") = Format(I + 1, "000") + "|" & clsComm.xFormat(tmpDt.Rows(I)(0))
                    mTclsData.Rows.Add(tmpRow)
                End If
            Next
            Return mTclsData
        Catch ex As Exception
            ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return mDt
        End Try
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim tmpMax, tmpMin As Integer

        Dim tmpSql As String
        Dim mTclsData As DataTable
        ' The base year list is first reset with (0, 0) before querying.
        MyBase.OnLoadYear(0, 0)
        Try
            tmpSql = ""
            ' Years come from voucher header dates. With order by 1, the first row is the earliest
            ' year and the last row the latest, and these become the range passed to the base.
            ' When WarrentForm has no rows, both stay 0 and the base gets (0, 0) after a message.
            tmpSql = "Select distinct year([dat])"
            tmpSql = tmpSql + " from WarrentForm order by 1"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = tmpSql
            mTclsData = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(mTclsData) OrElse mTclsData.Rows.Count = 0 Then
                ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Else
                tmpMin = CType(mTclsData.Rows(0)(0), Integer)
                tmpMax = CType(mTclsData.Rows(mTclsData.Rows.Count - 1)(0), Integer)
            End If
            MyBase.OnLoadYear(tmpMin, tmpMax)
        Catch ex As Exception
            ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Periods are the distinct months that have vouchers in mFormInfo.iBegYear, and that year
        ' is also stored in CurYear. A month with no vouchers is missing, so vouchers only in
        ' months 1, 2 and 5 give the list 1, 2, 5. An empty year passes an empty list after a
        ' message.
        MyBase.OnLoadPeriod(Nothing)
        Dim mTclsData As DataTable
        Dim tmpSql As String
        Dim tmpList As New ArrayList
        tmpSql = ""
        CurYear = mFormInfo.iBegYear

        tmpSql = "Select distinct month([dat])"
        tmpSql = tmpSql + " from WarrentForm "
        tmpSql = tmpSql + " Where year([dat]) = " & CurYear
        tmpSql = tmpSql + " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpSql
        mTclsData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mTclsData) OrElse mTclsData.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For I As Integer = 0 To mTclsData.Rows.Count - 1
                tmpList.Add(mTclsData.Rows(I)(0))
            Next
        End If
        MyBase.OnLoadPeriod(tmpList)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Rebuilds the tree from scratch with one top-level node per account row: its text is
        ' column 5 (DispName) and its Tag is the DataRow. The first account is then selected. A
        ' load type other than Acct or AcctMore leaves mDt Nothing and the tree empty.
        MyBase.OnLoadTree(Nothing)
        Try
            m_DataBaseType = mFormInfo.eDataBaseType
            TVItems.Nodes.Clear()
            Dim mDt As DataTable = Nothing
            If m_eLoadType = eLoadType.Acct Then
                mDt = OnLoadAcct()
            ElseIf m_eLoadType = eLoadType.AcctMore Then
                mDt = OnLoadAcctMore()
            End If
            If IsNothing(mDt) Then Exit Sub
            Dim Nod As TreeNode
            For I As Integer = 0 To mDt.Rows.Count - 1
                Nod = TVItems.Nodes.Add(mDt.Rows(I).Item(5))
                Nod.Tag = mDt.Rows(I)
            Next
            TVItems.ExpandAll()
            OnSelectFristAcct(TVItems)
        Catch ex As Exception
            ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Runs only for nodes whose Tag is a DataRow. It repoints the shared client at that row's
        ' database, then reloads the years and then the periods for it.
        Dim mDatabase As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. A checked leaf whose Tag is a DataRow is exported at once
    ''' through iniTranPar, and any other node is descended into, so a checked node with children is
    ''' not itself exported. Results of the recursive calls are discarded, so the return value
    ''' reflects only checked leaves at the top level.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Takes the company name as the part after the first '|' in the node text, so "001|Name"
        ' gives "Name". A text without '|' is used whole after trimming, and any text after a
        ' second '|' is dropped.
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' The connection must point at this account's database before the base batch runs, since
        ' the export queries go through mFormInfo.MyP8Client without a database prefix.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Returns at once when OnCheckInput fails. Otherwise it creates the one-bar progress
        ' shared by every export step and sets its step count. It then exports each checked
        ' account through GetNode and reports the batch as done.
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim objProStep As New p8Form.clsProStep(Me)
        Call pAvi.xSetProgressStep(objProStep.OnGetSetp)
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolTran As Boolean = False
        ' The export settings are read from the globals again at the start of each run.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 5

        bolTran = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The definition file gets the period count EndPeriod - BegPeriod + 1, so periods 3 to 5
        ' give 3. A failure here returns before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, _
                                      sExportPath, _
                                      mFormInfo.eDataBaseType, _
                                      iExportInfo, _
                                      EndPeriod - BegPeriod + 1, _
                                      CurYear, _
                                      BegPeriod, _
                                     EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' A step that returns False ends the export before the later ones, and the method
        ' returns False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then

            ' Steps run in a fixed order: periods, auxiliary types, auxiliary items, accounts,
            ' balances, vouchers. Only the types chosen in the export file list run.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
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

        ' Also reached when the finance category is not selected. Then only the definition file is
        ' written, and the method still returns True.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim strSql As String = ""
        OnTranPeriod = False
        ' Exports monthly periods for CurYear with the fixed arguments 12 and 0 and the shared
        ' client. Here and in the steps below, a stop reported by the progress makes the step
        ' return False after its file was written, so no later step runs.
        If mExportClass.xExportPeriod(sExportPath, _
                                  clsComm.ePeriodType.iPeriodMonth, _
                                          12, _
                                  0, _
                                  CurYear, _
                                  pAvi, _
                                  mFormInfo.MyP8Client) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Sets iMaxProjectCount to 5, the five auxiliary type columns that OnTranAccount emits.
    ''' OnTranAccount, OnTranGLBal and OnTranGLVoucher pass this value to the export; OnMyTranProc
    ''' also sets it to 5, so they get 5 even if the auxiliary type file is not selected.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 5

        ' Each branch returns one row only when its table has rows, since distinct collapses the
        ' constant pair, so an empty table leaves its type out. The codes in the first column are
        ' the ones OnTranProject and OnTranAccount emit, and order by 1 sorts by them.
        strSql = "SELECT distinct 'gcode','商品' FROM Goods "
        strSql = strSql + " union all SELECT distinct 'DepCode', '部门' FROM Department "
        strSql = strSql + " union all SELECT distinct 'csetcode', '固定资产' FROM Substance "
        strSql = strSql + " union all SELECT distinct 'comcode','往来单位' FROM Custom "
        strSql = strSql + " union all SELECT distinct 'empcode','雇员' FROM Employee "
        strSql = strSql + " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportProjectType, _
                                       mFormInfo.MyP8Client, strSql, _
                                       pAvi, _
                                       False, 1) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSql As String = ""
        OnTranProject = False

        ' Lists every row of the five auxiliary tables as type code, item code, name, an empty
        ' string and two constant 1s. Without distinct, duplicate codes are kept. Sorting by type
        ' code, then item code keeps the items of one type together.
        strSql = " SELECT 'gcode',gcode, gname,'',1,1 FROM Goods "
        strSql = strSql + " union all SELECT 'DepCode', DepCode, DepName, '' , 1, 1 FROM Department "
        strSql = strSql + " union all SELECT 'csetcode', csetcode, csetname ,'',1,1 FROM Substance "
        strSql = strSql + " union all SELECT 'comcode',ccode, cname,'',1,1 FROM Custom "
        strSql = strSql + " union all SELECT 'empcode',empcode, empname,'',1,1 FROM Employee "
        strSql = strSql + " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportProject, _
                                       mFormInfo.MyP8Client, strSql, _
                                       pAvi, _
                                       False, 1) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSql As String = ""
        OnTranAccount = False

        ' One row per account with grade above 0. Column 5 counts the attached auxiliary types by
        ' adding the five display flags, with a missing link counted as 0. The next five columns
        ' hold a type code where display is 1, else ''. An account linked to goods and departments
        ' gives 2, 'gcode', 'DepCode', '', '', ''.
        strSql = " SELECT f.subcode,f.subname,f.group_id,1,"
        strSql = strSql + " isnull(s1.display,0)+isnull(s2.display,0)+isnull(s3.display,0)+isnull(s4.display,0)+isnull(s5.display,0),"
        strSql = strSql + " case when s1.display=1 then 'gcode' else '' end, "
        strSql = strSql + " case when s2.display=1 then 'DepCode' else '' end,"
        strSql = strSql + " case when s3.display=1 then 'csetcode' else '' end,"
        strSql = strSql + " case when s4.display=1 then 'comcode' else '' end,"
        ' The parent code comes from PriorCode when a graded parent exists, else ''. The last
        ' column is 1 for an account that no graded account names as PriorCode, and 0 otherwise.
        strSql = strSql + " case when s5.display=1 then 'empcode' else '' end,isnull(f1.SubCode,''),f.grade,"
        strSql = strSql + " (select case when count(*)>0 then 0 else 1 end  from FSubject where PriorCode=f.subcode and grade>0) "
        strSql = strSql + " FROM FSubject f  "
        strSql = strSql + " left outer JOIN FSubject f1 on f.PriorCode = f1.SubCode and f1.grade>0 "
        strSql = strSql + " left outer JOIN SubjectWarrent s1 on f.SubCode = s1.Subject and rtrim(s1.fieldname)='gcode' "
        strSql = strSql + " left outer JOIN SubjectWarrent s2 on f.SubCode = s2.Subject and rtrim(s2.fieldname)='depcode' "
        strSql = strSql + " left outer JOIN SubjectWarrent s3 on f.SubCode = s3.Subject and rtrim(s3.fieldname)='csetcode' "
        strSql = strSql + " left outer JOIN SubjectWarrent s4 on f.SubCode = s4.Subject and rtrim(s4.fieldname)='comcode' "
        strSql = strSql + " left outer JOIN SubjectWarrent s5 on f.SubCode = s5.Subject and rtrim(s5.fieldname)='empcode' "
        strSql = strSql + " where f.grade>0 order by 1"

        ' Written in the iExportAccount2 layout with up to iMaxProjectCount auxiliary columns.
        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportAccount2, _
                                       mFormInfo.MyP8Client, strSql, _
                                       pAvi, _
                                       False, iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim strSql As String = ""
        OnTranGLBal = False

        ' When OnIsZZGLBal is true, no query is built. The empty SQL string is passed once per
        ' period from BegPeriod to EndPeriod, with False for the first period and True for each
        ' later one, and a single progress step follows the loop.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For I As Integer = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, _
                                              clsExportTran.eExportFileType.iExportGLBal, _
                                              mFormInfo.MyP8Client, strSql, _
                                              pAvi, _
                                           (I > BegPeriod), 1) = False Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise opening balances come from subjectinit for CurYear as debit minus credit,
            ' with nulls as 0, so 100 debit and 30 credit give 70. The first part totals each
            ' account with empty auxiliary columns. The second totals each combination of account
            ' and the five auxiliary codes. order by 1 places both kinds of row for an account
            ' together.
            strSql = "Select subcode, '','','','','',"
            strSql = strSql + " sum(isnull(dmon,0))- sum(isnull(cmon,0)),0 "
            strSql = strSql + " from subjectinit "
            strSql = strSql + " where year(subjectinit.[dat])=" & CurYear
            strSql = strSql + " group by subcode "

            strSql = strSql + " union all "
            strSql = strSql + " Select subcode,gcode,depcode,csetcode,comcode,empcode,"
            strSql = strSql + " sum(isnull(dmon,0))- sum(isnull(cmon,0)),0 "
            strSql = strSql + " from subjectinit "
            strSql = strSql + " where year(subjectinit.[dat])=" & CurYear
            strSql = strSql + " group by subcode,gcode,depcode,csetcode,comcode,empcode "
            strSql = strSql + " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, _
                                         clsExportTran.eExportFileType.iExportGLBal, _
                                         mFormInfo.MyP8Client, strSql, _
                                         pAvi, _
                                      False, iMaxProjectCount) = False Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False

        ' One row per voucher line, joining header and lines on type, number and date. Style 23
        ' formats dates as yyyy-mm-dd, the month is emitted as its own column, and '' and 0 fill
        ' the remaining fixed columns.
        strSql = "SELECT ''"
        strSql = strSql + ",convert(varchar(10),WarrentForm.dat,23)"
        strSql = strSql + ",month(WarrentForm.dat)"
        strSql = strSql + ",WarrentForm.[char]"
        strSql = strSql + ",WarrentForm.num"
        strSql = strSql + ",0"
        strSql = strSql + ",Warrent.SubCode"
        strSql = strSql + ",Warrent.gcode"
        strSql = strSql + ",Warrent.depcode"
        strSql = strSql + ",Warrent.csetcode"
        strSql = strSql + ",Warrent.comcode"
        strSql = strSql + ",Warrent.empcode"
        strSql = strSql + ",Warrent.ext"
        strSql = strSql + ",Warrent.dmon "
        strSql = strSql + ",Warrent.cmon"
        strSql = strSql + ",0"
        strSql = strSql + ",0 "
        strSql = strSql + ",WarrentForm.marker"
        strSql = strSql + " FROM WarrentForm INNER JOIN Warrent "
        strSql = strSql + " ON WarrentForm.[char] = Warrent.[char] AND WarrentForm.num = Warrent.num AND WarrentForm.dat = Warrent.dat "
        ' Only CurYear is read, and between includes both ends, so BegPeriod 2 and EndPeriod 4
        ' take months 2, 3 and 4. Sorting by month, voucher type and number keeps the lines of one
        ' voucher together.
        strSql = strSql + " where (year(WarrentForm.dat)=" & CurYear & " ) and (month(WarrentForm.dat) between " & BegPeriod & " and " & EndPeriod & " ) "
        strSql = strSql + " order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, _
                                       clsExportTran.eExportFileType.iExportGLVoucher, _
                                       mFormInfo.MyP8Client, strSql, _
                                       pAvi, _
                                       False, iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double, and ArrayList.Contains compares with Equals. A type
        ' therefore matches only when the list holds its value as a Double.
        Return (mclsExportFileType.mArrExportFileType.Contains(Val(i)))
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Builds the null-replacement expression for a field in the syntax of m_DataBaseType, with
        ' "0" as the default replacement.
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
