' Reads accounting sets and financial data from the eDB_AnyWhere database files and writes them
' out through the shared export class. OnP8Start configures the base form. The set list then comes
' either from ZT.DB or from a single ais*.DB file, and each entry becomes a tree node. Choosing a
' node points mFormInfo.MyP8Client and m_sConn at that set's file, so OnGetOption, OnLoadYear and
' OnLoadPeriod read from it. OnTranProc visits every checked node in turn and runs the export. The
' per-set work in OnMyTranProc writes the define file first, then each selected export in a fixed
' order, and stops at the first failure.
Imports CommLib
Imports System.IO
Imports CommLib.DBExpand
Public Class frmBS6xAnywhere
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm                 ' 账套信息
    Private m_vBegDate() As Date                            ' 下限矩阵 
    ''' <summary>
    ''' Connection string of the currently selected set. Both OnLoadTreeItem and iniTranPar rebuild
    ''' it, and OnGetOption reassigns it to MyP8Client before every option lookup.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Holds the Database column of the selected row, which is the set's file path rather than a
    ''' server database name.
    ''' </summary>
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Created fresh in OnTranProc and used by every export step for its tip text, step count and
    ''' stop check, so the export steps need OnTranProc to have run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate As String

    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer            ' 起始期间
    Private EndPeriod As Integer            '  截止期间 
    Private iExportInfo As ArrayList           '导出信息
    ''' <summary>
    ''' Passed as the project-column limit to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing here, then again at the end with the filled-in
        ' info, so that it picks up the collection type, file patterns and captions set below.
        MyBase.OnP8Start(Nothing)
        ' ============ 设置安装端信息 ========== 
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType
        ' Account mode opens the set list file ZT.DB, while data mode opens one ais*.DB file that
        ' is treated as a single set.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ZT.DB"
        mFormInfo.AcctFileCaption = "博硕财务帐套文件(ZT.DB)"
        ' ============ 设置安装端信息 ========== 
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "ais*.DB"
        mFormInfo.DataFileCaption = "博硕财务数据文件(ais*.DB)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>查找安装目录</summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Hand
        Dim vHashTab As New Hashtable
        Dim vArr As New ArrayList
        Dim vFileNamePath As String, vFileName As String = ""

        ' Finds an uninstall entry whose name matches the pattern, and builds the install folder
        ' from it with a trailing backslash.
        vFileName = CommLib.clsComm.xGetUninstall("*博硕会计软件*")
        If vFileName <> "" Then
            vFileNamePath = CommLib.clsComm.xGetUninstallPath(vFileName, "-f")
            If Strings.Right(vFileNamePath, 1) <> "\" Then
                vFileNamePath = vFileNamePath & "\"
            End If
            vFileNamePath = vFileNamePath & "data\zt.db"
            ' At most one candidate is returned: sName holds the registry DisplayName with
            ' OnlyText applied, and sPara holds the full path to data\zt.db. If no entry or file
            ' is found, the list is empty. On an error the message box shows and the function
            ' returns Nothing.
            If System.IO.File.Exists(vFileNamePath) Then
                vFileName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & vFileName, "DisplayName", ""))
                vHashTab = New Hashtable
                vHashTab.Add("sName", vFileName)
                vHashTab.Add("sPara", vFileNamePath)
                vArr.Add(vHashTab)
            End If
        End If
        Return vArr
Hand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>查找安装目录</summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Hand
        Dim b As Boolean = False
        Dim sFile As String = StartPara
        b = False
        ' Any non-empty start parameter is used as both the set file and the data file, and the
        ' function reports success. An empty parameter leaves the settings unchanged and returns
        ' False.
        Select Case sFile
            Case "" '不返回
            Case Else
                mFormInfo.AcctFile = sFile
                mFormInfo.DataFile = sFile
                b = True
        End Select
Hand:
        Return b
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Hand
        Dim vDa As New DataTable
        Dim vTa As DataTable
        Dim vReturnDT As DataTable = vDa

        ' Connects to the set list file itself. The parent folder of that file is then used as the
        ' base folder for every set's data file.
        Dim sConn As String = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Dim sPath As String = CommLib.clsFile.GetParentPath(sFile)
        Dim sSql As String
        ' Column 3 yields, for example, fztdm 001 → '\ais001.db', which is appended directly to
        ' the parent path. Column 2 yields '001|name', which becomes the node text that
        ' OnLoadTreeItem later splits on '|'. Rows with an empty name are excluded, and rows with
        ' an empty code are skipped below.
        sSql = "SELECT fztdm,fztmc,fztdm + '|' + fztmc,'\ais'+fztdm+'.db'"
        sSql = sSql & " FROM ztdm"
        sSql = sSql & " where fztmc<>''"
        sSql = sSql & " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vDa = mFormInfo.MyP8Client.GetDataTable

        vTa = New DataTable
        vTa.TableName = "AcctData"
        vTa.Columns.Add("ZtBh")
        vTa.Columns.Add("ZtName")
        vTa.Columns.Add("Database")
        vTa.Columns.Add("ServerName")
        vTa.Columns.Add("DBType")
        vTa.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTa.Columns.Add("DispName")
        ' When the query returns nothing, the empty table made at the start is returned, so
        ' OnLoadTree adds no nodes.
        If IsNothing(vDa) OrElse vDa.Rows.Count = 0 Then
            MsgBox("无博硕财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vReturnDT
        End If
        For i As Integer = 0 To vDa.Rows.Count - 1
            ' The output columns follow a fixed order, and OnLoadTree reads index 5 (DispName)
            ' while OnLoadTreeItem reads index 2 (Database).
            If clsComm.xFormat(vDa.Rows(i).Item(0), clsComm.iDataFormat.iString) <> "" Then
                Dim dr As DataRow = vTa.NewRow
                dr.Item("ZtBh") = clsComm.xFormat(vDa.Rows(i).Item(0), clsComm.iDataFormat.iString)
                dr.Item("ZtName") = clsComm.xFormat(vDa.Rows(i).Item(1), clsComm.iDataFormat.iString)
                dr.Item("Database") = sPath & clsComm.xFormat(vDa.Rows(i).Item(3), clsComm.iDataFormat.iString)
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = clsComm.xFormat(vDa.Rows(i).Item(2), clsComm.iDataFormat.iString)
                vTa.Rows.Add(dr)
            End If
        Next

        Return vTa
Hand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vReturnDT

    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vReturnDT As DataTable = Nothing
        ' A data file that does not exist returns Nothing rather than an empty table.
        If Not File.Exists(sFile) Then
            Return vReturnDT
        End If

        Dim vTa As DataTable
        vTa = New DataTable
        vTa.TableName = "AcctData"
        vTa.Columns.Add("ZtBh")
        vTa.Columns.Add("ZtName")
        vTa.Columns.Add("Database")
        vTa.Columns.Add("ServerName")
        vTa.Columns.Add("DBType")
        vTa.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTa.Columns.Add("DispName")
        ' A data file becomes exactly one set with the fixed code 001. Its name and display text
        ' are the file name without its extension.
        If File.Exists(sFile) Then
            Dim dr As DataRow = vTa.NewRow
            dr.Item("ZtBh") = "001"
            dr.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            dr.Item("Database") = sFile
            dr.Item("ServerName") = cobServer.Text
            dr.Item("DBType") = m_DataBaseType
            dr.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)
            vTa.Rows.Add(dr)
        End If

        vReturnDT = vTa
        Return vReturnDT

    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Hand
        Dim jzyear, year As Integer
        ' Both options are read from the currently selected set through OnGetOption. If the value
        ' is missing or not numeric, Val gives 0, and a zero jzyear falls back to year, so the
        ' range becomes a single year.
        jzyear = Val(OnGetOption("jzyear"))
        year = Val(OnGetOption("year"))
        If jzyear = 0 Then jzyear = year
        MyBase.OnLoadYear(jzyear, year)
        Exit Function

Hand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Hand
        MyBase.OnLoadPeriod(Nothing)

        Dim dr, jzterm, term, TFBeg, TFEnd, jzyear, year As Integer
        Dim Arr As New ArrayList
        '根据负账套和正账套的账套年份结账期间设置加载会计期间
        CurYear = mFormInfo.iBegYear
        jzyear = Val(OnGetOption("jzyear"))
        year = Val(OnGetOption("year"))
        jzterm = Val(OnGetOption("jzterm"))
        term = Val(OnGetOption("term"))

        If CurYear = jzyear Then
            TFBeg = jzterm
            TFEnd = 12
        ElseIf CurYear > jzyear And CurYear < year Then
            TFBeg = 1
            TFEnd = 12

        Else
            TFBeg = 1
            TFEnd = term

        End If
        ' The loop adds TFEnd−TFBeg+1 consecutive periods. If TFEnd is less than TFBeg, for
        ' example term 0, no periods are added.
        For dr = 0 To TFEnd - TFBeg
            Arr.Add(TFBeg + dr)
        Next
        MyBase.OnLoadPeriod(Arr)
        Exit Function
Hand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile)

        On Error GoTo Hand

        Dim vDa As New DataTable
        Dim vTf As Windows.Forms.TreeNode
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        vDa = Nothing
        ' The collect style chooses between the set list file and a single data file. Each row is
        ' stored as a flat top-level node whose Tag is the DataRow.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vDa = OnLoadAcctFile(sFile)
        Else
            vDa = OnLoadDataFile(sFile)
        End If
        For i As Integer = 0 To vDa.Rows.Count - 1
            vTf = TVItems.Nodes.Add(vDa.Rows(i).Item(5))
            vTf.Tag = vDa.Rows(i)
        Next
        TVItems.ExpandAll()
        ' Selecting the first set triggers the same connection and year/period loading that a user
        ' click would.
        Call OnSelectFristAcct(TVItems)
        Exit Sub

Hand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary> 选择账套事件 </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow are handled. The company name is the text after '|'
        ' when present, otherwise the whole node text, trimmed.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Microsoft.VisualBasic.Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Microsoft.VisualBasic.Trim(e.Text)
            End If
            ' When connecting through the server, the IP, instance and port fields are left empty,
            ' and only the user and password are passed.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years must load before periods, because OnLoadPeriod reads mFormInfo.iBegYear, which
            ' the year load sets.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf with a DataRow tag is exported on the spot
    ''' through iniTranPar. Any other node is searched for checked descendants.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim tn As Windows.Forms.TreeNode
        For Each tn In e.Nodes
            If tn.Checked AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then


                GetNode = True
                Call iniTranPar(tn)
            Else

                Call GetNode(tn)
            End If

        Next
    End Function

    ''' <summary>
    ''' Repoints vAcct, mDBName, sCompanyName and the connection at the given node in the same way
    ''' OnLoadTreeItem does, then runs the batch export for that set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As Windows.Forms.TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Microsoft.VisualBasic.Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Microsoft.VisualBasic.Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean

        ' Nothing is set up and no set is exported unless OnCheckInput passes.
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iNoBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim cStep As New p8Form.clsProStep(Me)
        ' The total step count is fixed here once, before any set is exported. After that, each
        ' export step calls xAddStep.
        pAvi.xSetProgressStep(cStep.OnGetSetp(), 0)

        Call GetNode(TVItems)
        ' The batch is closed once, after every checked set has been exported.
        OnTranBatchOK()

    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Checks whether the enum value's number appears in the list of export files the user
        ' selected.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        Dim bOK As Boolean = False
        ' Copies the base form's chosen year, period range and export path into fields, so that
        ' every export step uses the same values.
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 3

        bOK = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the period count, for example periods 3…5 give 5−3+1 = 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' All six data exports run only when financial data is among the selected export info.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        ' A step that returns False stops the export, and the function returns False.
        bOK = True
        Return bOK
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim mSql As String = ""
        Dim bOK As Boolean = False

        ' Writes 12 monthly periods for the current year, whatever period range was selected.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bOK = True
        Return bOK
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim mSQl As String = ""
        Dim bOK As Boolean = False

        ' iMaxProjectCount is also set in OnMyTranProc, so the account, balance and voucher exports
        ' get 3 when the project type export isn't selected.
        iMaxProjectCount = 3
        ' DISTINCT over constants yields one row per source table that has rows, so a table with
        ' no rows adds no type. Rows are ordered by the letter C, D, X.
        mSQl = "SELECT distinct 'C'"
        mSQl = mSQl & ",'Customer'"
        mSQl = mSQl & " from t_khdm"
        mSQl = mSQl & vbCrLf & " Union All" & vbCrLf
        mSQl = mSQl & " SELECT distinct 'D'"
        mSQl = mSQl & ",'Department'"
        mSQl = mSQl & " from t_bmdm"
        mSQl = mSQl & vbCrLf & " Union All " & vbCrLf
        mSQl = mSQl & " SELECT distinct 'X'"
        mSQl = mSQl & ",'Item'"
        mSQl = mSQl & " from zw_xmdm"
        mSQl = mSQl & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSQl, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bOK = True
        Return bOK
    End Function

    Private Function OnTranProject() As Boolean
        Dim vSql As String = ""
        Dim bOK As Boolean = False

        ' Only rows with fifmx=0 are exported, each tagged with the same letter as its type and
        ' followed by fixed columns '', 1 and 1. Rows are ordered by letter, then code.
        vSql = "select 'C'"
        vSql = vSql & ",fkhdm"
        vSql = vSql & ",fkhmc"
        vSql = vSql & ",''"
        vSql = vSql & ",1"
        vSql = vSql & ",1"
        vSql = vSql & " from t_khdm"
        vSql = vSql & " where fifmx=0"
        vSql = vSql & vbCrLf & " Union All " & vbCrLf
        vSql = vSql & " select 'D'"
        vSql = vSql & ",fbmdm"
        vSql = vSql & ",fbmmc"
        vSql = vSql & ",''"
        vSql = vSql & ",1"
        vSql = vSql & ",1"
        vSql = vSql & " from t_bmdm"
        vSql = vSql & " where fifmx=0"
        vSql = vSql & vbCrLf & " Union All " & vbCrLf
        vSql = vSql & " select 'X'"
        vSql = vSql & ",fxmdm"
        vSql = vSql & ",fxmmc"
        vSql = vSql & ",''"
        vSql = vSql & ",1"
        vSql = vSql & ",1"
        vSql = vSql & " from zw_xmdm"
        vSql = vSql & " where fifmx=0"
        vSql = vSql & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        bOK = True
        Return bOK
    End Function
    Private Function OnTranAccount() As Boolean
        Dim vSql As String = ""
        Dim bOK As Boolean = False

        vSql = "SELECT fkmdm"
        vSql = vSql & ",fkmmc"
        ' The first character of the code is output as the account class, and a fjdfx of 0 is
        ' turned into direction 1.
        vSql = vSql & ",substring(fkmdm,1,1)"
        vSql = vSql & ",case when fjdfx=0 then 1 else fjdfx end"
        ' The project count adds the fifwl and fifbm flags plus 1 if fxmlx is set, and the letters
        ' C, D and X below mark which of these apply.
        vSql = vSql & ",fifwl+fifbm+(case when fxmlx='' then 0 else 1 end )"
        vSql = vSql & ",case when fifwl=1 then 'C' else '' end "
        vSql = vSql & ",case when fifbm=1 then 'D' else '' end "
        vSql = vSql & ",case when fxmlx<>'' then 'X' else '' end "
        ' The parent code drops the last N characters, where N is the digit at position fkmjb in
        ' fkmjg. For example, with fkmjg '422', fkmjb 2 and code '100101', N is 2 and the parent
        ' is '1001'. The last column inverts fifmx.
        vSql = vSql & ",substring(fkmdm,1,datalength(fkmdm)-convert(int,substring(fkmjg,fkmjb,1)))"
        vSql = vSql & ",fkmjb"
        vSql = vSql & ",case when fifmx=1 then 0 else 1 end"
        vSql = vSql & " FROM zw_kmdm"
        vSql = vSql & " where fyear=" & CurYear
        vSql = vSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bOK = True
        Return bOK
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim vSql As String = ""
        Dim vdBalbz As String = ""
        Dim bOK As Boolean = False
        Dim i As Integer

        ' The currency option is used only by the auxiliary-balance branch below, and falls back
        ' to RMB when it is empty.
        vdBalbz = OnGetOption("bwbdm")

        If vdBalbz = "" Then vdBalbz = "RMB"
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query runs per period. The extra argument is False only for the first period and
            ' True for each later one, so every period goes to the same GLBal export.
            For i = BegPeriod To EndPeriod
                vSql = "select fkmdm,fterm,fqcye,0,fjffse,fdffse,0,0 from zw_kmye where fyear=" & CurYear & " and fterm=" & i & " order by 1"
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSql, pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Otherwise, only opening balances at BegPeriod are exported, signed by account
            ' direction (0 is treated as 1). The first part takes account balances with empty
            ' project columns. The second part adds rows from zw_zhye in the chosen currency, with
            ' the '_' placeholders blanked.
            vSql = "select z.fkmdm"
            vSql = vSql & ",''"
            vSql = vSql & ",''"
            vSql = vSql & ",''"
            vSql = vSql & " ,z.fqcye*(case when k.fjdfx=0 then 1 else k.fjdfx end )"
            vSql = vSql & " ,0"
            vSql = vSql & " FROM zw_kmye z ,zw_kmdm k"
            vSql = vSql & " where z.fyear=k.fyear and z.fkmdm=k.fkmdm"
            vSql = vSql & "       and z.fyear=" & CurYear & " and z.fterm=" & BegPeriod
            vSql = vSql & vbCrLf & " Union All " & vbCrLf
            vSql = vSql & " Select z.fkmdm"
            vSql = vSql & ",case when z.fkhdm='_' then '' else z.fkhdm end "
            vSql = vSql & ",case when z.fbmdm='_' then '' else z.fbmdm end "
            vSql = vSql & ",case when z.fxmdm='_' then '' else z.fxmdm end "
            vSql = vSql & " ,z.fqcye*(case when k.fjdfx=0 then 1 else k.fjdfx end )"
            vSql = vSql & ",0"
            vSql = vSql & " from zw_zhye  z ,zw_kmdm k"
            vSql = vSql & " where z.fyear=k.fyear and z.fkmdm=k.fkmdm"
            vSql = vSql & "       and z.fyear=" & CurYear & " and z.fterm=" & BegPeriod & " and z.fbzdm='" & Replace(vdBalbz, "'", "''") & "'"
            vSql = vSql & " Order By 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        bOK = True
        Return bOK
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim vSql As String = ""
        Dim bOK As Boolean = False
        Dim sCond As String = ""

        sCond = ""
        vSql = ""
        vSql = "SELECT NULL"
        ' Builds the date text from the year with four digits, then fterm and fri each padded to
        ' two digits. For example, fterm 3 and fri 15 give year-03-15.
        vSql = vSql & ",'" & Format(CurYear, "0000") & "-"
        vSql = vSql & "' + case when fterm<10 then '0' + convert(varchar(1),fterm) else convert(varchar(2),fterm) end "
        vSql = vSql & " +'-' + case when fri<10 then '0' + convert(varchar(1),fri) else convert(varchar(2),fri) end  "
        vSql = vSql & ",fterm"
        vSql = vSql & ",fpzlx"
        vSql = vSql & ",fpzbh"
        vSql = vSql & ",ffjzs"
        vSql = vSql & ",fkmdm"
        vSql = vSql & ",fkhdm"
        vSql = vSql & ",fbmdm"
        vSql = vSql & ",fxmdm"
        vSql = vSql & ",fzy"
        vSql = vSql & ",fjfje"
        vSql = vSql & ",fdfje"
        vSql = vSql & ",0"
        vSql = vSql & ",0"
        vSql = vSql & ",fzd"
        ' Joins header and lines on year and fpzxh, limits them to the selected period range, and
        ' orders them so each voucher's lines stay together in fxh order.
        vSql = vSql & " FROM zw_pzto,zw_pzti "
        vSql = vSql & " where zw_pzto.fyear=zw_pzti.fyear and zw_pzto.fpzxh=zw_pzti.fpzxh"
        vSql = vSql & " and zw_pzto.fyear = " & CurYear
        vSql = vSql & " and zw_pzto.fterm between " & BegPeriod & " and " & EndPeriod
        vSql = vSql & " Order by zw_pzto.fpzxh,zw_pzti.fxh"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True
        Return bOK
    End Function

    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim TBName As String = ""

        ' Only for the SQL Server type is the table name qualified with mDBName. An alias, if
        ' given, is appended after a space.
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            TBName = mDBName & "." & sTableName
        Else
            TBName = sTableName
        End If
        If Not sAliasName = "" Then
            TBName = TBName & " " & sAliasName
        End If
        Return TBName
    End Function

    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSql As String = ""
        Dim vDa As DataTable

        ' Reads one setting value by key from the selected set. Any single quote in the key is
        ' doubled so that it stays inside the string literal.
        sSql = "select fcslr from zw_xtzt"
        sSql = sSql & " where fcsdm ='" & Replace(sKey, "'", "''") & "'"
        ' The connection is reset to m_sConn on each call, so the result always comes from the set
        ' chosen last.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vDa = mFormInfo.MyP8Client.GetDataTable
        ' A missing key returns an empty string, which callers turn into 0 through Val.
        If IsNothing(vDa) OrElse vDa.Rows.Count = 0 Then Return ""
        Return vDa.Rows(0).Item(0)
    End Function


End Class
