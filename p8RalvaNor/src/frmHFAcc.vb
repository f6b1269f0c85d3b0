''' <summary>
''' Converts accounting data held in Access .mdb files into the export files of the base p8 form.
''' OnP8Start sets the form up for local files and finance-only export. OnLoadTree builds one tree
''' node per file, with the file's DataRow as the node's Tag. Selecting a node makes OnLoadTreeItem
''' set vAcct and the connection, then load the year range from sys_setting and periods 1 to 12.
''' OnTranProc sets each checked node's connection and calls OnTranBatch, while OnMyTranProc runs
''' the export steps in fixed order. These steps share CurYear, BegPeriod, EndPeriod, pAvi,
''' m_DataBaseType and iMaxProjectCount.
''' </summary>
Public Class frmHFAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object handed to the base form; its MyP8Client carries the connection string and
    ''' command used by every query below.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

#Region "私有变量"
    Dim m_sFile As String
    ''' <summary>
    ''' Current account row with columns AcctNum, AcctName and DataBase; index 2, the .mdb path,
    ''' feeds every connection string.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Progress object created in OnTranProc; each export step advances it and stops early when
    ''' xStoped is set.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    ''' <summary>
    ''' Initial copies of the base form's year and period selection; OnMyTranProc refreshes them
    ''' before each export run.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Captured in OnLoadTree and passed to the connection builder and to every xSQL_Case call, so
    ''' SQL syntax follows the chosen database type.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = Nothing
    Dim iExportInfo As ArrayList = mArrExportInfo
    '===================================================
    '  临时使用
    '===================================================
    Dim m_sConn As String
    ''' <summary>
    ''' Set to 1 before the project-type export and passed as the last argument to the account,
    ''' balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level credentials used by OnLoadYear and OnLoadTreeItem when building the connection
    ''' string.
    ''' </summary>
    Dim sUID As String = Nothing
    Dim sPWD As String = Nothing
#End Region

    ''' <summary>
    ''' Base OnP8Start is called first with Nothing and then with the filled mFormInfo. The settings
    ''' limit collection to local files, export to finance data and the database to Access, with
    ''' config.ini as the account file and *.mdb as the data file, neither resolved through a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "config.ini"
        mFormInfo.AcctFileCaption = "四方帐套文件 (config.ini)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件(*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Searching is not offered: OnP8Search returns Nothing and OnAutoSearch returns False.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return Nothing
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Account mode and data mode build the same one-row table. On error a message box shows, and
    ''' the function returns its default value, Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Return OnLoadDataFile(sFile)
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Otherwise returns a one-row table in which
    ''' AcctNum and AcctName are both the file name without extension and DataBase is the full path,
    ''' e.g. "C:\data\ledger.mdb" gives "ledger".
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing

        If System.IO.File.Exists(sFile) <> True Then
            Return dt
        End If

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("AcctNum")
        dt.Columns.Add("AcctName")
        dt.Columns.Add("DataBase")

        If System.IO.File.Exists(sFile) = True Then
            Dim dr As DataRow
            dr = dt.NewRow
            dr("AcctNum") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            dr("AcctName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            dr("DataBase") = sFile

            Dim sUID As String = Nothing
            Dim sPWD As String = Nothing
            If Me.txtUID.Text <> "" Then
                sUID = Me.txtUID.Text
            End If
            If Me.txtPWD.Text <> "" Then
                sPWD = Me.txtPWD.Text
            End If
            dt.Rows.Add(dr)

        End If

        Return dt
    End Function

    '获得那些年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(Nothing, Nothing)

        Dim iMaxYear As Integer, iMinYear As Integer

        Dim sSql As String
        Dim dt As DataTable = Nothing

        If Me.txtUID.Text <> "" Then
            sUID = Me.txtUID.Text
        End If
        If Me.txtPWD.Text <> "" Then
            sPWD = Me.txtPWD.Text
        End If
        sUID = ""
        sPWD = "<database-password>"

        ' Matches setting names that start with AccType but are not exactly AccType, and takes
        ' their last four characters as a year. Order By 1 sorts ascending, so the first row is
        ' the minimum and the last row the maximum.
        sSql = "Select distinct right(var,4)"
        sSql += " from sys_setting"
        sSql += " where var like 'AccType%'"
        sSql += " and var <>'AccType'"
        sSql += " Order By 1"

        ' Needs vAcct already set from a tree node; OnLoadTreeItem sets it before calling this
        ' method.
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct(2), "", "", "", sUID, sPWD)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        ' With no rows the user is told the year information is missing, and the method exits
        ' returning False without giving the base form a range.
        If IsNothing(dt) <> True AndAlso dt.Rows.Count <> 0 Then
        Else
            CommLib.ModPub.MsgBox("该账套年度信息丢失!", MsgBoxStyle.Critical, Me.Text)
            Exit Function
        End If
        ' The text value converts implicitly to Integer; four-character year strings sort the same
        ' as text and as numbers.
        iMaxYear = dt.Rows(dt.Rows.Count - 1).Item(0)

        iMinYear = dt.Rows(0).Item(0)

        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
    End Function

    '获得那些期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim tmpAr As New ArrayList
        For i As Integer = 1 To 12
            tmpAr.Add(i)
        Next

        MyBase.OnLoadPeriod(tmpAr)

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
    End Function

    ''' <summary>
    ''' Picks the loader by collect style and adds one node per row. The caption is AcctName (column
    ''' 1), and the Tag is the DataRow that OnLoadTreeItem and OnTranProc read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        ' Captured here so later SQL generation uses the database type chosen when the tree was
        ' loaded.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(sFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If

        Dim TreeNode As TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            TreeNode = Me.TVItems.Nodes.Add(dt.Rows(i).Item(1))
            TreeNode.Tag = dt.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
    End Sub

    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. It sets vAcct and the connection, then loads
    ''' years before periods, and shows the account name (column 1) in txtCustName.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            sUID = ""
            sPWD = "<database-password>"
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, vAcct(2), "", "", "", sUID, sPWD)
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(Nothing, Nothing)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(1)
        End If
    End Sub

    ''' <summary>
    ''' Stops if OnCheckInput fails. It then creates a single-bar progress sized by clsProStep and,
    ''' for each checked node, runs OnTranBatch against that node's database, calling OnTranBatchOK
    ''' after the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput() <> True Then
            Exit Function
        End If
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New p8Form.clsProStep(Me)
        ' The step total must be set before any export step calls xAddStep.
        pAvi.xSetProgressStep(mStep.OnGetSetp)
        '===================================================
        '整批处理
        '===================================================
        Dim sUID As String = Nothing
        Dim sPWD As String = Nothing
        If Me.txtUID.Text <> "" Then
            sUID = Me.txtUID.Text
        End If
        If Me.txtPWD.Text <> "" Then
            sPWD = Me.txtPWD.Text
        End If
        sUID = ""
        sPWD = "<database-password>"
        For i As Integer = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes.Item(i).Checked = True Then
                ' Column 0 (AcctNum) serves as the company name here, while the tree caption uses
                ' column 1.
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(0)
                Me.txtCustName.Text = vAcct(0)
                ' Uses mFormInfo.eDataBaseType directly, not the m_DataBaseType captured in
                ' OnLoadTree.
                mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), "", "", "", sUID, sPWD)
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Reloads year, periods, export path and export selection from the base form so each run uses
    ''' the current choices. It writes the define file with a period count of EndPeriod - BegPeriod
    ''' + 1, e.g. periods 3 to 5 give 3.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()
        '=====================================================
        '  总账信息转储标志位
        '=====================================================
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            ' One project level only: the single 'W' type written by OnTranProjectType.
            iMaxProjectCount = 1
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' True when the file type's numeric value, converted with Val, is in the selected export file
    ''' type list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes the accounting-period file for CurYear with 12 periods through the current client
    ''' connection.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    'iMaxProjectCount 用于控制项目级次
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""

        OnTranProjectType = False
        sSql = "SELECT distinct 'W'"
        sSql += ",'往来核算' from sys_setting"
        sSql += " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi,, 1) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim sSql As String = ""

        ' Exports leaf rows of 企业公司 (IsFather = 0, NodeID not '0') as projects of type 'W', with
        ' code, name, an empty parent and the constants 1, 1.
        sSql = "select 'W',代码"
        sSql += ",名称,'',1,1"
        sSql += " from 企业公司"
        sSql += " where IsFather =0"
        sSql += " and NodeID <>'0'"
        sSql += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi,, 1) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Builds each account row from the year's subject table, e.g. D plus CurYear plus Subject. The
    ''' row holds code, name, first digit of the code, direction 1 when 余额方向 contains 借 and -1
    ''' otherwise, the 核算往来 flag, and 'W' when that flag is 1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        Dim sSql As String = Nothing
        sSql = "SELECT 科目代码"
        sSql += ",科目名称"
        sSql += ",left(科目代码,1)"
        sSql += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "余额方向 like '%借%'", "1", "-1")
        sSql += ",核算往来"
        sSql += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "核算往来=1", "'W'", "''")
        sSql += " FROM D" & CurYear & "Subject"
        sSql += " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi,, CLng(iMaxProjectCount)) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim sSql As String = Nothing
        ' In this mode one balance export is written per period from the Zzk year table; otherwise
        ' a single opening-balance export is built from the voucher tables.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For iPeriod As Integer = BegPeriod To EndPeriod
                sSql = "select w.科目代码," & iPeriod.ToString("00") & ",sum(w.期初金额),0,sum(w.借方金额),sum(w.贷方金额),0,0 from ("
                ' The account code joins km, zm and xm with dots, skipping empty parts, e.g. km
                ' 1002, zm 01, xm empty gives 1002.01. pzyd is compared with the two-digit period,
                ' e.g. 3 becomes 03.
                sSql += "SELECT km+" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "zm<>''", "'.'+zm", "''") & " + " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "xm<>''", "'.'+xm", "''") & " as 科目代码,pzyd as 期间,0 as 期初金额,SUM(jfje) as 借方金额,SUM(dfje) as 贷方金额 "
                sSql += "FROM Zzk" & CurYear & " "
                sSql += " where pznd = " & CurYear & " and pzyd=" & iPeriod.ToString("00") & " group by km,zm,xm,pzyd  "
                '============================================================
                ' 年初销户账户的余额加入期初余额
                '============================================================
                sSql += vbCrLf & " union all" & vbCrLf
                ' Rows from the prior year or from earlier months yield an opening amount of debit
                ' minus credit, five columns to match the first select. For period 1 only
                ' prior-year rows add to the opening amount.
                sSql += "SELECT km+" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "zm<>''", "'.'+zm", "''") & " + " & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "xm<>''", "'.'+xm", "''") & " as 科目代码,pzyd as 期间,(SUM(jfje) -SUM(dfje)  ) as 期初金额,0,0 "
                sSql += "FROM Zzk" & CurYear & " "
                sSql += " where ( pznd = " & CurYear & "-1  or cint(pzyd)<" & iPeriod & ")  group by km,zm,xm,pzyd  "

                ' The outer query sums by account code, giving one row per account: code, period,
                ' opening, 0, debit, credit, 0, 0.
                sSql += " ) w  group by  w.科目代码 order by w.科目代码"

                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi,, CLng(iMaxProjectCount)) = False Then Exit Function
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            Next
        Else
            ' The first union part gives each account's total with NULL in the company column; the
            ' second repeats the totals per non-empty company code, ORDER BY 1, 2 sorting the
            ' combined rows.
            sSql = "select a.科目代码"
            sSql += ",NULL"
            sSql += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.余额方向 like '%借%'", "1", "-1") & " * (v.lender_money-v.debit_money))"
            ' The quantity is counted as positive on lines with a lender_money amount and negative
            ' otherwise, and then takes the account-direction sign as well.
            sSql += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.余额方向 like '%借%'", "1", "-1") & " * (" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "v.lender_money<>0", "1", "-1") & ") * v.amount)"
            sSql += " FROM D" & CurYear & "Subject a"
            sSql += " , D" & CurYear & "Credence m "
            sSql += " , D" & CurYear & "CredenceItem v "
            sSql += " Where m.credence_id = v.credence_id"
            ' Only vouchers dated before the first day of BegPeriod count toward the opening
            ' balance.
            sSql += " and m.credence_date < cdate('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod) & "')"
            ' Prefix match: a line on subject 100201 adds to both account 1002 and account 100201,
            ' so every parent account carries its children's totals.
            sSql += " and a.科目代码 = left(v.subject_id,len(a.科目代码))"
            sSql += " group by a.科目代码"
            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " select a.科目代码"
            sSql += ",v.企业代码"
            sSql += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.余额方向 like '%借%'", "1", "-1") & " * (v.lender_money-v.debit_money))"
            sSql += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "a.余额方向 like '%借%'", "1", "-1") & " * (" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "v.lender_money<>0", "1", "-1") & ") * v.amount)"
            sSql += " FROM D" & CurYear & "Subject a"
            sSql += " , D" & CurYear & "Credence m "
            sSql += " , D" & CurYear & "CredenceItem v "
            sSql += " Where m.credence_id = v.credence_id"
            sSql += " and m.credence_date < cdate('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod) & "')"
            sSql += " and a.科目代码 = left(v.subject_id,len(a.科目代码))"
            sSql += " and v.企业代码<>''"
            sSql += " group by a.科目代码,v.企业代码"
            sSql += " ORDER BY 1, 2"

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi,, CLng(iMaxProjectCount)) = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines dated from the start of BegPeriod to the end of EndPeriod, ordered by
    ''' voucher id and then item id so each voucher's lines stay together.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSql As String = Nothing
        sSql = "SELECT m.credence_id"
        sSql += ",m.credence_date"
        sSql += ",month(m.credence_date)"
        sSql += ",''"
        sSql += ",m.credence_no"
        sSql += ",m.credence_attach"
        sSql += ",b.subject_id"
        sSql += ",b.企业代码"
        sSql += ",b.summary"
        sSql += ",b.lender_money"
        sSql += ",b.debit_money"
        ' The quantity goes in the column of whichever money amount is non-zero; when both amounts
        ' are zero both quantity columns are 0.
        sSql += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.lender_money<>0", "b.amount", "0")
        sSql += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.debit_money<>0", "b.amount", "0")
        sSql += ",m.credence_maker"
        sSql += " FROM D" & CurYear & "Credence m"
        sSql += " Inner Join D" & CurYear & "CredenceItem as b on m.credence_id = b.credence_id"
        sSql += " Where m.credence_date between cdate('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod) & "') and cdate('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod) & "')"
        sSql += " order by m.credence_id,b.item_id"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi,, CLng(iMaxProjectCount)) = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
End Class
