' Lets the user pick an Access data file and shows it as one account in a tree. It then reads the
' file's available years and periods and exports the account through the inherited export
' machinery. Selecting a tree item builds the connection string in m_sConn, loads years and
' periods and fills the customer name. OnTranProc visits each checked top-level node and calls
' OnTranBatch for it. OnMyTranProc writes the definition file, then runs the selected per-type
' exports in a fixed order and stops at the first failure. The fields vAcct, m_sConn, CurYear,
' BegPeriod, EndPeriod and iMaxProjectCount carry state between these steps.
Imports p8Form
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsExportTran
Imports CommLib.clsComm
Imports CommLib.clsFormExpand
Imports System.IO

Public Class HxAccountForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base form in OnP8Start. Its MyP8Client runs every query here,
    ''' and its year and database-type values are read back after the user chooses.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the data file last loaded into the tree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account being worked on. Column 2 holds the data file path, which is used as the
    ''' database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Set to Access in OnP8Start, then replaced by mFormInfo.eDataBaseType when the tree loads.
    ''' OnTranProc uses it to build each node's connection.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to zero by OnTranProjectType and passed to the project, account, voucher and
    ''' opening-balance exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Connection string of the account most recently selected or prepared. OnLoadYear,
    ''' OnLoadPeriod and OnGetOption each point the client at it before querying.
    ''' </summary>
    Private m_sConn As String
    Dim SvAcct As New ArrayList
    Private mServer As String
    Private mUID As String
    Private mPWD As String

    ''' <summary>
    ''' Copies the shared year, period range and export choices before the designer builds the
    ''' controls, so these fields hold values before OnMyTranProc refreshes them.
    ''' </summary>
    Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Clears the base settings by passing Nothing first. It then configures a local-file,
    ''' financial-only, Access-only source, chosen by file name pattern without a path, and passes
    ''' the filled settings to the base.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        '界面初始化数据
        MyBase.OnP8Start(Nothing) '清空数组设置
        '客户端设置

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        '导出信息设置
        mFormInfo.IntArrExportInfo = New Integer(0) {clsComm.eExportInfo.iExportInfo_Fin}

        '单位选择设置
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_Access
        mFormInfo.DataUsePath = False '选择数据时,是否选择路径
        mFormInfo.DataFile = "CCERP*"
        mFormInfo.DataFileCaption = "数据文件 (CCERP*)"
        '期间选择设置
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search results are supplied; the returned list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim arr As New ArrayList

        Return arr


    End Function

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err
        Return False
        Exit Function
err:
    End Function

    ''' <summary>
    ''' Builds a one-row account table describing the data file, or returns Nothing when the file is
    ''' absent. Callers read column 2 (Database, the full path) and column 5 (DispName), so the
    ''' column order matters. For example, D:\x\Books.mdb gives ZtName and DispName "Books", and
    ''' ZtBh is always "001".
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        If Not IO.File.Exists(sFile) Then
            Return Nothing
        End If
        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        If IO.File.Exists(sFile) Then
            Dim drNew As DataRow
            drNew = dt.NewRow()
            drNew("ZtBh") = "001"
            drNew("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            drNew("Database") = sFile
            drNew("ServerName") = cobServer.Text
            drNew("DBType") = m_DataBaseType
            drNew("DispName") = clsComm.xGetFileNameWOExt(sFile)
            dt.Rows.Add(drNew)
        End If


        Return dt
    End Function

    ''' <summary>
    ''' Reads the earliest and latest voucher years, ignoring empty dates and period '00'. The first
    ''' column (earliest) goes into iEndYear and the second (latest) into iStartYear. The base
    ''' therefore receives (earliest, latest): vouchers spanning years Y1 to Y2 give OnLoadYear(Y1,
    ''' Y2).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the year list first, so a failed query leaves it empty.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo err
        Dim sSql As String = ""
        sSql = "Select year(min(F_Date)),year(max(F_Date)) "
        sSql += " from T_ZW_Pz where F_Date<>'' and F_Date is not null"
        sSql += " and F_qj<>'00'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = sSql



        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无华兴财务软件可用年度信息!", MsgBoxStyle.Critical, "")
        Else
            iEndYear = dt.Rows(0)(0)
            iStartYear = dt.Rows(0)(1)
        End If

        ' Callers pass 0, so when no row comes back iEndYear stays 0 and this message is shown
        ' instead of loading years.
        If iEndYear <= 0 Then
            ModPub.MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            MyBase.OnLoadYear(iEndYear, iStartYear)
        End If

        Exit Function
err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Lists every period number from the smallest to the largest non-'00' period among vouchers
    ''' whose date text starts with the selected year. For example, periods '03' and '07' give 3, 4,
    ''' 5, 6, 7, even if period 5 has no vouchers. On an error the base keeps the empty list it was
    ''' given first.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo err

        MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim arrPeri As New ArrayList
        ' Uses the beginning year chosen on the form, which also becomes the year used by the
        ' period export.
        CurYear = mFormInfo.iBegYear
        sSql = "Select min(F_qj),max(F_qj) "
        sSql += " from T_ZW_Pz where left(F_Date,4) = '" & CurYear & "'"
        sSql += " and F_qj<>'00'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim iMiPer As Integer = dt.Rows(0)(0)
            Dim iMaxPer As Integer = dt.Rows(0)(1)

            For i As Integer = iMiPer To iMaxPer
                arrPeri.Add(i)
            Next
        End If

        MyBase.OnLoadPeriod(arrPeri)


        Exit Function


err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the chosen file: one node per row, with text from DispName. Each
    ''' node's Tag holds its DataRow, which OnLoadTreeItem and OnTranProc read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)

        On Error GoTo err

        ' Taken from the form settings here, after the user has picked the source.
        Me.m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing

        m_sFile = sFile
        dt = OnLoadDataFile(sFile)

        Dim i As Integer

        For i = 0 To dt.Rows.Count - 1
            Dim nodex As TreeNode
            nodex = TVItems.Nodes.Add(dt.Rows(i)(5))
            nodex.Tag = dt.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)

        Exit Sub
err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. When bolConWithServer is set, the connection uses
    ''' the configured account server; otherwise it uses the IP, instance and port text boxes.
    ''' Credentials come from the form settings either way. Years must load before periods because
    ''' OnLoadPeriod reads mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            If bolConWithServer Then m_sConn = DBExpand.xGetConntionString( _
                  ModPub.ConfigData, _
                    mFormInfo.eDataBaseType, _
                    mDBName, _
                    mFormInfo.AcctServer, _
                    "", _
                    "", _
                    mFormInfo.AcctUid, _
                    mFormInfo.AcctPwd, _
                    "", _
                    "", _
                    "")
            If Not bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString( _
                   ModPub.ConfigData, _
                     mFormInfo.eDataBaseType, _
                     mDBName, _
                      Me.txtIP.Text, _
                      Me.txtInstance.Text, _
                      Me.txtPort.Text, _
                      mFormInfo.AcctUid, _
                      mFormInfo.AcctPwd, _
                      "", _
                      "", _
                      "")

            End If


            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

            ' Uses the unit name stored in the database when one exists, otherwise the node text.
            ' OnGetOption runs a query on each call, so this branch queries twice.
            If OnGetOption() = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGetOption()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively and sends each checked leaf whose Tag is a DataRow to iniTranPar.
    ''' Only a match at this level sets the result; the results of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nd As TreeNode

        For Each nd In e.Nodes
            If nd.Checked AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If

        Next

    End Function

    ''' <summary>
    ''' Prepares one account for transfer. It stores the account's row, takes the company name from
    ''' the node text, builds the connection the same way as OnLoadTreeItem and runs OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Text such as "001 | Main Books" yields "Main Books"; text without "|" is used whole
        ' after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then m_sConn = DBExpand.xGetConntionString( _
              ModPub.ConfigData, _
                mFormInfo.eDataBaseType, _
                mDBName, _
                mFormInfo.AcctServer, _
                "", _
                "", _
                mFormInfo.AcctUid, _
                mFormInfo.AcctPwd, _
                "", _
                "", _
                "")
        If Not bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString( _
               ModPub.ConfigData, _
                 mFormInfo.eDataBaseType, _
                 mDBName, _
                  Me.txtIP.Text, _
                  Me.txtInstance.Text, _
                  Me.txtPort.Text, _
                  mFormInfo.AcctUid, _
                  mFormInfo.AcctPwd, _
                  "", _
                  "", _
                  "")

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Exits without a result when OnCheckInput fails. It sets up one progress bar sized by
    ''' clsProStep and handles only checked top-level nodes, so checked child nodes are not visited.
    ''' OnTranBatchOK runs once, after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim oProStep As p8Form.clsProStep

        If Not Me.OnCheckInput Then Exit Function
        '设置进度条
        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        Dim i As Integer

        oProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(oProStep.OnGetSetp, 0)

        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked Then
                Me.vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' OnGetOption must run before the connection is assigned below, because it points
                ' the client back at m_sConn. The name therefore comes from the account last
                ' selected or prepared, which may not be this node.
                If OnGetOption() = "" Then
                    sCompanyName = TVItems.Nodes(i).Text
                    Me.txtCustName.Text = sCompanyName
                Else
                    sCompanyName = OnGetOption()
                    Me.txtCustName.Text = OnGetOption()
                End If
                ' The per-node connection carries only the database type and the file path from
                ' column 2, with no server or credentials.
                mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString( _
                  ModPub.ConfigData, m_DataBaseType, CStr(vAcct(2)), "", "", "", "", "", _
                                      "", "", "")
                Call OnTranBatch()
            End If
        Next
        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Reloads year, periods, export path and export choices from the shared values first. The
    ''' definition file gets the period count EndPeriod - BegPeriod + 1; for example, periods 4 to 6
    ''' give 3. Each selected type then runs in order: periods, project types, projects, accounts,
    ''' balances, vouchers. Any failure or stop returns False, and OnExportOK runs only when all
    ''' succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False '默认是不成功

        pAvi.xSetTipText("正在创建主文件...")
        '导出主表


        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                  mFormInfo.eDataBaseType, _
                   iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Every per-type export sits behind the financial export choice, the only one OnP8Start
        ' offers.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. A stop request on the progress bar returns False
    ''' without advancing the step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty query to the export class and resets iMaxProjectCount to 0 before the later
    ''' exports that are handed this field.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0

        sSql = ""
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, Me.pAvi, False) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Like OnTranProjectType, passes an empty query; it also hands over iMaxProjectCount.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""

        OnTranProject = False

        sSql = ""
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, Me.pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True
    End Function


    ''' <summary>
    ''' Selects each account's code, name and type, a direction of 1 when F_fx is 0 and -1
    ''' otherwise, and a constant 0, sorted by code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sSql As String = ""
        Dim s174 As String = ""
        OnTranAccount = False

        sSql = "Select F_bm,"
        sSql += " F_mc,"
        sSql += " F_Kmlx,"
        sSql += " iif(F_fx=0,1,-1),"
        sSql += " 0 "
        sSql += " from T_Pub_ZwKm "
        sSql += " order by 1"


        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, Me.pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' OnIsZZGLBal chooses between per-period balances and opening balances only. In either branch
    ''' a stop request returns False.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            ' Runs one query and one export call per period. The boolean i > BegPeriod is False
            ' only for the first period: with periods 3 to 5, the call for 3 passes False and
            ' those for 4 and 5 pass True.
            For i As Integer = BegPeriod To EndPeriod
                ' For each period the outer GROUP BY merges two inner parts into one row per
                ' account. The opening balance is debit minus credit of the undated, F_tyh = 0
                ' lines in '00' and of all lines in earlier periods. The period totals are debit
                ' and credit for this period alone.
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql += " FROM ("
                sSql += " select a.F_kmbm as KMDM,"
                ' The same period number goes into both branches, so MAX(V.QJ) is simply i.
                sSql += i & " AS QJ "
                ' Debit minus credit is flipped to negative for accounts whose F_fx is not 0,
                ' matching the direction used in the account export.
                sSql += ",sum(a.F_jfje-a.F_dfje)*(iif(b.F_fx=0,1,-1)) AS QCYE "
                sSql += ", 0 AS QCSL "
                sSql += ", 0 AS JFLJJE "
                sSql += ", 0 AS DFLJJE "
                sSql += ", 0 AS JFLJSL "
                sSql += ", 0 AS DFLJSL "
                sSql += " from T_ZW_Pz a "
                sSql += " left join T_Pub_ZwKm b on a.F_kmbm=b.F_bm "
                ' Periods compare as two-character text, so Format pads i: period 5 becomes '05',
                ' and '10' still sorts after '05'.
                sSql += " where a.F_qj < '" & Format(i, "00") & "'"
                sSql += " and ((a.F_tyh=0 "
                sSql += " and a.F_date='') or a.F_qj<>'00')"
                sSql += " group by a.F_kmbm,b.F_fx "
                sSql += " UNION ALL "
                sSql += " select a.F_kmbm as KMDM,"
                sSql += i & " AS QJ "
                sSql += ", 0 AS QCYE "
                sSql += ", 0 AS QCSL "
                ' Period debits and credits are summed unsigned; only the opening balance carries
                ' the direction sign.
                sSql += ", sum(a.F_jfje) AS JFLJJE "
                sSql += ", sum(a.F_dfje) AS DFLJJE "
                sSql += ", 0 AS JFLJSL "
                sSql += ", 0 AS DFLJSL "
                sSql += " from T_ZW_Pz a "
                sSql += " left join T_Pub_ZwKm b on a.F_kmbm=b.F_bm "
                sSql += " where a.F_qj = '" & Format(i, "00") & "'"
                sSql += " group by a.F_kmbm "
                sSql += " ) V"
                sSql += " GROUP BY V.KMDM"
                sSql += " order by 1,2"

                If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, Me.pAvi, i > BegPeriod, 1) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Without per-period balances, exports one signed row per opening line, unsummed and
            ' followed by a 0 column. Opening lines are those in period '00' with F_tyh = 0 and an
            ' empty date. The export file type is the same as in the per-period branch.
            sSql = "select a.F_kmbm,"
            sSql += "(a.F_jfje-a.F_dfje)"
            sSql += " *(iif(b.F_fx=0,1,-1)),"
            sSql += " 0 "
            sSql += " from T_ZW_Pz a "
            sSql += " left join T_Pub_ZwKm b on a.F_kmbm=b.F_bm "
            sSql += " where a.F_qj='00' "
            sSql += " and a.F_tyh=0 "
            sSql += " and a.F_date=''"
            sSql += " order by 1 "


            If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, Me.pAvi, False, iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports every voucher line whose period, converted by int(), lies between BegPeriod and
    ''' EndPeriod. With BegPeriod of 1 or more, the '00' lines (value 0) are left out. The first
    ''' column is NULL and two constant zeros precede F_jz. Rows are ordered by F_qj, then F_zimc,
    ''' then F_hao.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "Select NULL,"
        sSql += " F_Date,"
        sSql += " F_qj,"
        sSql += " F_zimc,"
        sSql += " F_hao,"
        sSql += " F_fjs,"
        sSql += " F_kmbm,"
        sSql += " F_Zy,"
        sSql += " F_jfje,"
        sSql += " F_dfje,"
        sSql += " 0,"
        sSql += " 0,"
        sSql += " F_jz "
        sSql += " from T_ZW_Pz "
        sSql += " where int(F_qj) between " & BegPeriod & " and " & EndPeriod
        sSql += " order by 3,4,5"

        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, Me.pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True

    End Function

    ''' <summary>
    ''' Tells whether the user picked the given export type by looking up its numeric value,
    ''' produced by Val, in the base form's chosen list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads F_Str1 from the system table row keyed by the unit-name F_obj value, or returns an
    ''' empty string when there is no row. It resets the client connection to m_sConn, so callers
    ''' that need a different connection must set it afterwards.
    ''' </summary>
    Private Function OnGetOption() As String
        Dim sSql As String
        OnGetOption = ""

        sSql = "Select F_Str1 from T_ZW_Sys where F_obj='使用单位名称'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            OnGetOption = ""
            Exit Function
        End If

        OnGetOption = clsComm.xFormat(dt.Rows(0)(0))

    End Function


End Class
