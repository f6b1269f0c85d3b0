' Lets the user pick finance accounts held in SQL Server databases and export their periods,
' project types, projects, account codes, balances and vouchers through the shared export class.
' OnLoadAcctMore discovers the accounts, and OnLoadTree turns them into one tree node per account,
' with the account's row stored in the node's Tag. Selecting a node rebuilds the connection string
' and reloads the years and periods. OnTranProc walks the checked nodes, points the shared client
' at each account's database and starts a batch. OnMyTranProc writes the define file and runs the
' enabled export steps in a fixed order, using the year, period range and project count kept in
' fields.
Imports CommLib

Partial Public Class frmCLTJSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the form's settings and the shared database client; each query below sets the client's
    ''' ConnectionString before its CommandText.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the table built by OnLoadAcctMore, read by position: index 2 is the database name and
    ''' index 6 the unit name.
    ''' </summary>
    Dim vAcct As DataRow '常隆天健帐套信息
    Dim pAvi As CommLib.clsProgress '进度条
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Seeded from the shared year and period values and refreshed from them at the start of
    ''' OnMyTranProc; OnLoadPeriod sets the period pair to 1 and 12.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Replaced with the form's database type in OnLoadTree, before the account rows copy it into
    ''' their DBType column.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, single-period balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable '存放院内医嘱项目
    Dim sItemValue As String
    ''' <summary>
    ''' Connection to the selected account database; OnLoadYear reads through it, so it must be set
    ''' first.
    ''' </summary>
    Dim m_sConn As String
    Dim mDBName As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called first with Nothing and then with the filled info, so it receives the
        ' database collection type, the finance-only export choice and the SQL Server-only
        ' database type.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '自动执行
        On Error GoTo L0
        ' Every path returns False; the error label also falls through with the default False.
        Return False
L0:
    End Function
    ''加载帐套信息
    Public Function OnLoadAcctMore() As DataTable
        ' Finds accounts in three queries against master. It lists the user databases, keeps those
        ' holding a user table named ZW_PJ, then reads ZtId, DwName and ZTname from each kept
        ' database's SysTem table. tmpAcct stays Nothing, so every early exit and the error path
        ' return Nothing, which OnLoadTree treats as no accounts.
        On Error GoTo L0
        Dim vAcctMaster As DataTable = Nothing '查找PUBS,MASTER,NORTHWIND,MSDB,MODEL,TEMPDB帐套
        Dim vAcctZTInfo As DataTable = Nothing '常隆帐套的user
        Dim vAcctData As DataTable = Nothing '常隆各帐套的DATABASE
        Dim tmpAcct As DataTable = vAcctMaster
        Dim sConn As String
        ' Connects either by server name alone or by IP, instance and port, with the same user and
        ' password.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim sSql As String = "" '查找帐套信息

        sSql = ""
        sSql = " Select name "
        sSql += " from sysdatabases "
        ' System databases and the listed ones are excluded by an upper-case comparison, so their
        ' letter case does not matter.
        sSql += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSql += " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql


        vAcctZTInfo = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If IsNothing(vAcctZTInfo) OrElse vAcctZTInfo.Rows.Count = 0 Then
            ModPub.MsgBox("无常隆天健财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return tmpAcct
        End If
        ' Builds one SELECT per database joined by UNION ALL; a database without the table adds no
        ' row. Names are quoted both ways: x'y becomes the literal 'x''y' and a]b becomes [a]]b].
        For i As Integer = 0 To vAcctZTInfo.Rows.Count - 1 Step 1
            If sSql <> "" Then
                sSql += " Union All "
            End If
            sSql += " select '" & Replace(clsComm.xFormat(vAcctZTInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            sSql += " from [" & Replace(clsComm.xFormat(vAcctZTInfo.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "
            sSql += " where upper(name) ='ZW_PJ' and type ='U'"
        Next
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql


        vAcctData = mFormInfo.MyP8Client.GetDataTable()

        sSql = ""
        If IsNothing(vAcctData) = True OrElse vAcctData.Rows.Count = 0 Then
            ModPub.MsgBox("无常隆天健财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return tmpAcct
        End If
        For i As Integer = 0 To vAcctData.Rows.Count - 1 Step 1
            If sSql <> "" Then
                sSql += vbCrLf & " Union All " & vbCrLf
            End If
            ' Each row comes out as database name, ZtId, DwName and ZTname, in that order; the
            ' loop below reads the columns by these positions, and "order by 1" sorts the rows by
            ' database name.
            sSql += " select distinct '" & Replace(clsComm.xFormat(vAcctData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "',ZtId "
            sSql += ",DwName"
            sSql += ",ZTname"
            sSql += " from [" & Replace(clsComm.xFormat(vAcctData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.SysTem "
        Next
        If sSql <> "" Then
            sSql += " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql


        vAcctMaster = mFormInfo.MyP8Client.GetDataTable()
        ' The column order is relied on elsewhere: index 5 labels tree nodes, and indexes 2 and 6
        ' supply the database and the unit name.
        OnLoadAcctMore = New DataTable
        With OnLoadAcctMore
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
            .Columns.Add("DispName")
            .Columns.Add("DWMC")
        End With
        ' On no rows, the new empty table is dropped and Nothing is returned.
        If IsNothing(vAcctMaster) = True OrElse vAcctMaster.Rows.Count = 0 Then
            ModPub.MsgBox("无常隆天健财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return tmpAcct
        End If
        For i As Integer = 0 To vAcctMaster.Rows.Count - 1 Step 1
            ' Rows with an empty database name are skipped.
            If clsComm.xFormat(vAcctMaster.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim iRow As DataRow = OnLoadAcctMore.NewRow
                iRow("ZtBh") = clsComm.xFormat(vAcctMaster.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ZtName") = clsComm.xFormat(vAcctMaster.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("Database") = clsComm.xFormat(vAcctMaster.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ServerName") = cobServer.Text
                iRow("DBType") = m_DataBaseType
                ' ZtId 001 with ZTname Main gives "001|Main", the node label that iniTranPar later
                ' splits on "|".
                iRow("DispName") = clsComm.xFormat(vAcctMaster.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(vAcctMaster.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("DWMC") = clsComm.xFormat(vAcctMaster.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                OnLoadAcctMore.Rows.Add(iRow)
            End If
        Next
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return tmpAcct
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        ' Reads the distinct years in Sys_Date of the selected account; because they are sorted,
        ' the first row is the earliest and the last the latest.
        Dim iFirstYear As Integer
        Dim iLastYear As Integer
        Dim sSql As String = ""


        sSql = "Select distinct year0"
        sSql += " from Sys_Date"
        sSql += " order by 1"


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim vAcctPeriod As DataTable = mFormInfo.MyP8Client.GetDataTable

        ' With no rows, both years stay 0 and the base receives the range 0 to 0 after the
        ' message.
        If IsNothing(vAcctPeriod) = True OrElse vAcctPeriod.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iFirstYear = CInt(vAcctPeriod.Rows(0).Item(0))
            iLastYear = CInt(vAcctPeriod.Rows(vAcctPeriod.Rows.Count - 1).Item(0))
        End If
        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriod1 As New ArrayList
        ' Periods are always 1 to 12 whatever the year, and OnMyTranProc later overwrites this
        ' pair from the shared values.
        Dim iPeriod As Integer = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For j As Integer = BegPeriod To EndPeriod Step 1
            arrPeriod1.Add(j)
        Next
        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''加载树结构
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        ' Copied before OnLoadAcctMore runs, so each account row records the current database
        ' type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim myData As DataTable = Nothing

        myData = OnLoadAcctMore()
        If IsNothing(myData) Then Exit Sub
        For i As Integer = 0 To myData.Rows.Count - 1 Step 1
            ' Labels the node with DispName (index 5) and keeps the whole row in Tag for
            ' OnLoadTreeItem, iniTranPar and OnTranProc.
            Dim mNode As TreeNode = TVItems.Nodes.Add(myData.Rows(i).Item(5))
            mNode.Tag = myData.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSql As String = ""
        ' Nodes whose Tag is not an account row are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            ' The unit name is preferred; the node label is used only when it is empty.
            If vAcct(6) <> "" Then
                txtCustName.Text = vAcct(6)
            Else
                txtCustName.Text = e.Text
            End If
            '定义连接
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            ' Set before OnLoadYear, which queries Sys_Date through m_sConn.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    Private Function GetNode(ByVal e) As Boolean
        ' Walks the tree depth-first. A checked leaf holding an account row starts a batch through
        ' iniTranPar, and any other node is searched recursively. The result is True when such a
        ' leaf sits directly under e.
        For Each node As TreeNode In e.Nodes
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                '排除第一级的东西,必须是DataRow类型
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        ' Takes the second "|"-separated piece, trimmed: "001|Main" gives "Main" and "a|b|c" gives
        ' "b"; a label without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '定义连接
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing runs unless the input check passes.
        If Not OnCheckInput() Then Exit Function
        '定义进度条

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '定义步长
        Dim pStep As New p8Form.clsProStep(Me)
        ' The progress bar's step count comes from clsProStep for this form.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        ' Only top-level nodes are visited; each checked one gets its own batch against its own
        ' database, using the unit name or else the node label as the company name.
        For i As Integer = 0 To TVItems.Nodes.Count - 1 Step 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                If vAcct(6) <> "" Then
                    sCompanyName = vAcct(6)
                    txtCustName.Text = sCompanyName
                Else
                    sCompanyName = TVItems.Nodes(i).Text
                    txtCustName.Text = sCompanyName
                End If
                If bolConWithServer = True Then
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                MyBase.OnTranBatch()
            End If
        Next
        ' Runs once, after every checked account has had its batch.
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Reloads the year, period range, export path and export choices from the shared values,
        ' so changes made after loading take effect.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        '创建主文件

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is the inclusive range, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
                                  sExportPath, _
                                  mFormInfo.eDataBaseType, _
                                  iExportInfo, _
                                  EndPeriod - BegPeriod + 1, _
                                  CurYear, BegPeriod, EndPeriod, _
                                  "", 0L, 0L, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Steps run in this order, each only if its file type is selected; the first failure
        ' returns False and skips OnExportOK.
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
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods for CurYear, whatever the chosen range.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' Reset here so the later account, balance and voucher exports receive 0.
        iMaxProjectCount = 0
        ' An empty query is passed, so the export class supplies the content for this file type.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function

    Private Function OnTranAccount() As Boolean

        Dim sSql As String = ""
        OnTranAccount = False


        ' The account nature is the code's first character (1001 gives "1"), and the direction is
        ' 1 when CD_C is 借 and -1 otherwise.
        sSql = "SELECT CODE AS 科目代码"
        sSql += ",CNAME AS 科目名称"
        sSql += ",LEFT(CODE,1) AS 科目性质"
        sSql += ",CASE  WHEN CD_C ='借' THEN 1 ELSE -1 END AS 借贷方向 "
        sSql += ",0"
        sSql += " FROM Zw_Code"
        sSql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function
    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = ""
        OnTranGLBal = False
        '没有年初金额的帐套，根据期初余额建立辅助账
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod Step 1
                sSql = "SELECT A.CODE AS 科目代码,"
                sSql &= CStr(i)
                ' The opening amount is signed by direction: je0 of 500 on an account whose CD_C
                ' is not 借 exports as -500.
                sSql += " ,A.je0*(CASE  WHEN B.CD_C ='借' THEN 1 ELSE -1 END) AS 期初余额 "
                sSql += " ,A.sl0"
                sSql += " ,A.je1"
                sSql += " ,A.je2"
                sSql += " ,A.sl1"
                sSql += " ,A.sl2"
                sSql += " FROM dbo.Zw_Yeb A ,dbo.Zw_Code B"
                sSql += " WHERE A.CODE=B.CODE AND A.MONTH0=" & i
                sSql += " AND A.year0=" & CurYear
                sSql += " ORDER BY 1"
                ' For periods 3 to 5 this makes three calls, with the flag False for period 3 and
                ' True for 4 and 5.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()

        Else

            ' Otherwise only the signed opening balance of BegPeriod is exported, in a single
            ' query.
            sSql = "SELECT A.CODE AS 科目代码"
            sSql += ",A.JE0*(CASE  WHEN B.CD_C ='借' THEN 1 ELSE -1 END) AS 期初余额 "
            sSql += ",0"
            sSql += " FROM dbo.Zw_Yeb A ,dbo.Zw_Code B"
            sSql += " WHERE A.CODE=B.CODE AND A.MONTH0=" & BegPeriod
            sSql += " AND A.year0=" & CurYear
            sSql += " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = "SELECT NULL" '编号
        ' Style 23 formats the date as yyyy-mm-dd; the first column is left NULL.
        sSql += ",CONVERT(VARCHAR(10),A.DATE0,23)" ''日期
        sSql += ",A.MONTH0 AS 会计期间" ''会计期间
        sSql += ",A.PZLB AS 凭证类型" ''凭证类型
        sSql += ",A.NOID AS 凭证号码" ''凭证号码
        sSql += ",A.FJ AS 附件张数" ''附件张数
        sSql += ",B.CODE AS 科目代码" ''科目代码
        sSql += ",B.ZY AS 凭证摘要" ''凭证摘要
        sSql += ",B.JE1 AS 借方金额" ''借方金额
        sSql += ",B.JE2 AS 贷方金额" ''贷方金额
        sSql += ",B.SL1 AS 借方数量" ''借方数量
        sSql += ",B.SL2 AS 贷方数量" ''贷方数量
        sSql += ",A.ZBR AS 制单人" ''制单人
        sSql += " FROM dbo.Zw_Head A ,dbo.Zw_List B "
        ' Joins each voucher header to its lines by ID and IDID, keeping CurYear and months
        ' BegPeriod to EndPeriod inclusive; ordering by period, type and number keeps each
        ' voucher's lines together.
        sSql += " WHERE A.ID=B.IDID" & _
        " AND A.YEAR0= " & CurYear & _
        " AND A.MONTH0 BETWEEN " & BegPeriod & " AND " & EndPeriod & _
        " ORDER BY 3,4,5  "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when this file type is in the list of chosen export files.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a field in the database's null fallback, defaulting to "0".
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
