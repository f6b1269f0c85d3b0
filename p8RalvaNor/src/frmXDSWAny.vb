' Lists finance ledgers found in local .db files, lets the user pick one or more, and exports each
' chosen ledger's periods, project data, accounts, opening balances and vouchers. OnLoadTree fills
' the tree with one node per ledger row from OnLoadAcctFile or OnLoadDataFile, and tags each node
' with that DataRow. Selecting a node (OnLoadTreeItem) rebuilds m_sConn from the row and reloads
' years, then periods. OnTranProc walks the checked leaf nodes through GetNode, and iniTranPar
' points the shared client at each ledger before the base batch step runs. OnMyTranProc writes the
' define file and then each enabled export in a fixed order, all sharing CurYear, BegPeriod,
' EndPeriod, sExportPath and the progress object pAvi.
Imports CommLib

Public Class frmXDSWAny

    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string of the ledger now in use. OnLoadTreeItem and iniTranPar set it;
    ''' OnLoadYear, OnLoadPeriod and OnGetOption read it.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As DBExpand.eDataBaseType

    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String, sEndDate As String, strDate As String
    ''' <summary>
    ''' Copied from the base values at the start of OnMyTranProc, so every export step in one run
    ''' uses the same year and period range.
    ''' </summary>
    Private CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    ''' <summary>
    ''' iMaxProjectCount is reset to 0 in OnTranProjectType and passed to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Private iExportInfo As ArrayList, iMaxProjectCount As Integer
    Private hTmpTable As DataTable
    ''' <summary>
    ''' sPWD is switched between two fixed values whenever a connection check fails, and it keeps
    ''' the switched value for every later connection string.
    ''' </summary>
    Private sDB As String, sUser As String, sPWD As String, sZtName As String

#Region "系统函数"
    ''' <summary>
    ''' The base is first called with Nothing and later with the filled mFormInfo. Only the AnyWhere
    ''' database type, local-file collection and financial export are offered, and m_DataBaseType
    ''' mirrors the chosen type for the ledger rows.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.db"
        mFormInfo.AcctFileCaption = "先导数据文件(*.db)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "先导数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns an empty list, so no ledgers are discovered automatically.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err
        Dim vErrHT As New Hashtable
        Dim arrPj As New ArrayList
        Return arrPj
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Return False
Err:
    End Function
#End Region

    ''' <summary>
    ''' Builds the ledger table for the account-file style. The database name is found in two
    ''' lookups: the first lookup's result is passed as the argument of the second, and sDB holds
    ''' the final value.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim hTable As New DataTable
        OnLoadAcctFile = hTable
        sDB = DBExpand.xReadProFile(sFile, "database", "databasename")
        sDB = DBExpand.xReadProFile(sFile, sDB, "database")
        Dim sConn As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDB, Me.cobServer.Text, "", "", sUser, sPWD)

        Dim vSQL As String
        vSQL = "select x.dm"
        vSQL &= ",x.tz_name "
        vSQL &= ",u.name"
        vSQL &= " from xttz x,sysusers u"
        ' Pairs each ledger code with the database user named 'zw' plus that code, e.g. dm '001'
        ' with user 'zw001'. The rows are sorted by code, and u.name becomes the Zt column.
        vSQL &= " Where 'zw'+x.dm=u.name"
        vSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        hTable = mFormInfo.MyP8Client.GetDataTable()
        ' If CheckSQL fails, the password is switched to the other fixed value and the query is
        ' run once more. There is no third attempt.
        If mFormInfo.MyP8Client.CheckSQL = True Then
            hTable = mFormInfo.MyP8Client.GetDataTable()
        Else

            If sPWD = "<DB_PASSWORD_1>" Then
                sPWD = "<DB_PASSWORD_2>"
            Else
                sPWD = "<DB_PASSWORD_1>"
            End If

            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, , , sUser, sPWD)
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = vSQL
            hTable = mFormInfo.MyP8Client.GetDataTable()
        End If


        ' Column order matters: OnLoadTree shows index 5 (DispName), and OnLoadTreeItem reads
        ' index 2 (Database) and index 6 (Zt).
        Dim hNewTable As New DataTable, i As Integer
        hNewTable.TableName = "AcctData"
        hNewTable.Columns.Add("ZtBh")
        hNewTable.Columns.Add("ZtName")
        hNewTable.Columns.Add("Database")
        hNewTable.Columns.Add("ServerName")
        hNewTable.Columns.Add("DBType")
        hNewTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        hNewTable.Columns.Add("DispName")
        hNewTable.Columns.Add("Zt")
        ' On an empty result a message is shown and the function returns the empty table created
        ' on entry, not Nothing, so the tree gets no nodes.
        If IsNothing(hTable) = True OrElse hTable.Rows.Count = 0 Then
            MsgBox("润衡财务软件帐套信息丢失!", vbOKOnly Or vbInformation)
        Else
            For i = 0 To hTable.Rows.Count - 1
                Dim nRow As DataRow
                nRow = hNewTable.NewRow
                nRow("ZtBh") = clsComm.xFormat(hTable.Rows(i).Item(0))
                nRow("ZtName") = clsComm.xFormat(hTable.Rows(i).Item(1))
                nRow("Database") = sDB
                nRow("ServerName") = Me.cobServer.Text
                nRow("DBType") = m_DataBaseType
                ' e.g. "001|Main ledger". iniTranPar later splits on "|" to recover the company
                ' name.
                nRow("DispName") = clsComm.xFormat(hTable.Rows(i).Item(0)) & "|" & clsComm.xFormat(hTable.Rows(i).Item(1))
                nRow("Zt") = clsComm.xFormat(hTable.Rows(i).Item(2))
                hNewTable.Rows.Add(nRow)
            Next
            Return hNewTable
        End If
    End Function

    ''' <summary>
    ''' Same ledger query as OnLoadAcctFile, but it connects straight to the chosen file and stores
    ''' the file path in the Database column.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim hTable As New DataTable, i As Integer


        ' Returns Nothing when the file is missing or holds no ledgers; OnLoadTree then leaves the
        ' tree empty.
        OnLoadDataFile = Nothing
        If Not IO.File.Exists(sFile) Then
            Exit Function
        End If

        Dim vSQL As String, sConn As String
        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, , , sUser, sPWD)
        vSQL = "select x.dm"
        vSQL &= ",x.tz_name "
        vSQL &= ",u.name"
        ' The file path is added as a literal fourth column with its quotes doubled, e.g.
        ' C:\a'b.db becomes 'C:\a''b.db'.
        vSQL &= ",'" & Replace(sFile, "'", "''") & "'"
        vSQL &= " from xttz x,sysusers u"
        vSQL &= " Where 'zw'+x.dm=u.name"
        vSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        If mFormInfo.MyP8Client.CheckSQL = True Then
            hTable = mFormInfo.MyP8Client.GetDataTable()
        Else
            If sPWD = "<DB_PASSWORD_1>" Then
                sPWD = "<DB_PASSWORD_2>"
            Else
                sPWD = "<DB_PASSWORD_1>"
            End If
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, , , sUser, sPWD)
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = vSQL
            hTable = mFormInfo.MyP8Client.GetDataTable()
        End If


        Dim hNewTable As New DataTable
        hNewTable.TableName = "AcctData"
        hNewTable.Columns.Add("ZtBh")
        hNewTable.Columns.Add("ZtName")
        hNewTable.Columns.Add("Database")
        hNewTable.Columns.Add("ServerName")
        hNewTable.Columns.Add("DBType")
        hNewTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        hNewTable.Columns.Add("DispName")
        hNewTable.Columns.Add("Zt")
        If IsNothing(hTable) = True OrElse hTable.Rows.Count = 0 Then
            MsgBox("财务软件帐套信息丢失!", vbOKOnly Or vbInformation)
        Else
            For i = 0 To hTable.Rows.Count - 1
                Dim nRow As DataRow
                nRow = hNewTable.NewRow
                nRow("ZtBh") = clsComm.xFormat(hTable.Rows(i).Item(0))
                nRow("ZtName") = clsComm.xFormat(hTable.Rows(i).Item(1))
                nRow("Database") = sFile
                nRow("ServerName") = Me.cobServer.Text
                nRow("DBType") = m_DataBaseType
                nRow("DispName") = clsComm.xFormat(hTable.Rows(i).Item(0)) & "|" & clsComm.xFormat(hTable.Rows(i).Item(1))
                nRow("Zt") = clsComm.xFormat(hTable.Rows(i).Item(2))
                hNewTable.Rows.Add(nRow)
            Next
            Return hNewTable
        End If
    End Function

#Region "加载帐套树以及账套操作"
    ''' <summary>
    ''' Ignores its arguments. It resets the base with 0, 0, reads the company name from T_CONFIG,
    ''' and takes the year range from the earliest and latest voucher dates in the voucher index.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim vSQL As String
        Dim iBegYear As Integer, iEndYear2 As Integer
        vSQL = "select value from DBA.T_CONFIG where [key] = 'COMPANYNAME'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        sCompanyName = DBExpand.xSQL_GetValue(mFormInfo.MyP8Client)


        vSQL = "select distinct min(year(LDRQ)),max(year(LDRQ)) "
        vSQL &= " from DBA.T_CW_JZPZ_NDX order by 1"
        mFormInfo.MyP8Client.CommandText = vSQL
        Dim xTable As DataTable
        xTable = mFormInfo.MyP8Client.GetDataTable()
        ' If no row comes back, both years stay 0 and the base receives 0, 0.
        If IsNothing(xTable) = True OrElse xTable.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", vbOKOnly Or vbCritical)
        Else
            iBegYear = xTable.Rows(0).Item(0)
            iEndYear2 = xTable.Rows(xTable.Rows.Count - 1).Item(1)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        '读取帐套的期间
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)

        Dim I As Integer, vSQL As String
        Dim xArr As New ArrayList, xTable As DataTable

        I = mFormInfo.iBegYear

        vSQL = "select distinct month(LDRQ) from DBA.T_CW_JZPZ_NDX"
        vSQL &= " where year(LDRQ)=" & I
        vSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        xTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(xTable) = True OrElse xTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", vbOKOnly Or vbCritical)
        Else
            For I = 0 To xTable.Rows.Count - 1
                xArr.Add(xTable.Rows(I).Item(0))
            Next

        End If
        MyBase.OnLoadPeriod(xArr)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err
        Dim vTable2 As DataTable
        Dim i As Integer
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        vTable2 = Nothing
        ' The account style reads mFormInfo.AcctFile; every other style reads the file passed in.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTable2 = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            vTable2 = OnLoadDataFile(sFile)
        End If
        If IsNothing(vTable2) Then Exit Sub

        For i = 0 To vTable2.Rows.Count - 1
            Dim Node As TreeNode
            ' Shows DispName and stores the whole DataRow in Tag, which OnLoadTreeItem, GetNode
            ' and iniTranPar depend on.
            Node = Me.TVItems.Nodes.Add(vTable2.Rows(i).Item(5))
            Node.Tag = vTable2.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct((Me.TVItems))
        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Nodes without a DataRow tag are ignored. Years are loaded before periods because
    ''' OnLoadPeriod queries the year held in mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            sZtName = vAcct(6)
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , sUser, sPWD)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Recursive and late-bound, so it accepts either the TreeView or a TreeNode. Checked leaf
    ''' nodes with a DataRow tag are exported. Any other node is descended into, so a checked parent
    ''' is never exported itself. The return value is True only at the level where a match occurs;
    ''' results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Node As TreeNode
        For Each Node In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function

    ''' <summary>
    ''' The company name is the text after "|", e.g. "001|Main" gives "Main"; text without "|" is
    ''' used whole. The client's connection is set before MyBase.OnTranBatch so it points at this
    ''' ledger during that call.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , sUser, sPWD)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Nothing runs unless the input check passes. The progress bar is attached to mFormInfo before
    ''' the tree walk. OnTranBatchOK runs once, after every checked ledger has been handled in tree
    ''' order.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If MyBase.OnCheckInput = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim sp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(sp.OnGetSetp())

        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into its number, which is looked up in the configured list of export
        ' file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is given the period count, e.g. periods 3 to 5 give 5 - 3 + 1 = 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function

        pAvi.xAddStep()
        ' Steps run in the listed order. The first one that fails or is stopped makes this return
        ' False and skips OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            '1、账套信息生成
            '2、会计期间生成
            '3、项目类别生成
            '4、项目生成
            '5、帐户设置生成
            '6、账户余额生成
            '7、分录生成

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        Return True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim vSQL As String = ""
        OnTranPeriod = False


        ' Always exports 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        ' Checking xStoped after each export lets a user cancel end the whole chain with False.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True


    End Function

    Private Function OnTranProjectType() As Boolean

        Dim vSQL As String = ""


        OnTranProjectType = False
        iMaxProjectCount = 0

        vSQL = ""
        ' Passes an empty SQL string.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vSQL, pAvi, False) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranProject() As Boolean

        Dim vSQL As String = ""
        OnTranProject = False

        vSQL = ""
        ' Passes an empty SQL string, like the project-type export.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSQL, pAvi, False) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranAccount() As Boolean

        Dim vSQL As String = ""
        OnTranAccount = False

        ' Only accounts below level 1 for CurYear are exported. The third column is the code's
        ' first character, and the sign is 1 for debit accounts, else -1. e.g. DM '1001' with
        ' Direction 'd' gives '1' and 1.
        vSQL = "select DM"
        vSQL &= " ,MC"
        vSQL &= " ,Left(DM,1)"
        vSQL &= " ,case when Direction='d' then 1 else -1 end"
        vSQL &= " ,0 "
        vSQL &= " from DBA.T_CODE_ZZKM "
        vSQL &= " where Year=" & CurYear
        vSQL &= " and LEVEAL>1 "
        vSQL &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranGLBal() As Boolean

        Dim vSQL As String = ""
        OnTranGLBal = False


        ' Period by period: one export per period with an empty SQL string, and the last argument
        ' False only for the first period, e.g. periods 3 to 5 give False, True, True.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                vSQL = ""
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, i > BegPeriod) = False Then Exit Function
                If pAvi.xStoped Then Exit Function

            Next
        Else
            ' Opening balance is the cumulative debit minus credit through the month before
            ' BegPeriod, times the account sign. e.g. BegPeriod 4 reads JFTTL03 - DFTTL03, and
            ' BegPeriod 1 reads JFTTL00 - DFTTL00.
            vSQL = "select DM"
            vSQL &= " ,(JFTTL" & Format((BegPeriod - 1), "00") & "-DFTTL" & Format((BegPeriod - 1), "00") & ")"
            vSQL &= " *(case when direction='d' then 1 else -1 end)"
            vSQL &= " ,0 "
            vSQL &= " from DBA.T_CODE_ZZKM "
            vSQL &= " where year= " & CurYear
            vSQL &= " and LEVEAL>1 "
            vSQL &= " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If

        ' The progress advances one step for the whole balance export, however many periods it
        ' covered.
        pAvi.xAddStep()
        Return True

    End Function
    ''' <summary>
    ''' Detail lines are joined to their header by date and PZID, and to accounts by KMID within
    ''' CurYear. The WHERE on the header's date drops any detail line that has no header.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim vSQL As String = ""
        OnTranGLVoucher = False

        vSQL = "select NULL"
        vSQL &= " ,m.LDRQ"
        vSQL &= " ,d.Period"
        vSQL &= " ,NULL" '--凭证类型
        vSQL &= " ,m.PZH"
        vSQL &= " ,m.ATTACH"
        vSQL &= " ,A.DM"

        vSQL &= " ,d.ZY"
        vSQL &= " ,d.JFJE"
        vSQL &= " ,d.DFJE"
        vSQL &= " ,0"
        vSQL &= " ,0"
        vSQL &= " ,NULL "
        vSQL &= " from DBA.T_CW_JZPZ_DETAIL d "

        vSQL &= " left join DBA.T_CW_JZPZ_NDX m on d.LDRQ=m.LDRQ and d.PZID=m.PZID "
        vSQL &= " left join DBA.T_CODE_ZZKM A on d.KMID=A.KMID and A.Year=" & CurYear
        vSQL &= " where year(m.LDRQ)=" & CurYear
        vSQL &= " and month(m.LDRQ) between " & BegPeriod & " and " & EndPeriod
        ' Sorts by period, then the NULL voucher-type column, then voucher number, then date.
        vSQL &= " order by 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    ''' <summary>
    ''' Qualifies a table with the ledger owner, e.g. sZtName "zw001" and "xt" give "zw001.xt".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String) As String
        fn_TBName = clsComm.xFormat(sZtName) & "." & sTableName
    End Function


    ''' <summary>
    ''' Returns nr for the row whose mc equals sKey, with quotes doubled; a DBNull result gives "".
    ''' The value is queried twice: once to test it and once to read it.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sValue As String = "", vSQL As String
        vSQL = "select nr from " & fn_TBName("xt")
        vSQL &= " where mc ='" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        If IsDBNull(mFormInfo.MyP8Client.GetValue()) = False Then
            sValue = clsComm.xFormat(mFormInfo.MyP8Client.GetValue())
        Else
            sValue = ""
        End If
        Return sValue
    End Function
#End Region


End Class
