' Reads a Paradox-based accounting package's account sets and exports their periods, project
' types, projects, chart of accounts, balances and vouchers through the shared export class. Setup
' runs first: OnP8Start configures the base form, OnP8Search and OnAutoSearch locate the install,
' and OnLoadTree fills the tree from the account index file or a chosen data folder. Selecting a
' node stores its folder in sSpath and reloads years and periods. OnTranProc walks the checked
' tree nodes, and each one resets the shared fields (vAcct, sSpath, m_sConn, the client
' connection) before the base batch runs. OnMyTranProc then runs the enabled exports in a fixed
' order.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsReg
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Public Class frmBJ6xPDX
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Declared but not read anywhere in this class.
    ''' </summary>
    Private m_vBegDate() As Date    '会计期间-起始日期
    ''' <summary>
    ''' Rebuilt from the selected account's folder in OnLoadTreeItem and again in iniTranPar, which
    ''' also assigns it to the client.
    ''' </summary>
    Private m_sConn As String = ""  '数据库连接字符串
    Private mDBName As String = ""
    ''' <summary>
    ''' The DataRow tag of the node being loaded or transferred; its column 3 is the account's data
    ''' folder.
    ''' </summary>
    Private vAcct As DataRow        '帐套信息
    Private m_DataBaseType As eDataBaseType '数据库类型

    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As System.Collections.ArrayList = Nothing
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' Used as the suffix of every year-specific table name, so year y reads KMZDy, ZWYEy, CKVy and
    ''' PZFLy.
    ''' </summary>
    Dim CurYear As Integer '年度
    Dim BegPeriod As Integer '起始期间
    Dim EndPeriod As Integer '截止期间
    Dim iExportInfo As ArrayList    '导出信息
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last argument of the account,
    ''' opening-balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer '辅助项目类别数　
    Dim i As Integer
    Dim s As String
    Dim sBegPeriod As String
    Dim m_sDriver As String '数据库驱动
    Dim sql As String = ""
    Private iAcctCount As Integer = 0
    ''' <summary>
    ''' Folder of the current account, set before OnLoadYear runs, because OnLoadYear scans this
    ''' folder for year files.
    ''' </summary>
    Dim sSpath As String


    ''' <summary>
    ''' The base is started once with Nothing and again after the settings are filled, which limits
    ''' the form to Paradox sources, financial export only, and a ZWID.DB account index picked
    ''' without a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Paradox}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Paradox
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ZWID.DB"
        mFormInfo.AcctFileCaption = "北嘉帐套文件 (ZWID.DB)"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFileCaption = "北嘉数据文件"
        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Returns a list with at most one Hashtable, holding "sName" (display name and version joined
    ''' by "@") and "sPara" (install path). An entry is kept only when that joined text contains
    ''' "6." anywhere. On an error the message is shown and the function returns its default,
    ''' Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrProc
        Dim mtable As New Hashtable
        Dim marr As New ArrayList
        Dim sVersion As String = ""
        Dim sPath As String = ""

        ' The wildcard match on uninstall entries yields a key name, which the next lines use to
        ' read DisplayName and DisplayVersion from that key.
        sVersion = CommLib.clsComm.xGetUninstall("*北嘉*")
        If sVersion <> "" Then
            sPath = clsComm.xGetUninstallPath(sVersion, "-f")
            sVersion = clsReg.RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sVersion, "DisplayName") & "@" & clsReg.RegGetValue(eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sVersion, "DisplayVersion")
            If sVersion Like "*6.*" Then
                mtable = New Hashtable
                mtable.Add("sName", sVersion)
                mtable.Add("sPara", sPath)
                marr.Add(mtable)
            End If
        End If
        Return marr
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Appends a backslash only when missing, so both "D:\App" and "D:\App\" become
    ''' D:\App\RCZW\PUBLIC\ZWID.DB. Returns True only if that file exists; any error skips to the
    ''' end and returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrProc
        Dim sPara As String = StartPara
        OnAutoSearch = False

        If sPara <> "" Then
            If Strings.Right(sPara, 1) <> "\" Then
                sPara = sPara & "\"
            End If
            sPara = sPara & "RCZW\PUBLIC\ZWID.DB"
            If System.IO.File.Exists(sPara) Then
                mFormInfo.AcctFile = sPara
                OnAutoSearch = True
            End If
        End If
ErrProc:
    End Function

    ''' <summary>
    ''' Reads the index table from the folder that holds sFile and builds one row per non-blank
    ''' NUMBER. With no rows, or on an error, it returns the empty, column-less table held in dNorm,
    ''' so OnLoadTree adds no nodes.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrProc
        Dim dTmp As New DataTable
        Dim dNorm As DataTable = dTmp
        Dim sConn As String
        sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, CommLib.clsFile.GetParentPath(sFile))
        Dim sSql As String
        sSql = "SELECT NUMBER"
        ' This "NUMBER|ZTNAME" text becomes DispName and then the tree node's text, which
        ' iniTranPar later splits on "|".
        sSql = sSql & ",NUMBER + '|' + ZTNAME"
        sSql = sSql & ",ZTNAME "
        ' Each account's data folder is the index file's grandparent folder plus "\ZW" and the
        ' number, so NUMBER 0001 gives ...\ZW0001. Doubling single quotes keeps a path containing
        ' one inside the SQL literal.
        sSql = sSql & ",'" & Replace(CommLib.clsFile.GetParentPath(CommLib.clsFile.GetParentPath(sFile)), "'", "''") & "\ZW' + NUMBER "
        sSql = sSql & " FROM ZWID "
        sSql = sSql & " order by 1"

        Me.mFormInfo.MyP8Client.ConnectionString = sConn
        Me.mFormInfo.MyP8Client.CommandText = sSql
        dTmp = Me.mFormInfo.MyP8Client.GetDataTable

        OnLoadAcctFile = New DataTable
        OnLoadAcctFile.TableName = "AcctData"
        OnLoadAcctFile.Columns.Add("ZtBh")
        OnLoadAcctFile.Columns.Add("ZtName")
        OnLoadAcctFile.Columns.Add("Path")
        OnLoadAcctFile.Columns.Add("DBName")
        OnLoadAcctFile.Columns.Add("DBType")
        OnLoadAcctFile.Columns("DBType").DataType = GetType(eDataBaseType)
        OnLoadAcctFile.Columns.Add("UID")
        OnLoadAcctFile.Columns.Add("PWD")
        OnLoadAcctFile.Columns.Add("DispName")

        Dim k As Integer
        Dim vrow As DataRow

        If dTmp.Rows.Count > 0 Then
            For k = 0 To dTmp.Rows.Count - 1
                If CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(0), CommLib.clsComm.iDataFormat.iString) <> "" Then
                    vrow = OnLoadAcctFile.NewRow
                    vrow("ZtBh") = CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(0), CommLib.clsComm.iDataFormat.iString)
                    vrow("ZtName") = CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(2), CommLib.clsComm.iDataFormat.iString)
                    ' Path and DBName both take the data folder, and OnLoadTreeItem reads it back
                    ' through column 3.
                    vrow("Path") = CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(3), CommLib.clsComm.iDataFormat.iString)
                    vrow("DBName") = CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(3), CommLib.clsComm.iDataFormat.iString)
                    vrow("DBType") = Me.m_DataBaseType
                    vrow("UID") = Me.txtUID.Text
                    vrow("PWD") = Me.txtPWD.Text
                    vrow("DispName") = CommLib.clsComm.xFormat(dTmp.Rows.Item(k).Item(1), CommLib.clsComm.iDataFormat.iString)
                    OnLoadAcctFile.Rows.Add(vrow)
                End If
            Next
            Return OnLoadAcctFile
        Else
            CommLib.ModPub.MsgBox("无北嘉财务软件帐套信息!", MsgBoxStyle.Information)
            Return dNorm
        End If
        Exit Function
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return dNorm
    End Function

    ''' <summary>
    ''' Produces the same eight-column layout as OnLoadAcctFile, so OnLoadTree can read column 7
    ''' either way. If sFile is empty it falls back to the form's DataFile. A folder that does not
    ''' exist gives an empty table; an existing one gives a single row numbered "0001", named after
    ''' the folder.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dNorm As DataTable = Nothing
        OnLoadDataFile = New DataTable
        OnLoadDataFile.TableName = "AcctData"
        OnLoadDataFile.Columns.Add("ZtBh")
        OnLoadDataFile.Columns.Add("ZtName")
        OnLoadDataFile.Columns.Add("Path")
        OnLoadDataFile.Columns.Add("DBName")
        OnLoadDataFile.Columns.Add("DBType")
        OnLoadDataFile.Columns("DBType").DataType = GetType(eDataBaseType)
        OnLoadDataFile.Columns.Add("UID")
        OnLoadDataFile.Columns.Add("PWD")
        OnLoadDataFile.Columns.Add("DispName")

        Dim vrow As DataRow

        If sFile = "" Then sFile = Me.mFormInfo.DataFile
        If System.IO.Directory.Exists(sFile) Then
            vrow = OnLoadDataFile.NewRow
            vrow("ZtBh") = "0001"
            vrow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            vrow("Path") = CommLib.clsFile.GetParentPath(sFile)
            vrow("DBName") = sFile
            vrow("DBType") = Me.m_DataBaseType
            vrow("UID") = Me.txtUID.Text
            vrow("PWD") = Me.txtPWD.Text
            vrow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            OnLoadDataFile.Rows.Add(vrow)
        End If
        OnLoadDataFile = OnLoadDataFile
    End Function
    ''' <summary>
    ''' The caller's range is ignored. The base list is cleared with (0, 0), then set from the files
    ''' named CFG plus four characters in sSpath. Mid from position 4 takes the four characters
    ''' after "CFG", so CFGnnnn.BJ gives year nnnn. With no match the base receives 9999 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrProc
        Dim iCount As String = 0
        Dim tmpYear As Integer
        Dim sFName As String
        sFName = Dir$(sSpath & "\CFG????.BJ")
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        iMinYear = 9999
        iMaxYear = 0

        Do While sFName <> ""
            tmpYear = clsComm.xFormat(Mid(sFName, 4, 4), iDataFormat.iInteger)
            If tmpYear < iMinYear Then
                iMinYear = tmpYear
            End If
            If tmpYear > iMaxYear Then
                iMaxYear = tmpYear
            End If
            iCount = iCount + 1
            sFName = Dir()
        Loop
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Always offers months 1 to 12 whatever is passed in, and takes CurYear from the form's
    ''' starting year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim J, I As Integer
        Dim C As System.Collections.ArrayList
        C = New System.Collections.ArrayList
        CurYear = Me.mFormInfo.iBegYear
        For i = 1 To 12
            C.Add(i)
        Next
        MyBase.OnLoadPeriod(C)
    End Function
    ''' <summary>
    ''' The style decides the source: account mode reads the index file, otherwise vData is treated
    ''' as a data folder. Column 7 (DispName) is the node text, and the whole DataRow is kept in Tag
    ''' for later steps.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrProc
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim dNorm As DataTable
        dNorm = Nothing
        If Me.mFormInfo.eCollectStyle = eCollectStyle.eACCT Then
            dNorm = Me.OnLoadAcctFile(Me.mFormInfo.AcctFile)
        Else
            dNorm = Me.OnLoadDataFile(vData)
        End If
        Dim k As Integer
        For k = 0 To dNorm.Rows.Count - 1
            Dim vNode As TreeNode = Me.TVItems.Nodes.Add(dNorm.Rows(k).Item(7))
            vNode.Tag = dNorm.Rows(k)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Only DataRow-tagged nodes are handled. sSpath must be set before OnLoadYear, which scans it
    ''' for year files.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(3)
            sSpath = vAcct(3)
            Me.txtCustName.Text = e.Text
            Me.m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sSpath, Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd)
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Recursive walk over a tree or node: a checked leaf tagged with a DataRow starts a transfer
    ''' at once; any other node has its children walked. Checked nodes that have children are not
    ''' transferred themselves.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Points every shared field at this node's account before the base batch runs. For a node text
    ''' "0001|Name" the company name is "Name"; text without "|" is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ' Column 2 is the account name, while OnLoadTreeItem fills mDBName from column 3.
        mDBName = vAcct(2)
        sSpath = vAcct(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, sSpath, Me.mFormInfo.AcctServer, "", "", Me.mFormInfo.AcctUid, Me.mFormInfo.AcctPwd)
        Me.mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' The progress object must exist and its step count must be set before GetNode, because every
    ''' transfer step advances and checks pAvi. Returns the default False when the input check
    ''' fails.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        Me.pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        Me.mFormInfo.TranPgr = Me.pAvi
        Dim vStep As New p8Form.clsProStep(Me)

        Me.pAvi.xSetProgressStep(vStep.OnGetSetp)
        GetNode(Me.TVItems)
        Me.OnTranBatchOK()
    End Function
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' The export type is looked up by its numeric value in the list of export file types
        ' enabled for this run.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the run's year, period range, temp export path and export options into fields, then
    ''' writes the definition file for EndPeriod - BegPeriod + 1 periods, e.g. 3 for periods 4 to 6.
    ''' The enabled steps run in the fixed order that follows. A failed or cancelled step leaves the
    ''' function at its default False, and OnExportOK is skipped.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOk As Boolean = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bOk = False

        Me.pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        Me.pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        ' Always exports 12 monthly periods for CurYear, whatever range was chosen.
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        ' Reset before this export; the account, balance and voucher steps read this value
        ' afterwards.
        iMaxProjectCount = 0

        OnTranProjectType = False
        ' An empty query is passed, so what gets written is decided inside the export class.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()

        OnTranProjectType = True


    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""

        OnTranProject = False
        ' Like the project-type step, this passes an empty query and leaves the output to the
        ' export class.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sql, pAvi, False, 1) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()

        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        sql = "SELECT HEADCODE"
        sql = sql & ",HEADNAME"
        sql = sql & ",ITEMTYPE "
        ' Direction is 1 when the balance side is 'D' and -1 otherwise; the trailing 0 fills a
        ' fixed column.
        sql = sql & ",iif(REMAIN_D='D',1,-1)"
        sql = sql & ",0"
        sql = sql & " FROM KMZD" & CurYear
        sql = sql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        Me.pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False

        ' Per-period mode writes one block per month. Each block unions that month's movements
        ' with an opening balance built from every earlier month, and the outer query sums both
        ' halves per account. The other mode writes only opening balances from the months before
        ' BegPeriod.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i = BegPeriod To EndPeriod


                sql = "SELECT acode,MAX(rmonth),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                sql = sql & "  FROM ( "
                sql = sql & "  SELECT a.HEADCODE as acode,"
                sql = sql & i & " as rmonth "
                sql = sql & ", 0 as qcye"
                sql = sql & ", 0 as qcsl"
                ' ATTRIB*-2 + 1 maps ATTRIB 0 to +1 and ATTRIB 1 to -1, so one SUM nets the two
                ' amount rows. For example, 500 on 0 and 200 on 1 gives 300. The debit-or-credit
                ' column it lands in is chosen by REMAIN_D, and a credit account's is negated, so a
                ' credit of 100 is 100 in the credit column.
                sql = sql & ", iif(a.REMAIN_D='D', SUM((b.ATTRIB*-2 + 1) * b.VALUE),0) as ljjfje"
                sql = sql & ", iif(a.REMAIN_D<>'D', -SUM((b.ATTRIB*-2 + 1) * b.VALUE),0) as ljdfje"
                ' Quantity rows use ATTRIB 4 and 5. ATTRIB*-2 + 9 maps 4 to +1 and 5 to -1, the
                ' same netting as the amount rows. Each joins the amount row of its month and side
                ' (4 to 0, 5 to 1), so no amount is counted once per quantity row.
                sql = sql & ", iif(a.REMAIN_D='D', SUM((s.ATTRIB*-2 + 9) * s.VALUE),0) as ljjfsl"
                sql = sql & ", iif(a.REMAIN_D<>'D',-SUM((s.ATTRIB*-2 + 9) * s.VALUE),0) as ljdfsl"
                sql = sql & " FROM  (KMZD" & CurYear & " a "
                sql = sql & " left join ZWYE" & CurYear & " b on (a.HEADCODE = b.HEADCODE and (b.ATTRIB =0 or b.ATTRIB=1))"
                sql = sql & " ) left join ZWYE" & CurYear & " s on (a.HEADCODE = s.HEADCODE and s.YEMONTH = b.YEMONTH and s.ATTRIB = b.ATTRIB + 4)"
                ' YEMONTH is compared as two-digit text, so month 3 becomes '03' and the text
                ' order '03' < '10' matches month order.
                sql = sql & " where b.YEMONTH = '" & Format(i, "00") & "'"
                sql = sql & " group by a.HEADCODE, a.REMAIN_D"
                sql = sql & " UNION ALL"
                sql = sql & "  SELECT a.HEADCODE as acode,"
                sql = sql & i & " as rmonth "
                sql = sql & ", iif(a.REMAIN_D='D',1,-1) * SUM((b.ATTRIB*-2 + 1) * b.VALUE) as qcye"
                sql = sql & ", iif(a.REMAIN_D='D',1,-1) * SUM((s.ATTRIB*-2 + 9) * s.VALUE) as qcsl"
                sql = sql & ", 0 as ljjfje"
                sql = sql & ", 0 as ljdfje"
                sql = sql & ", 0 as ljjfsl"
                sql = sql & ", 0 as ljdfsl"
                sql = sql & " FROM  (KMZD" & CurYear & " a "
                sql = sql & " left join ZWYE" & CurYear & " b on (a.HEADCODE = b.HEADCODE and (b.ATTRIB =0 or b.ATTRIB=1))"
                sql = sql & " ) left join ZWYE" & CurYear & " s on (a.HEADCODE = s.HEADCODE and s.YEMONTH = b.YEMONTH and s.ATTRIB = b.ATTRIB + 4)"
                ' Months strictly before i make this block's opening balance, so for i = 3 the
                ' rows of '01' and '02' are summed.
                sql = sql & " where b.YEMONTH < '" & Format(i, "00") & "'"
                sql = sql & " group by a.HEADCODE, a.REMAIN_D) n  "
                sql = sql & vbCrLf & " group by acode order by 1"

                ' The second-to-last argument is False only for the first period and True for
                ' every later one, so the first block is written differently from the rest.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1) Then
                    Exit Function
                End If

                If pAvi.xStoped Then
                    Exit Function
                End If
            Next

        Else
            ' Single-row opening balance per account: amounts netted by ATTRIB as above, signed by
            ' the balance side, from every month before BegPeriod.
            sql = "SELECT a.HEADCODE"
            sql = sql & ",iif(a.REMAIN_D='D',1,-1) * SUM((b.ATTRIB*-2 + 1) * b.VALUE) "
            sql = sql & ",iif(a.REMAIN_D='D',1,-1) * SUM((s.ATTRIB*-2 + 9) * s.VALUE)"
            sql = sql & " FROM  (KMZD" & CurYear & " a "
            sql = sql & " left join ZWYE" & CurYear & " b on (a.HEADCODE = b.HEADCODE and (b.ATTRIB =0 or b.ATTRIB=1))"
            sql = sql & " ) left join ZWYE" & CurYear & " s on (a.HEADCODE = s.HEADCODE and s.YEMONTH = b.YEMONTH and s.ATTRIB = b.ATTRIB + 4)"
            sql = sql & " where b.YEMONTH < '" & Format(BegPeriod, "00") & "'"
            sql = sql & " group by a.HEADCODE, a.REMAIN_D"
            sql = sql & " ORDER BY 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If


        Me.pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' One row per voucher line in the chosen period range. The date text is year, month and day
    ''' joined by "-", and each amount and quantity goes into the debit or the credit column
    ''' according to AMOUNT_D_C. Lines are ordered by month, voucher type name, voucher number and
    ''' line number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = ""
        sql = "SELECT NULL"
        sql = sql & ",'" & CurYear & "-' + m.PZMONTH +'-'+ m.PZDAY"
        sql = sql & ",m.PZMONTH"
        sql = sql & ",t.VOUCHER_NAME"
        sql = sql & ",m.VOUCHER_N"
        sql = sql & ",m.ATTEST_N"
        sql = sql & ",m.HEADCODE"
        sql = sql & ",m.ABSTRACT"
        sql = sql & ",IIF(m.AMOUNT_D_C='D',m.AMOUNT_M,0)"
        sql = sql & ",IIF(m.AMOUNT_D_C='C',m.AMOUNT_M,0)"
        sql = sql & ",IIF(m.AMOUNT_D_C='D',m.QUANTITY,0)"
        sql = sql & ",IIF(m.AMOUNT_D_C='C',m.QUANTITY,0)"
        sql = sql & ",m.MARK_C"
        sql = sql & ",m.V_ROW"
        sql = sql & " FROM CKV" & CurYear & " m "
        ' The inner join keeps only lines whose voucher type exists in that year's PZFL table.
        sql = sql & " inner join PZFL" & CurYear & " t on m.VOUCHER_T = t.VOUCHER_T"
        sql = sql & " where m.PZMONTH between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql = sql & " order by 3,4,5,14"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        Me.pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' For Access the table is prefixed with mDBName and a dot; otherwise the bare name is used.
    ''' For example "KMZD" with alias "a" becomes "KMZD a" on Paradox.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If Me.mFormInfo.eDataBaseType = eDataBaseType.eDB_Access Then
            fn_TBName = Me.mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

End Class
