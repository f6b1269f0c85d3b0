' Exports general-ledger data for one or more companies from a SQL Server accounting database into
' the export files written by mExportClass. OnLoadTree fills the tree with databases and, beneath
' each, the active companies read from SCO. Choosing a company loads its years and months.
' OnTranProc walks the checked company nodes and points the shared client at each company's
' database before the base form's batch call. OnMyTranProc writes the definition file, then the
' chosen periods, project types, projects, accounts, balances and vouchers. vAcct, mDBName,
' m_sConn and m_Owner must be set by the tree handlers before any query that uses vAcct(0) or
' fn_TBName is built.
Imports CommLib
Imports CommLib.clsComm

Public Class frmDuzonSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings object handed to the base form in OnP8Start; its MyP8Client is the shared
    ''' connection that every query in this form runs on.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Row from the company query in OnLoadAcct: column 0 is CO_CD, the company filter in every
    ''' export query, and column 1 is CO_NM, the node text.
    ''' </summary>
    Private vAcct As DataRow '帐套信息
    Private m_sFile As String
    ''' <summary>
    ''' Created in OnTranProc; each export step calls xAddStep after it succeeds and returns False
    ''' when xStoped is set.
    ''' </summary>
    Private pAvi As CommLib.clsProgress  '进度条
    ''' <summary>
    ''' These three start from shared values when the form is created and are copied again at the
    ''' start of OnMyTranProc; OnLoadPeriod also overwrites CurYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear '年份
    Private BegPeriod As Integer = iBegPeriod  '起始期间
    Private EndPeriod As Integer = iEndPeriod '结束期间
    Private iExportInfo As ArrayList = mArrExportInfo '导出数据内容列表
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType '数据库类型
    ''' <summary>
    ''' Rebuilt for mDBName whenever companies, a company or its years are loaded; sGetOwner runs
    ''' its lookup on this string.
    ''' </summary>
    Private m_sConn As String '数据库连接
    Private iMaxProjectCount As Integer = 1 '各项目数据最大的项目数
    Private mDBName As String       '数据库名称
    ''' <summary>
    ''' Owner of the table SCO as found by sGetOwner. fn_TBName prefixes every table name with it,
    ''' and it is assigned only in OnLoadAcct.
    ''' </summary>
    Private m_Owner As String       '数据库用户

    ''' <summary>
    ''' Fills mFormInfo with this form's choices (database collection, financial export content, SQL
    ''' Server only) between two base calls: the first with Nothing, the second with the filled
    ''' object.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '在这里设置P8需要的特殊功能

        Me.mFormInfo.eCollectType = eCollectType.DataBase
        Me.mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}


        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        MyBase.OnP8Start(Me.mFormInfo)
    End Sub
    
    ''' <summary>
    ''' No search list is offered; the result is Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo Errhand
        Return Nothing
Errhand:
    End Function

    ''' <summary>
    ''' Returns False without exporting anything.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '导出数据
        Return False
    End Function

    ''' <summary>
    ''' Ignores the list passed in and gives the base method a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim Arr As New System.Collections.ArrayList
        Arr.Add(m_sFile)
        MyBase.OnTranTableProc(Arr, v)
    End Sub
    ''' <summary>
    ''' Runs a batch export. After the base input check passes, it creates a single-bar progress
    ''' window, shares it through mFormInfo.TranPgr and sizes its steps from clsProStep. GetNode
    ''' then starts one batch per checked company, and OnTranBatchOK is called once all companies
    ''' are done. A failed input check exits with the default False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        '刷新进度条
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '计算进度条步长
        Dim mProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
        Exit Function

    End Function
    ''' <summary>
    ''' Depth-first walk of a TreeView or a node. A checked node with no children whose Tag is a
    ''' DataRow is a company node from OnLoadTree and starts a batch through iniTranPar. Any other
    ''' node is walked into, so database nodes, whose Tag is a string, pass on their companies.
    ''' Example: database D1 with checked companies A and B gives two iniTranPar calls, A first. The
    ''' result is True only when a company was found at this level; recursive results are not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim mNote As TreeNode
        For Each mNote In e.Nodes
            If mNote.Checked = True AndAlso mNote.Nodes.Count = 0 AndAlso mNote.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(mNote)
            Else
                GetNode(mNote)
            End If
        Next
    End Function

    '初始化运行参数
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Makes the node the current company, then rebuilds the connection for its parent
        ' database, whose Tag holds the database name set in OnLoadTree, so this batch's queries
        ' go to that database.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        mDBName = e.Parent.Tag

        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port fields; the same two-way choice is repeated wherever a connection
        ' string is built.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The company name is the second "|"-separated piece of the node text when a "|" is
        ' present, otherwise the whole trimmed text; for example "01 | Head Office" gives "Head
        ' Office".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        MyBase.OnTranBatch()
    End Function


    ''' <summary>
    ''' Rebuilds the tree as database nodes (Tag = database name), each holding one node per active
    ''' company (Tag = the company DataRow). mDBName is set before each OnLoadAcct because that
    ''' method builds its connection from it. An error jumps to Err1 and leaves the tree as far as
    ''' it was filled.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo Err1
        Dim DtDB As DataTable
        Dim DtAcct As DataTable
        TVItems.Nodes.Clear()

        ' OnLoadDB returns a list whose first entry is used as a table of database names in column
        ' 0.
        Dim ArrDB As ArrayList = OnLoadDB()
        If ArrDB.Count = 0 Then Exit Sub

        DtDB = ArrDB(0)

        If DtDB.Rows.Count = 0 Then Exit Sub

        Dim dbNode As TreeNode
        Dim acctNode As TreeNode
        Dim i As Integer, j As Integer
        For i = 0 To DtDB.Rows.Count - 1

            ' Column 0 of the database table is both the node text and its Tag.
            dbNode = TVItems.Nodes.Add(DtDB.Rows(i)(0))
            dbNode.Tag = DtDB.Rows(i)(0)

            mDBName = DtDB.Rows(i)(0)
            DtAcct = OnLoadAcct()

            ' A database with no active company keeps its node but gets no children, so nothing
            ' from it can be checked for export.
            If IsNothing(DtAcct) OrElse DtAcct.Rows.Count = 0 Then
                Continue For
            End If
            ' The table name "AcctData" is what OnLoadTreeItem tests to tell a company row from
            ' any other DataRow tag.
            DtAcct.TableName = "AcctData"
            For j = 0 To DtAcct.Rows.Count - 1
                ' CO_NM becomes the node text, and the whole row is kept as the Tag for vAcct.
                acctNode = dbNode.Nodes.Add(DtAcct.Rows(j)(1))
                acctNode.Tag = DtAcct.Rows(j)
            Next
            dbNode.Expand()
        Next

        OnSelectFristAcct(TVItems)

        Exit Sub
Err1:
    End Sub
    '双击TreeView选择帐套后进行数据库选择
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Handles a company node chosen in the tree. It stores the row, company name and database,
        ' rebuilds the connection, then loads years before periods, because OnLoadPeriod sets no
        ' connection string of its own and uses the one OnLoadYear assigns.
        On Error GoTo Err1
        MyBase.OnLoadTreeItem(Nothing)

        ' Database nodes carry a String tag, so only company rows get past this test.
        If e.Tag.GetType() Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                Me.vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                ' Clearing the children keeps the node a leaf, which GetNode requires before it
                ' exports a company.
                e.Nodes.Clear()
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If
                ' Parent text and parent Tag both hold the database name, since OnLoadTree sets
                ' both from the same column.
                Me.mDBName = e.Parent.Text
                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err1:
        ' Any error in loading the company is shown as a critical message box.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Private Function OnLoadDB() As ArrayList
        ' Connects to the master database with the current server fields and asks xSQL_FindDB,
        ' passing "ADOCUH", for the candidate databases. The return value is set to the empty list
        ' first, so an error, which jumps to Err1 and shows the message, still returns an empty
        ' list and not Nothing.
        On Error GoTo Err1
        Dim DtDB As ArrayList = New ArrayList
        OnLoadDB = DtDB
        Dim sConn As String

        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn

        DtDB = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ADOCUH", 0)

        ' An empty result shows a critical message and is still returned; OnLoadTree then stops on
        ' its Count check.
        If DtDB.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return DtDB
Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '获取所有帐套名称

    Public Function OnLoadAcct() As DataTable
        ' Lists the active companies (USE_YN = '1') of database mDBName as CO_CD and CO_NM in code
        ' order. It also leaves m_sConn pointing at that database and refreshes m_Owner, which
        ' fn_TBName needs, so the owner lookup comes before the SQL text is built. The return
        ' value is set to Nothing first, so an error or an empty result returns Nothing.
        On Error GoTo Err1
        Dim DtAcct As DataTable = Nothing
        OnLoadAcct = DtAcct
        Dim sSQL As String
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' If sGetOwner raises an error, control reaches Err1 with m_Owner empty instead of the
        ' previous database's owner.
        m_Owner = ""
        m_Owner = sGetOwner()
        sSQL = "SELECT CO_CD,"
        sSQL = sSQL + " CO_NM "
        sSQL = sSQL + " FROM " + fn_TBName("SCO")
        sSQL = sSQL + " WHERE USE_YN = '1'"
        sSQL = sSQL + " Order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        DtAcct = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(DtAcct) AndAlso DtAcct.Rows.Count <> 0 Then
        Else
            Exit Function
        End If

        Return DtAcct

Err1:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Finds the first and last voucher years of the current company from the first four characters
    ''' of ADOCUH.ISU_DT and passes that range to the base. The incoming arguments are not used.
    ''' Example: ISU_DT values from '20210105' to '20230930' give 2021 and 2023.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSQL As String
        Dim DtAcct As DataTable
        MyBase.OnLoadYear(0, 0)

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select distinct min(left(ISU_DT,4)),max(left(ISU_DT,4)) from " + fn_TBName("ADOCUh ")

        sSQL = sSQL & " where CO_CD='" & vAcct(0) & "' order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        DtAcct = mFormInfo.MyP8Client.GetDataTable
        ' A MIN/MAX query without GROUP BY returns one row even when no header matches, with NULL
        ' in both columns; this message appears only when GetDataTable returns Nothing or no rows.
        If Not IsNothing(DtAcct) AndAlso DtAcct.Rows.Count <> 0 Then
        Else
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iStartYear = CommLib.clsComm.xFormat(DtAcct.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
        iEndYear = CommLib.clsComm.xFormat(DtAcct.Rows(0)(1), iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function


    ''' <summary>
    ''' Lists the distinct months (characters 5 and 6 of ISU_DT, e.g. '04' from '20230415') that
    ''' have voucher headers in year mFormInfo.iBegYear and gives them to the base in ascending
    ''' order. It copies that year into CurYear and runs on the connection string last assigned to
    ''' MyP8Client.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim rData As Object
        Dim arrP As New System.Collections.ArrayList

        Dim i As Integer



        CurYear = mFormInfo.iBegYear

        sSQL = "select distinct substring(ISU_DT,5,2) "
        sSQL = sSQL & " From " & fn_TBName("ADOCUh")
        sSQL = sSQL & " where CO_CD='" & vAcct(0) & "'"
        sSQL = sSQL & " And left(ISU_DT,4) ='" & CurYear & "'"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        rData = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(rData) AndAlso rData.Rows.Count <> 0 Then

        Else
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        For i = 0 To rData.Rows.Count - 1
            arrP.Add(rData.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(arrP)

    End Function
    ''' <summary>
    ''' Writes twelve monthly period definitions for CurYear through xExportPeriod. Success adds one
    ''' progress step, and a stopped bar returns False. The other export steps below follow the same
    ''' pattern.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    ''' <summary>
    ''' Exports one project-type row made of constants with code 'A'. OnTranProject and
    ''' OnTranAccount write the same 'A' code, so the three must change together.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        sSQL = "SELECT 'A'"
        sSQL = sSQL & ",'往来账'"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        ' Each STRADE partner of the company becomes a project under type 'A', with constant
        ' values in the last three columns.
        sSQL = " SELECT  'A', S1.TR_CD, S1.TR_NM, '', 1, 1"
        sSQL = sSQL & " FROM " & fn_TBName("STRADE", "S1")
        sSQL = sSQL & " WHERE S1.CO_CD = '" & vAcct(0) & "'"
        sSQL = sSQL & " ORDER BY 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        ' iMaxProjectCount is set here and also starts at 1. OnTranGLBal and OnTranGLVoucher
        ' pass it on, so it is 1 when the account export is not selected.
        iMaxProjectCount = 1
        ' Columns: code, name, first character of the code, direction (DRCR_FG '1' kept, anything
        ' else -1), 1 or 0 for whether trcd_ty starts with 'A', and 'A' or an empty string for the
        ' same test. Example: DRCR_FG '2' with trcd_ty 'A1' gives -1, 1, 'A'.
        sSQL = "SELECT  ACCT_CD, ACCT_NM , left(ACCT_CD,1),case when DRCR_FG='1' then DRCR_FG else -1 end ,"
        sSQL = sSQL & " case when left(trcd_ty,1)='A' then 1 else 0 end ,"
        sSQL = sSQL & " case when left(trcd_ty,1)='A' then 'A' else '' end"
        sSQL = sSQL & " FROM " & fn_TBName("SACCT")
        sSQL = sSQL & " WHERE CO_CD = '" & vAcct(0) & "'"
        sSQL = sSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function
    ''' <summary>
    ''' Exports balances in one of two forms, chosen by clsFormExpand.OnIsZZGLBal. When it returns
    ''' True, one query per period writes the opening balance and the period's movements for each
    ''' account prefix. Otherwise a single query writes opening balances as of BegPeriod, split by
    ''' partner for partner-tracked accounts and rolled up by account prefix. Returns False when an
    ''' export call fails or the bar is stopped.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            Dim i As Long
            ' Example: BegPeriod 3 and EndPeriod 5 run three queries, with qj equal to 3, 4 and 5.
            For i = BegPeriod To EndPeriod
                sSQL = ""
                ' The inner union yields opening-balance rows for 4-, 6- and 8-character prefixes
                ' and movement rows per SACCT code; the outer GROUP BY km, qj adds them so each
                ' account and period ends as one row.
                sSQL = sSQL & " SELECT km,qj,sum(PDCR_AM),0,sum(dr),sum(cr),0,0 from ("
                sSQL = sSQL & " SELECT left(D.ACCT_CD,4) as km ," & i & " as qj, "

                ' Opening rule: when the period starts on 1 January, the first test is true and
                ' only the carried amounts PDR_AM and PCR_AM count. Otherwise each row dated
                ' before the period start adds carried plus current amounts, debit minus credit
                ' for DRCR_FG '1' accounts and credit minus debit for '2'. Example: CurYear 2023
                ' and i = 1 compares '20230101' with '20230101'; i = 3 compares '20230301', which
                ' is false, so rows with FILL_DT before '20230301' are summed.
                sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"

                sSQL = sSQL & " AND S.DRCR_FG = '1'"
                sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

                sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " AND S.DRCR_FG = '2' "
                sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END))"
                ' The factor states each balance in its account's own direction. Example: a '2'
                ' account with 500 credit and 200 debit before the period gives 0 - 300 = -300,
                ' then -300 * -1 = 300.
                sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end   AS PDCR_AM ,"
                sSQL = sSQL & " 0 sl"
                sSQL = sSQL & ",0 dr,0 cr ,0 ds,0 cs"
                sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
                sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
                sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,4)=S.ACCT_CD "
                sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
                sSQL = sSQL & " AND  D.FILL_DT"
                sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
                ' Dates are compared as yyyymmdd text, so day '31' is an upper bound for every
                ' month; '20230231' still covers all of February 2023.
                sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(i, "00") & "31'"
                sSQL = sSQL & " GROUP BY left(D.ACCT_CD,4),S.DRCR_FG"
                sSQL = sSQL & " Union All"

                sSQL = sSQL & " SELECT left(D.ACCT_CD,6) as km ," & i & " as qj, "

                sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"

                sSQL = sSQL & " AND S.DRCR_FG = '1'"
                sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

                sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " AND S.DRCR_FG = '2' "
                sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END)) "
                sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end  AS PDCR_AM ,"
                sSQL = sSQL & " 0 sl"
                sSQL = sSQL & ",0 dr,0 cr ,0 ds,0 cs"
                sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
                sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
                sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,6)=S.ACCT_CD "
                sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
                sSQL = sSQL & " AND  D.FILL_DT"
                sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
                ' Without the length test, a 4-character code would also appear here, because
                ' left(code, 6) returns the same four characters, and it would be counted twice
                ' under that km. The 8-character part uses the same test.
                sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(i, "00") & "31' and len(D.ACCT_CD)>=6"
                sSQL = sSQL & " GROUP BY left(D.ACCT_CD,6),S.DRCR_FG"
                sSQL = sSQL & " Union All"
                sSQL = sSQL & " SELECT left(D.ACCT_CD,8) as km ," & i & " as qj, "

                sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"

                sSQL = sSQL & " AND S.DRCR_FG = '1'"
                sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

                sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
                sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " AND S.DRCR_FG = '2' "
                sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END)) "
                sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end  AS PDCR_AM ,"
                sSQL = sSQL & " 0 sl"
                sSQL = sSQL & ",0 dr,0 cr ,0 ds,0 cs"
                sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
                sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
                sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,8)=S.ACCT_CD "
                sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
                sSQL = sSQL & " AND  D.FILL_DT"
                sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
                sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(i, "00") & "31' and len(D.ACCT_CD)>=8"
                sSQL = sSQL & " GROUP BY left(D.ACCT_CD,8),S.DRCR_FG"
                sSQL = sSQL & " Union All"

                sSQL = sSQL & " SELECT S.ACCT_CD as km," & CStr(i) & " as qj , "
                sSQL = sSQL & " 0 as PDCR_AM,0 as sl"
                sSQL = sSQL & " ,sum(D.CDR_AM) dr,sum(D .CCR_AM) cr,0 ds,0 cs"
                sSQL = sSQL & " FROM " & fn_TBName("SACCT", "S")
                sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("VA_ADSUM", "D")
                ' The LIKE test lets each SACCT account collect debits and credits of itself and
                ' of every longer code that starts with it; for example '1001' collects '100101'
                ' and '10010201'.
                sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND (D.ACCT_CD like S.ACCT_CD+ '%') "
                sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
                sSQL = sSQL & " AND  D.FILL_DT"
                ' Movements cover only the days of period i, while the opening parts run from 1
                ' January.
                sSQL = sSQL & " Between '" & Format(CurYear, "0000") & Format(i, "00") & "01'"
                sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(i, "00") & "31'"
                sSQL = sSQL & " GROUP BY S.ACCT_CD"
                sSQL = sSQL & ") vbook"
                sSQL = sSQL & " GROUP BY  km, qj"
                sSQL = sSQL & " order by  km, qj"

                ' The first period passes False as the Boolean argument of xExport_ToFile and
                ' every later period passes True, all with the same file type.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then
                        Exit Function
                    End If
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, True, 1, "") = False Then
                        Exit Function
                    End If
                End If
            Next
            ' A single progress step covers all periods.
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        Else

            ' Partner-level opening balances for accounts whose TRCD_TY starts with 'A': APREV
            ' rows with GISU '9', plus ADOCUD lines from 1 January dated before the start of
            ' BegPeriod. A line adds when its DRCR_FG matches the account's side ('3' for DRCR_FG
            ' '1' accounts, '4' otherwise) and subtracts on the other side. Zero totals and blank
            ' partners are dropped.
            sSQL = " SELECT  C.ACCT_CD,C.TR_CD,SUM(C.AM_1) AS AM_1,0"
            sSQL = sSQL & " From"
            sSQL = sSQL & " (SELECT A.ACCT_CD,A.CO_CD,  A.TR_CD,"
            sSQL = sSQL & " ISNULL( SUM( CASE WHEN A.DRCR_FG = ( CASE B.DRCR_FG WHEN '1' THEN '3' ELSE '4' END) "
            sSQL = sSQL & " THEN A.ACCT_AM ELSE -1 * A.ACCT_AM END ), 0) AS AM_1"
            sSQL = sSQL & " FROM " & fn_TBName("APREV", "A")
            sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "B")
            sSQL = sSQL & " ON A.CO_CD = B.CO_CD AND A.ACCT_CD = B.ACCT_CD"
            sSQL = sSQL & " WHERE A.CO_CD = '" & vAcct(0) & "'"
            sSQL = sSQL & " AND  A.GISU = '9' AND  left(B.TRCD_TY,1) ='A'"
            sSQL = sSQL & " GROUP BY A.ACCT_CD,A.CO_CD, A.TR_CD"
            sSQL = sSQL & " Union All"
            sSQL = sSQL & " SELECT  A.ACCT_CD,A.CO_CD, A.TR_CD,"
            sSQL = sSQL & " ISNULL( SUM( CASE WHEN A.FILL_DT < '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " AND A.DRCR_FG = ( CASE B.DRCR_FG WHEN '1' THEN '3' ELSE '4' END) THEN A.ACCT_AM"
            sSQL = sSQL & " WHEN A.FILL_DT < '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01' AND A.DRCR_FG = ( CASE B.DRCR_FG WHEN '1' THEN '4' ELSE '3' END) "
            sSQL = sSQL & " THEN A.ACCT_AM * -1  ELSE 0 END ), 0 ) AS AM_1"
            sSQL = sSQL & " FROM " & fn_TBName("ADOCUD", "A")
            sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "B")
            sSQL = sSQL & " ON A.CO_CD = B.CO_CD AND"
            sSQL = sSQL & "    A.ACCT_CD = B.ACCT_CD"
            sSQL = sSQL & " where A.CO_CD = '" & vAcct(0) & "'"
            sSQL = sSQL & " AND A.FILL_DT >= '" & Format(CurYear, "0000") & "0101'"
            ' The date filter runs to the end of EndPeriod, but only lines before the start of
            ' BegPeriod add to AM_1; the others contribute 0.
            sSQL = sSQL & " AND A.FILL_DT <= '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "31'"
            sSQL = sSQL & " and  left(B.TRCD_TY,1) ='A'"
            sSQL = sSQL & " GROUP BY A.ACCT_CD,A.CO_CD,A.TR_CD ) C"
            sSQL = sSQL & " WHERE AM_1 <> 0 and TR_CD<>''"
            sSQL = sSQL & " GROUP BY ACCT_CD, TR_CD"
            sSQL = sSQL & " Union All"


            ' Account-level rows carry an empty partner column; these rows use the same opening
            ' rule as the per-period form, anchored at BegPeriod, so BegPeriod 1 takes only PDR_AM
            ' and PCR_AM.
            sSQL = sSQL & " SELECT left(D.ACCT_CD,4),'', "
            sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"

            sSQL = sSQL & " AND S.DRCR_FG = '1'"
            sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

            sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " AND S.DRCR_FG = '2' "
            sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END))"
            sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end   AS PDCR_AM ,"
            sSQL = sSQL & " 0"
            sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
            sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
            sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,4)=S.ACCT_CD "
            sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
            sSQL = sSQL & " AND  D.FILL_DT"
            sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
            sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "31'"
            sSQL = sSQL & " GROUP BY left(D.ACCT_CD,4),S.DRCR_FG"

            sSQL = sSQL & " Union All"

            sSQL = sSQL & " SELECT left(D.ACCT_CD,6),'', "

            sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"

            sSQL = sSQL & " AND S.DRCR_FG = '1'"
            sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

            sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " AND S.DRCR_FG = '2' "
            sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END)) "
            sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end  AS PDCR_AM ,"
            sSQL = sSQL & " 0"
            sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
            sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
            sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,6)=S.ACCT_CD "
            sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
            sSQL = sSQL & " AND  D.FILL_DT"
            sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
            sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "31' and len(D.ACCT_CD)>=6"
            sSQL = sSQL & " GROUP BY left(D.ACCT_CD,6),S.DRCR_FG"

            sSQL = sSQL & " Union All"

            sSQL = sSQL & " SELECT left(D.ACCT_CD,8),'', "

            sSQL = sSQL & " (SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PDR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"

            sSQL = sSQL & " AND S.DRCR_FG = '1'"
            sSQL = sSQL & " THEN D.PDR_AM + D.CDR_AM - D.PCR_AM - D.CCR_AM ELSE 0 END) - "

            sSQL = sSQL & " SUM(CASE WHEN '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " = '" & Format(CurYear, "0000") & "0101' THEN D.PCR_AM"
            sSQL = sSQL & " WHEN D.FILL_DT< '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
            sSQL = sSQL & " AND S.DRCR_FG = '2' "
            sSQL = sSQL & " THEN D.PCR_AM + D.CCR_AM - D.PDR_AM - D.CDR_AM ELSE 0 END)) "
            sSQL = sSQL & " * CASE WHEN S.DRCR_FG = '1' then 1 else -1 end  AS PDCR_AM ,"
            sSQL = sSQL & " 0"
            sSQL = sSQL & " FROM " & fn_TBName("VA_ADSUM", "D")
            sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SACCT", "S")
            sSQL = sSQL & " ON D.CO_CD=S.CO_CD AND left(D.ACCT_CD,8)=S.ACCT_CD "
            sSQL = sSQL & " WHERE D.CO_CD='" & vAcct(0) & "'"
            sSQL = sSQL & " AND  D.FILL_DT"
            sSQL = sSQL & " Between '" & Format(CurYear, "0000") & "0101'"
            sSQL = sSQL & " AND '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "31' and len(D.ACCT_CD)>=8"
            sSQL = sSQL & " GROUP BY left(D.ACCT_CD,8),S.DRCR_FG"

            ' The final ORDER BY 1,2 applies to the whole union, sorting partner and account rows
            ' together by code and partner.
            sSQL = sSQL & " order by 1,2"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
        
    End Function

    ''' <summary>
    ''' Exports the company's voucher lines dated from the first day of BegPeriod to day 31 of
    ''' EndPeriod. There is one row per ADOCUD line, and the inner join to ADOCUH keeps only lines
    ''' that have a header.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False


        ' ISU_DT '20230415' becomes '2023-04-15', and its month '04' fills the next column.
        sSQL = "SELECT '',left(A.ISU_DT,4)+'-'+substring(A.ISU_DT,5,2)+'-'+right(A.ISU_DT,2),"
        sSQL = sSQL & " substring(A.ISU_DT,5,2),"
        sSQL = sSQL & " F.CTD_NM,"
        sSQL = sSQL & " B.MM_SQ,"
        sSQL = sSQL & " 0,"
        sSQL = sSQL & " A.ACCT_CD,"
        sSQL = sSQL & " A.TR_CD,"
        sSQL = sSQL & " A.RMK_DC,"
        ' DRCR_FG '3' fills the first amount column and '4' the second; any other value leaves
        ' both at 0.
        sSQL = sSQL & " CASE WHEN A.DRCR_FG = '3' THEN A.ACCT_AM else 0 end,"
        sSQL = sSQL & " CASE WHEN A.DRCR_FG = '4' THEN A.ACCT_AM else 0 end,"
        sSQL = sSQL & " 0,"
        sSQL = sSQL & " 0,"
        sSQL = sSQL & " SE.KOR_NM"

        sSQL = sSQL & " FROM " & fn_TBName("ADOCUD", "A")
        sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("ADOCUSEQ", "B")
        sSQL = sSQL & " ON A.CO_CD = B.CO_CD "
        sSQL = sSQL & " AND A.ISU_DT = B.ISU_DT AND A.ISU_SQ = B.ISU_SQ"
        sSQL = sSQL & " INNER JOIN " & fn_TBName("ADOCUH", "I")
        sSQL = sSQL & " ON A.CO_CD = I.CO_CD "
        sSQL = sSQL & " AND A.ISU_DT = I.ISU_DT AND A.ISU_SQ = I.ISU_SQ"
        ' The voucher type name comes from SCTRL_D entries with CTRL_CD '21' and MODULE_CD 'A'
        ' that match the header's DOCU_TY; the left joins keep lines without a match, with NULL
        ' names.
        sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SCTRL_D", "F")
        sSQL = sSQL & " ON I.CO_CD = F.CO_CD "
        sSQL = sSQL & " AND F.CTRL_CD = '21' AND F.MODULE_CD = 'A' AND I.DOCU_TY = F.CTD_CD"
        sSQL = sSQL & " LEFT OUTER JOIN " & fn_TBName("SEMP", "SE")
        sSQL = sSQL & " ON I.CO_CD = SE.CO_CD AND I.EMP_CD = SE.EMP_CD"
        sSQL = sSQL & " WHERE A.CO_CD = '" & vAcct(0) & "'"

        sSQL = sSQL & " AND A.ISU_DT >= '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "01'"
        sSQL = sSQL & " AND A.ISU_DT <= '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "31'"
        ' Rows are ordered by date, voucher type name, voucher number and line number.
        sSQL = sSQL & " order by A.ISU_DT,F.CTD_NM,A.ISU_SQ,A.LN_SQ "


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function

    ''' <summary>
    ''' Export body for the current company. It refreshes the year, periods, path and content list
    ''' from shared values, writes the definition file, then writes the financial parts. An error
    ''' writes the message to the log under sExportPath and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err1
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, for example 12 for periods 1 to 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Steps run in this fixed order, each only if chosen on the page. A failed step ends
            ' the export there. OnTranAccount runs before the balance and voucher steps because
            ' it sets iMaxProjectCount.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        ' Reached when every chosen step succeeded, or when financial content was not chosen.
        mExportClass.OnExportOK()
        Return True
Err1:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    '检查此种导出内容是否在页面上被选择导出
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum value into a Double, and ArrayList.Contains compares with Equals, so
        ' a match needs an entry of the same numeric type and value.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '获取用户表的表明(自动添加用户)
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Builds a table reference as owner.name followed by an alias. Example: owner 'dbo' with
        ' fn_TBName("SACCT", "S") gives "dbo.SACCT S", and an empty owner gives "SACCT S". Trim
        ' drops stray spaces, as in "ADOCUh ".
        sTableName = Trim(sTableName)
        fn_TBName = sTableName

        If m_Owner <> "" Then fn_TBName = m_Owner + "." + sTableName

        If sAliasName <> "" Then fn_TBName = fn_TBName + " " + sAliasName

    End Function

    ''' <summary>
    ''' Uses a separate P8Client on m_sConn to read, from the catalog views sysobjects and sysusers,
    ''' the user that owns the object named SCO. m_sConn must already point at the target database.
    ''' The value is returned as a string through xFormat.
    ''' </summary>
    Public Function sGetOwner() As String
        Dim sSQL As String
        Dim vClient As New CommLib.P8Client(m_DataBaseType)

        sSQL = "select sysusers.name from sysobjects ,sysusers Where sysobjects.uid = sysusers.uid and sysobjects.name ='SCO'"

        vClient.ConnectionString = m_sConn
        vClient.CommandText = sSQL
        sGetOwner = xFormat(vClient.GetValue, iDataFormat.iString, Nothing, 0)
    End Function
End Class
