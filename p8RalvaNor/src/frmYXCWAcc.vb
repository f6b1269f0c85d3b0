' Reads an Access accounting database through mFormInfo.MyP8Client and writes its periods, chart
' of accounts, balances and vouchers out through mExportClass. OnP8Start sets the form up for
' local .mdb files. OnLoadTree fills TVItems with one node per account set, each tagged with a
' six-column DataRow whose third column is the database path. Selecting a node rebuilds m_sConn
' and reloads years and then periods from the voucher table. OnTranProc walks the checked leaf
' nodes, and iniTranPar repoints the connection before each OnTranBatch. OnMyTranProc runs the
' export steps in a fixed order and stops at the first one that fails or is cancelled.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports SysProg
Imports CommLib.ModPub
Imports p8Form

Public Class frmYXCWAcc
    ''' <summary>
    ''' Carries the settings handed to the base form, and its MyP8Client is the one query client
    ''' used by every method here. OnLoadAcctFile, OnLoadTreeItem and iniTranPar all overwrite its
    ''' ConnectionString, so whichever of them ran last decides which database later queries read.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""   '输入参数
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear, and OnMyTranProc resets all three
    ''' fields from iCurYear, iBegPeriod and iEndPeriod before exporting, so the initializers only
    ''' matter before either of those runs.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType sets this to 0, and the account, voucher and single-file balance exports
    ''' pass it to xExport_ToFile.
    ''' </summary>
    Private iMaxProjectCount As Integer     '项目的最大位数(用于不足的补0)
    Private vItem As DataTable
    Private sItemValue As String
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' The base is called twice: first with Nothing, then with the filled mFormInfo. The settings
    ''' limit collection to local files, the financial export info and Access, and they use the
    ''' *.mdb pattern for both the account file and the data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile

        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "帐套文件"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件"

        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Always returns an empty list, so the base search finds nothing here.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim tmpDic As New Hashtable
        Dim vTmpArr As New ArrayList
        Return vTmpArr
    End Function
    ''' <summary>
    ''' The body is empty, so the function falls through to L0 and returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0


L0:
    End Function

    ''' <summary>
    ''' Opens the chosen file with the user ID and password text boxes and reads every row of 单位资料.
    ''' Returns an empty table with no columns when no rows come back or any error occurs.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim vTmp As New DataTable
        OnLoadAcctFile = vTmp

        Dim vTmpRow As DataRow
        Dim vResult As DataTable
        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSql As String = "select 单位名称 "
        ' The file path is echoed back as the query's second column, with single quotes doubled so
        ' it stays valid inside the SQL literal; that column becomes each row's Database value.
        sSql = sSql & ",'" & Replace(sFile, "'", "''") & "'"
        sSql = sSql & ",当前期,启用期"
        sSql = sSql & " from 单位资料"
        ' Only used to read the unit table; OnLoadTreeItem or iniTranPar replaces this connection
        ' once a node is used.
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vResult = mFormInfo.MyP8Client.GetDataTable

        Dim vData As New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(eDataBaseType)
        vData.Columns.Add("DispName")

        If IsNothing(vResult) OrElse vResult.Rows.Count = 0 Then
            MsgBox("永信财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            OnLoadAcctFile = vTmp
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To vResult.Rows.Count - 1
            ' Rows with a blank name are skipped, but numbering still follows the row index, so
            ' numbers can have gaps: if row 0 is blank, the first node is "002".
            If xFormat(vResult.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) <> "" Then
                vTmpRow = vData.NewRow
                vTmpRow("ZtBh") = Format(i + 1, "000")
                vTmpRow("ZtName") = xFormat(vResult.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                vTmpRow("Database") = xFormat(vResult.Rows(i).Item(1), iDataFormat.iString, Nothing, 0)
                vTmpRow("ServerName") = cobServer.Text
                vTmpRow("DBType") = m_DataBaseType
                ' The "number|name" form is what iniTranPar splits on "|" to recover the company
                ' name.
                vTmpRow("DispName") = Format(i + 1, "000") & "|" & xFormat(vResult.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(vTmpRow)
            End If
        Next
        OnLoadAcctFile = vData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        OnLoadAcctFile = vTmp

    End Function

    ''' <summary>
    ''' Opens no database: if the file exists it yields a single set "001" named after the file
    ''' without its extension; otherwise it returns the empty six-column table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vTmp As DataTable = Nothing
        Dim vTmpRow As DataRow
        Dim vData As New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(eDataBaseType)
        vData.Columns.Add("DispName")

        If System.IO.File.Exists(sFile) Then
            vTmpRow = vData.NewRow
            vTmpRow("ZtBh") = "001"
            vTmpRow("ZtName") = xGetFileNameWOExt(sFile)
            vTmpRow("Database") = sFile
            vTmpRow("ServerName") = cobServer.Text
            vTmpRow("DBType") = m_DataBaseType
            vTmpRow("DispName") = "001|" & xGetFileNameWOExt(sFile)
            vData.Rows.Add(vTmpRow)

        End If

        Return vData
    End Function
    ''' <summary>
    ''' The year range comes from the distinct first four characters of 凭证年月, sorted, so the first
    ''' row is the earliest year and the last row the latest. For example, rows 2019 and 2020 pass
    ''' (2019, 2020) to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iLastYear As Integer
        Dim iBegYear As Integer
        MyBase.OnLoadYear(0, 0)
        '在此处加入要装载的自己的代码

        Dim vTmpData As DataTable
        On Error GoTo L0
        Dim sSql As String = "SELECT distinct left(凭证年月,4)"
        sSql &= " FROM 凭证 "
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vTmpData = mFormInfo.MyP8Client.GetDataTable
        ' When no year can be read, the message is shown and the base gets (0, 0), because the two
        ' locals keep their default values.
        If IsNothing(vTmpData) OrElse vTmpData.Rows.Count = 0 OrElse vTmpData.Rows(0).Item(0) <= 0 Then
            MsgBox("永信财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = vTmpData.Rows(0).Item(0)
            iLastYear = vTmpData.Rows(vTmpData.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        OnLoadYear = False
    End Function

    ''' <summary>
    ''' Queries over the connection that OnLoadTreeItem already set, and assigns no connection
    ''' itself. The distinct last two characters of 凭证年月 within CurYear become the period list. If
    ''' none are found, the base gets an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim vTmpData As DataTable = Nothing
        Dim vResult As New ArrayList
        CurYear = mFormInfo.iBegYear
        '加载期间
        Dim sSql As String = "SELECT distinct right(凭证年月,2)"
        sSql &= " From 凭证  "
        sSql &= " where left(凭证年月,4)=" & CurYear
        sSql &= " order by 1"
        mFormInfo.MyP8Client.CommandText = sSql
        vTmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTmpData) OrElse vTmpData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To vTmpData.Rows.Count - 1
                vResult.Add(vTmpData.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(vResult)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Loads the set list the way the collect style asks for. Each node's text is column 5
    ''' (DispName), and its Tag keeps the whole row for OnLoadTreeItem and iniTranPar. The first set
    ''' is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim vData As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            vData = OnLoadAcctFile(sFile)
        Else
            vData = OnLoadDataFile(sFile)
        End If
        Dim i As Integer
        For i = 0 To vData.Rows.Count - 1
            Dim iNode As TreeNode = TVItems.Nodes.Add(vData.Rows(i)(5))
            iNode.Tag = vData.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Ignores nodes whose Tag is not a DataRow. Column 2 is the database path. With
    ''' bolConWithServer it uses the configured AcctServer, otherwise the IP, instance and port
    ''' boxes, and in both cases the AcctUid and AcctPwd credentials.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                           mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                             txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn


            ' Years load before periods, and both use the connection just assigned.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    ''' <summary>
    ''' Recursive walk from the TreeView. A node that is checked, has no children and carries a
    ''' DataRow runs a full transfer through iniTranPar; any other node is descended into. The
    ''' result is True only when a direct child qualified, and recursive results are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each iChildNode As TreeNode In e.Nodes
            If iChildNode.Checked AndAlso iChildNode.Nodes.Count = 0 AndAlso _
                        iChildNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(iChildNode)
            Else
                GetNode(iChildNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account set for export. "001|Acme" gives sCompanyName "Acme", and text without
    ''' "|" is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' Unlike OnLoadTreeItem, this takes its credentials from txtUID and txtPWD and passes no
        ' server name in the server branch.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                           "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                         txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Runs against the connection set just above, so each checked set is exported from its own
        ' database.
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops early when OnCheckInput fails. One single-bar progress object is shared through
    ''' mFormInfo.TranPgr and sized from clsProStep before the tree walk. OnTranBatchOK runs once,
    ''' after every checked set has gone through OnTranBatch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim iProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(iProStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' The master file is written first, with EndPeriod - BegPeriod + 1 as its period count;
    ''' periods 3 to 5 give 3. Each later step runs only if its file type was chosen. The first step
    ''' that returns False ends the function with False, so OnExportOK is skipped.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim isOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        isOK = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' All six steps run only when the financial export info was selected, and they keep the
        ' order shown.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then  '基础信息
            ''期间
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ''项目大类
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            ''项目档案
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            ''科目
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            ''科目余额
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            ''凭证
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        isOK = True

        Return isOK


    End Function
    ''' <summary>
    ''' Writes 12 monthly periods for CurYear. A cancelled progress bar returns False, which stops
    ''' OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Writes an empty project-type file instead of reading the source, and resets iMaxProjectCount
    ''' to 0 for the exports that follow.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0
        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProjectType, pAvi) = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Like the project types, projects are written as an empty file.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        OnTranProject = False
        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProject, pAvi) = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Builds the chart of accounts. The account type is the first character of the code, and the
    ''' balance direction is 1 for 借 and -1 otherwise. The quantity column is fixed at 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = ""
        sSql &= "SELECT b.科目编码"
        sSql = sSql & ",b.科目名称" '科目名称
        sSql = sSql & ",left(b.科目编码,1)" '科目类型
        sSql = sSql & ",iif(b.余额方向='借',1,-1) " '余额方向
        sSql = sSql & ",0" '期初数量
        ' The parent code is this code cut to the length of the account one level up whose code is
        ' a prefix of it. For example, 100201 at level 3 with 1002 at level 2 gives left("100201",
        ' 4) = "1002". Level 1 gets an empty parent.
        sSql = sSql & ",iif(b.级次=1,'',left(b.科目编码,(SELECT LEN(科目编码) FROM 科目 WHERE b.科目编码 LIKE 科目编码 + '%' and 级次=b.级次-1)))"  '上级科目
        sSql = sSql & ",b.级次" '科目级别
        ' Marked as detail (1) when no other code starts with this one and sorts after it, so 1002
        ' with 100201 present gets 0.
        sSql = sSql & ",(SELECT iif(count(*)=0,1,0) FROM 科目 WHERE 科目编码 LIKE b.科目编码 + '%' and 科目编码>b.科目编码)"  '是否明细
        sSql = sSql & " FROM 科目 b"
        sSql = sSql & " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, _
                                    sSql, _
                                    pAvi, _
                                    False, _
                                    iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranAccount = True

    End Function
    ''' <summary>
    ''' OnIsZZGLBal chooses between two modes. One writes per-period opening balances and movements
    ''' for every period in the range; the other writes only the opening balance before BegPeriod.
    ''' Balances are multiplied by the direction, so credit balances come out negative.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJ) , SUM(V.DFLJ) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql = sSql & " FROM ( "
                sSql = sSql & " select b.科目编码 as KMDM , "
                ' The first half of the union sums this period's debit and credit movements from
                ' 金额账册 for the year-month key, for example 2020 & "04" = "202004".
                sSql = sSql & i & " AS QJ "
                sSql = sSql & " ,0 as QCYE"
                sSql = sSql & " ,0 AS QCSL"
                sSql = sSql & " ,sum(a.借方金额) AS JFLJ "
                sSql = sSql & " ,sum(a.贷方金额) AS DFLJ "
                sSql = sSql & " ,sum(a.借方数量) AS JFLJSL "
                sSql = sSql & " ,sum(a.贷方数量) AS DFLJSL "
                sSql = sSql & "  FROM 金额账册 a ,科目 b"
                sSql = sSql & " where a.科目=b.id  and a.年月='" & CurYear & Format(i, "00") & "'"
                sSql = sSql & " Group By b.科目编码 "
                sSql = sSql & " union all "
                ' The opening balance is the previous month's balance. For period 1 that means
                ' December of the prior year, so for 2020 it reads "201912"; for period 4 it reads
                ' "202003".
                If i = 1 Then
                    sSql = sSql & " select b.科目编码 as KMDM , "
                    sSql = sSql & i & " AS QJ "
                    sSql = sSql & " ,sum(a.余额*iif(b.余额方向='借',1,-1)) as QCYE"
                    sSql = sSql & " ,sum(a.数量余额) AS QCSL"
                    sSql = sSql & " ,0 AS JFLJ "
                    sSql = sSql & " ,0 AS DFLJ "
                    sSql = sSql & " ,0 AS JFLJSL "
                    sSql = sSql & " ,0 AS DFLJSL "
                    sSql = sSql & "  FROM 金额账册 a ,科目 b"
                    sSql = sSql & " where a.科目=b.id  and a.年月='" & CurYear - 1 & Format(12, "00") & "'"
                    sSql = sSql & " Group By b.科目编码 "
                Else
                    sSql = sSql & " select b.科目编码 as KMDM , "
                    sSql = sSql & i & " AS QJ "
                    sSql = sSql & " ,sum(a.余额*iif(b.余额方向='借',1,-1)) as QCYE"
                    sSql = sSql & " ,sum(a.数量余额) AS QCSL"
                    sSql = sSql & " ,0 AS JFLJ "
                    sSql = sSql & " ,0 AS DFLJ "
                    sSql = sSql & " ,0 AS JFLJSL "
                    sSql = sSql & " ,0 AS DFLJSL "
                    sSql = sSql & "  FROM 金额账册 a ,科目 b"
                    sSql = sSql & " where a.科目=b.id  and a.年月='" & CurYear & Format(i - 1, "00") & "'"
                    sSql = sSql & " Group By b.科目编码 "
                End If
                sSql = sSql & " )V "
                ' The outer group merges the movement row and the opening row of each account into
                ' one row per account for the period.
                sSql = sSql & " GROUP BY V.KMDM"
                sSql = sSql & " order by 1,2"

                ' The flag is False only for the first period in the range and True for every
                ' later one, so all periods go into the same balance file. This branch calls
                ' xAddStep once, after the loop.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                                              sSql, pAvi, (i > BegPeriod), 1, "") = False Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            ' Same prior-month rule, applied once: with BegPeriod 1 in 2020 it reads "201912", and
            ' with BegPeriod 4 it reads "202003". Only the code, signed balance and quantity
            ' balance are exported.
            If BegPeriod = 1 Then
                sSql = "select b.科目编码"
                sSql = sSql & ",a.余额*iif(b.余额方向='借',1,-1)"
                sSql = sSql & ",a.数量余额"
                sSql = sSql & " FROM 金额账册 a ,科目 b"
                sSql = sSql & " where a.科目=b.id "
                sSql = sSql & " and a.年月='" & CurYear - 1 & Format(12, "00") & "'"
                sSql = sSql & " ORDER BY 1"
            Else
                sSql = "select b.科目编码"
                sSql = sSql & ",a.余额*iif(b.余额方向='借',1,-1)"
                sSql = sSql & ",a.数量余额"
                sSql = sSql & " FROM 金额账册 a ,科目 b"
                sSql = sSql & " where a.科目=b.id "
                sSql = sSql & " and a.年月='" & CurYear & Format(BegPeriod - 1, "00") & "'"
                sSql = sSql & " ORDER BY 1"
            End If
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                                sSql, _
                                pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            End If
        End If


        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Joins voucher headers, their lines and the accounts, limited to CurYear and the period range
    ''' on 凭证年月. The first column is always NULL, and the month is taken from the voucher date.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False

        sSql = "SELECT NULL"
        sSql = sSql & ",a.日期"
        sSql = sSql & ",month(a.日期)"
        sSql = sSql & ",a.凭证类别"
        sSql = sSql & ",a.凭证月编号"
        sSql = sSql & ",a.附件"
        sSql = sSql & ",c.科目编码"
        sSql = sSql & ",b.摘要"
        sSql = sSql & ",b.借方金额"
        sSql = sSql & ",b.贷方金额"
        sSql = sSql & ",b.借方数量"
        sSql = sSql & ",b.贷方数量"
        sSql = sSql & ",a.记账"
        sSql = sSql & " FROM 凭证 a,凭证分录 b,科目 c"
        sSql = sSql & " where a.id=b.单据id and c.id=b.科目"
        sSql = sSql & " and left(凭证年月,4)=" & CurYear
        sSql = sSql & " and right(凭证年月,2) between " & BegPeriod & " and " & EndPeriod
        ' Sorting by month, voucher category and monthly number keeps the lines of one voucher
        ' next to each other in the output.
        sSql = sSql & " order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
                                    sSql, _
                                    pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' True when the file type's numeric value is in the list of file types the user chose to
    ''' export.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


End Class
