' Reads one Access data file, shows it as a single account entry in the tree, and exports that
' entry's periods, project types, projects, accounts, balances and vouchers through the shared
' export class. OnLoadTree builds the entry through OnLoadDataFile. Selecting the node with
' OnLoadTreeItem sets the connection and then reloads years and periods. OnTranProc walks the
' checked nodes with GetNode. For each node, iniTranPar reconnects and starts the batch, and
' OnMyTranProc runs the export steps in a fixed order. The steps share the connection held in
' mFormInfo, the progress object pAvi, the period fields and iMaxProjectCount.
Imports System.IO
Imports System.Convert

Imports CommLib
Imports SysProg
Imports SysProg.clsConst
Imports CommLib.clsVoucherDef
Imports CommLib.clsGLBaseInfoTran
Imports CommLib.clsExportTran
Imports CommLib.clsImportTran
Imports CommLib.DBExpand
Imports p8Form.ModMain


Public Class frmXXAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the settings handed to the base form in OnP8Start, and the client MyP8Client whose
    ''' ConnectionString every query in this class runs against.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The DataRow tag of the node being loaded or exported. Column 2 of that row is the Database
    ''' value, which is the full path of the data file.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew on each OnTranProc run. Every export step advances it with xAddStep and checks
    ''' xStoped so it can end early.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the globals. OnLoadPeriod later overwrites BegPeriod and EndPeriod
    ''' with 1 and 12, and OnMyTranProc reloads all three from the globals before exporting.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as Access. OnLoadTree replaces it with mFormInfo.eDataBaseType before OnLoadDataFile
    ''' writes it into the DBType column.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access

    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed by the later export calls. Within this class
    ''' nothing assigns it any other value.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Rebuilt each time a node is selected or exported, then copied into
    ''' MyP8Client.ConnectionString.
    ''' </summary>
    Private m_sConn As String
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化
    End Sub


    ''' <summary>
    ''' The base is first called with Nothing and then with the filled mFormInfo. The settings limit
    ''' collection to a local file, the export info to the financial kind, and the database type to
    ''' Access.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer(0) {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer(0) {CommLib.DBExpand.eDataBaseType.eDB_Access}

        '数据文件
        mFormInfo.DataUsePath = False   '是否只按照路径
        ' The file picker accepts only .mdb files, which matches the Access-only database type set
        ' above.
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件(*.mdb)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns an empty list, so a search finds no files for this form.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim dicFiles As New Hashtable
        Dim alFiles As New ArrayList
        Return alFiles
    End Function

    ''' <summary>
    ''' Returns False on both the normal path and the error path, so automatic search never succeeds
    ''' here.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist; otherwise it returns a table with exactly one
    ''' row describing the file. The column order matters: other methods read Database by index 2
    ''' and DispName by index 5.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tbl As DataTable = Nothing
        If Not File.Exists(sFile) Then
            Return tbl
        End If

        Dim myTbl As New DataTable
        myTbl.TableName = "AcctData"
        myTbl.Columns.Add("ZtBh")
        myTbl.Columns.Add("ZtName")
        myTbl.Columns.Add("Database")
        myTbl.Columns.Add("ServerName")
        myTbl.Columns.Add("DBType")
        ' The column is typed as the enum so the row keeps the eDataBaseType value instead of a
        ' string.
        myTbl.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        myTbl.Columns.Add("DispName")

        '目前是填充一个帐套的信息 
        If File.Exists(sFile) Then
            Dim row As DataRow = myTbl.NewRow
            row("ZtBh") = "001"
            ' ZtBh is fixed at "001". DispName is "001" followed by the same xGetFileNameWOExt
            ' result, so a result of "abc" gives the node text "001abc".
            row("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            row("Database") = sFile
            row("ServerName") = cobServer.Text
            row("DBType") = m_DataBaseType
            row("DispName") = "001" & CommLib.clsComm.xGetFileNameWOExt(sFile)
            myTbl.Rows.Add(row)
        End If
        Return myTbl
    End Function

    ''' <summary>
    ''' The base is cleared with (0, 0) first and is only given a real range when the query returns
    ''' rows. The range comes from the first four characters of rq in mxhzw; for example, rq
    ''' '202300' yields year 2023. Because the rows are ordered, the first row gives the minimum
    ''' year and the last row gives the maximum.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim sSql As String = "SELECT distinct mid(rq,1,4)"
        sSql = sSql & " FROM mxhzw "
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSql
        Dim tbl As DataTable = mFormInfo.MyP8Client.GetDataTable


        ' An empty or missing result shows a message and leaves the base with the (0, 0) range set
        ' above.
        If IsNothing(tbl) OrElse tbl.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' The four-character text is converted to Integer. A non-numeric value raises an error,
        ' which the L0 handler reports.
        Dim iMinYear As Integer = CType(tbl.Rows(0)(0), Integer)
        Dim iMaxYear As Integer = CType(tbl.Rows(tbl.Rows.Count - 1)(0), Integer)

        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The argument is ignored and the range is always periods 1 to 12. As a side effect, this
    ''' overwrites the BegPeriod and EndPeriod fields.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' 自动设定本年会计期间
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim iYear As Integer

        Dim myArr As New ArrayList
        iYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        Dim i As Integer
        For i = BegPeriod To EndPeriod
            myArr.Add(i)
        Next
        MyBase.OnLoadPeriod(myArr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Adds one root node per row, with column 5 as its text and the whole row as its Tag, and then
    ''' selects the first node. If the file is missing, OnLoadDataFile returns Nothing; reading Rows
    ''' then raises an error, which L0 reports as a message.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim tbls As DataTable = Nothing

        ' The path is kept in m_sFile before loading so the form holds on to the selected file.
        m_sFile = sFile
        tbls = OnLoadDataFile(sFile)


        Dim i As Integer
        For i = 0 To tbls.Rows.Count - 1
            Dim iNode As TreeNode = TVItems.Nodes.Add(tbls.Rows(i)(5))
            iNode.Tag = tbls.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The connection string must be set before
    ''' OnLoadYear runs, because OnLoadYear queries mxhzw through MyP8Client.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            '获取连接字符串.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, _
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

            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                            mFormInfo.eDataBaseType, _
                                            mDBName, _
                                            txtIP.Text, _
                                            txtInstance.Text, _
                                            txtPort.Text, _
                                            mFormInfo.AcctUid, _
                                            mFormInfo.AcctPwd, _
                                            "", _
                                            "", _
                                            "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Recursive. The first call receives the TreeView, and later calls receive TreeNodes; the
    ''' untyped parameter lets both be read through Nodes. A checked leaf tagged with a DataRow is
    ''' exported right away. Every other node is searched through its children, and a leaf with no
    ''' children adds nothing. The result is True only when such a leaf is found at the current
    ''' level, because results from the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each itm As TreeNode In e.Nodes
            If itm.Checked AndAlso itm.Nodes.Count = 0 AndAlso itm.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(itm)
            Else
                GetNode(itm)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the shared fields and the client at one checked account and then starts its batch, so
    ''' each checked account is exported in turn over its own connection.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the text after the first "|", trimmed, so "001 | Demo" gives "Demo".
        ' Node text built by OnLoadDataFile has no "|", so the whole trimmed text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, _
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

        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, _
                                        mFormInfo.eDataBaseType, _
                                        mDBName, _
                                        txtIP.Text, _
                                        txtInstance.Text, _
                                        txtPort.Text, _
                                        mFormInfo.AcctUid, _
                                        mFormInfo.AcctPwd, _
                                        "", _
                                        "", _
                                        "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' If OnCheckInput fails, nothing is exported. The progress object is created and given its
    ''' total step count before the tree walk, because each step advances it. OnTranBatchOK runs
    ''' after all checked nodes have been processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        GetNode(TVItems)

        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' The fields are reloaded from the globals so the export uses the current page values rather
    ''' than what OnLoadPeriod set.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolFlag As Boolean = False

        '获取页面信息
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        bolFlag = False

        '正在创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3. If the define
        ' file fails, nothing else is exported and the function returns False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                            mFormInfo.eDataBaseType, iExportInfo, _
                                            EndPeriod - BegPeriod + 1, CurYear, _
                                            BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            OnMyTranProc = False
            Exit Function
        End If

        ' One progress step covers creating the define file, and each export step below adds one
        ' more.
        pAvi.xAddStep()


        ' The steps run only when page import is selected, and they run in this order.
        ' OnTranProjectType resets iMaxProjectCount to 0 before the later steps pass it on. A failed
        ' or stopped step ends the export before the later ones.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        ' This is reached only when every step above succeeded.
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. The stop check comes after the export, so a cancel
    ''' during the export returns False without adding a step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSelectStr As String      '查询语句

        sSelectStr = ""
        OnTranPeriod = False


        If Not mExportClass.xExportPeriod(sExportPath, _
                                            clsComm.ePeriodType.iPeriodMonth, _
                                            12, _
                                            0, _
                                            CurYear, _
                                            pAvi, _
                                            mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty query and a project count of 1. The field is reset here so the later steps
    ''' start from 0.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSelectStr As String      '查询语句

        sSelectStr = ""
        OnTranProjectType = False

        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                                mFormInfo.MyP8Client, sSelectStr, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Passes an empty query, so what is written comes from xExport_ToFile and the connection
    ''' alone.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSelectStr As String      '查询语句

        sSelectStr = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                                mFormInfo.MyP8Client, sSelectStr, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '传科目余额表
    Private Function OnTranAccount() As Boolean
        Dim sSelectStr As String      '查询语句
        Dim sInsertSql As String      '插入语句

        sSelectStr = ""
        sInsertSql = ""
        OnTranAccount = False

        sSelectStr = "SELECT distinct KMH"
        sSelectStr = sSelectStr & ",KMMC"
        sSelectStr = sSelectStr & ",left(KMH,1) "
        sSelectStr = sSelectStr & ", 1"
        sSelectStr = sSelectStr & ",0 "
        sSelectStr = sSelectStr & " FROM xkm "
        sSelectStr = sSelectStr & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                                mFormInfo.MyP8Client, sSelectStr, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True

    End Function

    ''' <summary>
    ''' Picks one of two layouts with OnIsZZGLBal. The first branch exports one query per period,
    ''' and the second exports only the year's opening balances.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSelectStr As String      '查询语句

        sSelectStr = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' For each period am, the opening amounts come from the mxhzw row dated the year plus
            ' the previous period, so CurYear 2023 and am 3 read rq '202302'. The movements come
            ' from the table mxk03, summed by KMH. Both halves carry am as QJ, so MAX(V.QJ) is am,
            ' and grouping merges the two halves into one row per account. For am 1 the opening
            ' date is '202300'.
            For am As Integer = BegPeriod To EndPeriod


                sSelectStr = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSelectStr = sSelectStr & " FROM ( "
                sSelectStr = sSelectStr & " SELECT KMH AS KMDM, "
                sSelectStr = sSelectStr & am & " AS QJ "
                sSelectStr = sSelectStr & " ,YC AS QCYE "
                sSelectStr = sSelectStr & " ,SYC AS QCSL "
                sSelectStr = sSelectStr & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL  "
                sSelectStr = sSelectStr & " FROM mxhzw "
                sSelectStr = sSelectStr & " Where rq= '" & CurYear & Format(am - 1, "00") & "'"
                sSelectStr = sSelectStr & " UNION ALL "
                sSelectStr = sSelectStr & " SELECT KMH AS KMDM, "
                sSelectStr = sSelectStr & am & " AS QJ "
                sSelectStr = sSelectStr & " ,0 AS QCYE "
                sSelectStr = sSelectStr & " ,0 AS QCSL "
                sSelectStr = sSelectStr & " ,SUM(JFJE) AS JFLJJE "
                sSelectStr = sSelectStr & " ,SUM(DFJE) AS DFLJJE "
                sSelectStr = sSelectStr & " ,SUM(JFSL) AS JFLJSL "
                sSelectStr = sSelectStr & " ,SUM(DFSL) AS DFLJSL "
                sSelectStr = sSelectStr & " FROM mxk" & Format(am, "00") & " GROUP BY KMH"

                sSelectStr = sSelectStr & " )V "
                sSelectStr = sSelectStr & " GROUP BY V.KMDM"
                sSelectStr = sSelectStr & " order by 1,2"

                '传总账余额
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                        mFormInfo.MyP8Client, sSelectStr, pAvi, (am > BegPeriod), 1, "") Then
                    Exit Function
                End If

                If pAvi.xStoped Then Exit Function

            Next
            ' Only one progress step is added after all periods have been exported.
            pAvi.xAddStep()

        Else '金蝶的金额式格式，数据文件中自带余额
            ' Reads the year-opening amount and quantity from the mxhzw rows dated CurYear
            ' followed by "00"; for example, 2023 reads '202300'.
            sSelectStr = "SELECT distinct KMH"
            sSelectStr = sSelectStr & " ,YC"
            sSelectStr = sSelectStr & " ,SYC"
            sSelectStr = sSelectStr & " FROM mxhzw "
            sSelectStr = sSelectStr & " Where rq= '" & CurYear & "00'"
            sSelectStr = sSelectStr & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                               mFormInfo.MyP8Client, sSelectStr, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If


            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    '传总账凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSelectStr As String      '查询语句

        sSelectStr = ""
        OnTranGLVoucher = False

        sSelectStr = "SELECT * FROM (SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        ' All twelve monthly tables are read, and only rows whose month lies from BegPeriod to
        ' EndPeriod are kept. If any one is missing from the data file, the whole union fails.
        sSelectStr = sSelectStr & " FROM mxk01 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk02 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk03 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk04 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk05 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk06 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk07 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk08 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk09 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk10 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk11 "
        sSelectStr = sSelectStr & " UNION ALL "
        sSelectStr = sSelectStr & " SELECT NULL"
        sSelectStr = sSelectStr & ",RQ "
        sSelectStr = sSelectStr & ",MONTH(RQ)"
        sSelectStr = sSelectStr & ",NULL"
        sSelectStr = sSelectStr & ",PZH"
        sSelectStr = sSelectStr & ",0"
        sSelectStr = sSelectStr & ",KMH"
        sSelectStr = sSelectStr & ",ZY"
        sSelectStr = sSelectStr & ",JFJE"
        sSelectStr = sSelectStr & ",DFJE"
        sSelectStr = sSelectStr & ",JFSL"
        sSelectStr = sSelectStr & ",DFSL"
        sSelectStr = sSelectStr & ",MC"
        sSelectStr = sSelectStr & " FROM mxk12 "

        ' Rows are filtered on the date's month after the union, so periods 3 to 5 keep only March
        ' to May rows. Ordering by columns 3, 4 and 5 sorts by month, then by the NULL column,
        ' then by voucher number.
        sSelectStr = sSelectStr & " ) V WHERE MONTH(V.RQ) BETWEEN " & BegPeriod & " AND " & EndPeriod
        sSelectStr = sSelectStr & " Order by 3,4,5"


        '传凭证
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                           mFormInfo.MyP8Client, sSelectStr, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Val turns the enum into a number, and the method returns whether
    ''' mclsExportFileType.mArrExportFileType contains that number. Each step in OnMyTranProc runs
    ''' only when this returns True.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
