' Reads an accounting backup set from a local folder, unpacks its compressed table files into CSV
' files, and exports periods, auxiliary types, auxiliary items, accounts, balances and vouchers
' through SQL run against those CSV files. OnP8Start fills the shared dict template. OnLoadTree
' then loads the chosen data file, whose leading lines give the set's number, name and year, and
' shows it as one tree node; OnLoadTreeItem uses that node to build a connection and the year and
' period lists. OnTranProc walks the checked nodes, and each one resets the connection and hands
' off to the base batch. OnMyTranProc converts the files with Txt2Csv, points the connection at
' the export folder and runs the export steps in a fixed order. The dict, m_sConn, m_DataBaseType
' and the period fields are state shared between these stages, so GetTemplate must run before any
' file is loaded.
Imports CommLib
Imports p8Form
Public Class frmNGAcctBak

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Settings object passed to the base form in OnP8Start. Later code reads the database type,
    ''' year and client from it, and the client's connection string is reset before each load or
    ''' export.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the file last passed to OnLoadTree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' DataRow of the account node being loaded or exported; column 2 holds the data file path,
    ''' which is used as the database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress reporter created in OnTranProc. Every export step calls xAddStep on it and checks
    ''' xStoped to end early, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Year and period range start from the inherited values and are refreshed at the start of
    ''' OnMyTranProc; every export query filters or loops on them.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Selects the SQL dialect in all query builders. It defaults to the text (CSV) type and is
    ''' replaced from mFormInfo in OnLoadTree.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_TextCVS
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of auxiliary columns in the balance rows: one each for the C, E, D and P codes. The
    ''' blank columns and the ORDER BY of the balance query both loop on this value.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 4
    Dim mDBName As String = ""
    ''' <summary>
    ''' Rebuilt for each node, then replaced in OnMyTranProc by a string that points at the export
    ''' folder; NG_PZTypeID opens its recordset with it.
    ''' </summary>
    Dim m_sConn As String
    Dim mZTID As String = ""
    Dim sSplit As String = ""

    ''' <summary>
    ''' The base is first called with Nothing. GetTemplate then builds the shared dict that
    ''' OnLoadDataFile and Txt2Csv read. mFormInfo is filled with one export kind, the text database
    ''' type and the data file mask before it goes to the base a second time.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        Call GetTemplate()
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_TextCVS}
        mFormInfo.DataUsePath = False       '启用数据路径
        mFormInfo.DataFile = "ZWDATA*.VAL"
        mFormInfo.DataFileCaption = "新中大NG账套备份文件(ZWDATA*.VAL)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Always returns an empty list; nothing fills the locals.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim AcctGSDBS As New Hashtable, ShareData As New ArrayList
        Dim dcName As String = "", sName As String = ""

        Return ShareData
    End Function
    ''' <summary>
    ''' Returns False on every call.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    ''' <summary>
    ''' Both collect styles read the same file. This wrapper only adds a message box, and it returns
    ''' Nothing when OnLoadDataFile throws.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim dtMySc As New DataTable
        Return OnLoadDataFile(sFile)

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Shared settings and file header values. GetTemplate fills it, OnLoadDataFile and
    ''' GetDataSetting add to it, and OnLoadYear and Txt2Csv read it; it stays Nothing until
    ''' OnP8Start runs.
    ''' </summary>
    Dim dict As Dictionary(Of String, Object)
    Dim m_P8Client As P8Client
    ''' <summary>
    ''' External routine that Txt2Csv calls once per *.tx_ file, with that path and a .txt target
    ''' path; the returned value is ignored.
    ''' </summary>
    Private Declare Ansi Function lzw15_Decompress Lib "GrandZip.dll" (ByVal sInFile As String, ByVal sOutFile As String) As Long
    ''' <summary>
    ''' Returns Nothing when the file is missing. Otherwise it records the file and its folder in
    ''' dict, reads the leading lines through GetDataSetting and returns a one-row table. Column
    ''' order matters: OnLoadTree shows column 5 (DispName) and OnLoadTreeItem reads column 2
    ''' (Database).
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim mydt As DataTable = Nothing, vAcctDir As DataRow
        If Not IO.File.Exists(sFile) Then Exit Function

        dict("strReadFile") = sFile
        ' Keeps everything up to and including the last backslash: for C:\bak\ZWDATA1.VAL this is
        ' C:\bak\, the folder Txt2Csv later searches for *.tx_ files.
        dict("strReadFileDir") = Mid(dict("strReadFile"), 1, InStrRev(dict("strReadFile"), "\"))
        ' Must run before the row is built, because it fills AcctNum and AcctName.
        Call GetDataSetting()


        mydt = New DataTable
        mydt.TableName = "AcctData"
        mydt.Columns.Add("ZtBh")
        mydt.Columns.Add("ZtName")
        mydt.Columns.Add("Database")
        mydt.Columns.Add("ServerName")
        mydt.Columns.Add("DBType")
        ' The column is typed as the enum, so the row keeps the database type as a value rather
        ' than as text.
        mydt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        mydt.Columns.Add("DispName")
        If IO.File.Exists(sFile) Then
            vAcctDir = mydt.NewRow
            vAcctDir("ZtBh") = dict("AcctNum")
            vAcctDir("ZtName") = dict("AcctName")
            vAcctDir("Database") = sFile
            vAcctDir("ServerName") = dict("AcctName")
            vAcctDir("DBType") = m_DataBaseType
            vAcctDir("DispName") = dict("AcctName")
            mydt.Rows.Add(vAcctDir)
        End If
        Return mydt
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        txtCustName.Text = dict("AcctName")
        ' The 2000 and 2200 defaults are always overwritten below.
        Dim iBeginyear As Integer = 2000
        Dim iEndYr As Integer = 2200
        iBeginyear = dict("AcctYear")
        iEndYr = dict("AcctYear")

        MyBase.OnLoadYear(iBeginyear, iEndYr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Offers months 1 to 12 for the selected year: the loop runs i from 0 to 11 and adds iPer + i.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        On Error GoTo L0

        Dim i As Integer, vZm As String, iPer, iPerEnd As Integer
        Dim mArrPeriod As New ArrayList
        Dim dt As DataTable = Nothing

        ' OnLoadTreeItem calls this right after OnLoadYear, so iBegYear already reflects the
        ' single year offered there.
        CurYear = mFormInfo.iBegYear
        iPer = 1
        iPerEnd = 12

        For i = 0 To iPerEnd - iPer
            mArrPeriod.Add(iPer + i)
        Next
        MyBase.OnLoadPeriod(mArrPeriod)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reloads the tree from the chosen file. m_DataBaseType is taken from mFormInfo first, because
    ''' the later query builders branch on it. Each table row becomes one top-level node. The node's
    ''' text is DispName (column 5), and its Tag is the DataRow that OnLoadTreeItem and GetNode test
    ''' for.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim mytb As DataTable = Nothing
        m_sFile = sFile
        mFormInfo.mAcctFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            mytb = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            mytb = OnLoadDataFile(sFile)
        End If
        ' Nothing here means the file was missing or loading failed, and the tree stays empty.
        If IsNothing(mytb) Then Exit Sub

        Dim Node As TreeNode, i As Integer

        For i = 0 To mytb.Rows.Count - 1
            Node = TVItems.Nodes.Add(mytb.Rows(i)(5))
            Node.Tag = mytb.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Runs for a selected node and handles only nodes tagged with a DataRow. It builds the
    ''' connection string from the row's Database column. When bolConWithServer is set it uses the
    ''' server settings in mFormInfo; otherwise it uses the IP, instance and port text boxes. It
    ''' then refreshes the year list and the period list, in that order.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                    mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
            Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)

        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively, starting from the TreeView through late-bound Nodes. A checked
    ''' leaf tagged with a DataRow is exported at once through iniTranPar. Any other node is
    ''' searched for children, so a checked parent without a DataRow tag does not stop the walk.
    ''' </summary>
    Private Function GetNode(ByVal e As System.Object) As Boolean
        Dim node As System.Windows.Forms.TreeNode
        For Each node In e.Nodes
            If ((node.Checked = True) AndAlso (node.Nodes.Count = 0)) AndAlso (node.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account for export. It sets vAcct and mDBName from the node, takes the company
    ''' name from the node text, rebuilds the connection the same way OnLoadTreeItem does, and then
    ''' hands control to the base batch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The text after the first bar is used, so 'A01 | Main' gives 'Main'; text without a bar
        ' is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
        Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call MyBase.OnTranBatch()
    End Function
#Region "数据传输"
    ''' <summary>
    ''' Stops at once if the base input check fails. The progress bar is created before the tree
    ''' walk because every export step adds to it, and clsProStep supplies the step count. GetNode
    ''' then runs one batch per checked account, and OnTranBatchOK finishes.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New clsProStep(Me)
        pAvi.xSetProgressStep(mStep.OnGetSetp, 0)

        Call GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Export body for one account. The period fields and export path are refreshed from the
    ''' inherited values first. The compressed tables are then turned into CSV files under the
    ''' export path, and the connection moves to that folder so later queries read those files as
    ''' tables. After the define file, each step runs only when CheckExportFile selects its kind.
    ''' The first step that fails or is stopped ends the run with False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        ' A conversion failure returns False before the define file or any export file is written.
        If Not Txt2Csv(sExportPath) Then Exit Function
        dict("strReadFileDir") = sExportPath
        ' The export folder is the data source. HDR=Yes makes the first CSV line supply the column
        ' names that Txt2Csv wrote from the template, and IMEX=1 reads mixed columns as text.
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dict("strReadFileDir") & "", "", "", "", "", "", "", "", "Extended Properties='text;HDR=Yes;IMEX=1'")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '导出文件头
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, e.g. 3 for periods 4 to 6.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()


        '导出科目信息

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Later steps read iMaxProjectCount, which starts at 4 and is set to 4 again by
            ' OnTranProjectType, so the later queries always get four auxiliary columns.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function              '导出会计期间信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function         '导出项目类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function             '导出项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function             '导出科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function               '导出科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function           '导出凭证

        End If


        ' Every *.csv in the export folder is removed, not only those made by Txt2Csv. This point
        ' is not reached when the define-file export or a step fails.
        DeleteCsv(sExportPath)
        mExportClass.OnExportOK()

        OnMyTranProc = True

    End Function
    ''' <summary>
    ''' Writes twelve monthly periods for CurYear, whatever period range was chosen.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""

        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Builds one row per auxiliary type whose source table has rows. A SELECT DISTINCT of
    ''' constants returns one row for a non-empty table and none for an empty one. ORDER BY 1 sorts
    ''' the codes as C, D, E, P.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        Dim iLen As Integer


        OnTranProjectType = False
        iMaxProjectCount = 4
        sql = ""
        ' Only the label text depends on the database type: the AnyWhere branch writes English
        ' names and every other type writes the Chinese labels.
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sql &= " SELECT distinct 'C','Customer'"
            sql &= " from " & fn_TBName("dwtx.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'D','Department'"
            sql &= " from " & fn_TBName("z_bmry.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'E','Employee'"
            sql &= " from " & fn_TBName("z_gr.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'P','Project'"
        Else
            sql &= " SELECT distinct 'C','往来核算'"
            sql &= " from " & fn_TBName("dwtx.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'D','部门核算'"
            sql &= " from " & fn_TBName("z_bmry.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'E','人员核算'"
            sql &= " from " & fn_TBName("z_gr.csv")
            sql &= " union all"
            sql &= " SELECT distinct 'P','项目核算'"
            sql &= " from " & fn_TBName("z_items.csv")
        End If
        sql &= " order by 1"

        ' The column count passed here is 1, not iMaxProjectCount.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Writes every auxiliary item as type letter, code, name, an empty column and two constant 1
    ''' columns, ordered by type and then code. Customer codes are dqh and dwdm joined, with || on
    ''' Oracle and + elsewhere.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = "", tb As DataTable = Nothing

        OnTranProject = False
        sql = ""
        sql &= " SELECT distinct 'C'"
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sql &= ",dqh || dwdm"
        Else
            sql &= ",dqh + dwdm"
        End If
        sql &= ",dwmc"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " from " & fn_TBName("dwtx.csv")
        sql &= " union all"
        sql &= " SELECT distinct 'D'"
        sql &= ",dm"
        sql &= ",xm"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " from " & fn_TBName("z_bmry.csv")
        sql &= " union all"
        sql &= " SELECT distinct 'E'"
        sql &= ",dm"
        sql &= ",xm"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " from " & fn_TBName("z_gr.csv")
        sql &= " union all"
        sql &= " SELECT distinct 'P'"
        sql &= ",dm"
        sql &= ",mc"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " from " & fn_TBName("z_items.csv")
        sql &= " order  by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Returns one row per account: code, name, first character of the code, balance sign from
    ''' NG_DC, number of auxiliary kinds, then flags in the order C, E, D, P that mark which kinds
    ''' apply.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sql As String = "", i, iLen As Integer
        Dim tmpStr2 As String = ""
        OnTranAccount = False
        sql = "SELECT k.kmdm"
        sql &= ",k.kmmc"

        sql &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "k.kmdm", 1, 1)
        sql &= "," & NG_DC("k")

        ' On Oracle the count adds 1 for kmxz 3, 5 or 6, 1 for a bm that is neither null nor 0,
        ' and 1 for a linked project. E.g. kmxz '3', bm '1' and one project link give 3, with
        ' flags 'C', '', 'D', 'P'.
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sql &= ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            sql &= "+decode(k.bm,null,0,0,0,1)"
            sql &= "+decode(max(p.dm),null,0,1)"
            sql &= ",decode(k.kmxz,'3','C','5','C','')"
            sql &= ",decode(k.kmxz,'6','E','')"
            sql &= ",decode(k.bm,null,'',0,'','D')"
            sql &= ",decode(max(p.dm),null,'','P')"
        Else
            ' Elsewhere the C term is also 1 when z_proj has rows for the account, and E is a
            ' separate term. E.g. kmxz '6', bm '0' and no project link give 0 + 1 + 0 + 0 = 1,
            ' with only the E flag set.
            sql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj.csv where kmdm = k.kmdm) is not null", "1", "0")
            sql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "k.kmxz='6'", "1", "0")
            sql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "k.bm<>'0'", "1", "0")
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm.csv", "p")
                sql &= " where p.kmdm=k.kmdm)"
            Else
                sql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "(select max(p.dm) from " & fn_TBName("z_projkm.csv", "p") & " where p.kmdm=k.kmdm) is null", 0, 1)
            End If
            sql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj.csv where kmdm = k.kmdm) is not null ", "'C'")
            sql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "k.kmxz='6'", "'E'")
            sql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "k.bm<>'0'", "'D'")
            sql &= ",(select distinct 'P' from " & fn_TBName("z_projkm.csv", "p")
            sql &= " where k.kmdm=p.kmdm)"
        End If

        sql &= " From " & fn_TBName("km.csv", "k")
        sql &= " left join "
        sql &= fn_TBName("z_projkm.csv", "p")
        sql &= " on k.kmdm=p.kmdm "
        ' Every non-aggregated column is in GROUP BY, so the left join to project links still
        ' yields one row per account when an account has several links.
        sql &= " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
        sql &= " Order by k.kmdm"
        ' For the text type the finished statement is uppercased, literals included; the literal
        ' letters and digits used here are unchanged by this.
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then sql = UCase(sql)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Balances are built in one of two ways. When OnIsZZGLBal holds, one export call is made per
    ''' period with an empty query, and the boolean argument is False only for the first period.
    ''' Otherwise one UNION ALL query gives the opening balance at BegPeriod: account totals plus
    ''' customer, employee, department and project breakdowns. Each row is code, iMaxProjectCount
    ''' auxiliary columns, amount, quantity.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = "", i, f As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                '余额表
                sql = ""

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()

        Else
            Dim dcName As String = "", sumSL As String = ""
            ' Builds the sum of earlier months. For BegPeriod 3, dcName is ' + N2Z(h.jfe01) -
            ' N2Z(h.dfe01) + N2Z(h.jfe02) - N2Z(h.dfe02)', with each N2Z expanded. For BegPeriod 1
            ' both strings stay empty, leaving only the year-opening and jlje/dlje terms.
            For i = 1 To BegPeriod - 1
                dcName &= " + " & N2Z("h.jfe" & Format(i, "00")) & " - " & N2Z("h.dfe" & Format(i, "00"))
                sumSL &= " + " & N2Z("s.ssl" & Format(i, "00")) & " - " & N2Z("s.fsl" & Format(i, "00"))
            Next

            sql = "SELECT k.kmdm"
            ' Leaves all auxiliary columns blank in the account-total rows. Every union branch
            ' must return the same 1 + iMaxProjectCount + 2 columns.
            For i = 1 To iMaxProjectCount
                sql &= ",''"
            Next
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                ' The amount is ncye, taken as +1 when jhd is '1' and -1 otherwise, plus jlje,
                ' minus dlje, plus the earlier months, all times the NG_DC sign. E.g. ncye 100,
                ' jhd '2', jlje 30, dlje 10 and one earlier month of 50 debit and 20 credit give
                ' -100 + 30 - 10 + 50 - 20 = -50. Times a sign of -1, the result is 50.
                sql &= ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & dcName & ") *" & NG_DC("k")
                sql &= ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sumSL & ")"
            Else
                sql &= ",(" & N2Z("h.ncye") & " * " & DBExpand.xSQL_Case(m_DataBaseType, "h.jhd='1'", 1, -1) & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & dcName & ") *" & NG_DC("k")
                sql &= ",(" & N2Z("s.ncjcsl") & " * " & DBExpand.xSQL_Case(m_DataBaseType, "s.sf='1'", 1, -1) & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sumSL & ")"
            End If


            sql &= " from "
            sql &= " (" & fn_TBName("km.csv", "k")
            ' The inner join drops accounts without a hz row. The left join keeps accounts without
            ' quantity rows, and their quantity works out to 0 through N2Z.
            sql &= " inner join " & fn_TBName("hz.csv", "h") & " on k.kmdm=h.kmdm"
            sql &= ") left join " & fn_TBName("slhz.csv", "s") & " on k.kmdm=s.kmdm"


            'end 总账

            '明细账begin
            sql &= vbCrLf & " union all" & vbCrLf

            ' Customer breakdown for accounts with kmxz 3 or 5, summed from detail rows before
            ' BegPeriod. Columns 2 to 5 hold the C, E, D and P codes in every branch, matching the
            ' flag order in OnTranAccount, so here the customer code goes in column 2 and bmry in
            ' column 4.
            sql &= " SELECT k.kmdm"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= ",d.dqh||d.dwdm"
            Else
                sql &= ",d.dqh+d.dwdm"
            End If
            sql &= ",''"
            sql &= ",d.bmry"
            sql &= ",''"
            ' Each line's amount is debit minus credit, with nulls as 0, times the account sign.
            sql &= ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
                ' The text (CSV) type writes a zero quantity for every customer line.
                sql &= ",0"
            ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                ' The quantity counts +sl when the debit column is null and -sl otherwise.
                sql &= ",sum(" & DBExpand.xSQL_Case(m_DataBaseType, "d.j is null", 1, " -1") & " * d.sl)"
            End If
            sql &= " from " & fn_TBName("z_dwwl.csv", "d")
            sql &= "," & fn_TBName("km.csv", "k")
            sql &= " where (k.kmxz='3' or k.kmxz='5')"
            ' The month is compared with BegPeriod as a quoted literal, e.g. d.mon <'4' for period
            ' 4.
            sql &= " and d.mon <'" & BegPeriod & "'"
            sql &= " and k.kmdm=d.kmdm"
            sql &= " group by k.kmdm,d.dqh,d.dwdm,d.bmry"


            '(3)个人辅助核算对账begin
            sql &= vbCrLf & " union all" & vbCrLf
            ' Employee breakdown for accounts with kmxz 6. The bmry comes from the joined z_gr
            ' row, so the inner join leaves out detail lines whose xm has no z_gr entry.
            sql &= " SELECT k.kmdm"
            sql &= ",''"
            sql &= ",d.xm"
            sql &= ",e.bmry"
            sql &= ",''"
            sql &= ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= ",0"
            ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                sql &= ",sum(" & DBExpand.xSQL_Case(m_DataBaseType, "d.j is null", 1, " -1") & " * d.sl)"
            End If
            sql &= " from " & fn_TBName("z_grwl.csv", "d")
            sql &= "," & fn_TBName("km.csv", "k")
            sql &= "," & fn_TBName("z_gr.csv", "e")
            sql &= " where k.kmxz='6'"
            sql &= " and d.mon < '" & BegPeriod & "'"
            sql &= " and k.kmdm=d.kmdm"
            sql &= " and d.xm=e.dm"
            sql &= " group by k.kmdm,d.xm,e.bmry"

            '(4)部门辅助核算对账begin
            sql &= vbCrLf & " union all" & vbCrLf
            ' Department breakdown read from bmhz, with rows taken as they are and no GROUP BY.
            ' Only accounts with bm '1' and a kmxz other than 3, 5 and 6 qualify. The
            ' earlier-month sums are rebuilt the same way as for the account totals, now on alias
            ' d.
            sql &= " SELECT d.kmdm"
            sql &= ",''"
            sql &= ",''"
            sql &= ",d.dm"
            sql &= ",''"
            dcName = ""
            sumSL = ""
            For i = 1 To BegPeriod - 1
                dcName &= " + " & N2Z("d.jfe" & Format(i, "00")) & " - " & N2Z("d.dfe" & Format(i, "00"))
                sumSL &= " + " & N2Z("d.ssl" & Format(i, "00")) & " - " & N2Z("d.fsl" & Format(i, "00"))
            Next
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & dcName & ") *" & NG_DC("k")
                ' Here the quantity sign comes from the account's sf column, not from the summary
                ' row.
                sql &= ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sumSL & ")"

            Else
                sql &= ",(" & N2Z("d.ncye") & " * " & DBExpand.xSQL_Case(m_DataBaseType, "d.jhd='1'", 1, -1) & " + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & dcName & ") *" & NG_DC("k")
                sql &= ",(" & N2Z("d.ncjcsl") & " * " & DBExpand.xSQL_Case(m_DataBaseType, "k.sf='1'", 1, -1) & " + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sumSL & ")"
            End If


            sql &= " from " & fn_TBName("bmhz.csv", "d")
            sql &= "," & fn_TBName("km.csv", "k")
            sql &= " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
            sql &= " and k.bm='1'"
            sql &= " and k.kmdm=d.kmdm"

            '(5)项目辅助核算对账begin
            sql &= vbCrLf & " union all" & vbCrLf
            ' Project breakdown for accounts outside kmxz 3, 5 and 6 and without bm '1'. It sums
            ' project lines dated before the first day of BegPeriod in CurYear, and the date
            ' literal is written in the form each database type accepts.
            sql &= " SELECT k.kmdm"
            sql &= ",''"
            sql &= ",''"
            sql &= ",''"
            sql &= ",d.dm"

            sql &= ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= ",sum(decode(d.j,null,1,-1) * d.sl)"
            Else
                sql &= ",sum(" & DBExpand.xSQL_Case(m_DataBaseType, "d.j is null", 1, " -1") & " * d.sl)"
            End If


            sql &= " from " & fn_TBName("z_proj.csv", "d")
            sql &= "," & fn_TBName("km.csv", "k")
            sql &= " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
            sql &= " and (k.bm<>'1' or k.bm is null)"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= " and d.pzrq < TO_DATE('" & Format(DateSerial(CurYear, BegPeriod, 1), "yyyy-mm-dd") & "','yyyy-mm-dd')"
            ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= " and d.pzrq < CDate('" & Format(DateSerial(CurYear, BegPeriod, 1), "yyyy-mm-dd") & "')"
            Else
                sql &= " and d.pzrq < '" & Format(DateSerial(CurYear, BegPeriod, 1), "yyyy-mm-dd") & "'"
            End If
            sql &= " and k.kmdm=d.kmdm"
            sql &= " group by k.kmdm,d.dm"

            sql &= vbCrLf & " Order By 1"
            ' Adds the auxiliary columns to the sort: with iMaxProjectCount 4 the clause becomes
            ' 'Order By 1,2,3,4,5'.
            For i = 1 To iMaxProjectCount
                sql = sql & "," & CStr(i + 1)
            Next
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then sql = UCase(sql)
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports vouchers for every period in range as one UNION ALL over the monthly tables, named
    ''' with Format(i, "00"); periods 3 to 5 read z_pz03, z_pz04 and z_pz05. Each branch returns 19
    ''' columns: null, pzrq, period, type, pzh, fj, kmdm, customer code, lxr, bmry, proj, zy, j, d,
    ''' two quantities, zdy, p.id, and x.id (0 for text).
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        Dim i As Integer, s As Long

        OnTranGLVoucher = False
        ' Read once before the loop, so every period uses the same type scheme.
        s = NG_PZTypeID()

        sql = ""
        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then
                sql &= vbCrLf & " UNION ALL " & vbCrLf
            End If
            sql &= " Select NULL"
            sql &= ",p.pzrq"

            sql &= "," & CStr(i)
            ' The text type writes an empty type column. Other types write the NG_PZType
            ' expression for schemes 1 to 4; scheme 5 looks up the name in pzlxzdy by p.pzlx.
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= ",''"
            Else
                If s <> 5 Then
                    sql &= "," & NG_PZType(s)
                ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sql &= ",t.mc"
                Else
                    sql &= ",(select mc from " & fn_TBName("pzlxzdy.csv") & " where dm=p.pzlx)"
                End If
            End If


            sql &= " ,p.pzh"
            sql &= " ,p.fj"
            sql &= " ,p.kmdm"
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= " ,p.dqh || p.dwdm"
            Else
                sql &= " ,p.dqh + p.dwdm"
            End If
            sql &= " ,p.lxr"
            sql &= " ,p.bmry"
            ' Non-text types prefer the values from the outer-joined z_pzxm row and fall back to
            ' the voucher line when there is no match. The text type reads the voucher line only.
            If Me.m_DataBaseType <> DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= " ," & N2Z("x.proj", "p.proj")
            Else
                sql &= " ,p.proj"
            End If
            sql &= " ,p.zy"

            If Me.m_DataBaseType <> DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= " ," & N2Z("x.j", "p.j")
                sql &= " ," & N2Z("x.d", "p.d")

                If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    ' A quantity goes in the debit column only when the line has a debit amount,
                    ' and likewise for credit; the other side gets 0.
                    sql &= " ,decode(p.j,null,0,p.sl)"
                    sql &= " ,decode(p.d,null,0,p.sl)"
                Else
                    sql &= " ," & DBExpand.xSQL_Case(m_DataBaseType, "p.j is null", 0, "p.sl")
                    sql &= " ," & DBExpand.xSQL_Case(m_DataBaseType, "p.d is null", 0, "p.sl")
                End If
            Else
                sql &= " ,p.j"
                sql &= " ,p.d"
                sql &= " ," & DBExpand.xSQL_Case(m_DataBaseType, "p.j is null", 0, "p.sl")
                sql &= " ," & DBExpand.xSQL_Case(m_DataBaseType, "p.d is null", 0, "p.sl")
            End If

            sql &= " ,p.zdy"
            sql &= " ,p.id"
            If Me.m_DataBaseType <> DBExpand.eDataBaseType.eDB_TextCVS Then
                sql &= " ,x.id"
            Else
                sql &= " ,0"
            End If
            sql &= " From " & fn_TBName("z_pz" & Format(i, "00") & ".csv", "p")
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
            ElseIf Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sql &= "," & fn_TBName("z_pzxm", "x")
                sql &= "," & fn_TBName("pzlxzdy", "t")

                ' Oracle outer joins in (+) form keep each voucher line when no z_pzxm row matches
                ' its pzh, pzlx, id2 and month, and when its type has no pzlxzdy entry.
                sql &= " where p.pzh=x.pzh(+)"
                sql &= " and p.pzlx=x.pzlx(+)"
                sql &= " and p.id2=x.id2(+)"
                sql &= " and x.mon(+)=" & i
                sql &= " and p.pzlx=t.dm(+)"
            Else
                ' Other server types filter z_pzxm to the period inside a subquery before the left
                ' join, with the month quoted as text.
                sql &= " left join (select * from " & fn_TBName("z_pzxm.csv") & " where mon='" & i & "') x"
                sql &= " on p.pzh=x.pzh"
                sql &= " and p.pzlx=x.pzlx"
                sql &= " and p.id2=x.id2"
            End If
        Next i

        ' Sorts by column 2 (date), 4 (type) and 5 (number), then by 18 and 19 (the ids)
        ' descending. These positions refer to the 19-column layout above, so adding a column
        ' shifts them.
        sql &= " order by 2,4,5,18 desc,19 desc"

        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then sql = UCase(sql)
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the numeric value of the export kind is in the selected list; OnMyTranProc checks
    ''' each step against it.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Fills the shared dict with the conversion settings and the layout of every table. TableCount
    ''' must equal the number of TableName_n/TableField_n pairs, because Txt2Csv loops from 1 to
    ''' TableCount. Names are lowercase because Txt2Csv compares them with the lowercased file name.
    ''' Creates a new dict on each call, so it must run before OnLoadDataFile.
    ''' </summary>
    Private Function GetTemplate()
        dict = New Dictionary(Of String, Object)
        ' Input fields are tab-separated. Output fields are joined by quote-comma-quote, and the
        ' writer adds the outer quotes, giving "a","b".
        dict("strSplit") = vbTab
        dict("strNewSplit") = ""","""
        ' Number of header lines that Txt2Csv writes to each CSV file.
        dict("rowHeader") = 1
        dict("colHeader") = 8
        dict("colError") = 6
        dict("isWriteFile") = True
        dict("AcctBakini") = "ZWDATA.VAL"

        dict("TableCount") = 59
        dict("TableName_1") = "anydw"
        dict("TableField_1") = "id|dwname|title1|title2|title3|dataobj|dwstyle|griddisp|detailhigh|headerhigh|footerhigh|backcolor|color1|backcolor1|y1|font1|height1|weight1|color2|backcolor2|y2|font2|height2|weight2|i1|i2|i3|i4|i5"
        dict("TableName_2") = "anyobj"
        dict("TableField_2") = "id|anydwid|objtype|objsite|objname|objtext|width|x1|y1|alignment1|backcolor1|textcolor1|font1|height1|weight1|y2|alignment2|backcolor2|textcolor2|font2|height2|weight2|formatstr"
        dict("TableName_3") = "bmhz"
        dict("TableField_3") = "jfe01|jfe02|jfe03|jfe04|jfe05|jfe06|jfe07|jfe08|jfe09|jfe10|jfe11|jfe12|dfe01|dfe02|dfe03|dfe04|dfe05|dfe06|dfe07|dfe08|dfe09|dfe10|dfe11|dfe12|ssl01|ssl02|ssl03|ssl04|ssl05|ssl06|ssl07|ssl08|ssl09|ssl10|ssl11|ssl12|fsl01|fsl02|fsl03|fsl04|fsl05|fsl06|fsl07|fsl08|fsl09|fsl10|fsl11|fsl12|dm|kmdm|jhd|ncye|jlje|dlje|ncjcsl|sljsl|fljsl"
        dict("TableName_4") = "dwtx"
        dict("TableField_4") = "dqh|dqmc|dwdm|dwmc|addr|zp|tel|fax|frdb|zh|khh|scbz|nsrdjh|pydm_|def_int1|def_int2|def_int3|def_str1|def_str2|def_str3"
        dict("TableName_5") = "fbhz"
        dict("TableField_5") = "kmdm|kmmc|yefx|jhd|fb|ncye|jlje|dlje|jfe01|dfe01|jfe02|dfe02|jfe03|dfe03|jfe04|dfe04|jfe05|dfe05|jfe06|dfe06|jfe07|dfe07|jfe08|dfe08|jfe09|dfe09|jfe10|dfe10|jfe11|dfe11|jfe12|dfe12"
        dict("TableName_6") = "hz"
        dict("TableField_6") = "kmdm|kmmc|jhd|ncye|jlje|dlje|jfe01|dfe01|jfe02|dfe02|jfe03|dfe03|jfe04|dfe04|jfe05|dfe05|jfe06|dfe06|jfe07|dfe07|jfe08|dfe08|jfe09|dfe09|jfe10|dfe10|jfe11|dfe11|jfe12|dfe12|yefx"
        dict("TableName_7") = "jsfs"
        dict("TableField_7") = "bh|jsfs"
        dict("TableName_8") = "km"
        dict("TableField_8") = "kmdm|kmmc|kmlb|kmxz|yefx|jm|bm|sf|hb|def_int1|def_int2|def_int3|def_str1|def_str2|def_str3"
        dict("TableName_9") = "pzlx"
        dict("TableField_9") = "type|selected|note"
        dict("TableName_10") = "pzlxzdy"
        dict("TableField_10") = "dm|mc|jfby|dfby|pzby|jfbw|dfbw|pzbw"

        dict("TableName_11") = "slhz"
        dict("TableField_11") = "kmdm|kmmc|ncjcsl|sljsl|fljsl|ssl01|fsl01|ssl02|fsl02|ssl03|fsl03|ssl04|fsl04|ssl05|fsl05|ssl06|fsl06|ssl07|fsl07|ssl08|fsl08|ssl09|fsl09|ssl10|fsl10|ssl11|fsl11|ssl12|fsl12|sf|dw|gg"
        dict("TableName_12") = "z_auto"
        dict("TableField_12") = "id|num|jhd|kmdm|contain|zy|pzlx|form|bmry|slform|mc|j|d|dj|xmdm|wldw|def_int1|def_str1|def_str2"
        dict("TableName_13") = "z_bank"
        dict("TableField_13") = "kmdm|yefx|bmry|ncye|js01|js02|js03|js04|js05|js06|js07|js08|js09|js10|js11|js12|lx01|lx02|lx03|lx04|lx05|lx06|lx07|lx08|lx09|lx10|lx11|lx12|ll1|ll2|dt1|dt2|mc|def_str1"
        dict("TableName_14") = "z_bill"
        dict("TableField_14") = "zph|hxbz|bmry|xm|zy|dt1|dt2|je1|je2|czy|zpbook|pzlx|pzh|dqh|dwdm|def_str1|def_str2|def_str3|def_str4|def_str5|def_int1|def_int2|def_int3|def_int4|def_int5"
        dict("TableName_15") = "z_bmry"
        dict("TableField_15") = "dm|xm"
        dict("TableName_16") = "z_cnz"
        dict("TableField_16") = "id|kmdm|pzrq|pzlx|pzh|zy|j|d|ye|dfkm|jsfs|jfrq|zphjsdjh|rjbz|qzr|bmdm"
        dict("TableName_17") = "z_corres"
        dict("TableField_17") = "id|pzlx|kmdm1|kmdm2|flag|dat1|dat2"
        dict("TableName_18") = "z_def"
        dict("TableField_18") = "id|title|def"
        dict("TableName_19") = "z_dwwl"
        dict("TableField_19") = "id|mon|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|dqh|dwdm|lxr|jsr|hxbz|bmry|wbje|hl|j_hx|d_hx|sl|dj|fph|def_str1|def_int1|def_num1"
        dict("TableName_20") = "z_dz"
        dict("TableField_20") = "kmdm|dzrq|qyye|yhye"
        dict("TableName_21") = "z_fb"
        dict("TableField_21") = "dm|name|wbfh|def_str1|def_int1"
        dict("TableName_22") = "z_gr"
        dict("TableField_22") = "dm|xm|bmry"
        dict("TableName_23") = "z_grwl"
        dict("TableField_23") = "id|mon|pzrq|pzlx|pzh|fj|bm|xm|yw|kmdm|j|d|j_hx|d_hx|wbje|hl|sl|dj|shy|zdy|czy|hxbz"
        dict("TableName_24") = "z_hl"
        dict("TableField_24") = "dt|dm|hl"
        dict("TableName_25") = "z_items"
        dict("TableField_25") = "dm|mc|style|ts1|ts2|ts3|ts4|ts5|ts6|ts7|ts8|ts9|ts10|ts11|ts12|ts13|ts14|ts15|ts16|ts17|ts18|ts19|ts20|s1|s2|s3|s4|s5|s6|s7|s8|s9|s10|s11|s12|s13|s14|s15|s16|s17|s18|s19|s20|tn1|tn2|tn3|tn4|tn5|tn6|tn7|tn8|tn9|tn10|n1|n2|n3|n4|n5|n6|n7|n8|n9|n10|td1|td2|td3|td4|td5|d1|d2|d3|d4|d5"
        dict("TableName_26") = "z_jzbz"
        dict("TableField_26") = "jjrq|zw_inited|yh_inited|field1|field2|field3|field4|field5|field6|field7|field8|field9|field10|bmhsfs|yj01|yj02|yj03|yj04|yj05|yj06|yj07|yj08|yj09|yj10|yj11|yj12|nzjz|ver|dat1|dat2|dat3|dat4|dat5|dat6|dat7|dat8|dat9|dat10|dat11|dat12|dat13|dat14|dat15|dat16|dat17|dat18|dat19|dat20"
        dict("TableName_27") = "z_kmtemp"
        dict("TableField_27") = "kmdm|kmmc|kmlb|kmxz|yefx|sf|ncye|jlje|dlje|ye|wbncye|wbjlje|wbdlje|wbye|jhd|ncjcsl|sljsl|fljsl|lj_sl|jm|bm|dw|gg|hb|def_int1|def_int2|def_int3|def_str1|def_str2|def_str3"
        dict("TableName_28") = "z_proj"
        dict("TableField_28") = "id|dm|pzrq|pzlx|pzh|zy|kmdm|j|d|zphjsdjh|dqh|dwdm|gg|sl|dj|bmry|lxr|wbje|hl|jsr|htbh|htnum"
        dict("TableName_29") = "z_projkm"
        dict("TableField_29") = "id|dm|kmdm"
        dict("TableName_30") = "z_prtmsg"
        dict("TableField_30") = "dwnum|kmdm|dqhdwdm|startmon|reserve|pages"
        dict("TableName_31") = "z_pz01"
        dict("TableField_31") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_32") = "z_pz02"
        dict("TableField_32") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_33") = "z_pz03"
        dict("TableField_33") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_34") = "z_pz04"
        dict("TableField_34") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_35") = "z_pz05"
        dict("TableField_35") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_36") = "z_pz06"
        dict("TableField_36") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_37") = "z_pz07"
        dict("TableField_37") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_38") = "z_pz08"
        dict("TableField_38") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_39") = "z_pz09"
        dict("TableField_39") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_40") = "z_pz10"
        dict("TableField_40") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_41") = "z_pz11"
        dict("TableField_41") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_42") = "z_pz12"
        dict("TableField_42") = "id|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|cny|dzbz|lsh|def_str1|def_str2"
        dict("TableName_43") = "z_pzdl"
        dict("TableField_43") = "id|mon|jzbz|pzrq|pzlx|pzh|fj|zy|kmdm|j|d|zphjsdjh|shy|zdy|czy|shbz|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|bmry|jzy|id1|id2|hm|hm2|proj|hbxx|htbh|htnum|scrq|scr|cny|def_str1|def_str2"
        dict("TableName_44") = "z_pzmsg"
        dict("TableField_44") = "smonpzlx|maxpzh|maxpzrq"
        dict("TableName_45") = "z_pzxm"
        dict("TableField_45") = "id|mon|pzlx|pzh|id2|proj|kmdm|je|j|d|sl|dj|wb|hl|def_str1|def_int1|def_num1|def_num2|def_num3|bmdm"
        dict("TableName_46") = "z_qx"
        dict("TableField_46") = "xm|mm|bm|q0|q1_1|q1_2|q1_3|q1_4|q1_5|q2_1|q2_2|q2_3|q3_1|q3_2|q3_3|q4_1|q4_2|q4_3|q5_1|q5_2|q5_3|q61|q62|q63|q64|q65|q66|q67|q68|q69|q610|q71|q72|q73|q74|q75|q76|q77|q78|q79|q710|q81|q82|q83|q84|q85|q86|q87|q88|q89|q810|q90|q91|q92|q93|q94|q95|q96|q97|q98|q99|pzqx"
        dict("TableName_47") = "z_qxkm"
        dict("TableField_47") = "id|xm|kmdm|bmdm|xmdm"
        dict("TableName_48") = "z_qy"
        dict("TableField_48") = "id|kmdm|pzrq|pzlx|pzh|zy|zphjsdjh|j|d|yd|jsfs|dzrq|cause|def_str1|def_str2"
        dict("TableName_49") = "z_source"
        dict("TableField_49") = "id|source_|descrpt_|pz_|tblname_|dbms_|userid_|password_|database_|srvname_|logid_|logpass_|dbparm_"
        dict("TableName_50") = "z_tbls"
        dict("TableField_50") = "tblname|means|dt"
        dict("TableName_51") = "z_tran"
        dict("TableField_51") = "id|kmdm|kmmc|style|dm|j|d|pzrq|pzlx|pzh|mon|dzbz"

        dict("TableName_52") = "z_xmht"
        dict("TableField_52") = "dm|htbh|htmc|htmemo|dt|dqh|dwdm|lxr|je|realje|jsfs|jsr|notes|s1|s2"
        dict("TableName_53") = "z_xmhtjd"
        dict("TableField_53") = "id|dm|htbh|num|dt|je|paydt|payed|billje|notes|jsr|jsfs|pzrq|pzlx|pzh"
        dict("TableName_54") = "z_xmlx"
        dict("TableField_54") = "dm|mc|def_str1|def_str2|def_str3|def_str4|def_str5|def_str6|def_str7|def_str8|def_str9|def_str10|def_str11|def_str12|def_str13|def_str14|def_str15|def_str16|def_str17|def_str18|def_str19|def_str20"
        dict("TableName_55") = "z_xmsb"
        dict("TableField_55") = "id|dm|htbh|kph|mc|serial|gg|addr|bm|dw|prod|ly|num|state|yz|ljzj|yjcz|yzjl|yzje|czl|yj_years|dt|dt1|dt2|yy_mons"
        dict("TableName_56") = "z_yh"
        dict("TableField_56") = "id|kmdm|dzrq|jsfs|zphjsdjh|j|d|yd|pzrq|pzlx|pzh|zy|cause|def_str1|def_str2"
        dict("TableName_57") = "z_ys"
        dict("TableField_57") = "id|kmdm|kmstyle|dm|jfe01|jfe02|jfe03|jfe04|jfe05|jfe06|jfe07|jfe08|jfe09|jfe10|jfe11|jfe12|dfe01|dfe02|dfe03|dfe04|dfe05|dfe06|dfe07|dfe08|dfe09|dfe10|dfe11|dfe12|s1|s2|model_1|model_2|model_3|def_str1|def_str2|def_int1|def_int2|def_num1|def_num2"
        dict("TableName_58") = "z_yspz"
        dict("TableField_58") = "id|pzrq|zy|kmdm|j|d|zphjsdjh|wbje|hl|dqh|gg|sl|dj|dwdm|lxr|jsr|czy|bmry|proj"
        dict("TableName_59") = "zy"
        dict("TableField_59") = "jm|zy"

        Return dict
    End Function

    Private Sub GetDataSetting()
        Dim strReadText As String
        Dim mStreamReader As System.IO.StreamReader
        Dim ilng As Long
        Try
            mStreamReader = New System.IO.StreamReader(CStr(dict("strReadFile")), System.Text.Encoding.Default)
            ilng = 0
            Do Until mStreamReader.EndOfStream
                strReadText = mStreamReader.ReadLine()
                ilng += 1
                Select Case ilng
                    Case 1
                        dict("AcctNum") = strReadText
                    Case 2
                        ' For 'Name Year' the first word becomes AcctName and the second becomes
                        ' AcctYear, which OnLoadYear reads as the only year.
                        dict("AcctName") = Split(strReadText, " ")(0)
                        dict("AcctYear") = Split(strReadText, " ")(1)
                    Case 3
                        dict("AcctVersion") = strReadText
                    Case 4
                        dict("AcctExp") = Replace(strReadText, "Message = ", "")
                End Select
            Loop
            mStreamReader.Close()
            mStreamReader = Nothing
            Exit Sub
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Also runs after the early Exit Sub. On success the reader is already Nothing, so it
            ' is closed here only after an exception.
            If mStreamReader IsNot Nothing Then mStreamReader.Close()
            mStreamReader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Converts every *.tx_ file in the data file's folder into a CSV file in the export path. Each
    ''' file is expanded to a .txt, rewritten line by line as quoted CSV with a header line from the
    ''' template, and the .txt is then deleted. Returns True only when every file is done; any error
    ''' shows a message, closes the open streams and returns False. Dir keeps its search state
    ''' between calls, so no other Dir search may run inside this loop.
    ''' </summary>
    Private Function Txt2Csv(ByVal sExportPath As String) As Boolean
        On Error GoTo L0
        Dim mStreamReader As System.IO.StreamReader = Nothing, mstreamwriter As System.IO.StreamWriter = Nothing
        Dim sData As String = "", iColCount As Integer = 0, mD As Long, mC As Long
        Dim strWriteFileDir As String, strReadfileFind As String
        Dim strReadText As String
        Dim ilng As Long
        Dim vArr, vArrTmp

        strWriteFileDir = Mid(dict("strReadFile"), 1, InStrRev(dict("strReadFile"), "\"))
        strReadfileFind = Dir(strWriteFileDir & "*.tx_")
        While strReadfileFind <> ""
            pAvi.xSetTipText("正在处理 " & strReadfileFind & " ...")
            Dim strReadFile As String = strWriteFileDir & strReadfileFind
            strReadText = ""
            ' The .txt goes into the export folder under the same base name, e.g. km.tx_ becomes
            ' km.txt.
            lzw15_Decompress(strReadFile, sExportPath & "\" & Replace(strReadfileFind, ".tx_", ".txt"))

            ' The path is joined so that a trailing backslash on sExportPath is not doubled.
            strReadFile = System.IO.Path.Combine(sExportPath, Replace(strReadfileFind, ".tx_", ".txt"))
            ' The CSV keeps the base name, so km.txt becomes km.csv.
            dict("strWriteFile") = Replace(strReadFile, ".txt", ".csv")

            '读文件
            mStreamReader = New System.IO.StreamReader(strReadFile, System.Text.Encoding.Default)
            iColCount = 0

            '写文件
            If dict("isWriteFile") = True Then mstreamwriter = New System.IO.StreamWriter(dict("strWriteFile"), False, System.Text.Encoding.Default)

            '表头行数
            For mD = 1 To dict("rowHeader")
                ' Finds the template entry for the file. An exact name match such as zy gives the
                ' header line "jm","zy". A table name followed by 00 and anything, e.g. km001
                ' against km, closes and deletes the CSV just opened, reopens that table's own CSV
                ' for appending, and writes no header, so its rows join that table's file. A name
                ' that matches no entry also gets no header line.
                For mC = 1 To dict("TableCount")
                    If LCase(Replace(strReadfileFind, ".tx_", "")) = dict("TableName_" & mC) Then
                        sData = Replace(dict("TableField_" & mC), "|", dict("strNewSplit"))
                    ElseIf LCase(Replace(strReadfileFind, ".tx_", "")) Like dict("TableName_" & mC) & "00*" Then
                        mstreamwriter.Close()
                        System.IO.File.Delete(dict("strWriteFile"))
                        mstreamwriter = Nothing
                        mstreamwriter = New System.IO.StreamWriter(Replace(dict("strWriteFile"), LCase(Replace(strReadfileFind, ".tx_", "")), dict("TableName_" & mC)), True, System.Text.Encoding.Default)
                        sData = ""
                    End If
                    Application.DoEvents()
                Next
                If dict("isWriteFile") = True And sData <> "" Then
                    mstreamwriter.WriteLine("""" & sData & """") '写文件
                    sData = ""
                End If

            Next

            ' Every line of the .txt is treated as data; the header comes only from the template
            ' above.
            ilng = 1
            Do Until mStreamReader.EndOfStream
                If strReadText = "" Then strReadText = mStreamReader.ReadLine()

                vArr = Split(strReadText, dict("strSplit"))
                ' The first line's upper bound, one less than its field count, becomes the
                ' expected width for the whole file.
                If iColCount = 0 Then iColCount = UBound(vArr)

                ' Rejoins a record that is broken across lines. While a line's upper bound is
                ' below iColCount - 5, the next line is appended directly, with no separator. E.g.
                ' with iColCount 19, a line of 10 fields (upper bound 9) keeps absorbing lines
                ' until the bound reaches 14 or the file ends.
                Do While UBound(vArr) < iColCount - 5 AndAlso Not mStreamReader.EndOfStream
                    strReadText &= mStreamReader.ReadLine()
                    vArr = Split(strReadText, dict("strSplit"))
                Loop
                sData = ""

                ' Each field has its quotes doubled, and fields are joined by the
                ' quote-comma-quote separator. With the outer quotes added on write, the fields a
                ' and b"c give "a","b""c".
                For mD = 0 To UBound(vArr)
                    If mD = 0 Then
                        sData = Replace(vArr(mD), """", """""")
                    Else
                        sData &= dict("strNewSplit") & Replace(vArr(mD), """", """""")
                    End If
                    Application.DoEvents()
                Next

                ' strReadText is cleared only here, so the ReadLine at the top of the loop fetches
                ' a new line only after a record has been written.
                If dict("isWriteFile") = True Then
                    mstreamwriter.WriteLine("""" & sData & """") '写文件
                    sData = ""
                    strReadText = ""
                End If


                Application.DoEvents()
                ilng += 1
            Loop
            mStreamReader.Close()
            mstreamwriter.Close()
            ' The intermediate .txt is removed once its CSV is complete.
            System.IO.File.Delete(strReadFile)
            mStreamReader = Nothing
            mstreamwriter = Nothing
            strReadfileFind = Dir$()
            Application.DoEvents()
        End While
        vArr = Nothing
        vArrTmp = Nothing
        Txt2Csv = True
        Exit Function
L0:
        MsgBox(Err.Description)
        If mStreamReader IsNot Nothing Then mStreamReader.Close()
        If mstreamwriter IsNot Nothing Then mstreamwriter.Close()
        vArr = Nothing
        vArrTmp = Nothing
    End Function
    ''' <summary>
    ''' On Oracle the name is prefixed with m_DBName and a dot. Other types use the name as given,
    ''' which for the text driver is a CSV file in the connected folder. E.g. ('km.csv', 'k') gives
    ''' 'km.csv k' on a non-Oracle type.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim myt As String
        sTableName = Trim(sTableName)
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            myt = m_DBName & "." & sTableName


        Else
            myt = sTableName
        End If
        If sAliasName <> "" Then myt &= " " & sAliasName
        Return myt
    End Function
    ''' <summary>
    ''' Builds the SQL expression for an account's balance sign: 1 when yefx is '1' and -1 when it
    ''' is '2'. Otherwise the first character of kmdm decides: '1' or '4' gives 1, anything else -1.
    ''' E.g. an empty yefx with kmdm '2202' gives -1. The alias, when given, prefixes both columns.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then sAlias &= "."
        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return DBExpand.xSQL_Case(m_DataBaseType, sAlias & "yefx='1'", 1, sAlias & "yefx='2'", -1, _
                DBExpand.xSQL_Case(m_DataBaseType, CommLib.DBExpand.xSQL_SubString(m_DataBaseType, sAlias & "kmdm", 1, 1) & "= '1'", 1, _
                CommLib.DBExpand.xSQL_SubString(m_DataBaseType, sAlias & "kmdm", 1, 1) & "= '4'", 1, -1))
        End If
    End Function
    ''' <summary>
    ''' Wraps a column in the database's null replacement, defaulting to 0; OnTranGLVoucher passes a
    ''' second column as the default instead.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function
    ''' <summary>
    ''' Reads the selected voucher type scheme from the pzlx table through ADO, using the current
    ''' m_sConn with a client cursor (3), static cursor (3) and read-only lock (1). A value of 0 or
    ''' less, no selected row, or any error caught at L0 gives 1.
    ''' </summary>
    Private Function NG_PZTypeID() As Long
        On Error GoTo L0
        Dim rs As Object, sql As String
        rs = CreateObject("ADODB.Recordset")
        rs.CursorLocation = 3
        sql = "Select type "
        sql &= " From " & fn_TBName("pzlx")
        sql &= " Where selected = 1"
        rs.Open(sql, m_sConn, 3, 1)
        If Not rs.EOF Then
            NG_PZTypeID = clsComm.xFormat(rs("type"), clsComm.iDataFormat.iInteger, 0, 0)
        End If

        rs.Close()
L0:
        If NG_PZTypeID <= 0 Then NG_PZTypeID = 1
        Exit Function

    End Function
    ''' <summary>
    ''' Returns the SQL expression that turns p.pzlx into a type name, in the dialect of the current
    ''' database type. Scheme 1 is one constant; schemes 2 and 4 map pzlx '1' and '2'; scheme 3 maps
    ''' '1' to '4'; everything else gets the transfer fallback. Any other scheme id returns an empty
    ''' string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String
        '1-记录凭证,2-收付转凭证,3-现银转凭证,4-现付收凭证,5-五类凭证
        NG_PZType = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            Select Case iPZTypeID
                Case 1
                    NG_PZType = " 'JZ' "
                Case 2
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'SK'"
                    NG_PZType &= " when p.pzlx='2' then 'FK'"
                    NG_PZType &= " else 'ZZ'"
                    NG_PZType &= " end "
                Case 3
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'XS' "
                    NG_PZType &= " when p.pzlx='2' then 'XF' "
                    NG_PZType &= " when p.pzlx='3' then 'YS' "
                    NG_PZType &= " when p.pzlx='4' then 'YF' "
                    NG_PZType &= " else 'ZZ' "
                    NG_PZType &= " end"
                Case 4
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'XJ' "
                    NG_PZType &= " when p.pzlx='2' then 'YH' "
                    NG_PZType &= " else 'ZZ' "
                    NG_PZType &= " end "
            End Select
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_TextCVS Then
            Select Case iPZTypeID
                Case 1
                    NG_PZType = " 'JZ' "
                Case 2
                    NG_PZType &= " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case 3
                    NG_PZType &= " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case 4
                    NG_PZType &= " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            Select Case iPZTypeID
                Case 1
                    NG_PZType = " '记账' "
                Case 2
                    NG_PZType = " decode(p.pzlx,'1','收款','2','付款','转帐')"
                Case 3
                    NG_PZType = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
                Case 4
                    NG_PZType = " decode(p.pzlx,'1','现金','2','银行','转帐')"
            End Select
        Else
            Select Case iPZTypeID
                Case 1
                    NG_PZType = " '记账' "
                Case 2
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then '收款'"
                    NG_PZType &= " when p.pzlx='2' then '付款'"
                    NG_PZType &= " else '转帐'"
                    NG_PZType &= " end "
                Case 3
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then '现收' "
                    NG_PZType &= " when p.pzlx='2' then '现付' "
                    NG_PZType &= " when p.pzlx='3' then '银收' "
                    NG_PZType &= " when p.pzlx='4' then '银付' "
                    NG_PZType &= " else '转帐' "
                    NG_PZType &= " end"
                Case 4
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then '现金' "
                    NG_PZType &= " when p.pzlx='2' then '银行' "
                    NG_PZType &= " else '转帐' "
                    NG_PZType &= " end "
            End Select
        End If
    End Function
    ''' <summary>
    ''' Deletes every .csv in the export folder, continuing the Dir search until it reports no more
    ''' matches.
    ''' </summary>
    Private Function DeleteCsv(ByVal sExportPath As String) As Boolean
        Dim mFile, strReadfileFind As String
        mFile = sExportPath
        strReadfileFind = Dir(mFile & "\" & "*.csv")

        While strReadfileFind <> ""
            System.IO.File.Delete(mFile & "\" & strReadfileFind)
            strReadfileFind = Dir$()
        End While
    End Function
#End Region

End Class
