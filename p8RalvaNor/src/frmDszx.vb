' Lets the user pick a folder of FoxPro .dbf ledger tables, shows it as one account set in a tree,
' and exports its periods, projects, accounts, balances and vouchers through the shared export
' class. OnP8Start sets the form up for a local folder, and OnLoadTree turns the chosen folder
' into a single tree node; selecting that node builds the connection string and fills the year and
' period lists. OnTranProc creates the progress bar, then GetNode walks the tree and, for each
' checked leaf account node, iniTranPar points the client at that folder and starts the batch.
' OnMyTranProc writes the define file and then each selected export type in a fixed order. Tables
' are found by two-digit year names: kmdmYY and KMDMYY for accounts, tjkYY for balances, and
' cpYYMM for each month's vouchers.
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports SysProg

Public Class frmDszx

    ' 界面说明：
    ' 1、数据文件：（双击选择需要抽取的帐套文件）

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Shared form settings: its eDataBaseType, year range, credentials and MyP8Client are read by
    ''' the loading and export methods below.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = "" '源文件路径
    ''' <summary>
    ''' Row of the account set last selected or being exported; column 2 holds the folder path that
    ''' becomes mDBName.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress bar created in OnTranProc; every OnTran* method reads it for step counting and the
    ''' stop flag, so OnTranProc must run before any export.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Seeded from the globals when the form is built and refreshed from them again at the start of
    ''' OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As eDataBaseType = 0
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the seventh argument of the account, balance
    ''' and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Folder holding the .dbf tables; OnLoadYear, OnTranGLBal and OnTranGLVoucher look for files
    ''' inside it.
    ''' </summary>
    Dim mDBName As String = ""
    Dim m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        ' Configures a local-file source of FoxPro tables picked by folder path, limited to the
        ' financial export.
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_FoxProv}
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "数据文件"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' No search is offered; the list is always empty.
        OnP8Search = New ArrayList
    End Function


    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        ' Any error is ignored and the default False is returned.
        On Error GoTo L0

L0:
    End Function


    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim dt As DataTable
        Dim vDt As DataTable = Nothing
        Dim vRow As DataRow
        ' A path that is not an existing folder returns Nothing, which OnLoadTree treats as no
        ' data.
        If Not IO.Directory.Exists(sFile) Then Exit Function

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")      '编号
        dt.Columns.Add("ZtName")    '帐套名称
        dt.Columns.Add("Database")  '数据库
        dt.Columns.Add("ServerName") '服务器
        dt.Columns.Add("DBType")    '数据库类型
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")  '显示名称

        If IO.Directory.Exists(sFile) Then
            ' The folder becomes exactly one account-set row, with the fixed number "001" and the
            ' folder's name as both name and display text.
            vRow = dt.NewRow()
            '具体判断是什么数据
            vRow("ZtBh") = "001" '编号
            vRow("ZtName") = xGetFileNameWOExt(sFile)
            vRow("Database") = sFile
            vRow("ServerName") = cobServer.Text
            vRow("DBType") = m_DataBaseType
            vRow("DispName") = xGetFileNameWOExt(sFile)
            dt.Rows.Add(vRow)
        End If

        Return dt

    End Function


    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0

        Dim j As Integer, k As Integer, minYear As Integer, maxYear As Integer
        Dim tmpName As String, YearList As New ArrayList
        tmpName = mDBName
        Dim sString As String
        ' Dir with "??" matches the yearly account tables, e.g. kmdm23.dbf.
        sString = Dir(tmpName & "\kmdm??.dbf", vbNormal)

        j = 0
        Do While sString <> ""
            ' Names of 9 characters or fewer are skipped, so the two characters after "kmdm" are
            ' always present.
            If Not (IO.File.Exists(tmpName & "\" & sString) And Len(sString) > 9) Then
                sString = Dir()
                Continue Do
            End If
            ' Characters 5 and 6 of the name (e.g. "23" from kmdm23.dbf) are turned into a year
            ' through CDate on a "YY-01-01" string.
            YearList.Add(Year(CDate(Mid$(sString, 5, 2) & "-01-01")))
            j = j + 1
            sString = Dir()
        Loop

        ' Without any yearly table the base keeps the 0, 0 range set at the top.
        If j = 0 Then
            MsgBox("帐套信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        Else
            minYear = YearList(0)
            maxYear = YearList(j - 1)
            ' Scans every collected year, so the range does not depend on the order Dir returns
            ' files in.
            For k = 0 To j - 1
                If minYear > YearList.Item(k) Then minYear = YearList.Item(k)
                If maxYear < YearList.Item(k) Then maxYear = YearList.Item(k)
            Next
        End If

        MyBase.OnLoadYear(minYear, maxYear)

        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Long, j As Long
        Dim vPeriod As New ArrayList
        ' The year shown for periods comes from the form's begin year, and the list is always the
        ' twelve months 1 to 12.
        CurYear = mFormInfo.iBegYear
        i = 1
        j = 12
        For k As Integer = i To j
            vPeriod.Add(k)
        Next

        MyBase.OnLoadPeriod(vPeriod)
    End Function


    Public Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo L0

        ' Captured before loading so that OnLoadDataFile stamps each row with the current database
        ' type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        Dim vNode As TreeNode
        Dim i As Integer
        '当前数据库名称
        m_sFile = sFile

        dt = OnLoadDataFile(sFile)

        If dt Is Nothing Then
            '没有数据
            Exit Sub
        End If

        For i = 0 To dt.Rows.Count - 1
            ' Column 5 is DispName, so the node shows the folder name; the whole DataRow is kept
            ' in Tag for later selection and export.
            vNode = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            vNode.Tag = dt.Rows(i)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim vRow As DataRow
        ' Nodes without a DataRow tag carry no account set and are ignored.
        If Not (e.Tag.GetType Is GetType(DataRow)) Then Exit Sub
        vRow = e.Tag
        vAcct = vRow
        ' mDBName must be set before OnLoadYear below, since that method scans this folder for the
        ' yearly tables.
        mDBName = vAcct(2)

        ' With a server connection the form's server field is used; otherwise the IP, instance and
        ' port text boxes feed the connection string.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        txtCustName.Text = e.Text

    End Sub

    ''' <summary>
    ''' e is late-bound so both the TreeView and a TreeNode can be passed, since each has Nodes.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNode As TreeNode
        Dim vBool As Boolean
        For Each vNode In e.Nodes
            ' Only checked leaves carrying a DataRow are exported; every other node is searched
            ' recursively for such leaves.
            vBool = vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso _
                vNode.Tag.GetType Is GetType(DataRow)
            If vBool Then
                ' True only when a direct child matched; results of the recursive calls are not
                ' combined into it.
                GetNode = True
                iniTranPar(vNode)
            Else
                GetNode(vNode)

            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Text after the first "|" is used as the company name, e.g. "001 | Plant A" gives "Plant
        ' A"; text without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim$(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim$(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        ' The client is switched to this account set's folder before the batch runs, so each
        ' checked node exports its own data.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()

    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim ProStep As p8Form.clsProStep

        ' Nothing is created or exported when the input check fails.
        If Not OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        ProStep = New p8Form.clsProStep(Me)
        ' Total step count comes from the step helper; each export below adds one step when it
        ' finishes.
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)

        ' Passes the TreeView itself so the walk starts at the root nodes.
        GetNode(TVItems)

        OnTranBatchOK()

    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        Dim bol As Boolean = False

        ' Year, period range and export list are re-read from the globals here, so changes made
        ' after the form opened are used.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bol = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is inclusive, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
                                 iExportInfo, EndPeriod - BegPeriod + 1, _
                                 CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '数据
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' The project-type step runs before accounts and balances because it resets
            ' iMaxProjectCount, which they pass on.
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            ' GLBal and GLVoucher do not stop the export.
            If CheckExportFile(eExportFileType.iExportGLBal) Then OnTranGLBal()
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then OnTranGLVoucher()

        End If

        ' Reached even when the balance or voucher export failed, since their results are not
        ' checked.
        mExportClass.OnExportOK()

        OnMyTranProc = True

    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False
        ' Always writes twelve monthly periods for CurYear, whatever range was selected.
        If Not mExportClass.xExportPeriod(sExportPath, _
                     ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        ' A stop requested by the user counts as failure even after a successful write, which ends
        ' OnMyTranProc.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean

        Dim sSql As String
        sSql = ""
        iMaxProjectCount = 0

        OnTranProjectType = False
        ' Sent with an empty query string; the export class decides what is written for it.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, _
                   sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String
        sSql = ""

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, _
                      sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function


    Private Function OnTranAccount() As Boolean

        Dim sSql As String

        OnTranAccount = False

        ' The full account code joins 代码1 to 代码5, with null parts treated as empty, e.g. "1001" +
        ' "01" + null gives "100101".
        sSql = "SELECT 代码1+iif(isnull(代码2),'',代码2)+iif(isnull(代码3),'',代码3)+iif(isnull(代码4),'',代码4)+iif(isnull(代码5),'',代码5)"
        sSql &= ",名称"
        ' The fourth column is the first character of 代码1; the fifth is 1 for codes starting with
        ' 1 or 4 and -1 for all others.
        sSql &= ",left(代码1,1) "
        sSql &= ",iif(left(代码1,1)='1' or left(代码1,1)='4',' 1','-1')"
        sSql &= ",0"

        ' The table is named by the last two digits of the year, e.g. 2023 reads KMDM23.
        sSql += " FROM KMDM" & Strings.Right(CurYear, 2)
        ' In this SQL isnull returns 0 for false, so only rows with a non-null 代码1 are kept.
        sSql &= " where isnull(代码1)=0"
        sSql &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
                                   sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function


    Private Function OnTranGLBal() As Boolean

        Dim i As Integer
        Dim sSql As String = ""
        Dim tmpStr As String
        OnTranGLBal = False

        Dim vperiod As Integer

        ' One branch writes a row set per period with period, debit, credit and quantity columns;
        ' the other writes a single balance set without them.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = "SELECT 代码1+iif(isnull(代码2),'',代码2)+iif(isnull(代码3),'',代码3)+iif(isnull(代码4),'',代码4)+iif(isnull(代码5),'',代码5), "
                sSql &= CStr(i)
                ' Balance is 结余 plus credit minus debit, signed by the code's first digit: with 结余
                ' 100, 贷额 30 and 借额 50, code 1001 gives 80 and code 2001 gives -80.
                sSql &= " ,iif(left(代码1,1)='1' or left(代码1,1)='4',1,-1) * (结余+贷额-借额) "
                sSql &= " ,0 "
                sSql &= " ,借额 "
                sSql &= " ,贷额 "
                sSql &= " ,数借 "
                sSql &= " ,数贷 "
                sSql &= " FROM tjk" & Strings.Right(CurYear, 2)
                ' Uses the first period from i onward that has a cp file, while the second column
                ' still reports i. For example, with periods 3..5 where cp2303 is missing and
                ' cp2304 exists, period 3 is exported with the balances of month 4. With no cp file
                ' from i on, period i reads its own month.
                For vperiod = i To EndPeriod
                    ' Voucher files are named cp plus two-digit year and month, e.g. 2023 period 4
                    ' is cp2304.dbf in the account folder.
                    tmpStr = "cp" & Strings.Right(CurYear, 2) & Format(vperiod, "00")
                    If Dir(mDBName & "\" & tmpStr & ".dbf", vbNormal) <> "" Then
                        sSql &= " where 月份=" & vperiod
                        Exit For
                    End If
                Next
                ' The For counter ends past EndPeriod only when no Exit For happened, i.e. when no
                ' cp file was found.
                If vperiod > EndPeriod Then sSql &= " where 月份=" & i

                sSql &= " and isnull(代码1)=0"
                sSql &= " ORDER BY 1"
                ' The sixth argument is False for the first period and True for every later one in
                ' the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                     sSql, pAvi, (i > BegPeriod), 1, "") Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
            ' The whole per-period loop counts as one progress step.
            pAvi.xAddStep()

        Else
            sSql = "SELECT 代码1+iif(isnull(代码2),'',代码2)+iif(isnull(代码3),'',代码3)+iif(isnull(代码4),'',代码4)+iif(isnull(代码5),'',代码5)"
            sSql &= ",iif(left(代码1,1)='1' or left(代码1,1)='4',1,-1) * (结余+贷额-借额) "
            sSql &= ",0"
            sSql &= " FROM tjk" & Strings.Right(CurYear, 2)

            ' The single balance query reads the month of the first period in the range that has a
            ' voucher file, or the begin period's month when none has.
            For i = BegPeriod To EndPeriod
                tmpStr = "cp" & Strings.Right(CurYear, 2) & Format(i, "00")
                If Dir(mDBName & "\" & tmpStr & ".dbf", vbNormal) <> "" Then
                    sSql &= " where 月份=" & i
                    Exit For
                End If
            Next
            ' As above, i ends past EndPeriod only when the loop found no cp file.
            If i > EndPeriod Then sSql &= " where 月份=" & BegPeriod

            sSql &= " and isnull(代码1)=0"
            sSql &= " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                  sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer
        Dim sSql As String = ""

        Dim tmpStr As String = ""
        OnTranGLVoucher = False

        sSql = ""
        For i = BegPeriod To EndPeriod
            tmpStr = "cp" & Strings.Right(CurYear, 2) & Format(i, "00")
            If Dir(mDBName & "\" & tmpStr & ".dbf", vbNormal) <> "" Then
                ' The sSql check keeps a UNION ALL from being placed before the first SELECT when
                ' earlier periods had no file.
                If i > BegPeriod And sSql <> "" Then sSql &= vbCrLf & " UNION ALL " & vbCrLf
                sSql &= " SELECT NULL"
                ' Characters 3-4 and the last two of 日期 become month and day, e.g. 日期 "230415"
                ' with CurYear 2023 gives "2023-04-15".
                sSql &= ",'" & CurYear & "-' +mid(日期,3,2)+'-'+ right(日期,2)"
                ' The period column is the loop's period number, not the month read from 日期.
                sSql &= "," & i
                sSql &= ",种类"
                sSql &= ",号数"
                sSql &= ",0"
                sSql &= ",代码1+iif(isnull(代码2),'',代码2)+iif(isnull(代码3),'',代码3)+iif(isnull(代码4),'',代码4)+iif(isnull(代码5),'',代码5)"
                sSql &= ",摘要"
                sSql &= ",借额"
                sSql &= ",贷额"
                sSql &= ",0"
                sSql &= ",0"
                sSql &= ",制证"
                sSql &= " FROM " & tmpStr
            End If
        Next
        ' Vouchers come out ordered by period, then 种类, then 号数. With no cp file in the range
        ' the query stays empty, which writes an empty voucher file.
        If sSql <> "" Then sSql &= " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
              sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Every export step in OnMyTranProc is gated by this, so a type missing from the list is
    ''' skipped without failing the export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))    '在用户敲到的文件范围中
    End Function

    Private Function OnGet_DWMC() As String
        Dim tmpName As String = ""
        Dim tmpDWMC As String = ""
        Dim tmpSql As String

        Dim bol As Boolean

        On Error GoTo L0


        '先获取单位名称
        tmpSql = "select Unit from ztb"

        ' Forces the client back to the current account set's connection before reading the unit
        ' name from ztb.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpSql
        tmpName = mFormInfo.MyP8Client.GetValue()
        ' An empty value, or any error through L0, returns the empty string instead.
        If tmpName <> "" Then
            OnGet_DWMC = tmpName
            Exit Function
        End If
L0:
        OnGet_DWMC = tmpDWMC
    End Function

End Class
