' Turns a ledger export described by a tab-separated index file (LSTABLE.TXT by default) into five
' comma-delimited text tables in the temp folder LC, then reads them through the Jet OLEDB text
' driver to fill the base form's years, periods and export files. OnLoadTree calls OnLoadDataFile,
' which fills m_Table, runs OnImport once per table and sets m_sConn, so it has to run before any
' query. Selecting a tree node loads years and then periods from ZWPZK. OnTranProc starts WorkProc
' on a background helper that calls OnTranBatch for each checked node. OnMyTranProc runs the
' export steps in a fixed order, sharing TranPgr and the year and period fields.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsOutlook
Imports CommLib.clsFormExpand
Imports SysProg
Imports p8Form
Imports p8Form.clsP8Form

Public Class frmDBBack
    Inherits p8Form.frmP8Form

#Region "自定义变量"
    ''' <summary>
    ''' Configured in OnP8Start; its MyP8Client is the single query object, reused by setting
    ''' ConnectionString and CommandText before each GetDataTable.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_vBegDate() As Date              '起始日期
    Private m_sConn As String = ""            'P8DB

    Private mDBName As String = ""
    ''' <summary>
    ''' Current row of the AcctData table built by OnLoadDataFile: index 1 is ZtName and index 2 is
    ''' Database, the source file path.
    ''' </summary>
    Private vAcct As DataRow

    Private m_DataBaseType As eDataBaseType                  '数据库类型

    Private TranPgr As SysProg.AsyncHelper
    Private m_dbArr() As ArrayList = Nothing '存放服务器相关信息 数据库名 帐套序号 帐套名称 迁移账数据库名称+年份
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList '输出信息
    Private iMaxProjectCount As Integer    '单笔事物包含的记录数

    Private hTmpTable As DataTable

    ''' <summary>
    ''' String array of the index file's lines from OnGetData; OnImport scans it for table headers.
    ''' </summary>
    Private m_Table As Object '存放Dbf数据
    ''' <summary>
    ''' Folder under the system temp path holding the rebuilt tables; m_sConn points Jet at it, so
    ''' each table is one file here.
    ''' </summary>
    Private m_sDestDir As String  '临时文件目录
#End Region

#Region "P8控件默认属性"
    ''' <summary>
    ''' The base is first called with Nothing, then again after mFormInfo is filled, so it reads the
    ''' settings only on the second call.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        With mFormInfo
            .eCollectType = eCollectType.LocalFile
            .IntArrDataBaseType = New Integer() {eDataBaseType.eDB_TextCVS}
            .IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
            .eDataBaseType = eDataBaseType.eDB_TextCVS
            m_DataBaseType = .eDataBaseType
            .DataUsePath = False
            .DataFile = "LSTABLE.TXT"
            .DataFileCaption = "数据文件(*.TXT)"
            MyBase.OnP8Start(mFormInfo)
        End With
    End Sub
    ''' <summary>
    ''' Always returns an empty list, so this source offers nothing to search.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo Errhand
        Return New ArrayList()
Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
#End Region


#Region "自动搜索"
    ''' <summary>
    ''' Auto search is not supported for this source; the error path gives Nothing, which converts
    ''' to False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Errhand

        Return False

Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
#End Region


    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Errhand
        ' Same loader as a plain data file; only the errors are reported here.
        OnLoadAcctFile = OnLoadDataFile(sFile)
        Exit Function
Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the temp tables from sFile and returns a one-row AcctData table describing it, or
    ''' Nothing when the file is absent.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim hTable As DataTable = Nothing

        Dim sTmpFile As String
        Dim sArray As Object '存放表头文件列表
        Dim hRow As DataRow
        Dim i As Integer

        '读入txt文件存入m_table，打开txt存入到DestDir下
        If Not System.IO.File.Exists(sFile) Then
            Return hTable
        End If
        m_Table = OnGetData(sFile)

        m_sDestDir = System.IO.Path.GetTempPath + "LC"
        If Not System.IO.Directory.Exists(m_sDestDir) Then
            clsFile.xCreateDir(m_sDestDir)
        End If

        ' Deletes every entry already in the temp folder so no table from an earlier load is left
        ' behind.
        If Not xGetFolderName(m_sDestDir) = "" Then
            sArray = Split(xGetFolderName(m_sDestDir), "|")
            For i = 0 To UBound(sArray)
                sTmpFile = m_sDestDir + "\" + sArray(i)
                IO.File.Delete(sTmpFile)
            Next
        End If

        ' Each call writes m_sDestDir\<table>.txt; a missing table only shows a message, and the
        ' next calls still run.
        Call OnImport(sFile, "ZW", "ZWKMZD", "科目")  '科目起始文件
        Call OnImport(sFile, "ZW", "ZWKMJE", "余额")  '科目余额
        Call OnImport(sFile, "ZW", "ZWPZFL", "凭证明细")  '凭证分录
        Call OnImport(sFile, "ZW", "ZWPZK", "凭证")  '凭证
        Call OnImport(sFile, "ZW", "ZWPZLX", "凭证类型")  '凭证类型
        ' HDR=Yes makes Jet take the quoted name line that OnImport writes first as the column
        ' names.
        m_sConn = "Provider=Microsoft.Jet.OLEDB.4.0" & ";Data Source=" & m_sDestDir & ";Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited(,)"""
        hTable = New DataTable
        hTable.TableName = "AcctData"
        hTable.Columns.Add("ZtBh")
        hTable.Columns.Add("ZtName")
        hTable.Columns.Add("Database")
        hTable.Columns.Add("DBType")
        hTable.Columns("DBType").DataType = GetType(eDataBaseType)
        hTable.Columns.Add("DispName")

        ' The single row is keyed 0001 and named after the file without its extension, e.g. a path
        ' ending LSTABLE.TXT gives LSTABLE.
        If System.IO.File.Exists(sFile) Then
            hRow = hTable.NewRow
            hRow("ZtBh") = "0001"
            hRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            hRow("Database") = sFile
            hRow("DBType") = m_DataBaseType
            hRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            hTable.Rows.Add(hRow)
        End If
        Return hTable
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim CurEndYear As Integer
        Dim CurBegYear As Integer
        Dim mTableYear As DataTable
        Dim strSql As String

        On Error GoTo Errhand

        '取凭证表有多少年数
        strSql = "Select Distinct ZWPZK_KJND " & " from " & fn_TBName("ZWPZK") & " order by 1"
        ' ZWPZK#TXT makes Jet read ZWPZK.txt in the temp folder, the file OnImport built.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSql
        mTableYear = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(mTableYear) OrElse mTableYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' The rows are in ascending order, so the first and last rows are the year range.
            ' With no rows both stay 0 and the base still receives 0, 0.
            CurBegYear = mTableYear.Rows(0).Item(0)
            CurEndYear = mTableYear.Rows(mTableYear.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(CurBegYear, CurEndYear)
        Exit Function
Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Errhand

        MyBase.OnLoadPeriod(Nothing)

        Dim strSql As String '返回结果集
        Dim mTablePeriod As DataTable = Nothing
        Dim iPeriod As ArrayList
        Dim i As Integer
        iPeriod = New ArrayList

        ' Periods are taken for the start year only; int() turns the stored period text into
        ' numbers, e.g. '03' becomes 3.
        CurYear = mFormInfo.iBegYear

        strSql = "Select Distinct int(ZWPZK_KJQJ) " & " from " & fn_TBName("ZWPZK") & _
                 " where ZWPZK_KJND='" & CurYear & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = strSql

        mTablePeriod = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(mTablePeriod) OrElse mTablePeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To mTablePeriod.Rows.Count - 1
                iPeriod.Add(mTablePeriod.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(iPeriod)

        Exit Function
Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the loaded table: one node per row, captioned with DispName (column
    ''' 4) and tagged with the row itself.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile) '
        On Error GoTo Errhand

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim mTable As DataTable = Nothing '存放表头文件列表
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            mTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            mTable = OnLoadDataFile(sFile)
        End If
        If IsNothing(mTable) Then Exit Sub

        Dim iNode As TreeNode
        Dim i As Integer
        For i = 0 To mTable.Rows.Count - 1
            iNode = TVItems.Nodes.Add(mTable.Rows(i)(4))
            iNode.Tag = mTable.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)

        Exit Sub
Errhand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' For an account row, remembers it and its file path, then reloads years and periods; years
    ''' must come first because OnLoadPeriod reads iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim Password As String
        Dim UserID As String
        UserID = ""
        Password = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text
            If Me.txtUID.Text <> "" Then UserID = Me.txtUID.Text
            If Me.txtPWD.Text <> "" Then Password = Me.txtPWD.Text

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Walks the tree recursively and starts a transfer through iniTranPar for every checked leaf
    ''' whose tag is a row.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim ChildNode As System.Windows.Forms.TreeNode

        For Each ChildNode In e.Nodes
            If ChildNode.Checked AndAlso ChildNode.Nodes.Count = 0 AndAlso ChildNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(ChildNode)
            Else
                Call GetNode(ChildNode)
            End If
        Next

    End Function

    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        Dim Password As String
        Dim UserID As String
        UserID = ""
        Password = ""
        vAcct = e.Tag
        mDBName = vAcct(2)

        If Me.txtUID.Text <> "" Then UserID = Me.txtUID.Text
        If Me.txtPWD.Text <> "" Then Password = Me.txtPWD.Text

        ' Uses the text after the first bar as the company name, e.g. "0001 | Demo" gives "Demo";
        ' without a bar the whole trimmed caption is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ' Queries go to the shared temp-folder connection built by OnLoadDataFile.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()

    End Function


    ''' <summary>
    ''' Stops at OnCheckInput; otherwise locks the controls and runs WorkProc on the helper's
    ''' background thread, with CompleteProc called when it ends.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If Not OnCheckInput() Then
            Return False
        Else
            Call EnableTranStatus(False)
            TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
            AddHandler TranPgr.DoWork, AddressOf WorkProc '这个事件会自动绑定一个后台线程
            AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
            ' The step total comes from ProgStepManage for this form; AddStep calls in the export
            ' methods move it forward.
            TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
            mFormInfo.TranPgr = TranPgr
            TranPgr.RunWorkerAsync()
        End If
    End Function
    ''' <summary>
    ''' Only top-level nodes are visited, and each checked one gets its own connection and
    ''' OnTranBatch call.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim I As Integer

            For I = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes.Item(I).Checked Then
                    vAcct = IIf(IsNothing(TVItems.Nodes.Item(I).Tag), "", TVItems.Nodes.Item(I).Tag)

                    ' Connection is built from the row's file path plus the server, user and
                    ' password typed on the form.
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

                    sCompanyName = vAcct(1)
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' The message travels to CompleteProc through e.Result; the progress window is closed
            ' either way.
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Re-enables the controls first, then either shows the error from WorkProc or finishes the
    ''' batch.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Call EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Call OnTranBatchOK()
    End Sub

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of file types chosen for
        ' export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Copies the year, period range, path and export choices from the base into fields so that
    ''' every step reads the same values.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean  'mclsDataTran.OnMyTranProc 真正导出在这里实现

        Dim iSolveRows As Long
        Dim iProjectCount As Long
        Dim bAnlyProjectAllot As Boolean
        Dim bAnlyProjectLink As Boolean
        Dim bCard As Boolean
        Dim hDataTable As DataTable
        Dim CurDate As Date
        Dim i As Integer

        Dim hLocalTmpTable As DataTable = Nothing

        OnMyTranProc = False

        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count passed on is inclusive, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                              mFormInfo.eDataBaseType, iExportInfo, _
                                              EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, _
                                              "", 0, 0, "", "") Then
            Exit Function
        End If
        Call TranPgr.AddStep()

        ' A step that returns False ends the export here, before OnExportOK, and False is
        ' returned.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '导出期间信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            '导出项目类型信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            '导出项目信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '导出科目的起初信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            '导出科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            '导出凭证信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        Call mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    '导出期间信息
    Private Function OnTranPeriod() As Boolean

        Dim hDataTable As DataTable
        Dim sSQL As String = ""
        OnTranPeriod = False

        ' Writes 12 monthly periods for CurYear; each step below stops on failure or when the user
        ' stops, and otherwise advances the progress one step.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, _
                                        12, 0, CurYear, _
                                        TranPgr, mFormInfo.MyP8Client) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        Call TranPgr.AddStep()

        OnTranPeriod = True
    End Function

    '导出项目分类信息
    Private Function OnTranProjectType() As Boolean

        Dim hTable As DataTable
        Dim sSQL As String = ""
        OnTranProjectType = False

        ' With an empty query the export class supplies the data itself, one record per batch.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                      mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        Call TranPgr.AddStep()

        OnTranProjectType = True
    End Function

    '导出项目代码
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                        mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        Call TranPgr.AddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean


        Dim sSQL As String = ""
        OnTranAccount = False
        '导出科目
        sSQL = "SELECT ZWKMZD_KMBH"
        sSQL += ",ZWKMZD_KMMC"
        sSQL += ",left(ZWKMZD_KMBH,1) "
        sSQL += ",iif(ZWKMZD_YEFX='1',' 1','-1')"
        sSQL += ",0"
        sSQL += " FROM " & fn_TBName("ZWKMZD")
        sSQL += " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                         mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        Call TranPgr.AddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim i As Integer

        ' In this mode each period is exported separately; only the first passes False, later ones
        ' pass True.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod '逐月导出存量数据
                sSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                              mFormInfo.MyP8Client, sSQL, TranPgr, (i > BegPeriod), 1, "") Then Exit Function
                If TranPgr.Stoped Then Exit Function
            Next
        Else
            ''期初数不为0或是期初数量不为0
            sSQL = "SELECT M.ZWKMJE_KMBH"
            sSQL += ",M.QCYE"
            sSQL += ",M.QCSL"
            sSQL += " from (SELECT A.ZWKMJE_KMBH"
            ' Period 1 uses ZWKMJE_NCYE; later periods take DQYE + DFFS - JFFS, times the sign,
            ' e.g. 500 + 200 - 100 with sign 1 gives 600, with -1 gives -600.
            If BegPeriod = 1 Then
                sSQL += ",iif(B.ZWKMZD_YEFX='1',' 1','-1') * A.ZWKMJE_NCYE AS  QCYE"
            Else
                sSQL += ",iif(B.ZWKMZD_YEFX='1',' 1','-1') * (CDBL(A.ZWKMJE_DQYE)+A.ZWKMJE_DFFS-A.ZWKMJE_JFFS) AS  QCYE"
            End If
            sSQL += ",0 AS  QCSL"
            sSQL += " FROM " & fn_TBName("ZWKMJE", "a")
            sSQL += " LEFT join  " & fn_TBName("ZWKMZD", "b") & " on a.ZWKMJE_KMBH=b.ZWKMZD_KMBH"
            sSQL += " Where ZWKMJE_KJND='" & CurYear & "'"
            ' Periods are stored as two-digit text, so BegPeriod 3 is compared as '03'; only rows
            ' with a nonzero balance or quantity are kept.
            sSQL += " and  ZWKMJE_KJQJ='" & BegPeriod.ToString("00") & "') M"
            sSQL += " WHERE CDBL(QCYE)<>0 OR CDBL(QCSL)<>0"       '期初数不为0 期初数量不为0
            sSQL += " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
        End If
        Call TranPgr.AddStep()

        OnTranGLBal = True
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim hDataTable As DataTable = Nothing
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' The first column is always empty; the rest are date, period, type name, voucher number,
        ' attachments, account, summary, two amount columns, two quantity columns and the maker.
        sSQL = " SELECT ''"
        ' Turns an eight-character yyyymmdd value into yyyy-mm-dd.
        sSQL += ",left(b.ZWPZK_PZRQ,4)+'-'+mid(b.ZWPZK_PZRQ,5,2)+'-'+right(rtrim(b.ZWPZK_PZRQ),2)"
        sSQL += ",b.ZWPZK_KJQJ"
        sSQL += ",c.ZWPZLX_LXMC"
        sSQL += ",b.ZWPZK_PZBH"
        sSQL += ",b.ZWPZK_FJZS"
        sSQL += ",a.ZWPZFL_KMBH"
        sSQL += ",a.ZWPZFL_ZY"
        ' ZWPZFL_JZFX '1' puts the amount in the first column and '0' in the second; any other
        ' value reverses them. Quantities follow the same rule.
        sSQL += ",iif(a.ZWPZFL_JZFX='1', a.ZWPZFL_JE, '0')"
        sSQL += ",iif(a.ZWPZFL_JZFX='1', '0', a.ZWPZFL_JE)"
        sSQL += ",iif(a.ZWPZFL_JZFX='1' , a.ZWPZFL_SL , '0')"
        sSQL += ",iif(a.ZWPZFL_JZFX='1' , '0' , a.ZWPZFL_SL)"
        sSQL += ", b.ZWPZK_ZDR"
        sSQL += " FROM (" & fn_TBName("ZWPZFL", "a")
        sSQL += " Left join " & fn_TBName("ZWPZK", "b") & " on a.ZWPZFL_PZNM =b.ZWPZK_PZNM)"
        sSQL += " Left join " & fn_TBName("ZWPZLX", "c") & " on b.ZWPZK_LXBH=c.ZWPZLX_LXBH"

        sSQL += " Where b.ZWPZK_KJND='" & CurYear & "'"
        sSQL += " and b.ZWPZK_KJQJ between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "'"
        ' Sorted by period, type name, voucher number and then date.
        sSQL += " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then Exit Function
        Call TranPgr.AddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Reads the whole file with the system default ANSI encoding and returns a string array.
    ''' </summary>
    Private Function OnGetData(ByVal sFile As String) As Object
        Dim myStreamReader As New System.IO.StreamReader(sFile, System.Text.Encoding.Default)
        With myStreamReader
            ' Split at each CR LF, so no line keeps the line feed.
            OnGetData = .ReadToEnd.Split(New String() {vbCrLf}, StringSplitOptions.None)
            .Close()
        End With
    End Function


    ''' <summary>
    ''' Builds one CSV table: a name line from the first matching index entry, followed by the rows
    ''' of every data file those entries list under the sFlg folder.
    ''' </summary>
    Private Sub OnImport(ByVal sFile As String, ByVal sFlg As String, ByVal sTable As String, ByVal sTableName As String)
        On Error GoTo Errhand

        Dim mStreamWrite As System.IO.StreamWriter       '写对象
        Dim mStreamWriteO As System.IO.StreamWriter       '写对象
        Dim j As Integer
        Dim i As Integer
        Dim strLine As String = ""
        Dim m As Integer
        Dim iReaderFile As Long
        Dim a As Object = New Object(0) {}
        Dim b As Object
        Dim c As String
        Dim strDestFile As String

        iReaderFile = FreeFile()

        ' m counts matching entries and indexes a; the loop skips the last element of m_Table, the
        ' piece after the final CR LF.
        m = 0
        '对于每个指定标识的表头，导出相应的记录行
        '对于找到的每个表头，先从其记录行中确定应该导出的字段
        '如果找到一个应该被导出的字段，导出字段头，然后导出相应字段的内容
        For i = 0 To UBound(m_Table) - 1
            ' Matching is by substring: a line qualifies when its first tab field contains sFlg
            ' and its second contains sTable; field 0 is trimmed. And evaluates both
            ' Splits, so a line with no tab raises an error, which jumps to Errhand and ends this
            ' table's import.
            If InStr(Split(m_Table(i), Chr(9))(0).Trim, sFlg) > 0 And InStr(Split(m_Table(i), Chr(9))(1), sTable) > 0 Then
                ReDim Preserve a(m)
                ' Field 2 of a matching entry names a data file, relative to sFile's folder plus
                ' sFlg.
                a(m) = Split(m_Table(i), Chr(9))(2)

                If (m = 0) Then
                    ' Field 4 holds the column list; each item's first space-separated word
                    ' becomes a quoted name, e.g. "KMBH C(20),KMMC C(60)" gives "KMBH","KMMC".
                    c = Split(m_Table(i), Chr(9))(4)
                    For j = 0 To UBound(Split(c, ","))
                        If j = 0 Then
                            strLine = """" & Split(Split(c, ",")(j), Space(1))(0) & """"
                        Else
                            strLine = strLine & ",""" & Split(Split(c, ",")(j), Space(1))(0) & """"
                        End If
                    Next
                End If
                m = m + 1
            End If
        Next
        If strLine <> "" Then
            ' The file name matches the table name, so fn_TBName("ZWKMZD") reaches the file
            ' written here.
            strDestFile = m_sDestDir + "\" + sTable + ".txt"
            ' False overwrites any earlier file; each data file below is then appended.
            mStreamWrite = New System.IO.StreamWriter(strDestFile, False, System.Text.Encoding.Default)
            mStreamWrite.WriteLine(strLine)

            mStreamWrite.Close()
            mStreamWrite = Nothing
            ReDim b(0)

            For i = 0 To UBound(a)
                b = OnGetData(clsFile.GetParentPath(sFile) + "\" + sFlg + "\" + a(i))

                mStreamWriteO = New System.IO.StreamWriter(strDestFile, True, System.Text.Encoding.Default)
                ' The last element is skipped, as in the index scan; each tab becomes a quoted
                ' comma, e.g. 1001<tab>Cash becomes "1001","Cash".
                For m = 0 To UBound(b) - 1
                    strLine = """" + b(m).ToString.Replace(Chr(9), """,""") + """"
                    mStreamWriteO.WriteLine(strLine)
                Next
                mStreamWriteO.Close()
                mStreamWriteO = Nothing
            Next i
        Else
            MsgBox(sTableName + "相关的数据文件或数据丢失!")
            Exit Sub
        End If


        Exit Sub
Errhand:
        ' Closes whichever writer is still open so the file is released before the message
        ' appears.
        If mStreamWrite IsNot Nothing Then mStreamWrite.Close()
        If mStreamWriteO IsNot Nothing Then mStreamWriteO.Close()
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Adds the Jet text-driver suffix and an optional alias, e.g. ("ZWKMJE", "a") gives
    ''' "ZWKMJE#TXT a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = sTableName + "#TXT"

        If sAliasName <> "" Then
            fn_TBName = fn_TBName + " " + sAliasName
        End If
    End Function
    ''' <summary>
    ''' Returns every entry in the folder joined by "|", without . and .., or "" when it is empty or
    ''' the path is "".
    ''' </summary>
    Private Function xGetFolderName(ByVal sPath As String) As String
        xGetFolderName = ""
        If sPath = "" Then Exit Function

        Dim iTmp As String = ""
        Dim sFileName As String
        If sPath.Substring(sPath.Length - 1, 1) <> "\" Then
            sPath += "\"
        End If
        ' With the Directory attribute, Dir returns both plain files and subfolders; the Dir()
        ' calls that follow continue the same listing.
        sFileName = Dir(sPath, FileAttribute.Directory)
        Do While sFileName <> ""
            If sFileName <> "." And sFileName <> ".." Then
                If iTmp = "" Then
                    iTmp = sFileName
                Else
                    iTmp = iTmp + "|" + sFileName
                End If
            End If
            sFileName = Dir()
        Loop
        If iTmp <> "" Then xGetFolderName = iTmp
    End Function

End Class
