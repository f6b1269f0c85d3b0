' Collects accounting data from a desktop accounting package's Access databases and writes it out
' through the shared export class. OnP8Start configures the host form, and OnP8Search and
' OnAutoSearch locate an installation folder. OnLoadTree fills the tree with account sets, read
' either from the account-list file or from one data file. Picking a node builds the connection
' string and loads years and periods. OnTranProc walks the checked nodes and exports each account
' set in turn. The shared fields sCode, m_sConn and the year and period values must be set before
' any query runs, because every table name is built from sCode.
Imports SysProg, CommLib, p8Form
Imports CommLib.DBExpand
Imports System.IO
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsExportTran
Public Class frmXLAcc
    ''' <summary>
    ''' Holds the settings built in OnP8Start, plus the MyP8Client that every query in this form
    ''' runs through.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag, read by position: column 0 is the account-set code and
    ''' column 2 is the database path.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc, before the tree walk starts, because every export step reports to it
    ''' and checks xStoped.
    ''' </summary>
    Dim pAvi As clsProgress '进度条
    Dim lPeriodCount As Integer

    Private lDays As Integer
    ''' <summary>
    ''' Start from the shared globals and are read from them again in OnMyTranProc. OnLoadPeriod
    ''' also overwrites CurYear with the selected start year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copied into the DBType column of every account row. OnLoadTree refreshes it from mFormInfo
    ''' before the loaders run.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed to the project, account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Rebuilt whenever a data file or an account node is chosen, so queries always hit the
    ''' database of the current account set.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Current account-set code. fn_TBName and fn_DWMC build table names from it, so it must be set
    ''' before any query; e.g. code 001 gives ID001_YE.
    ''' </summary>
    Dim sCode As String = ""

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    '开始
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is called once with Nothing before the settings are filled, and again at the
        ' end with the filled mFormInfo.
        MyBase.OnP8Start(Nothing)
        ' 采集类型
        mFormInfo.eCollectType = eCollectType.LocalFile
        '导入信息设置部份
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        '数据库选项设置部份，这些选项将决定连接部份的显示
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}
        '数据文件
        mFormInfo.DataUsePath = False
        ' OnLoadDataFile takes the account code from this file name after its first two
        ' characters.
        mFormInfo.DataFile = "AC*.mdb"
        mFormInfo.DataFileCaption = "降龙九九数据文件 (AC*.mdb)"
        '账套文件
        mFormInfo.AcctUsePath = False
        ' OnAutoSearch and the second edition in OnP8Search both require this list file in the
        ' install folder.
        mFormInfo.AcctFile = "System.dbl"
        mFormInfo.AcctFileCaption = "降龙九九帐套文件 (System.dbl)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a list of Hashtables, each with a display name under sName and an install folder
    ''' under sPara. Two editions are probed: one through its program-menu shortcut, the other
    ''' through its uninstall entry plus the App Paths registry key.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim Ht As New Hashtable
        Dim Arr As New ArrayList
        Dim sPath As String
        Dim sVer As String
        sPath = ""
        sVer = ""
        '一、普通版
        sPath = xOnGet_ProgramMenuItemPath("降龙九九会计软件", _
                                           "降龙九九会计核算软件")
        If sPath <> "" Then
            sName = "降龙九九软件V5x@(Access)"
            Ht = New Hashtable
            Ht.Add("sName", sName)
            Ht.Add("sPara", sPath)
            Arr.Add(Ht)
        End If
        '二、导航版
        If xGetUninstall("AC990会计核算软件") = "" Then Return Arr
        sName = "AC990会计核算软件"
        ' The default value of the App Paths key is the full path of the executable, read here
        ' from HKEY_LOCAL_MACHINE.
        sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                   "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\ac990win.exe", _
                                   "", _
                                   "")
        If sPath = "" Then Return Arr
        '得到版本信息
        sVer = xGetFileVersion(sPath)
        '得到目录：假定产品都安装在同一个目录下
        If sPath <> "" Then sPath = GetParentPath(sPath)
        ' The folder only counts as an installation if the account-list file sits beside the
        ' executable.
        If Not IO.File.Exists(sPath & "\system.dbl") Then Return Arr
        sName = "降龙九九软件@" & sName & sVer
        Ht = New Hashtable
        Ht.Add("sName", sName)
        Ht.Add("sPara", sPath)
        Arr.Add(Ht)
        Return Arr
    End Function
    ''' <summary>
    ''' Any error jumps to L0, so a bad path simply returns False. On success the list file becomes
    ''' both the account file and the server combo text.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        On Error GoTo L0
        Dim sFile As String
        If StartPara <> "" Then
            sFile = StartPara & "\System.dbl"
            '判断目录存在不存在
            If IO.File.Exists(sFile) Then
                mFormInfo.mAcctFile = sFile
                cobServer.Text = sFile
                OnAutoSearch = True
            End If
        End If
L0:
        Exit Function
    End Function

    '载入帐套信息文件：目前只支持access，ini暂不支持
    '目前文件的格式：账套编号,账套代码,账套名称   
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Reads the list file line by line, splitting fields on a doubled single quote. Field 1 is
        ' the code with its first two characters dropped, and field 6 is the name. For 'XX001' the
        ' code is 001 and the database is <folder>\Database\AC001.mdb. On error the reader is
        ' closed, a message is shown, and the rows added so far are returned.
        On Error GoTo L0
        Dim sStr As String
        Dim sID, sName As String
        ' Encoding.Default reads the file in the system ANSI code page.
        Dim Objreader As New StreamReader(sFile, System.Text.Encoding.Default)
        Dim dtData As New DataTable
        OnLoadAcctFile = dtData
        OnLoadAcctFile = New DataTable
        OnLoadAcctFile.TableName = "AcctData"
        OnLoadAcctFile.Columns.Add("ZtBh")
        OnLoadAcctFile.Columns.Add("ZtName")
        OnLoadAcctFile.Columns.Add("Database")
        OnLoadAcctFile.Columns.Add("ServerName")
        OnLoadAcctFile.Columns.Add("DBType")
        OnLoadAcctFile.Columns("DBType").DataType = GetType(eDataBaseType)
        OnLoadAcctFile.Columns.Add("DispName")
        ' Peek returns -1 at end of file, which ends the loop.
        While Objreader.Peek() > -1
            sStr = Objreader.ReadLine()
            sID = GetItem(sStr, 1)
            sName = GetItem(sStr, 6)
            sID = Microsoft.VisualBasic.Right(sID, Len(sID) - 2)
            ' Lines where either field comes out empty are skipped, so blank or short lines add no
            ' row.
            If sID <> "" And sName <> "" Then
                Dim nRow As DataRow = OnLoadAcctFile.NewRow()
                nRow("ZtBh") = sID
                nRow("ZtName") = sName
                nRow("Database") = GetParentPath(sFile) & "\Database\AC" & sID & ".mdb"
                nRow("ServerName") = cobServer.Text
                nRow("DBType") = m_DataBaseType
                ' Display text is 'code|name'. OnLoadTreeItem and iniTranPar split it on the bar
                ' to get the company name.
                nRow("DispName") = sID & "|" & sName
                OnLoadAcctFile.Rows.Add(nRow)
            End If
        End While
        Objreader.Close()
        Exit Function
L0:
        If Objreader IsNot Nothing Then Objreader.Close()
        MsgBox(Err.Description, vbCritical, "")
    End Function


    '载入数据文件，按目录查找，找到所有的AC*.mdb文件
    '取得ZTBH
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Returns Nothing when the file does not exist, and OnLoadTree then stops without adding
        ' nodes. Otherwise the file becomes a single account row.
        Dim dtData As DataTable = Nothing
        Dim nRow As DataRow
        If IO.File.Exists(sFile) = False Then Exit Function
        dtData = New DataTable
        dtData.TableName = "AcctData"
        dtData.Columns.Add("ZtBh")
        dtData.Columns.Add("ZtName")
        dtData.Columns.Add("Database")
        dtData.Columns.Add("ServerName")
        dtData.Columns.Add("DBType")
        dtData.Columns("DBType").DataType = GetType(eDataBaseType)
        dtData.Columns.Add("DispName")
        If System.IO.File.Exists(sFile) Then
            ' bolConWithServer decides whether the server comes from the form settings or from the
            ' IP, instance and port text boxes.
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, _
                                               mFormInfo.eDataBaseType, _
                                               sFile, _
                                               mFormInfo.AcctServer, _
                                               "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = xGetConntionString(ConfigData, _
                                               mFormInfo.eDataBaseType, _
                                               sFile, _
                                               txtIP.Text, txtInstance.Text, _
                                               txtPort.Text, _
                                               mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If
            nRow = dtData.NewRow()
            ' Code is the file name without extension from the third character on, e.g. AC001.mdb
            ' gives 001. sCode is set here, after m_sConn, because fn_DWMC below needs both.
            nRow("ZtBh") = Mid(xGetFileNameWOExt(sFile), 3)
            sCode = nRow("ZtBh")
            nRow("ZtName") = xGetFileNameWOExt(sFile)
            nRow("Database") = sFile
            nRow("ServerName") = cobServer.Text
            nRow("DBType") = m_DataBaseType
            ' fn_DWMC returns an empty string when the unit table is missing or empty, so the
            ' display text is then just the file name.
            nRow("DispName") = xGetFileNameWOExt(sFile) & IIf(Me.fn_DWMC <> "", "|" & Me.fn_DWMC, "")
            dtData.Rows.Add(nRow)
        End If
        OnLoadDataFile = dtData
    End Function
    '载入年度信息
    '年度信息根据数据库中YEDefine类表获取，根据KJN字段
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is cleared with 0,0 first. It then gets the first and last rows of the sorted
        ' distinct KJN list, i.e. the lowest and highest year. When no rows come back both stay 0.
        MyBase.OnLoadYear(0, 0)
        Dim iBegYear As Integer
        Dim iLastYear As Integer
        On Error GoTo L0
        Dim sSql As String
        sSql = "select distinct KJN "
        ' fn_TBName depends on sCode, so this only works after a node or data file has set it.
        sSql = sSql & " from " & fn_TBName("YE")
        sSql = sSql & " Order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = CType(dt.Rows(0)(0), Integer)
            iLastYear = CType(dt.Rows(dt.Rows.Count - 1)(0), Integer)
        End If
        MyBase.OnLoadYear(iBegYear, iLastYear)
        Exit Function
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Function
    '载入期间信息
    '期间信息根据数据库中YEDefine类表获取，根据KJY字段
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Lists the distinct KJY values for the start year only; Group By removes duplicate
        ' periods. On missing data the empty list is still passed to the base. The assignment
        ' below also changes the shared CurYear.
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        sSql = "select  KJY"
        sSql = sSql & " from " & fn_TBName("YE")
        sSql = sSql & " Where KJN = " & CurYear
        sSql = sSql & " Group By KJY"
        sSql = sSql & " Order By KJY"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                arr.Add(dt.Rows(i)(0))
            Next i
        End If
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        MsgBox(Err.Description, vbCritical, "")
    End Function
    '切换帐套后的界面初始化工作
    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' Picks the row source by collect style. Each row becomes a root node whose text is column
        ' 5 (DispName) and whose Tag is the row itself. The first account is then selected.
        On Error GoTo L0
        ' Refreshed before loading, because both loaders write m_DataBaseType into each row.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If
        ' The data-file loader returns Nothing for a missing file.
        If IsNothing(dt) Then Exit Sub
        Dim nd As TreeNode
        Dim iV As Integer
        For iV = 0 To dt.Rows.Count - 1
            nd = TVItems.Nodes.Add(dt.Rows(iV)(5))
            nd.Tag = dt.Rows(iV)
        Next iV
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, vbCritical, "")

    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with an account DataRow trigger loading.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ' An empty path shows a message but does not stop the code below.
            If mDBName = "" Then
                MsgBox("帐套文件丢失!", vbCritical, "")
            End If
            ' sCode and m_sConn must be set before OnLoadYear and OnLoadPeriod, whose table names
            ' and connection depend on them.
            sCode = vAcct(0)
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, _
                                               mFormInfo.eDataBaseType, _
                                               mDBName, _
                                               mFormInfo.AcctServer, _
                                               "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = xGetConntionString(ConfigData, _
                                               mFormInfo.eDataBaseType, _
                                               mDBName, _
                                               txtIP.Text, txtInstance.Text, _
                                               txtPort.Text, _
                                               mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            ' For text 001|Name the company name is 'Name'; without a bar the whole trimmed text
            ' is used.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Recursive walk. A checked leaf with a DataRow tag is exported through iniTranPar, and any
    ''' other node is searched through its children. It returns True only when a match is found at
    ''' this level, and the result of the recursive calls is not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each nd As TreeNode In e.Nodes
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats the node setup from OnLoadTreeItem without loading years or periods, then runs the
    ''' batch export for that account set. Since sCode, m_sConn and sCompanyName are shared fields,
    ''' account sets are handled one after another.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If mDBName = "" Then
            MsgBox("帐套文件丢失!", vbCritical, "")
        End If
        sCode = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, _
                                           mFormInfo.eDataBaseType, _
                                           mDBName, _
                                           mFormInfo.AcctServer, _
                                           "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            m_sConn = xGetConntionString(ConfigData, _
                                           mFormInfo.eDataBaseType, _
                                           mDBName, _
                                           txtIP.Text, txtInstance.Text, _
                                           txtPort.Text, _
                                           mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()

    End Function


    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any progress or export work if the input check fails.
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New clsProStep(Me)
        ' The bar's step count comes from clsProStep, and each export step advances it with
        ' xAddStep.
        pAvi.xSetProgressStep(mStep.OnGetSetp(), 0)
        Call GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Re-reads year, periods, export path and export selection from the globals, writes the
    ''' definition file, and then runs each selected export step in a fixed order. It returns True
    ''' only when the whole chain completes.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bolOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolOK = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 3 give 3. If this file
        ' fails, nothing else is exported.
        If mExportClass.xExportDefineFile(m_ClsMenu, _
                                           sExportPath, _
                                           mFormInfo.eDataBaseType, _
                                           iExportInfo, _
                                           EndPeriod - BegPeriod + 1, _
                                           CurYear, _
                                           BegPeriod, _
                                           EndPeriod, _
                                           "", _
                                           0, _
                                           0, _
                                           "") = False Then Exit Function
        pAvi.xAddStep()
        ' A step that returns False ends the export, so OnExportOK runs only after all of them.
        ' OnTranProjectType resets iMaxProjectCount to 0 before OnTranProject. OnTranProject and
        ' the later exports are handed that value, so keep this order.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then   '帐套基本信息
            ' When an export type is not selected, AndAlso skips its call and the chain moves on
            ' to the next type.
            If CheckExportFile(eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function       '会计期间
            If CheckExportFile(eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function  '辅助类别
            If CheckExportFile(eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function    '科目信息
            If CheckExportFile(eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function        '科目余额
            If CheckExportFile(eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function               '凭证
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever range the user picked.
        If mExportClass.xExportPeriod(sExportPath, _
                                         clsComm.ePeriodType.iPeriodMonth, _
                                         12, 0, _
                                         CurYear, _
                                         pAvi, _
                                         mFormInfo.MyP8Client) = False Then Exit Function
        ' A user stop makes the step return False, which ends OnMyTranProc before OnExportOK.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '账套辅助项目类型导入
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' This step and OnTranProject both hand xExport_ToFile an empty query string.
        If mExportClass.xExport_ToFile(sExportPath, _
                                       eExportFileType.iExportProjectType, _
                                       mFormInfo.MyP8Client, _
                                       sSql, _
                                       pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    '账套辅助项目导入
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, _
                                       eExportFileType.iExportProject, _
                                       mFormInfo.MyP8Client, _
                                       sSql, _
                                       pAvi, , _
                                       iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    '科目信息导入实现
    Private Function OnTranAccount() As Boolean
        ' The first SELECT takes each account row of the start period. The union adds, once per
        ' code, accounts that occur elsewhere in the year but not in that period, using the
        ' largest name and smallest direction. KMXZ is the code's first character, and FX is 1
        ' when JDFX is '0', else -1. For example, 5502 seen only in period 4 arrives through the
        ' second part.
        Dim sSql As String = ""
        Dim sBeginSql As String = ""
        OnTranAccount = False
        sSql = "SELECT KMDM"
        sSql &= ",KMMC"
        sSql &= ",LEFT(KMDM,1) as KMXZ"
        sSql &= ",iif(JDFX='0', 1, -1) as FX"
        sSql &= ",0 as HSXM"
        sSql &= " FROM " & fn_TBName("YE")
        sSql &= " WHERE KJN = " & CurYear
        sSql &= " AND KJY = " & BegPeriod
        ' The SELECT is copied before the union is appended, so it can be reused as derived table
        ' b. The left join with 'b.kmdm is null' then keeps only codes missing from the first
        ' part.
        sBeginSql = sSql
        sSql &= " union all"
        sSql &= " SELECT a.KMDM,"
        sSql &= " max(a.KMMC),"
        sSql &= " LEFT(a.KMDM,1),"
        sSql &= " iif(min(a.JDFX)='0', 1, -1),"
        sSql &= " 0 "
        sSql &= " FROM " & fn_TBName("YE")
        sSql &= " a left join ( "
        sSql &= sBeginSql
        sSql &= " ) b on a.KMDM=B.kmdm "
        sSql &= " WHERE KJN = " & CurYear
        sSql &= " and b.kmdm is null "
        sSql &= " group by a.kmdm "
        sSql &= " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, _
                                       eExportFileType.iExportAccount, _
                                       mFormInfo.MyP8Client, _
                                       sSql, _
                                       pAvi, , _
                                       iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '科目余额导入实现
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False


        ' In one mode a balance file is written per period from BegPeriod to EndPeriod. Otherwise
        ' only the start period's opening balances are written.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            Dim ZZQJ As Integer
            For ZZQJ = BegPeriod To EndPeriod
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql &= " FROM ( "
                sSql &= " SELECT KMDM AS KMDM, "
                ' The loop period is written into the SQL as the literal QJ, so MAX(V.QJ) equals
                ' ZZQJ in every output row.
                sSql &= ZZQJ & " AS QJ "
                sSql &= " ,YC_J AS QCYE "
                sSql &= " ,YC_S AS QCSL "
                sSql &= " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql &= " FROM " & fn_TBName("YE")
                sSql &= " WHERE KJN=" & CurYear
                sSql &= " and KJY=" & ZZQJ
                ' Zero opening balances are dropped. Accounts with postings still appear through
                ' the voucher-detail half of the union.
                sSql &= " and (YC_J<>0 or YC_S<>0)"
                sSql &= " UNION ALL "
                sSql &= " SELECT KMDM AS KMDM, "
                sSql &= ZZQJ & " AS QJ "
                sSql &= " ,0 AS QCYE "
                sSql &= " ,0 AS QCSL "
                ' Both letter and digit flags count: J or 1 is debit, D or 0 is credit. A row with
                ' any other flag adds to neither side.
                sSql &= " ,SUM(IIF(JDBZ='J' or JDBZ='1',JE,0)) AS JFLJJE "
                sSql &= " ,SUM(IIF(JDBZ='D' or JDBZ='0',JE,0)) AS DFLJJE "
                sSql &= " ,SUM(IIF(JDBZ='J' or JDBZ='1',SL,0)) AS JFLJSL "
                sSql &= " ,SUM(IIF(JDBZ='D' or JDBZ='0',SL,0)) AS DFLJSL "
                sSql &= " FROM " & fn_TBName("PZGL_D")
                sSql &= " WHERE KJN=" & CurYear
                sSql &= " and KJY=" & ZZQJ
                sSql &= " group by KMDM"
                sSql &= " )V "
                sSql &= " GROUP BY V.KMDM"
                sSql &= " order by 1,2"

                If mExportClass.xExport_ToFile(sExportPath, _
                                               eExportFileType.iExportGLBal, _
                                               mFormInfo.MyP8Client, _
                                               sSql, _
                                               pAvi, _
                                               ZZQJ > BegPeriod) = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next ZZQJ
            ' The step advances once after the loop, not once per period.
            pAvi.xAddStep()
        Else
            sSql = "SELECT KMDM"
            sSql = sSql & ",YC_J"
            sSql = sSql & ",YC_S "
            sSql = sSql & " FROM " & fn_TBName("YE")
            sSql = sSql & " WHERE KJN=" & CurYear
            ' Only the start period's opening amount YC_J and quantity YC_S are read, for rows
            ' where either is non-zero.
            sSql = sSql & " and KJY=" & BegPeriod
            sSql = sSql & " and (YC_J<>0 or YC_S<>0)"
            sSql = sSql & " ORDER BY KMDM"
            If mExportClass.xExport_ToFile(sExportPath, _
                                           eExportFileType.iExportGLBal, _
                                           mFormInfo.MyP8Client, _
                                           sSql, _
                                           pAvi, , _
                                           iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function


    '凭证导出
    Private Function OnTranGLVoucher() As Boolean
        ' Joins voucher headers m to details b on number, period and year, for CurYear and the
        ' chosen period range. The date is rebuilt from characters 1-4, 6-7 and the last two of
        ' PZRQ, e.g. YYYY?MM?DD becomes YYYY-MM-DD.
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "SELECT null"
        sSql &= ",left(m.PZRQ,4) + '-' + mid(m.PZRQ,6,2) + '-' + right(m.PZRQ,2)"
        sSql &= ",m.KJY"
        sSql &= ",m.PZLX"
        sSql &= ",m.PZH"
        sSql &= ",m.YSPZZS"
        sSql &= ",b.KMDM"
        sSql &= ",b.ZY"
        ' Flag 1 or J puts the amount and quantity in the debit columns. Any other flag, not just
        ' D or 0, puts them in the credit columns.
        sSql &= ",iif(b.JDBZ='1' or b.JDBZ='J',b.JE,0)"
        sSql &= ",iif(b.JDBZ='1' or b.JDBZ='J',0,b.JE)"
        sSql &= ",iif(b.JDBZ='1' or b.JDBZ='J',b.SL,0)"
        sSql &= ",iif(b.JDBZ='1' or b.JDBZ='J',0,b.SL)"
        sSql &= ",m.ZZR"
        ' The alias is written inside the table argument, so fn_TBName returns e.g. ID001_PZGL_M
        ' m.
        sSql &= " FROM " & fn_TBName("PZGL_M m")
        sSql &= " INNER JOIN " & fn_TBName("PZGL_D b")
        sSql &= " ON  (m.PZH = b.PZH) AND (m.KJY = b.KJY) AND (m.KJN = b.KJN) "
        sSql &= " WHERE m.KJN=" & CurYear
        sSql &= " AND (m.KJY between " & BegPeriod & " and " & EndPeriod & ") "
        ' Rows come out by date, then voucher number, then the detail's sequence number, so each
        ' voucher's lines stay together in order.
        sSql &= " ORDER BY m.PZRQ,m.PZH,b.PZFYXH "
        If mExportClass.xExport_ToFile(sExportPath, _
                                       eExportFileType.iExportGLVoucher, _
                                       mFormInfo.MyP8Client, _
                                       sSql, _
                                       pAvi, , _
                                       iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '判断是否含有某文件的导出
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Checks whether the enum's numeric value, converted with Val, is in the shared list of
        ' selected export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '根据指定的关键字得到选项信息：例如本位币
    Private Function OnGetOption(ByVal sKey As String) As String
        ' Looks in the Access MSysObjects catalog for a local table (type 1) whose name starts
        ' with XZLS. It reads column sKey from the first row of the first such table, and returns
        ' an empty string if there is no table or no row.
        OnGetOption = ""
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = "select name from MSysObjects where ucase(name) like 'XZLS%' and type =1"
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Exit Function
        '得到表名
        Dim sTable As String
        sTable = CType(dt.Rows(0)(0), String)
        Dim sSql As String
        sSql = "select " & sKey & " from " & sTable
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt1 As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            OnGetOption = ""
        Else
            OnGetOption = xFormat(dt1.Rows(0)(0))
        End If
    End Function
    ''' <summary>
    ''' Returns the lNum-th field (1-based) of a string split on a doubled single quote; text after
    ''' the last delimiter is never returned. For A''B''C, lNum 2 cuts to B''C and returns B, while
    ''' lNum 3 cuts to C, finds no delimiter, and returns an empty string.
    ''' </summary>
    Private Function GetItem(ByVal sID As String, ByVal lNum As Long) As String
        Dim lPos As Long
        Dim lIndex As Long
        Dim bolRet As Boolean
        GetItem = ""
        lIndex = 1
        bolRet = False
        Do While bolRet = False
            lPos = InStr(1, sID, "''")
            If lPos > 0 Then
                If lIndex = lNum Then
                    GetItem = Trim(Microsoft.VisualBasic.Left(sID, lPos - 1))
                    bolRet = True
                Else
                    ' Drops the field and its two-character delimiter: for A''B''C, position 2
                    ' gives Mid from 4 with length 4, i.e. B''C.
                    sID = Mid(sID, lPos + 2, Len(sID) - lPos - 1)
                    lIndex = lIndex + 1
                End If
            Else
                bolRet = True
            End If
            ' Stops the loop once the counter passes the wanted field.
            If lIndex > lNum Then bolRet = True
        Loop
    End Function
    Private Function fn_DWMC() As String
        ' Reads UNITNAME from the table UnitDetails followed by sCode, using m_sConn. Any error or
        ' an empty value returns an empty string.
        On Error GoTo L0
        fn_DWMC = ""
        Dim sName As String = ""
        Dim sSql As String
        sSql = "select UNITNAME"
        sSql = sSql & " from UnitDetails" & sCode
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        sName = mFormInfo.MyP8Client.GetValue
        If sName <> "" Then
            Return sName
        Else
            Return fn_DWMC
        End If
L0:
        Return fn_DWMC
    End Function

    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        ' Table names are 'ID', the account code, an underscore, then the base name; sCode 001
        ' with YE gives ID001_YE, and an alias is appended after a space.
        fn_TBName = "ID" & sCode & "_" & sTable
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
End Class
