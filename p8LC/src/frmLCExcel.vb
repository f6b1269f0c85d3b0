' Reads ledger data exported to Excel workbooks and converts it, through the shared export class,
' into the standard export files. OnLoadDataFile turns the entries beside a chosen file into one
' tree row holding the paths and sheet names of a balance workbook and a journal workbook.
' Selecting that node stores the row in vAcct. OnLoadYear then maps the journal headers into
' VchRow and reads the year range, and OnLoadPeriod reuses its connection to list the months. The
' transfer runs on a background AsyncHelper, where OnMyTranProc runs the export steps in a fixed
' order; OnTranAccount fills AcctRow before OnTranGLBal reads it.
Imports system.text
Imports System.IO
Imports CommLib

Imports SysProg
Imports SysProg.SysProgress
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports p8Form
Imports CommLib.clsComm
Imports CommLib.clsExportTran

Public Class frmLCExcel : Inherits frmP8Form
    Private mFormInfo As New clsForm
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' Row of the AcctData table: index 0 ZtBh, 1 ZtName, 2 AcctPath, 3 VchPath, 4 AcctName, 5
    ''' VchName, 6 DBType; the queries below address these by position.
    ''' </summary>
    Private vAcct As DataRow
    Private TranPgr As SysProg.AsyncHelper
    Private m_dbArr() As ArrayList = Nothing
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' Snapshots of the chosen year and period range, taken in OnMyTranProc so the export steps
    ''' share one consistent set.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer
    Private m_Table As Object
    Private m_sDestDir As String
    ''' <summary>
    ''' Holds the Excel engine version used in every Extended Properties string; it starts at "8.0"
    ''' and xlsxEngineCheck switches it to "12.0" when an .xlsx opens.
    ''' </summary>
    Private dictSet As Object
    ''' <summary>
    ''' Number of header rows: header reads cover A1:Q2, and data ranges start at row iReadHeadRow +
    ''' 1 = 3.
    ''' </summary>
    Private iReadHeadRow As Integer = 2
    '
    Private AcctRow As New Hashtable
    ''' <summary>
    ''' AcctRow and VchRow map caption keys such as colAcctNo to 1-based column numbers, which the
    ''' queries turn into Jet column names like [F3] because the sheets are read with HDR=NO.
    ''' </summary>
    Private VchRow As New Hashtable
    ''' <summary>
    ''' Row counts of each sheet, set ByRef by xGetRowInfo and used as the last row of every range,
    ''' e.g. A3:Q{lAcctCount}.
    ''' </summary>
    Private lAcctCount As Long
    Private lVchCount As Long
    '
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile 'S8001
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Excel}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin} '可不定义，系统缺省月度数
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Excel
        '模拟登陆后操作▲
        m_DataBaseType = mFormInfo.eDataBaseType '
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.xls;*.xlsx"
        mFormInfo.DataFileCaption = "数据文件(*.xls;*.xlsx)"
        ' The configured form info is passed to the base only after the collection type, database
        ' type and file filter are set.
        MyBase.OnP8Start(mFormInfo)
        dictSet = New Dictionary(Of String, Object)
        ' The default engine version is set before any .xlsx file has been probed.
        dictSet("xlsVersion") = "8.0"
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo EndProc

        ' No search is done for this source; callers get an empty list, or Nothing after an error.
        Return New ArrayList

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo EndProc


        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadAcctFile(sFile As String) As DataTable
        On Error GoTo EndProc
        ' On error the message is shown and the same load is tried once more.
        Return OnLoadDataFile(sFile)

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadDataFile(sFile)
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is missing or the folder check fails; otherwise it returns a
    ''' table with exactly one row, which is also kept in m_Table.
    ''' </summary>
    Private Function OnLoadDataFile(sFile As String) As DataTable
        '账套下拉列表加载文件夹
        Dim sMsg As String = ""
        Dim dt As DataTable = Nothing

        Dim iZtBh As Integer
        Dim sParentPath As String
        Dim sPath As String
        Dim aFolders
        Dim ds

        Dim svr As Object
        '
        If File.Exists(sFile) = False Then Exit Function
        If onExcelNumCheck(sFile, sMsg) = False Then
            CommLib.ModPub.MsgBox(sMsg, MsgBoxStyle.Information, "")
            Exit Function
        End If
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("AcctPath")
        dt.Columns.Add("VchPath")
        dt.Columns.Add("AcctName")
        dt.Columns.Add("VchName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        sParentPath = clsFile.GetParentPath(sFile)
        If xGetFolderName(sParentPath) <> "" Then
            Dim vRow As DataRow
            Dim sSQL As String
            vRow = dt.NewRow
            ' iZtBh is still 0 here, so ZtBh is "0000".
            vRow("ZtBh") = iZtBh.ToString("0000")
            vRow("DBType") = m_DataBaseType
            ' Each name returned by xGetFolderName is opened as a workbook; a sheet or file name
            ' containing the balance keyword fills the Acct columns, and one containing the
            ' journal keyword fills the Vch columns.
            aFolders = Split(xGetFolderName(sParentPath), "|")
            '
            For iZtBh = 0 To UBound(aFolders)
                sPath = sParentPath + "\" & aFolders(iZtBh)
                '
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & sPath & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                svr = CommLib.DBExpand.xSQL_GetTables(mFormInfo.MyP8Client, "")
                ' Only the first table the provider reports is used, with quotes stripped from its
                ' name.
                Dim sTable As String = svr.Rows(0)("TABLE_NAME").ToString.Replace("'", "")
                Dim dictFindPort As New Hashtable
                If sTable Like "*余额*" Or clsComm.xGetFileNameWOExt(sPath) Like "*余额*" Then
                    vRow.Item("AcctName") = sTable
                    vRow.Item("AcctPath") = sPath
                ElseIf sTable Like "*序时账*" Or clsComm.xGetFileNameWOExt(sPath) Like "*序时账*" Then
                    vRow.Item("VchName") = sTable
                    vRow.Item("VchPath") = sPath
                End If
                ' A file named like "ABC年科目余额表" gives ZtName "ABC年" once the suffix is removed;
                ' the journal pattern below works the same way.
                If clsComm.xGetFileNameWOExt(sPath) Like "*年*科目余额表" Then
                    vRow("ZtName") = clsComm.xGetFileNameWOExt(sPath).Replace("科目余额表", "")
                End If
                If clsComm.xGetFileNameWOExt(sPath) Like "*年*序时账" Then
                    vRow("ZtName") = clsComm.xGetFileNameWOExt(sPath).Replace("序时账", "")
                End If
                ' Fallback when no name came from the file name: read the header cells A1:Q2 and
                ' take the first cell in the scanned position that contains a colon.
                If vRow("ZtName").ToString = "" Then
                    sSQL = "select * from [" & sTable & "A1:Q" & iReadHeadRow & "]"
                    mFormInfo.MyP8Client.CommandText = sSQL
                    ds = xSQL_GetRows(mFormInfo.MyP8Client, "")
                    Dim iRowMax As Integer = UBound(ds, 2) + 1
                    Dim iRow As Integer
                    For iRow = 0 To UBound(ds, 1)
                        If ds(iRow, 1).ToString.Contains(":") Then
                            ' Text after the first colon, up to the first space: "Name:Foo Bar"
                            ' gives "Foo".
                            vRow("ZtName") = ds(iRow, 1).ToString.Split(":")(1).Split(" ")(0)
                            Exit For
                        End If

                    Next
                End If
            Next
            ' The row is added once after the loop, so later entries overwrite the same columns of
            ' this single row.
            dt.Rows.Add(vRow)
        End If
        m_Table = dt
        '
        Return dt
    End Function
    ''' <summary>
    ''' Depends on vAcct being set by OnLoadTreeItem; vAcct(3) is the journal workbook and vAcct(5)
    ''' its sheet.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo EndProc
        '

        VchRow = xGetRowInfo(vAcct(3), lVchCount)
        '
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & vAcct(3) & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=YES;IMEX=1'")
        Dim sSQL As String
        ' isdate filters out header and total rows before min and max are taken over the year of
        ' the date column.
        sSQL = "select distinct min(year([日期])),max(year([日期])) from [" & vAcct(5) & "A1:Q" & lVchCount & "]"

        sSQL += " where isdate([日期])"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vTable As DataTable
        vTable = mFormInfo.MyP8Client.GetDataTable
        ' On an empty result the base still receives the incoming values, 0 and 0 from
        ' OnLoadTreeItem.
        If IsNothing(vTable) = True OrElse vTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            iStartYear = CommLib.clsComm.xFormat((vTable.Rows(0).Item(0)), clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndYear = CommLib.clsComm.xFormat((vTable.Rows(0).Item(1)), clsComm.iDataFormat.iInteger, Nothing, 0)
            vTable = Nothing
        End If
        '
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo EndProc
        MyBase.OnLoadPeriod(Nothing)
        '
        Dim sSQL As String
        Dim vTable As DataTable
        Dim iPeriod As Integer
        Dim iStartPeriod As Integer
        Dim iEndPeriod As Integer
        Dim arr As New ArrayList
        ' Runs on m_sConn as left by OnLoadYear; the IN clause names the journal workbook
        ' explicitly, and the distinct months become the period list.
        sSQL = "select distinct month([日期]) from [" & vAcct(5) & "A1:Q" & lVchCount & "]"
        sSQL += " in '" & vAcct(3) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=YES;'"
        sSQL += " where isdate([日期])"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTable) = True OrElse vTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else

            For iPeriod = 0 To vTable.Rows.Count - 1
                arr.Add(vTable.Rows(iPeriod).Item(0))
            Next
        End If

        ' An empty list is passed to the base when no months were found.
        MyBase.OnLoadPeriod(arr)
        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo EndProc
        '
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        ' In account mode the configured account file is used; otherwise the file chosen by the
        ' user is used.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If
        If IsNothing(dt) Then Exit Sub

        Dim iRow As Integer
        Dim oNode As TreeNode
        For iRow = 0 To dt.Rows.Count - 1
            ' One top-level node per row, labelled with ZtName and tagged with the DataRow that
            ' later steps read as vAcct.
            oNode = TVItems.Nodes.Add(dt.Rows(iRow).Item(1))
            oNode.Tag = dt.Rows(iRow)

        Next
        '格式化
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(e As System.Windows.Forms.TreeNode)
        Dim sUid As String = ""
        Dim sPwd As String = ""

        ' Only nodes tagged with a DataRow are handled; others are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If txtUID.Text <> "" Then sUid = txtUID.Text
            If txtPWD.Text <> "" Then sPwd = txtPWD.Text
            If bolConWithServer Then
                ' This connection is replaced inside OnLoadYear, which must run before
                ' OnLoadPeriod because the period query reuses the connection OnLoadYear leaves.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            '
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk: each checked leaf tagged with a DataRow starts a transfer through
    ''' iniTranPar, and any other node is searched recursively.
    ''' </summary>
    Private Function GetNode(e) As Boolean
        For Each oNode As TreeNode In e.Nodes
            If oNode.Checked = True AndAlso oNode.Nodes.Count = 0 AndAlso oNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(oNode)

            Else
                GetNode(oNode)
            End If
        Next

    End Function
    Private Function iniTranPar(e As System.Windows.Forms.TreeNode) As Boolean

        Dim sUid As String = ""
        Dim sPwd As String = ""

        vAcct = e.Tag
        mDBName = vAcct(1)
        If txtUID.Text <> "" Then sUid = txtUID.Text
        If txtPWD.Text <> "" Then sPwd = txtPWD.Text
        ' Text after the first pipe becomes the company name: "01 | Foo" gives "Foo".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '
        OnTranBatch()

    End Function
    ''' <summary>
    ''' Returns at once after starting the worker; the work happens in WorkProc and its outcome is
    ''' handled in CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '
        If OnCheckInput() = False Then Exit Function
        EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step count comes from ProgStepManage; each export step below advances it with
        ' AddStep.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
        '

    End Function
    ''' <summary>
    ''' Runs on the worker thread; each checked top-level node sets vAcct, the connection and the
    ''' company name before OnTranBatch.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim iRow As Integer
        '
        Try

            For iRow = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(iRow).Checked = True Then
                    vAcct = IIf(IsNothing(TVItems.Nodes(iRow).Tag), "", TVItems.Nodes(iRow).Tag)
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    '
                    sCompanyName = vAcct(1)
                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            '发生错误时设置任务的Result=错误信息字符串。此信息将提示给用户
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' A non-empty result means the worker failed, so OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' True when the export file type's numeric value is in the configured list of files to
        ' produce.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolOK As Boolean = False
        '
        m_dbArr = Nothing
        '
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bolOK = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        End If
        '
        TranPgr.AddStep()
        ' The steps run in this order and the first failure or user stop ends the transfer with
        ' False; OnExportOK runs only when every selected step succeeds.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        bolOK = True
        '
        Return bolOK

    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Writes twelve monthly periods for CurYear; no query is needed.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        '
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' Passes an empty query to the export class.
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, 0, 1, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        '
        TranPgr.AddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        '
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, 0, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        '
        TranPgr.AddStep()
        Return True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        ' Rebuilds AcctRow and lAcctCount from the balance workbook (vAcct(2)); OnTranGLBal
        ' depends on these values.
        AcctRow = xGetRowInfo(vAcct(2), lAcctCount)
        ' Collects account codes from both the balance sheet and the journal, and distinct removes
        ' codes that appear in both sheets.
        sSQL = "select distinct code,name,type,dir,hs from"
        sSQL += vbCr & "(select [F" & AcctRow("colAcctNo") & "] as code"
        sSQL += vbCr & ",[F" & AcctRow("colAcctName") & "] as name"
        ' type is the first character of the code; dir is 1 for codes starting with 1 or 4 and -1
        ' otherwise, so "1001" gives 1 and "2202" gives -1.
        sSQL += vbCr & ",left(rtrim([F" & AcctRow("colAcctNo") & "]),1) as type"
        sSQL += vbCr & ",iif(left(rtrim([F" & AcctRow("colAcctNo") & "]),1)='1' or left(rtrim([F" & AcctRow("colAcctNo") & "]),1)='4',1,-1) as dir"
        sSQL += vbCr & ",0 as hs"
        sSQL += vbCr & "from [" & vAcct(4) & "A" & iReadHeadRow + 1 & ":Q" & lAcctCount & "]"
        ' The IN clause names the workbook inside the query, so one connection can read both
        ' workbooks in a single union.
        sSQL += vbCr & " in '" & vAcct(2) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=NO;'"
        ' Drops blank codes or names, rows whose code equals their name, and repeated header rows.
        sSQL += vbCr & "where rtrim([F" & AcctRow("colAcctNo") & "])<>''"
        sSQL += vbCr & "and [F" & AcctRow("colAcctName") & "]<>''"
        sSQL += vbCr & "and [F" & AcctRow("colAcctNo") & "]<>[F" & AcctRow("colAcctName") & "]"
        sSQL += vbCr & "and [F" & AcctRow("colAcctNo") & "]<>'科目编号'"
        sSQL += vbCr & "union all"
        ' The journal half uses VchRow and lVchCount, which OnLoadYear filled.
        sSQL += vbCr & "select [F" & VchRow("colAcctNo") & "] as code"
        sSQL += vbCr & ",[F" & VchRow("colAcctName") & "] as name "
        sSQL += vbCr & ",left(rtrim([F" & VchRow("colAcctNo") & "]),1) as type"
        sSQL += vbCr & ",iif(left(rtrim([F" & VchRow("colAcctNo") & "]),1)='1' or left(rtrim([F" & VchRow("colAcctNo") & "]),1)='4',1,-1) as dir"
        sSQL += vbCr & ",0 as hs"
        sSQL += vbCr & "from [" & vAcct(5) & "A" & iReadHeadRow + 1 & ":Q" & lVchCount & "]"
        sSQL += vbCr & " in '" & vAcct(3) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=NO;'"
        sSQL += vbCr & "where rtrim([F" & VchRow("colAcctNo") & "])<>''"
        sSQL += vbCr & "and [F" & VchRow("colAcctName") & "]<>''"
        sSQL += vbCr & "and [F" & VchRow("colAcctNo") & "]<>[F" & VchRow("colAcctName") & "]"
        sSQL += vbCr & "and [F" & VchRow("colAcctNo") & "]<>'科目编号') a"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, 0, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        '
        Return True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        '
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                sSQL = ""
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, i > BegPeriod, 1, "") = False Then Exit Function
                If TranPgr.Stoped = True Then Exit Function
            Next
        Else
            sSQL = "select [F" & AcctRow("colAcctNo") & "]"
            ' Signed amount = amount × (1 if direction is 借, else -1) × (1 if the code starts with
            ' 1 or 4, else -1); e.g. code 2202 with 借 100 gives -100, and code 1001 with 贷 50
            ' gives -50.
            sSQL += vbCr & ",[F" & AcctRow("colAmount") & "]*(iif([F" & AcctRow("colDC") & "]='借',1,-1))*(iif(left([F" & AcctRow("colAcctNo") & "],1)='1' or left([F" & AcctRow("colAcctNo") & "],1)='4' ,1,-1))"
            ' A Hashtable returns Nothing for a missing key, so sheets without a quantity column
            ' export 0.
            If AcctRow("colQuantity") Is Nothing Then
                sSQL += "" & vbCr & ",0"
            Else
                sSQL += "" & vbCr & ",[F" & AcctRow("colQuantity") & "]*(iif([F" & AcctRow("colDC") & "]='借',1,-1))*(iif(left([F" & AcctRow("colAcctNo") & "],1)='1' or left([F" & AcctRow("colAcctNo") & "],1)='4' ,1,-1))"
            End If
            sSQL += vbCr & "from [" & vAcct(4) & "A" & iReadHeadRow + 1 & ":Q" & lAcctCount & "]"
            sSQL += vbCr & " in '" & vAcct(2) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=NO;'"
            sSQL += vbCr & "where rtrim([F" & AcctRow("colAcctNo") & "])<>''"
            sSQL += vbCr & "and [F" & AcctRow("colAcctName") & "]<>''"
            sSQL += vbCr & "and [F" & AcctRow("colAcctNo") & "]<>[F" & AcctRow("colAcctName") & "]"
            sSQL += vbCr & "and rtrim([F" & AcctRow("colAcctNo") & "])<>'科目编号'"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, 0, iMaxProjectCount, "") = False Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
        End If
        TranPgr.AddStep()
        '
        Return True

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        '
        sSQL = "SELECT null"
        ' Column order is fixed: a null, the date, its month, a blank, the voucher number, 0, the
        ' account, the summary, the debit and credit amounts, the debit and credit quantities, and
        ' a blank.
        sSQL += ",[F" & VchRow("colDate") & "]"
        sSQL += ",month([F" & VchRow("colDate") & "])"
        sSQL += ",''"
        sSQL += ",[F" & VchRow("colVchNum") & "]"
        sSQL += ",0"
        sSQL += ",[F" & VchRow("colAcctNo") & "]"
        sSQL += ",[F" & VchRow("colZY") & "]"
        ' Without a single amount column, separate debit and credit columns are used; otherwise
        ' the single amount is split by direction 借 or 贷.
        If VchRow("colAmt") Is Nothing Then
            sSQL += ",[F" & VchRow("colAmtDebt") & "]"
            sSQL += ",[F" & VchRow("colAmtCredit") & "]"
        Else
            sSQL += ",iif([F" & VchRow("colDC") & "]='借',[F" & VchRow("colAmt") & "],0)"
            sSQL += ",iif([F" & VchRow("colDC") & "]='贷',[F" & VchRow("colAmt") & "],0)"
        End If

        If VchRow("colQuantity") Is Nothing Then
            sSQL += ",0"
            sSQL += ",0"
        Else
            sSQL += ",iif([F" & VchRow("colDC") & "]='借',[F" & VchRow("colQuantity") & "],0)"
            sSQL += ",iif([F" & VchRow("colDC") & "]='贷',[F" & VchRow("colQuantity") & "],0)"
        End If
        sSQL += ",''"
        ' Starts at iReadHeadRow + 2 (row 4) instead of + 1, which skips the second journal header
        ' row. Columns A to Q are read, as in the other journal queries.
        sSQL += vbCr & "from [" & vAcct(5) & "A" & iReadHeadRow + 2 & ":Q" & lVchCount & "]"
        sSQL += vbCr & " in '" & vAcct(3) & "' 'Excel " & dictSet("xlsVersion") & ";HDR=NO;'"
        ' Keeps entries dated in CurYear with months in BegPeriod to EndPeriod; e.g. 3 to 5 keeps
        ' March to May.
        sSQL += " Where year([F" & VchRow("colDate") & "]) = " & CurYear & ""
        sSQL += " And month([F" & VchRow("colDate") & "]) between " & BegPeriod & " and " & EndPeriod & " "
        sSQL += vbCr & " and rtrim([F" & VchRow("colAcctNo") & "])<>''"
        sSQL += vbCr & " and rtrim([F" & VchRow("colAcctName") & "])<>''"
        sSQL += vbCr & " and rtrim([F" & VchRow("colAcctNo") & "])<>rtrim([F" & VchRow("colAcctName") & "])"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, 0, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        '
        Return True

    End Function
    ''' <summary>
    ''' Returns the names joined with "|", or "" when the path is empty or nothing is found.
    ''' </summary>
    Private Function xGetFolderName(sPath As String) As String
        Dim sValue As String = ""
        Dim sName As String
        Dim sTmp As String
        If sPath = "" Then Return sValue
        sTmp = ""
        If Not sPath.Substring(sPath.Length - 1, 1) = "\" Then sPath = sPath & "\"
        ' Dir with the Directory attribute also returns plain files, so workbooks in the folder
        ' are listed as well as subfolders; "." and ".." are skipped.
        sName = Dir(sPath, FileAttribute.Directory)
        Do While sName <> ""
            If sName <> "." And sName <> ".." Then
                If sTmp = "" Then
                    sTmp = sName
                Else
                    sTmp = sTmp & "|" & sName
                End If

            End If
            sName = Dir()
        Loop
        If sTmp <> "" Then sValue = sTmp

        Return sValue
    End Function
    Private Function xGetDataInfo(sFile As String, ByRef dt As DataTable) As Boolean

    End Function
    ''' <summary>
    ''' Requires at least two workbook files next to the chosen file; each .xlsx must also open with
    ''' the 12.0 engine.
    ''' </summary>
    Private Function onExcelNumCheck(strFile As String, ByRef sMsg As String) As Boolean
        On Error GoTo EndProc
        Dim strPath As String = Mid(strFile, 1, InStrRev(strFile, "\"))

        ' The pattern also returns .xlsx names, which is why the loop tests for ".xlsx"
        ' explicitly.
        Dim f As String = Dir(strPath & "*.xls", FileAttribute.Normal)
        Dim n As Long = 0
        While f <> ""
            If InStr(1, LCase(f), ".xlsx") > 0 Then
                If xlsxEngineCheck(strPath & f, sMsg) Then
                Else
                    ' The first .xlsx that cannot be opened stops the check, with sMsg set by
                    ' xlsxEngineCheck.
                    Return False
                End If
            End If
            f = Dir()
            n = n + 1
        End While
        If n >= 2 Then
            Return True
        Else
            onExcelNumCheck = False
            ' sMsg is only filled when no earlier message exists, so an engine error is not
            ' overwritten.
            If sMsg = "" Then sMsg = "金蝶EAS导出的Excel文件，应为2个以上"

        End If
        Exit Function
EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Probes the 12.0 engine by opening and closing a connection; the result sets the shared
    ''' xlsVersion used by all later connection strings.
    ''' </summary>
    Private Function xlsxEngineCheck(strFileName As String, ByRef sMsg As String) As Boolean
        On Error GoTo EndInstance
        Dim i_cnn As Object

        i_cnn = CreateObject("ADODB.Connection")
        i_cnn.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, strFileName, "", "", "", "", "", "", "", "Extended Properties='Excel " & "12.0" & ";HDR=NO;IMEX=1'")
        ' 3 is the ADO client-side cursor location.
        i_cnn.CursorLocation = 3
        i_cnn.Open()
        i_cnn.Close()
        xlsxEngineCheck = True
        dictSet("xlsVersion") = "12.0"
        Exit Function
EndInstance:
        xlsxEngineCheck = False
        dictSet("xlsVersion") = "8.0"
        If sMsg = "" Then sMsg = "本机无法打开文件：" & strFileName & ""
        ' Failure is swallowed: the version falls back to 8.0 and the caller receives False.
        Err.Clear()

    End Function
    ''' <summary>
    ''' Maps header captions to 1-based column numbers by scanning the first table of the workbook;
    ''' iCount receives its row count.
    ''' </summary>
    Private Function xGetRowInfo(sFile As String, ByRef iCount As Long) As Hashtable
        Dim sSQL As String
        Dim sTable As String
        Dim sVal As String
        Dim col As Long
        Dim row As Long
        Dim vValue
        Dim iRowMax As Long
        Dim iRow As Long
        Dim sValue As String
        Dim sValue2 As String
        Dim iColMax As Long
        Dim iCol As Long
        '======================================================================================================

        sSQL = ""
        xGetRowInfo = New Hashtable
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim vTable As Object = CommLib.DBExpand.xSQL_GetTables(mFormInfo.MyP8Client, "")
        sTable = vTable.Rows(0)("TABLE_NAME").ToString.Replace("'", "")
        '
        If sTable Like "*余额*" Or clsComm.xGetFileNameWOExt(sFile) Like "*余额*" Then
            sSQL = "select * from [" & sTable & "] "
            mFormInfo.MyP8Client.CommandText = sSQL
            ' The array is indexed (column, row), so the second dimension gives the row count.
            vValue = xSQL_GetRows(mFormInfo.MyP8Client, "")
            iCount = UBound(vValue, 2) + 1
            ' The last iReadHeadRow rows are not scanned, which leaves room for the iRow + 1
            ' sub-header reads.
            For iRow = 0 To UBound(vValue, 2) - iReadHeadRow
                For iCol = 0 To UBound(vValue, 1)
                    sValue = Trim(vValue(iCol, iRow) & "")
                    If sValue = "科目编号" Then
                        ' Column numbers are iCol + 1 to match the provider's F1-based names;
                        ' rowStart is the 1-based row just below the header.
                        xGetRowInfo.Add("colAcctNo", iCol + 1)
                        xGetRowInfo.Add("rowStart", iRow + 2)
                    ElseIf sValue = "科目名称" Then
                        xGetRowInfo.Add("colAcctName", iCol + 1)
                    ElseIf sValue = "期初余额" Then
                        ' The opening-balance caption spans sub-headers in the next row; e.g. a
                        ' caption at index 4 gives colDC 5, colAmount 6, or 7 when a 本位币 column
                        ' follows, and colQuantity 8.
                        If Trim(vValue(iCol, iRow + 1)) = "方向" Then xGetRowInfo.Add("colDC", iCol + 1)
                        If Trim(vValue(iCol + 1, iRow + 1)) = "金额" Then xGetRowInfo.Add("colAmount", iCol + 2)
                        If Trim(vValue(iCol + 2, iRow + 1)) = "本位币" Then xGetRowInfo.Item("colAmount") = iCol + 3
                        If Trim(vValue(iCol + 3, iRow + 1)) = "数量" Then xGetRowInfo.Add("colQuantity", iCol + 4)
                    End If
                Next
            Next
        ElseIf sTable Like "*序时账*" Or clsComm.xGetFileNameWOExt(sFile) Like "*序时账*" Then
            sSQL = "select * from [" & sTable & "] "
            mFormInfo.MyP8Client.CommandText = sSQL
            vValue = xSQL_GetRows(mFormInfo.MyP8Client, "")
            iCount = UBound(vValue, 2) + 1

            For iRow = 0 To UBound(vValue, 2) - iReadHeadRow
                For iCol = 0 To UBound(vValue, 1)
                    sValue = Trim(vValue(iCol, iRow) & "")
                    If sValue = "科目编号" Then
                        ' Hashtable.Add throws on a duplicate key, so a caption repeated in the
                        ' scanned rows raises an error in the caller.
                        xGetRowInfo.Add("colAcctNo", iCol + 1)
                        xGetRowInfo.Add("rowStart", iRow + 2)
                    ElseIf sValue = "科目名称" Then
                        xGetRowInfo.Add("colAcctName", iCol + 1)
                    ElseIf sValue = "日期" Then
                        xGetRowInfo.Add("colDate", iCol + 1)
                    ElseIf sValue = "凭证字号" OrElse sValue = "凭证号" Then
                        xGetRowInfo.Add("colVchNum", iCol + 1)
                    ElseIf sValue = "摘要" Then
                        xGetRowInfo.Add("colZY", iCol + 1)
                    ElseIf sValue = "借方" Then
                        ' The debit and credit captions take the column after them when the
                        ' sub-header below is 本位币.
                        If Trim(vValue(iCol + 1, iRow + 1)) = "本位币" Then xGetRowInfo.Add("colAmtDebt", iCol + 2)
                    ElseIf sValue = "贷方" Then
                        If Trim(vValue(iCol + 1, iRow + 1)) = "本位币" Then xGetRowInfo.Add("colAmtCredit", iCol + 2)
                    ElseIf sValue = "方向" Then
                        xGetRowInfo.Add("colDC", iCol + 1)
                    ElseIf sValue = "金额" Then
                        xGetRowInfo.Add("colAmt", iCol + 1)
                    ElseIf sValue = "数量" Then
                        xGetRowInfo.Add("colQuantity", iCol + 1)
                    End If
                Next
            Next
        End If


    End Function
End Class
