' Collects accounting data from AnyWhere-type database files and writes it out through the shared
' export class. OnP8Start configures the form. OnP8Search finds installations through the
' registry. OnLoadTree then turns either an ini-described account list or a single .db file into
' tree nodes whose Tag is a DataRow. Selecting a node stores that row in vAcct and fills the year
' and period lists. On transfer, each checked node points MyP8Client at its database before the
' base batch runs. OnMyTranProc then exports periods, projects, accounts, balances and vouchers
' using the shared CurYear, BegPeriod, EndPeriod and sExportPath fields.
Imports CommLib
Imports SysProg.ModName
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports p8Form.clsFunc
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsExportTran
Imports CommLib.DBExpand

Public Class frmHZAny

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Holds the collection options built in OnP8Start. Its MyP8Client is the one query client for
    ''' the whole form, so each query sets ConnectionString and CommandText just before it runs.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    ''' <summary>
    ''' The DataRow tag of the selected or currently exported node. Column 0 is ZtBh, 1 is ZtName
    ''' and 2 is Database, and the queries read these by index.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_DataBaseType As eDataBaseType
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr() As ArrayList = Nothing

    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the base in OnMyTranProc and read by the
    ''' export queries. OnLoadPeriod also writes BegPeriod and EndPeriod.
    ''' </summary>
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer

    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Set to 1 in OnMyTranProc before the project exports, then passed to the account, balance and
    ''' voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim hTmpTable As DataTable
    Dim sDB, sUser, sPWD, sZtName As String
    ''' <summary>
    ''' Set True by OnLoadAcctFile and False by OnLoadDataFile. OnLoadYear reads it to choose
    ''' between its two year queries.
    ''' </summary>
    Dim isAutoCollect As Boolean '自动采集

    ''' <summary>
    ''' Calls the base with Nothing first, fills mFormInfo, then calls the base again with it. Both
    ''' the account file and data file filters are *.db, and neither uses a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.db"
        mFormInfo.AcctFileCaption = "海众财务软件数据文件(*.db)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "海众财务软件数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Walks every subkey of the HKLM Uninstall key and reads its Publisher and DisplayName. For
    ''' each publisher matching the pattern, the parent folder of UninstallString becomes sPara.
    ''' Returns an empty list when nothing matches. On error it shows the message and returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim sPublisher, sMainPath As String
        Dim vArr As ArrayList
        Dim vItem As New Hashtable
        vArr = New ArrayList
        Dim RegArr() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                  "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i = 0 To RegArr.Length - 1
            sPublisher = (clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
      "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & RegArr(i), "Publisher", "")))
            sName = (clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
       "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & RegArr(i), "DisplayName", "")))
            If sPublisher Like "*海众*" Then
                sMainPath = (clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                               "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & RegArr(i), "UninstallString", "")))
                sMainPath = clsFile.GetParentPath(sMainPath)
                vItem = New Hashtable
                vItem.Add("sName", sName)
                vItem.Add("sPara", sMainPath)
                vArr.Add(vItem)
            End If
        Next i
        Return vArr
        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Succeeds only when the start path contains the ini file. In that case the ini becomes
    ''' AcctFile, which OnLoadAcctFile later reads. An empty path or any error gives False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandler
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        Dim strFile As String = StartPara & "\海众.ini"
        If IO.File.Exists(strFile) Then
            mFormInfo.AcctFile = strFile
            OnAutoSearch = True
        End If
        Exit Function
ErrorHandler:
    End Function


    ''' <summary>
    ''' Account mode: reads the database name from the ini and lists the account sets stored in its
    ''' para table.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim dt As New DataTable, dr As DataRow
        Dim sConn As String
        Dim sSQL1 As String

        isAutoCollect = True

        ' The return value is bound to this first, empty table. The early exit at the missing-data
        ' message therefore returns a table with no rows, and OnLoadTree adds no nodes.
        OnLoadAcctFile = dt

        ' Two lookups: the value found under database/databasename is passed into the second
        ' lookup, whose result is the database name used for the connection.
        sDB = xReadProFile(sFile, "database", "databasename")
        sDB = xReadProFile(sFile, sDB, "database")
        sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDB, cobServer.Text, "", "", sUser, sPWD, "", "", "")

        sSQL1 = "select c1"
        sSQL1 &= ",c2"
        sSQL1 &= ",c2"
        sSQL1 &= ",c2"
        sSQL1 &= " from para"
        sSQL1 &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL1
        dt = mFormInfo.MyP8Client.GetDataTable
        Dim Dtb As New DataTable
        Dtb.TableName = "AcctData"
        Dtb.Columns.Add("ZtBh")
        Dtb.Columns.Add("ZtName")
        Dtb.Columns.Add("Database")
        Dtb.Columns.Add("ServerName")
        Dtb.Columns.Add("DBType")
        Dtb.Columns("DBType").DataType = GetType(eDataBaseType)
        Dtb.Columns.Add("DispName")
        Dtb.Columns.Add("Zt")

        ' Rows come back ordered by the first column, which becomes ZtBh. Column 1 becomes ZtName
        ' and column 2 becomes Zt.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("海众财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To dt.Rows.Count - 1
            dr = Dtb.NewRow
            dr("ZtBh") = clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ZtName") = clsComm.xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("Database") = sDB
            dr("ServerName") = Me.cobServer.Text
            dr("DBType") = m_DataBaseType
            ' Joins code and name with a bar, e.g. "001" and "Main" give "001|Main".
            dr("DispName") = clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("Zt") = clsComm.xFormat(dt.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
            Dtb.Rows.Add(dr)
        Next i
        Return Dtb
    End Function

    ''' <summary>
    ''' Data mode: one row for the chosen .db file. Its name without extension fills ZtBh and
    ''' ZtName, and the full path goes in Database, which later queries connect to. Returns Nothing
    ''' when the file does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        isAutoCollect = False

        If Not IO.File.Exists(sFile) Then Return Nothing
        Dim dtb As New DataTable
        dtb.TableName = "AcctData"
        dtb.Columns.Add("ZtBh")
        dtb.Columns.Add("ZtName")
        dtb.Columns.Add("Database")
        dtb.Columns.Add("ServerName")
        dtb.Columns.Add("DBType")
        dtb.Columns("DBType").DataType = GetType(eDataBaseType)
        dtb.Columns.Add("DispName")
        dtb.Columns.Add("Zt")
        Dim dr As DataRow
        dr = dtb.NewRow()
        dr("ZtBh") = clsComm.xGetFileNameWOExt(sFile)
        dr("ZtName") = clsComm.xGetFileNameWOExt(sFile)
        dr("Database") = sFile
        dr("ServerName") = cobServer.Text
        dr("DBType") = m_DataBaseType
        dr("DispName") = ""
        dr("Zt") = ""
        dtb.Rows.Add(dr)
        Return dtb
    End Function

    ''' <summary>
    ''' Resets the base year range to 0,0, then queries the database in vAcct(2). Account mode reads
    ''' sysyear for account number vAcct(0). Otherwise it reads the distinct years of credence
    ''' dates.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim dt As DataTable
        Dim sSQL As String
        Dim EndYear, BegYear As Integer
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ErrorHandler
        sSQL = ""
        dt = New DataTable

        If isAutoCollect Then
            sSQL = "select year"
            sSQL &= " from DBA.sysyear"
            sSQL &= " where num = " & vAcct(0)
            sSQL &= " order by 1"
        Else
            sSQL = "select distinct year(dat) as A"
            sSQL &= " from DBA.credence"
            sSQL &= " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", sUser, sPWD, "", "", "")
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable()
        ' Results are sorted ascending, so the first row gives the start year and the last gives
        ' the end year, e.g. 2019, 2020, 2021 give 2019 to 2021. With no rows, both stay 0.
        If dt.Rows.Count > 0 Then
            BegYear = dt.Rows(0)(0)
            EndYear = dt.Rows(dt.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(BegYear, EndYear)
        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Offers periods 1 to N, where N is the number of distinct months found in credence. N is 12
    ''' when nothing is found.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrorHandler

        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim sSQL As String
        Dim dt As DataTable
        Dim vData As New System.Collections.ArrayList

        dt = New DataTable
        i = mFormInfo.iBegYear

        sSQL = "select distinct month(dat)"
        sSQL &= " from DBA.credence"
        sSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", sUser, sPWD, "", "", "")
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count <= 0 Then
            EndPeriod = 12
        Else
            ' Uses the row count, not the highest month value. Three distinct months give periods
            ' 1 to 3.
            EndPeriod = dt.Rows.Count
        End If
        BegPeriod = 1
        For i = BegPeriod To EndPeriod
            vData.Add(i)
        Next
        MyBase.OnLoadPeriod(vData)
        Exit Function
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Account mode reads AcctFile; any other collect style reads the file passed in. Each row
    ''' becomes a top-level node showing column 1 with the row as Tag, and the first account is then
    ''' selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim dt As DataTable
        Dim nod As TreeNode
        On Error GoTo ErrorHandler
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        '下面为树状结构
        dt = Nothing
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If
        For i As Integer = 0 To dt.Rows.Count - 1
            nod = TVItems.Nodes.Add(dt.Rows(i).Item(1))
            nod.Tag = dt.Rows(i)
        Next i
        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrorHandler:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Only DataRow tags are handled. vAcct must be set before OnLoadYear and OnLoadPeriod, because
    ''' both connect using vAcct(2).
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(1)
            sZtName = vAcct(1)
            Me.txtCustName.Text = e.Text
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Recurses through the tree. Each checked leaf whose Tag is a DataRow is prepared by
    ''' iniTranPar, in tree order. Every other node has its children searched.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim selNode As TreeNode
        For Each selNode In e.Nodes
            If selNode.Checked AndAlso selNode.Nodes.Count = 0 AndAlso selNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(selNode)
            Else
                Call GetNode(selNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account for export before the base batch runs. The export queries never set a
    ''' connection themselves, so they depend on the m_sConn set here.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' Text after the first bar becomes the company name, e.g. "001|Main" gives "Main". Text
        ' without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", sUser, sPWD, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when input checks fail. Otherwise it creates a single-bar progress window and sizes
    ''' its steps from clsProStep, then walks the tree so each checked account runs a batch, and
    ''' finally closes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim vPro As p8Form.clsProStep

        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        vPro = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vPro.OnGetSetp, 0)
        Call GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the enabled export list. Each step in
    ''' OnMyTranProc is gated on this.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then
            CheckExportFile = True
        Else
            CheckExportFile = False
        End If
    End Function
    ''' <summary>
    ''' Writes the definition file first, giving it a period count of EndPeriod - BegPeriod + 1
    ''' (periods 1 to 12 give 12). When finance export is selected, enabled steps run in a fixed
    ''' order. The first failure or user stop skips the rest and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False
        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bResult = False
        '建立文件结构
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then
            GoTo ErrorHandler
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo ErrorHandler

            iMaxProjectCount = 1
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo ErrorHandler
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo ErrorHandler
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then GoTo ErrorHandler
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then GoTo ErrorHandler
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then GoTo ErrorHandler

        End If
        Call mExportClass.OnExportOK()
        bResult = True
        OnMyTranProc = bResult
        Exit Function
ErrorHandler:
        OnMyTranProc = False
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. Like the other export steps, it returns False when
    ''' the user has stopped the progress window, so a stop ends OnMyTranProc the same way a failure
    ''' does.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        '导入当前帐政的日期
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            GoTo ErrorHandler
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
        Exit Function
ErrorHandler:
    End Function
    ''' <summary>
    ''' DISTINCT over constants yields one project type 'C' when cons has any row, and none when
    ''' cons is empty.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        sSQL = "SELECT distinct 'C'"
        sSQL &= ",'companys'"
        sSQL &= " from cons"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            GoTo ErrorHandler
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
        Exit Function
ErrorHandler:
    End Function
    ''' <summary>
    ''' Each cons row becomes a project of type 'C', with conkey as code and contract as name. The
    ''' two 1 columns are fixed values.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        sSQL &= " SELECT 'C'"
        sSQL &= ",conkey"
        sSQL &= ",contract"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " from cons"
        sSQL &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            GoTo ErrorHandler
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
        Exit Function
ErrorHandler:
    End Function
    ''' <summary>
    ''' Account hierarchy comes from code prefixes. The parent is the largest proper prefix, which
    ''' is the longest one. The level is the prefix count plus one. The last flag is 1 when no
    ''' longer code starts with this one. Direction is 1 for direct '1', otherwise -1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        OnTranAccount = False

        sSQL = "select subjkey"
        sSQL &= ",subject"
        sSQL &= ",left(subjkey,1)"
        sSQL &= ",case when direct = '1' then 1 else -1 end"
        sSQL &= ",case when iscon=1 then 1 else 0 end"
        sSQL &= ",case when iscon=1 then 'C' else '' end"
        ' Example with codes 1001, 100101 and 10010101: for 10010101 the parent is 100101 and the
        ' level is 3. For 1001 the parent is empty and the level is 1.
        sSQL &= ",(SELECT isnull(MAX(subjkey),'') FROM subj  WHERE b.subjkey LIKE subjkey + '%' and b.subjkey>subjkey)"
        sSQL &= ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM subj  WHERE b.subjkey LIKE subjkey + '%' and b.subjkey>subjkey)"
        ' Flags a leaf: 1001 gets 0 because 100101 extends it, while 10010101 gets 1.
        sSQL &= ",(SELECT case when count(*)=0 then 1 else 0 end FROM subj  WHERE subjkey LIKE b.subjkey  + '%' and subjkey>b.subjkey)"
        sSQL &= " from DBA.subj b"
        sSQL &= " order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
        Exit Function
ErrorHandler:
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        OnTranGLBal = False
        ' When this check is true, the balance step is counted and reported as done without
        ' exporting anything.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            pAvi.xAddStep()
            OnTranGLBal = True
            Exit Function
        End If

        ' The outer query returns sum(qcye)+sum(ljjf)-sum(ljdf) for each subject and project pair.
        ' It combines opening balances from sumer (subjects also found in subj), project openings
        ' from conbill, and, when BegPeriod > 1, credence movements from earlier months.
        sSQL = " select kmdm,xmdm1,sum(qcye)+sum(ljjf)-sum(ljdf),sum(qcsl) from "
        sSQL &= " (select t1.subjkey as kmdm"
        sSQL &= ",'' as xmdm1"
        sSQL &= ",t1.origm as qcye"
        sSQL &= ",0 as ljjf,0 as ljdf"
        sSQL &= ",0 as qcsl"
        sSQL &= " from sumer t1,subj t2"
        sSQL &= " where t1.subjkey=t2.subjkey"
        sSQL &= " union all "
        sSQL &= " select subjkey"
        sSQL &= ",conkey"
        ' The project opening takes dr when drcr is 1, otherwise cr.
        sSQL &= ",case when drcr=1 then dr else cr end"
        sSQL &= ",0 as ljjf,0 as ljdf"
        sSQL &= ",0"
        sSQL &= " from conbill"
        If BegPeriod > 1 Then
            sSQL &= " union all"
            sSQL &= " select subjkey,'' as xmdm1,0 as qcye"
            ' Sums (debit - credit) from credence before BegPeriod over every code starting with
            ' the subject, then signs it by the subject's direction. Example: opening 100, prior
            ' dr 30 and cr 10, direct '1' give 100 + 20 = 120.
            sSQL &= " ,(select (sum(ljjf)-sum(ljdf))*(case when t2.direct = '1' then 1 else -1 end) from (select subjkey,sum(case when dr is null then 0 else dr end) as ljjf ,sum(case when cr is null then 0 else cr end) as ljdf from credence where mon<" & BegPeriod & " group by subjkey) a where subjkey LIKE t2.subjkey  + '%' and subjkey>=t2.subjkey)"
            sSQL &= " ,0"
            sSQL &= " ,0 as qcsl "
            sSQL &= " from subj t2"
            sSQL &= " union all"
            sSQL &= " select t1.subjkey,conkey"
            sSQL &= " ,0 as qcye"
            sSQL &= " ,sum(case when dr is null then 0 else dr end)*(case when t2.direct = '1' then 1 else -1 end)"
            sSQL &= " ,sum(case when cr is null then 0 else cr end)*(case when t2.direct = '1' then 1 else -1 end)"
            sSQL &= " ,0"
            sSQL &= " from credence t1"
            sSQL &= " left join subj t2 on t1.subjkey=t2.subjkey"
            ' Project movements: only lines with a non-blank conkey in months before BegPeriod are
            ' counted. Debit and credit are each signed by direction before the outer query
            ' subtracts them.
            sSQL &= " where rtrim(conkey)<>'' and mon<" & BegPeriod & ""
            sSQL &= " group by t1.subjkey,t1.conkey,t2.direct"
        End If
        sSQL &= " ) b "
        sSQL &= "group by kmdm,xmdm1"
        sSQL &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            GoTo ErrorHandler
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLBal = True
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Exports every credence line dated in CurYear with mon between BegPeriod and EndPeriod, e.g.
    ''' 2021 and 1 to 3. Sort order is month, the empty column, voucher number, then date. Constant
    ''' columns fill the fixed export layout.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL &= ",dat"
        sSQL &= ",mon"
        sSQL &= ",''"
        sSQL &= ",num"
        sSQL &= ",acce"
        sSQL &= ",subjkey"
        sSQL &= ",conkey"
        sSQL &= ",describe"
        sSQL &= ",dr"
        sSQL &= ",cr"
        sSQL &= ",0"
        sSQL &= ",0"
        sSQL &= ",chalker"
        sSQL &= " from DBA.credence "
        sSQL &= " where year(dat) = " & CurYear
        sSQL &= " and mon between " & BegPeriod & " and " & EndPeriod
        sSQL &= " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            GoTo ErrorHandler
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
        Exit Function
ErrorHandler:

    End Function

    ''' <summary>
    ''' Prefixes a table with the account name as owner, e.g. "A" and "xt" give "A.xt".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String) As String
        Return CommLib.clsComm.xFormat(sZtName, CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "." & sTableName
    End Function

    ''' <summary>
    ''' Reads nr from the xt table where mc equals the key, with quotes doubled. It uses m_sConn, so
    ''' iniTranPar must have run first. Returns "" when the value is DBNull.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSQL As String = ""
        OnGetOption = ""
        sSQL = "select nr from " & fn_TBName("xt")
        sSQL &= " where mc ='" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        If Not IsDBNull(mFormInfo.MyP8Client.GetValue) Then
            OnGetOption = clsComm.xFormat(mFormInfo.MyP8Client.GetValue, clsComm.iDataFormat.iString, Nothing, 0)
        Else
            OnGetOption = ""
        End If
    End Function
End Class
