' Reads the account sets of a locally installed, Access-based accounting program and exports their
' general-ledger data through the shared export class. OnP8Start and the registry search locate
' the account-set list file. OnLoadTree turns its sm_accbook rows, or a single chosen .mdb, into
' tree nodes whose Tag is a DataRow with the data file path in column 2. Selecting a node builds
' the connection string and then loads years and periods, in that order. OnTranProc walks the
' checked nodes and reconnects for each one. OnMyTranProc runs the define file first and then each
' selected export in a fixed order.
Imports CommLib
Imports CommLib.DBExpand

Public Class frmSD3xAcc
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set being worked on; OnLoadTreeItem and iniTranPar both set it from a
    ''' node's Tag.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer            '取数据文件日期期间
    ''' <summary>
    ''' Year and period range start from the shared globals and are read from them again at the
    ''' start of OnMyTranProc, so the SQL below always uses the values current at export time.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Defaults to Access; OnLoadTree overwrites it from mFormInfo before any rows are built, and
    ''' every AcctData row copies it into its DBType column.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access

    Private iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string of the selected account set; OnLoadYear relies on it being set first by
    ''' OnLoadTreeItem or iniTranPar.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = "" ' 数据库名

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called once with Nothing before mFormInfo is filled, then again with
        ' the filled info.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        '导出信息
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        '现在支持的数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        ' Both files are given as bare names or patterns rather than paths, and only the Access
        ' database type is offered.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "SdSystem.MDB"
        mFormInfo.AcctFileCaption = "实地帐套文件 (SdSystem.MDB)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "实地数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sType As String, sPath As String
        Dim arrList As System.Collections.ArrayList
        Dim hTable As New System.Collections.Hashtable
        arrList = New System.Collections.ArrayList
        sPath = ""
        sType = ""
        ' sName is not declared here; it receives the registry caption and, on a match, is
        ' replaced by the display name that is returned.
        sName = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ShidiSoft\SdSoft\Console", "Caption", "")))
        ' Only when the caption matches the pattern and DBType is exactly "Access" is one
        ' Hashtable added, with the display name under "sName" and the install path under "sPara";
        ' in every other case the list comes back empty.
        If sName Like "*实地财*" Then
            sType = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ShidiSoft\SdSoft\Console", "DBType", "")))
            If sType = "Access" Then
                sName = "实地财务3x@(Access)"
                sPath = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ShidiSoft\SdSoft\Console", "InstallPath", "")))
                hTable.Add("sName", sName)
                hTable.Add("sPara", sPath)
                arrList.Add(hTable)
            End If
        End If
        Return arrList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            ' StartPara is joined without adding a separator, so it must end in a backslash:
            ' "D:\App\" gives "D:\App\Console\inidb\SdSystem.MDB". Any error jumps to L0 and
            ' leaves the result False.
            Dim sFile As String = StartPara & "Console\inidb\SdSystem.MDB"
            If System.IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                MyBase.cobServer.Text = sFile
                OnAutoSearch = True
            End If
        End If
L0:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim vData As DataTable
        Dim sConn As String, strSql As String
        Dim vTable As New DataTable
        ' The empty table is the return value if sm_accbook has no rows or an error occurs; the
        ' table built below is returned only on success.
        OnLoadAcctFile = vTable
        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        strSql = "SELECT rid"
        strSql &= ",accname"
        ' The third column is built in SQL as the folder that clsFile.GetParentPath returns for
        ' sFile, plus "\", accname and ".mdb". Quotes in the folder are doubled so it stays one
        ' SQL literal: folder "D:\O'Neil" becomes 'D:\O''Neil\'.
        strSql &= ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "\'+accname+ '.mdb'"
        strSql &= " FROM sm_accbook"
        strSql &= " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = strSql
        vTable = mFormInfo.MyP8Client.GetDataTable()

        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")

        ' With no rows the message is shown and the empty table with no columns is returned, so
        ' OnLoadTree adds no nodes.
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("实地财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Dim i As Integer
        Dim vRow As DataRow
        For i = 0 To vTable.Rows.Count - 1
            ' Rows whose rid formats to an empty string are skipped. DispName joins rid and
            ' accname with "|", which iniTranPar later splits to get the company name.
            If clsComm.xFormat(vTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vRow = vData.NewRow
                vRow("ZtBh") = clsComm.xFormat(vTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ZtName") = clsComm.xFormat(vTable.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("Database") = clsComm.xFormat(vTable.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
                vRow("ServerName") = cobServer.Text
                vRow("DBType") = m_DataBaseType
                vRow("DispName") = clsComm.xFormat(vTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(vTable.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                vData.Rows.Add(vRow)
            End If
        Next
        Return vData
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the same AcctData columns as OnLoadAcctFile, with at most one row. A missing file
    ''' gives an empty table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vData As DataTable
        vData = New DataTable
        vData.TableName = "AcctData"
        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("Database")
        vData.Columns.Add("ServerName")
        vData.Columns.Add("DBType")
        vData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vData.Columns.Add("DispName")
        If System.IO.File.Exists(sFile) Then
            Dim vRow As DataRow = vData.NewRow
            ' Mid from position 3 drops the first two characters of the name without extension:
            ' "ab001" gives ZtBh "001" and DispName "001|ab001".
            vRow("ZtBh") = Mid(clsComm.xGetFileNameWOExt(sFile), 3)
            vRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vRow("Database") = sFile
            vRow("ServerName") = cobServer.Text
            vRow("DBType") = m_DataBaseType
            vRow("DispName") = Mid(clsComm.xGetFileNameWOExt(sFile), 3) & "|" & clsComm.xGetFileNameWOExt(sFile)
            vData.Rows.Add(vRow)
        End If
        OnLoadDataFile = vData
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iEnd As Integer, iBeg As Integer
        ' The base is first reset with 0, 0; the real range is then read from gl_accountperiod,
        ' whatever arguments were passed.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L1
        Dim strSql As String = "Select distinct AccoYear"
        strSql &= " from gl_accountperiod"
        strSql &= " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        Dim vTable As DataTable = mFormInfo.MyP8Client.GetDataTable()
        ' OrElse stops the checks at an empty table before Rows(0) is read. If the check fails,
        ' iBeg and iEnd stay 0 and the base gets 0, 0. Otherwise the first and last rows of the
        ' sorted distinct list are the earliest and latest years.
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 OrElse vTable.Rows(0)(0) <= 0 Then
            MsgBox("实地财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            iBeg = CInt(vTable.Rows(0)(0))
            iEnd = CInt(vTable.Rows(vTable.Rows.Count - 1)(0))
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
L1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim strSql As String
        Dim vTable As DataTable = Nothing
        Dim arrList As New System.Collections.ArrayList
        ' The year is taken from mFormInfo.iBegYear, and the query runs on whatever connection
        ' string is already set, so years and the connection must be loaded first.
        CurYear = mFormInfo.iBegYear
        strSql = "Select AccoPeriod"
        strSql &= " from gl_accountperiod"
        ' AccoPeriod > 0 leaves out period 0 rows, so only numbered periods are offered.
        strSql &= " where AccoYear = " & CurYear & " and AccoPeriod > 0"
        strSql &= " Order By 1"
        mFormInfo.MyP8Client.CommandText = strSql
        vTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To vTable.Rows.Count - 1
                arrList.Add(vTable.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrList)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vData As DataTable = Nothing
        m_sFile = CStr(sFile)
        ' Account-set mode reads the stored list file mAcctFile; any other mode treats the
        ' argument as one data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vData = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vData = OnLoadDataFile(CStr(sFile))
        End If
        Dim aNode As TreeNode
        Dim i As Integer
        For i = 0 To vData.Rows.Count - 1
            ' Column 5 is DispName, used as the node text; the whole row goes into Tag for
            ' OnLoadTreeItem and iniTranPar.
            aNode = TVItems.Nodes.Add(vData.Rows(i)(5))
            aNode.Tag = vData.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = CType(e.Tag, DataRow)

            ' Column 2 is Database, the full .mdb path built in OnLoadAcctFile or OnLoadDataFile.
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            ' Either branch uses mFormInfo.AcctUid and AcctPwd; only the server details differ.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            ' OnLoadPeriod does not set a connection string itself, so it must be set here before
            ' years and periods are loaded.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' 加载年度: 0 表示取数据库中所有的年度
            OnLoadYear(0, 0)

            ' 加载期间
            Call OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk of the tree: a checked node with no children whose Tag is a DataRow is handed
    ''' to iniTranPar, so each selected account set gets its own batch run in tree order. Every
    ''' other node is searched for children.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim aNode As TreeNode                 'define tree node as aNode

        For Each aNode In e.Nodes       '遍历各节点,每个树节点作为aNode
            '判断aNode是凭证类型的，还是子类(具有子类时肯定不是凭证类型)
            If aNode.Checked AndAlso aNode.Nodes.Count = 0 AndAlso aNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(aNode)
            Else
                GetNode(aNode)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)

        ' Takes the text after the first "|" as the company name, so "001|Main" gives "Main"; text
        ' without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Unlike OnLoadTreeItem, the credentials here come from txtUID and txtPWD.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' The client must point at this account set before the base batch step runs, because the
        ' exports below read through mFormInfo.MyP8Client.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        Dim VoStep As p8Form.clsProStep

        ' Stops before any progress bar is created if the base input check fails.
        If Not MyBase.OnCheckInput() Then '目录不对，返回
            Return False
        End If
        '初始化进度条
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        VoStep = New p8Form.clsProStep(Me)
        ' The step total comes from clsProStep. Each export below adds one step when it finishes,
        ' and the balance export adds one for all of its periods together.
        pAvi.xSetProgressStep(VoStep.OnGetSetp, 0)

        ''循环需要处理的部分 ,单帐套处理模式
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        '创建主数据文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1, so periods 3 to 5 give
        ' 3. If it fails, the run stops with False before any data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            '创建主数据文件失败
            Exit Function
        End If
        pAvi.xAddStep()
        ' Each ledger export runs only when CheckExportFile finds its file type selected. Any one
        ' that fails or is stopped ends the run with False, and OnExportOK is then never called.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '总账的数据导出.导出总账信息时,要重新创建主数据文件的建立方式有点麻烦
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

    Private Function OnTranPeriod() As Boolean
        Dim strSql As String
        strSql = ""

        OnTranPeriod = False

        ' Periods are exported through the export class for CurYear only, using the shared client.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' A stop flag on the progress object turns success into False without adding a step; the
        ' same pattern ends every export below.
        If pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim strSql As String
        strSql = ""

        OnTranProjectType = False

        iMaxProjectCount = 0
        ' Exported through xExportZeroFile without a query from the source database.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSql As String
        strSql = ""

        OnTranProject = False


        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If
        OnTranProject = True

    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSql As String
        strSql = ""

        OnTranAccount = False

        'V_subject ,根据权限处理

        strSql = "SELECT SubjCode"
        strSql &= ",SubjName"
        strSql &= ",SubjType"
        ' Column 4 becomes 1 when the balance direction is '借' and -1 otherwise; column 5 is
        ' always 0.
        strSql &= ",iif(BalnDire='借',1,-1)"
        strSql &= ",0"
        strSql &= " FROM gl_subject"
        strSql &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If

        OnTranAccount = True

    End Function

    Private Function OnTranGLBal() As Boolean
        Dim strSql As String
        Dim jSubjCode As Integer
        strSql = ""
        OnTranGLBal = False

        ' In this branch each period from BegPeriod to EndPeriod gets its own query, and the loop
        ' variable holds the period number. For periods 3 to 5 the flag argument is False, True,
        ' True, so only the first call is told it is the first batch.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            '-----------------------------------------------------

            For jSubjCode = BegPeriod To EndPeriod
                'V_account_balance , 根据权限处理
                strSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJ) , SUM(V.DFLJ) , SUM(JFLJSL) , SUM(DFLJSL) "
                strSql &= " FROM ( "
                ' The first half sums debit and credit amounts and quantities posted in that
                ' period, treating nulls as 0, with the opening columns set to 0.
                strSql &= " select a.SubjCode as KMDM , " & jSubjCode & " AS QJ "
                strSql &= " ,0 as QCYE"
                strSql &= " ,0 AS QCSL"
                strSql &= " ,sum(iif(b.DebitAmount is null,0,b.DebitAmount)) AS JFLJ "
                strSql &= " ,sum(iif(b.CreditAmount is null,0,b.CreditAmount)) AS DFLJ "
                strSql &= " ,sum(iif(b.DebitQuantity is null,0,b.DebitQuantity)) AS JFLJSL "
                strSql &= " ,sum(iif(b.CreditQuantity is null,0,b.CreditQuantity)) AS DFLJSL "
                strSql &= " From gl_subject as a Inner Join gl_Vouch as b On a.SubjCode = b.SubjCode"
                strSql &= " where (b.AccoYear = " & CurYear & " and b.AccoPeriod = " & jSubjCode & ")"
                strSql &= " Group By a.SubjCode "

                strSql &= " union all "
                '2,期初结存
                strSql &= " select a.SubjCode AS KMDM , " & jSubjCode & " AS QJ "
                ' The second half nets every earlier voucher, from previous years or earlier
                ' periods of CurYear, signed by direction: a subject that is not '借' with earlier
                ' debits 100 and credits 300 gets (100 - 300) * -1 = 200.
                strSql &= " ,sum((iif(b.DebitAmount is null,0,b.DebitAmount) - iif(b.CreditAmount is null,0,b.CreditAmount))  * iif(a.BalnDire='借',1,-1)) AS QCYE"
                strSql &= " ,sum((iif(b.DebitQuantity is null,0,b.DebitQuantity) - iif(b.CreditQuantity is null,0,b.CreditQuantity))  * iif(a.BalnDire='借',1,-1)) AS QCSL"
                strSql &= " ,0 AS JFLJ "
                strSql &= " ,0 AS DFLJ "
                strSql &= " ,0 AS JFLJSL "
                strSql &= " ,0 AS DFLJSL "
                strSql &= " From gl_subject as a Inner Join gl_Vouch as b On a.SubjCode = b.SubjCode"
                strSql &= " where (b.AccoYear < " & CurYear & " or (b.AccoYear = " & CurYear & " and b.AccoPeriod < " & jSubjCode & "))"
                strSql &= " Group By a.SubjCode "
                strSql &= " )V "


                ' The outer SUMs merge the two halves into one row per subject; MAX(V.QJ) is just
                ' the period number. Because of the inner joins, only subjects that have vouchers
                ' appear.
                strSql &= " GROUP BY V.KMDM"
                strSql &= " order by 1,2"

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, (jSubjCode > BegPeriod), 1, "") Then
                    Exit Function
                Else
                    If pAvi.xStoped Then
                        Exit Function
                    End If
                End If
            Next
            ' One progress step covers the whole loop. A stop inside the loop exits without it.
            pAvi.xAddStep()
        Else
            'V_account_balance , 根据权限处理
            strSql = "select a.SubjCode"
            strSql &= " ,sum((iif(b.DebitAmount is null,0,b.DebitAmount) - iif(b.CreditAmount is null,0,b.CreditAmount))  * iif(a.BalnDire='借',1,-1))"
            strSql &= " ,sum((iif(b.DebitQuantity is null,0,b.DebitQuantity) - iif(b.CreditQuantity is null,0,b.CreditQuantity))  * iif(a.BalnDire='借',1,-1)) "
            strSql &= " From gl_subject as a Inner Join gl_Vouch as b On a.SubjCode = b.SubjCode"
            ' This branch exports a single opening balance per subject, netted from all vouchers
            ' before BegPeriod of CurYear with the same direction sign.
            strSql &= " where (b.AccoYear < " & CurYear & " or (b.AccoYear = " & CurYear & " and b.AccoPeriod < " & BegPeriod & "))"
            strSql &= " Group By a.SubjCode ORDER BY 1, 2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            Else
                If pAvi.xStoped Then
                    Exit Function
                Else
                    pAvi.xAddStep()
                End If
            End If
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String
        strSql = ""

        OnTranGLVoucher = False

        ' rstGLDetail ,根据权限处理
        strSql = "SELECT NULL"
        strSql &= ",vocDate"
        strSql &= ",AccoPeriod"
        ' The first column is NULL and the fourth an empty string. The sort is by period, that
        ' constant, VocNo and orderno, so voucher lines stay grouped and in order.
        strSql &= ",''"
        strSql &= ",VocNo"
        strSql &= ",Attach"
        strSql &= ",SubjCode"
        strSql &= ",Summary"
        strSql &= ",DebitAmount"
        strSql &= ",CreditAmount"
        strSql &= ",DebitQuantity"
        strSql &= ",CreditQuantity"
        strSql &= ",MakeOpr"
        strSql &= ",orderno"
        strSql &= " FROM gl_Vouch"
        strSql &= " Where AccoPeriod between " & BegPeriod & " and " & EndPeriod
        strSql &= " and AccoYear = " & CurYear

        strSql &= " order by 3,4,5,14"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            Else
                pAvi.xAddStep()
            End If
        End If

        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number, which is looked up in the shared list of selected
        ' export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
