' Lists SQL Server databases that have an SSRFADD table, shows each one's ledgers as tree nodes,
' and exports ledger data for every checked ledger to files. Loading the tree, selecting a node
' and starting a batch each rebuild the shared connection string m_sConn and the ledger code
' mAcct. Every query built after that reads these two fields, including the per-ledger table names
' from fn_TBName. OnMyTranProc runs the export steps in a fixed order. OnTranAccount has to run
' before OnTranGLBal, because it sets colParent, strCATEGORY and dictData, which the balance step
' reads.
Imports CommLib

Imports CommLib.DBExpand

Public Class frmSUNSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings shared with the base form; its MyP8Client runs every query, and its connection
    ''' string is reassigned whenever the current ledger changes.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' DataRow of the ledger node last selected or processed; its column 0 is the ledger code
    ''' copied into mAcct.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sFile As String
    ''' <summary>
    ''' Progress reporter created fresh in OnTranProc; every export step reads its stop flag and
    ''' advances it one step.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' CurYear is the four-digit year used to build PERIOD keys as year*1000+period; BegPeriod and
    ''' EndPeriod bound the exported range.
    ''' </summary>
    Private CurYear, BegPeriod, EndPeriod As Integer
    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Used only by xGetSQLValues to create its own client.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Connection string for the database currently being read; OnLoadTree, OnLoadTreeItem and
    ''' iniTranPar overwrite it, so each query uses whichever database was set last.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Reset to 0 before export and passed to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' sDBName is the database name and mAcct the ledger code used as table suffix and SUN_DB
    ''' filter; colParent and strCATEGORY are filled by OnTranAccount and read by OnTranGLBal.
    ''' </summary>
    Private sDBName, mAcct, colParent, strCATEGORY As String
    ''' <summary>
    ''' Late-bound Scripting.Dictionary built by OnTranAccount when no analysis column acts as
    ''' parent; it holds rowCount, row&lt;i&gt;col&lt;n&gt; cells and per-code keys suffixed _KMDM,
    ''' _QCYE, _SJDM and _JC.
    ''' </summary>
    Private dictData
    Public Sub New()
        ' Copies the global year and period range before the designer builds the controls;
        ' OnMyTranProc copies them again at export time.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again below with the filled settings, so the
        ' settings are only applied after collect type, export info and database type are set.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Only the financial export group is offered, and SQL Server is the only database type.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        m_DataBaseType = eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrFor

        Exit Function
ErrFor:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim ary As New ArrayList
        ' The base receives a one-item list holding m_sFile instead of the database list it was
        ' given.
        ary.Add(m_sFile)
        MyBase.OnTranTableProc(ary, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' Input validation runs before the progress bar is created, so a failed check leaves pAvi
        ' from any earlier run untouched.
        If MyBase.OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim m_proStep As New p8Form.clsProStep(Me)
        ' The step total comes from clsProStep, so every xAddStep in the export methods has to
        ' match the steps that helper counts.
        pAvi.xSetProgressStep(m_proStep.OnGetSetp())

        '开始处理所选科目
        GetNode(TVItems)
        ' Runs after all checked ledgers have been handed to the base batch one by one.
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Walks the tree depth-first: checked leaves tagged with a DataRow are ledgers and are
    ''' processed at once; every other node, checked or not, is searched below, so a checked ledger
    ''' under an unchecked database is still found. The return value is set only when a match sits
    ''' directly under e, and results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Child As TreeNode
        For Each Child In e.Nodes
            If Child.Checked AndAlso Child.Nodes.Count = 0 AndAlso Child.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Child)
            Else
                GetNode(Child)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one ledger for export. It takes the ledger code from the node's row and the
    ''' database name from the parent node's tag, connects to that database and derives the company
    ''' name. It then starts the base batch, so these fields must be set before OnTranBatch runs.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        '初始化用户选择节点、控制类型信息
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)

        ' With a server connection the combo text is the server, and instance and port are blank;
        ' otherwise IP, instance and port come from their own boxes.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text,
                                            "", "", MyBase.txtUID.Text,
                                            MyBase.txtPWD.Text)
        Else
            ''生成连接字符串
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text,
                                            MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text,
                                            MyBase.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn


        ' Node text has the form "code | name" (see OnLoadAcct), so the part after the bar is the
        ' company name; e.g. "AB1 | Head Office" gives "Head Office". Text without a bar is used
        ' whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one top node per database, tagged with the database name, and one
    ''' child per ledger, tagged with its DataRow. Any runtime error ends loading silently with
    ''' whatever nodes were added so far.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo ErrFor

        TVItems.Nodes.Clear()

        Dim i As Integer
        Dim n As TreeNode
        Dim dbNode As TreeNode
        Dim tbData As DataTable
        Dim tbDB As DataTable
        Dim tbACC As DataTable
        Dim ary As ArrayList
        ary = OnLoadDB()
        ' OnLoadDB returns an empty list when no database is found or on error; its first item is
        ' the table of database names.
        If ary.Count = 0 Then Exit Sub
        tbDB = ary(0)

        If tbDB.Rows.Count = 0 Then Exit Sub
        Dim j As Integer
        For i = 0 To tbDB.Rows.Count - 1
            dbNode = TVItems.Nodes.Add(tbDB.Rows(i).Item(0))

            dbNode.Tag = tbDB.Rows(i).Item(0)
            ' OnLoadAcct reads sDBName and m_sConn, so both are set for this database before it is
            ' called.
            sDBName = tbDB.Rows(i).Item(0)
            If MyBase.bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text,
                                                "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
            Else
                ''生成连接字符串
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
            End If

            tbData = OnLoadAcct()

            ' Databases without matching ledger rows keep their top node but get no children.
            If IsNothing(tbData) OrElse tbData.Rows.Count = 0 Then Continue For
            ' This table name marks ledger rows; OnLoadTreeItem acts only on rows from a table
            ' named AcctData.
            tbData.TableName = "AcctData"

            For j = 0 To tbData.Rows.Count - 1
                ' Column 1 is the "code | name" display text, and the whole row goes into the tag
                ' for later use.
                n = dbNode.Nodes.Add(tbData.Rows(j).Item(1))
                n.Tag = tbData.Rows(j)
            Next
            dbNode.Expand()
        Next
        ' Set before OnSelectFristAcct, which takes care of selecting a starting ledger.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        '每层至少展开一个
        Exit Sub
ErrFor:
    End Sub


    ''' <summary>
    ''' Selecting a ledger node makes it current: it sets database, ledger code, company name and
    ''' connection, then reloads years and periods. Nodes whose tag is not a ledger row only get the
    ''' base handling, and errors are shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo ErrFor
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then '表
            Dim v
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                ' Ledger nodes have no children of their own; clearing drops anything the base may
                ' have added.
                e.Nodes.Clear()

                sDBName = e.Parent.Tag
                mAcct = vAcct(0)

                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If

                ''生成连接字符串
                If MyBase.bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.cobServer.Text,
                                                    "", "", MyBase.txtUID.Text,
                                                    MyBase.txtPWD.Text)
                Else

                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text,
                                                    MyBase.txtPort.Text, MyBase.txtUID.Text,
                                                    MyBase.txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                ' Years must be loaded first, because OnLoadPeriod reads mFormInfo.iBegYear, which
                ' the base fills from the year range.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrFor:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' 载入帐套
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        ' The function value is bound to this empty list before anything can fail, so on an error
        ' the caller still gets an empty list rather than Nothing.
        On Error GoTo ErrFor
        Dim ary As New ArrayList
        OnLoadDB = ary
        Dim v, rs
        ' This local shadows the m_sConn field, so connecting to master here leaves the field
        ' unchanged.
        Dim m_sConn As String
        ''生成连接字符串
        If MyBase.bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.cobServer.Text,
                                            "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
        Else

            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.txtIP.Text, MyBase.txtInstance.Text,
                                            MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn


        ' The lookup runs against the master database, with SSRFADD as the table name it is given.
        ary = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SSRFADD")

        If ary.Count = 0 Then Call CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        Return ary
ErrFor:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Returns the ledgers of the current database, or Nothing when sDBName is empty, no row
    ''' matches or an error occurs. Each row has the ledger code, the "code | name" text and the raw
    ''' name.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrFor
        OnLoadAcct = Nothing
        If sDBName = "" Then Exit Function
        ' The name has full-width spaces removed and is trimmed before it is joined to the code
        ' with " | ".
        Dim sSQL As String = "select SUN_DB,SUN_DB+' | '+ltrim(rtrim(replace(fcomname,'　',''))),fcomname from"
        sSQL = sSQL & "("
        sSQL = sSQL & "select convert(decimal(16,0),ADD_CODE) as fsum"
        sSQL = sSQL & " ,SUN_DB"
        ' ADDRESS_2 is appended to the name only when it is at most six characters long.
        sSQL = sSQL & " ,ADDRESS_1+case when len(ADDRESS_2)<=6 then ADDRESS_2 else '' end as fcomname "
        sSQL = sSQL & " from SSRFADD where ADD_CODE like '0%0'"
        ' Only ADD_CODE values that start and end with 0 and whose numeric value is zero are kept,
        ' e.g. '0000' is kept but '0100' is not.
        sSQL = sSQL & ") b where b.fsum like '0'"
        sSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        OnLoadAcct = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(OnLoadAcct) OrElse OnLoadAcct.Rows.Count = 0 Then Return Nothing

        Return OnLoadAcct
ErrFor:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function



    ''' <summary>
    ''' Reads the first and last years stored in the ledger's SALFLDG table and passes them to the
    ''' base; the parameters are overwritten, so the values passed in are ignored.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim rs As DataTable
        ' PERIOD is stored as year*1000+period, so PERIOD/1000 is the year: 2023005 gives 2023.
        Dim sSQL As String = "select min(PERIOD / 1000),max(PERIOD / 1000)"
        sSQL &= " From " & fn_TBName("SALFLDG")
        sSQL &= " where PERIOD >=1900000"
        ' The upper bound is year Y+1 followed by 000, so in year Y only PERIOD values up to
        ' period 0 of the next year count; values below 1900000 are ignored.
        sSQL &= " and PERIOD <=" & Year(Now) + 1 & "000"
        sSQL &= " order by 1"


        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        rs = mFormInfo.MyP8Client.GetDataTable()

        ' On an empty result the base keeps the range it got from the reset call above.
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        iStartYear = clsComm.xFormat(rs.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
        iEndYear = clsComm.xFormat(rs.Rows(0).Item(1), clsComm.iDataFormat.iInteger)

        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' Lists the distinct period numbers of the base's start year and passes them to the base; the
    ''' list given as the argument is ignored.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim v
        Dim iCount As Integer
        Dim ary As New ArrayList
        CurYear = mFormInfo.iBegYear
        ' PERIOD % 1000 keeps the period part: 2023005 gives 5.
        Dim sSQL As String = "select distinct PERIOD % 1000"
        sSQL &= " From " & fn_TBName("SALFLDG")
        sSQL &= " Where PERIOD / 1000 = " & CurYear
        sSQL &= " order by 1"

        ' The connection string is not set here; it relies on the value left by OnLoadYear just
        ' before.
        mFormInfo.MyP8Client.CommandText = sSQL
        v = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(v) OrElse (v.Rows.Count = 0) Then
            Call MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To v.Rows.Count - 1
            ary.Add(v.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(ary)
    End Function
    ''' <summary>
    ''' Writes the period file as twelve monthly periods of CurYear. It returns False if the export
    ''' fails or the user stops, and True otherwise.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sFileLogs As String = ""
        OnTranPeriod = False
        sFileLogs = ""

        If Not MyBase.mExportClass.xExportPeriod(MyBase.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' Jumping to ExitFor leaves the function value at False, so a stop aborts the rest of the
        ' export in OnMyTranProc.
        If pAvi.xStoped Then GoTo ExitFor
        pAvi.xAddStep()

        Return True
ExitFor:


    End Function
    ''' <summary>
    ''' Exports the project type file, passing an empty log string; it returns False on failure or
    ''' stop, exactly like OnTranPeriod.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sFileLogs As String = ""
        OnTranProjectType = False
        sFileLogs = ""

        If Not MyBase.mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportProjectType,
                                   mFormInfo.MyP8Client, sFileLogs, pAvi, False) Then Exit Function
        If pAvi.xStoped Then GoTo ExitFor
        pAvi.xAddStep()

        Return True
ExitFor:

    End Function
    ''' <summary>
    ''' Exports the project file in the same way as OnTranProjectType.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sFileLogs As String = ""
        OnTranProject = False
        sFileLogs = ""

        If Not MyBase.mExportClass.xExport_ToFile(MyBase.sExportPath, clsExportTran.eExportFileType.iExportProject,
                                   mFormInfo.MyP8Client, sFileLogs, pAvi, False) Then Exit Function
        If pAvi.xStoped Then GoTo ExitFor
        pAvi.xAddStep()

        Return True
ExitFor:
    End Function
    ''' <summary>
    ''' Exports the chart of accounts and decides how parents are found. If one of ANAL_A0..ANAL_A9
    ''' holds parent codes, that column becomes colParent and the best-matching SSRFANV category
    ''' becomes strCATEGORY. Otherwise the parents come from account code prefixes, and dictData is
    ''' filled for OnTranGLBal.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        colParent = ""
        strCATEGORY = ""
        sSQL = ""

        Dim v, rs
        Dim i, iCount As Integer
        ' Builds one UNION of ten counts, one per analysis column. Each counts accounts whose
        ' column holds a code of at least three characters that is a strict prefix of the account
        ' code, e.g. ANAL_A2 = '100' for account '100101'.
        For i = 0 To 9
            If i > 0 Then sSQL &= vbCr & " union " & vbCr
            sSQL &= "select 'ANAL_A" & i & "' as colParent"
            sSQL &= ",count(*) as fCount"
            sSQL &= " from SSRFACC "
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct) & " "
            sSQL &= " and ANAL_A" & i & "<>'' "
            sSQL &= " and len(rtrim(ANAL_A" & i & "))>=3 "
            sSQL &= " and ACCNT_CODE like rtrim(ANAL_A" & i & ")+'%' "
            sSQL &= " and ACCNT_CODE>ANAL_A" & i
            sSQL &= " group by SUN_DB"
        Next
        ' Sorting by count descending puts the column with the most prefix matches first, and that
        ' one is taken as colParent.
        sSQL &= " order by 2 desc"

        mFormInfo.MyP8Client.CommandText = sSQL
        v = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client)
        ' The rows are read as a column-by-row array, so the second dimension holds the rows and
        ' v(0,0) is the first column of the first row.
        iCount = UBound(v, 2) + 1
        If iCount > 0 Then
            colParent = v(0, 0)

            ' Picks the SSRFANV category whose codes occur most often among the colParent values;
            ' "A0" is used when none match.
            sSQL = "select t1.CATEGORY,count(*) as fCount"
            sSQL &= " From SSRFANV t1"
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct) & " "
            sSQL &= " and CODE in (select distinct " & _
                colParent & _
                "  from SSRFACC where SUN_DB =" & fn_SQLStr(mAcct) & ")"

            sSQL &= " group by CATEGORY"
            sSQL &= " order by 2 desc"

            mFormInfo.MyP8Client.CommandText = sSQL
            v = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client)
            iCount = UBound(v, 2) + 1
            If iCount > 0 Then
                strCATEGORY = v(0, 0)
            Else
                strCATEGORY = "A0"
            End If
        Else
            colParent = ""
        End If

        Dim result = False
        iMaxProjectCount = 0

        ' With no parent column, each account's parent is the longest shorter account code that
        ' prefixes it, and only codes of at least three characters count.
        If colParent = "" Then
            sSQL = "select ACCNT_CODE " & _
            ",ACCNT_NAME" & _
            " ,LEFT(ACCNT_CODE ,1)" & _
            " ,1" & _
            " ,0" & _
            ",(SELECT isnull(MAX(ACCNT_CODE),'') FROM SSRFACC WHERE b.ACCNT_CODE LIKE rtrim(ACCNT_CODE) + '%' and b.ACCNT_CODE>ACCNT_CODE and SUN_DB =" & fn_SQLStr(mAcct) & " and len(rtrim(ACCNT_CODE))>=3)" & _
            ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM SSRFACC WHERE b.ACCNT_CODE LIKE rtrim(ACCNT_CODE) + '%' and b.ACCNT_CODE>ACCNT_CODE and SUN_DB =" & fn_SQLStr(mAcct) & " and len(rtrim(ACCNT_CODE))>=3)" & _
            ",(SELECT case when count(*)=0 then 1 else 0 end FROM SSRFACC WHERE ACCNT_CODE LIKE rtrim(b.ACCNT_CODE)  + '%' and ACCNT_CODE>b.ACCNT_CODE and SUN_DB =" & fn_SQLStr(mAcct) & " and len(rtrim(ACCNT_CODE))>=3)"

            sSQL &= " from SSRFACC b "
            sSQL &= " where b.SUN_DB =" & fn_SQLStr(mAcct) & " and len(rtrim(ACCNT_CODE))>=3"

            sSQL &= " order by 1"

            Dim rsData
            rs = CreateObject("ADODB.Connection")
            ' 3 is a client-side cursor, which makes recordCount available for the loop below; a
            ' CommandTimeout of 0 lets the query run without a time limit.
            rs.CursorLocation = 3
            rs.CommandTimeout = 0
            rs.open(m_sConn)

            rsData = rs.Execute(sSQL)
            dictData = CreateObject("scripting.dictionary")
            '行数
            dictData("rowCount") = 0

            '所有3级以下科目代码放入字典
            pAvi.xSetTipText("正在搜索科目余额...")
            Dim acct As String
            ' Rows are read by absolute position 1..recordCount, and rowCount ends equal to
            ' recordCount.
            For i = 1 To rsData.recordCount
                rsData.AbsolutePosition = i
                dictData("rowCount") = dictData("rowCount") + 1
                acct = Trim(IIf(IsDBNull(rsData.Fields.Item(0).Value), "", rsData.Fields.Item(0).Value))
                ' The row<i>col1 keys keep query order, so OnTranGLBal can later write balances
                ' back row by row.
                dictData("row" & i & "col" & 1) = acct
                dictData(acct & "_KMDM") = acct
                dictData(acct & "_QCYE") = 0
                dictData(acct & "_SJDM") = Trim(IIf(IsDBNull(rsData.Fields.Item(5).Value), "", rsData.Fields.Item(5).Value))
                dictData(acct & "_JC") = Trim(IIf(IsDBNull(rsData.Fields.Item(6).Value), "", rsData.Fields.Item(6).Value))
            Next
            rsData = Nothing
            rs = Nothing

        Else
            ' Accounts whose parent column is filled get the parent code plus "_" and the category
            ' as parent, at level 2; e.g. '1001' with category A1 gives '1001_A1'. The others are
            ' level 1 with no parent.
            sSQL = "select ACCNT_CODE " & _
            ",ACCNT_NAME" & _
            " ,LEFT(ACCNT_CODE ,1)" & _
            " ,1" & _
            " ,0" & _
            " ,case when rtrim(" & _
            colParent & _
            ")='' then '' else rtrim(" & colParent & _
            ")+" & fn_SQLStr("_" & strCATEGORY) & " end" & _
            " ,case when rtrim(" & colParent & ")='' then 1 else 2 end" & _
            " ,1"

            sSQL &= " from SSRFACC b "
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct)

            sSQL &= " union "

            ' Category codes from SSRFANV are added as level-1 accounts, with the same "_" +
            ' category suffix so child accounts can point to them.
            sSQL &= " select rtrim(CODE)+" & fn_SQLStr("_" & strCATEGORY) & ",NAME,left(CODE,1),1,0,'',1,0 "
            sSQL &= " from SSRFANV"
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct) & " and CATEGORY=" & fn_SQLStr(strCATEGORY)


            sSQL &= " union "

            ' Parent codes missing from SSRFANV for this category are added as extra level-1 rows:
            ' their code gets the suffix '_A3' and their name is the suffixed parent code.
            sSQL &= " select distinct rtrim(" & colParent & ")+'_A3'," & _
                " rtrim(" & colParent & ")+" & fn_SQLStr("_" & strCATEGORY) & "," & _
                "left(" & colParent & ",1),1,0,'',1,0  "
            sSQL &= " from SSRFACC b "
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct)
            sSQL &= " and rtrim(" & colParent & ")<>''"
            sSQL &= " and " & colParent & " not in (select rtrim(CODE) from SSRFANV"
            sSQL &= " where SUN_DB =" & fn_SQLStr(mAcct) & " and CATEGORY=" & fn_SQLStr(strCATEGORY) & ")"
            sSQL &= " order by 1"
        End If

        ' The account query is passed as SQL text to the export, whichever branch built it.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2,
                                mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function


        If pAvi.xStoped Then GoTo ExitFor
        pAvi.xAddStep()

        result = True
ExitFor:
        Return result
    End Function
    ''' <summary>
    ''' Exports balances. In the mode chosen by OnIsZZGLBal it writes, for every period in the
    ''' range, each account's opening balance and its debits and credits. Otherwise it writes one
    ''' opening balance per account as of BegPeriod, rolled up through dictData or exported
    ''' directly.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim result = False
        Dim rs, v, v1
        Dim i, iCount As Integer
        Dim acct As String
        Dim mBal As Double

        Dim rowCount As Integer

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' For each period i, the PERIOD key is CurYear*1000+i, e.g. CurYear 2023 and i 3 give
            ' 2023003.
            For i = BegPeriod To EndPeriod
                sSQL = "select a.ACCNT_CODE,"
                sSQL &= i & ","
                ' Rows are limited to PERIOD <= the current key, so summing everything except the
                ' current period gives the total before it; it is negated, like the other balance
                ' queries.
                sSQL &= " 0-SUM(case when b.PERIOD=" & CurYear * 1000 + i & " then 0 else b.AMOUNT end),"
                sSQL &= " 0,"
                sSQL &= " SUM(case when b.PERIOD=" & CurYear * 1000 + i & " and D_C='D' then 0-AMOUNT else 0 end),"
                sSQL &= " SUM(case when b.PERIOD=" & CurYear * 1000 + i & " and D_C='C' then AMOUNT else 0 end),"
                sSQL &= " 0,"
                sSQL &= " 0 "
                sSQL &= " from SSRFACC a"
                ' An account sums every ledger line whose code starts with its own code, so parent
                ' accounts include their children's lines.
                sSQL &= " left join " & fn_TBName("SALFLDG") & " b on rtrim(b.ACCNT_CODE) like rtrim(a.ACCNT_CODE) +'%'"
                sSQL &= " where a.SUN_DB =" & fn_SQLStr(mAcct)
                sSQL &= " and b.PERIOD <= " & CurYear * 1000 + i
                sSQL &= " group by a.ACCNT_CODE"
                sSQL &= " order by 1"

                ' The last argument is False only for the first period and True for later ones, so
                ' the first call is told apart from the calls that follow.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                        mFormInfo.MyP8Client, sSQL, pAvi, i <> BegPeriod) Then Exit Function
            Next
            If pAvi.xStoped Then GoTo ExitFor
            pAvi.xAddStep()
        Else
            ' With no parent column the export is built from dictData, so OnTranAccount must have
            ' run in the same export to fill it.
            If colParent = "" Then
                pAvi.xSetTipText("正在搜索科目余额...")

                rs = CreateObject("ADODB.Connection")
                rs.CursorLocation = 3
                rs.CommandTimeout = 0
                rs.open(m_sConn)

                sSQL = "select ACCNT_CODE,0-SUM(AMOUNT),0"
                sSQL &= " From " & fn_TBName("SALFLDG")

                sSQL &= " Where PERIOD >=1900000"
                ' Only lines before the first exported period count: BegPeriod 1 in 2023 means
                ' PERIOD < 2023001.
                sSQL &= " and PERIOD < " & CurYear * 1000 + BegPeriod
                sSQL &= " group by ACCNT_CODE"

                sSQL &= " having 0-SUM(AMOUNT)<>0"
                sSQL &= " order by 1"

                v = rs.Execute(sSQL)

                For i = 1 To v.recordCount
                    v.AbsolutePosition = i

                    acct = Trim(IIf(IsDBNull(v.Fields.Item(0).Value), "", v.Fields.Item(0).Value))
                    dictData(acct & "_QCYE") =
                       IIf(IsDBNull(v.Fields.Item(1).Value), 0, v.Fields.Item(1).Value)
                    ' The balance is taken once and added to every ancestor. For example, 50 on
                    ' '100101' (level 2, parent '1001') adds 50 to '1001'; the walk then stops,
                    ' because '1001' has no parent.
                    mBal = dictData(acct & "_QCYE")

                    ' The walk stops at a code with no parent or at level 1. A ledger code not in
                    ' the account list reads as empty from the dictionary, so its balance rolls up
                    ' nowhere and it has no row to be exported in.
                    Do While dictData(acct & "_SJDM") <> "" And dictData(acct & "_JC") <> 1
                        dictData(dictData(acct & "_SJDM") & "_QCYE") =
                                    dictData(dictData(acct & "_SJDM") & "_QCYE") + mBal
                        acct = dictData(acct & "_SJDM")
                    Loop

                Next
                v = Nothing
                rs = Nothing

                ' Fills columns 2 and 3 of every account row: the rolled-up opening balance, and
                ' 0.
                For i = 1 To dictData("rowCount")
                    acct = dictData("row" & i & "col" & 1)
                    dictData("row" & i & "col" & 2) = dictData(acct & "_QCYE")
                    dictData("row" & i & "col" & 3) = 0
                Next

                If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                     mFormInfo.MyP8Client, dictData, pAvi, False, iMaxProjectCount) Then GoTo ExitFor
                ' The dictionary is dropped after export, so a second balance export needs
                ' OnTranAccount to run again.
                dictData = Nothing
            Else
                ' With a parent column the same opening-balance query is exported directly,
                ' without any roll-up.
                sSQL = "select ACCNT_CODE,0-SUM(AMOUNT),0"
                sSQL &= " From " & fn_TBName("SALFLDG")

                sSQL &= " Where PERIOD >=1900000"
                sSQL &= " and PERIOD < " & CurYear * 1000 + BegPeriod
                sSQL &= " group by ACCNT_CODE"

                sSQL &= " having 0-SUM(AMOUNT)<>0"
                sSQL &= " order by 1"


                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                        mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then GoTo ExitFor
            End If

            If pAvi.xStoped Then GoTo ExitFor
            pAvi.xAddStep()
        End If

        result = True
ExitFor:
        Return result
    End Function
    ''' <summary>
    ''' Exports every ledger line of the chosen period range as a voucher line. The entry date is
    ''' reformatted, the period is cut to two digits and the amount is split into debit and credit
    ''' columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        ' ENTRY_DATE is expected as eight digits yyyymmdd and becomes yyyy-mm-dd by cutting it
        ' into parts of 4, 2 and 2 characters.
        sSQL = "select NULL,left(convert(varchar(10),ENTRY_DATE) ,4)+'-'+SUBSTRING(convert(varchar(10),ENTRY_DATE),5,2)+'-'+RIGHT(convert(varchar(10),ENTRY_DATE),2)"
        ' The last two digits of the seven-digit PERIOD are the period: 2023005 gives '05'.
        sSQL &= " ,right(convert(varchar(7),PERIOD),2)"
        sSQL &= " ,null"
        sSQL &= " ,JRNAL_NO"
        sSQL &= " ,0"
        sSQL &= " ,ACCNT_CODE"
        sSQL &= " ,DESCRIPTN"
        sSQL &= " ,case when D_C='D' then 0-AMOUNT else 0 end"
        sSQL &= " ,case when D_C='C' then AMOUNT else 0 end,0,0,NULL"
        sSQL &= " from " & fn_TBName("SALFLDG")

        ' Both ends are inclusive, e.g. periods 1..3 of 2023 cover 2023001 through 2023003.
        sSQL &= " where PERIOD between " & CurYear * 1000 + BegPeriod & " and " & CurYear * 1000 + EndPeriod

        ' Lines are sorted by period, then journal number, then date; column 4 is always null and
        ' does not affect the order.
        sSQL &= " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher,
                                   mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then GoTo ExitFor
        pAvi.xAddStep()

        Return True
ExitFor:

    End Function
    ''' <summary>
    ''' Runs the export for the current ledger. It copies year and range from the globals, writes
    ''' the define file, then runs each selected step in a fixed order. A failing step ends the run
    ''' before OnExportOK, and a runtime error is written to the export log, returning False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrFor
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        ' Files go to the temporary export path for this batch.
        MyBase.sExportPath = MyBase.sTmpExportPath
        iExportInfo = mArrExportInfo

        iMaxProjectCount = 0

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the number of periods, EndPeriod-BegPeriod+1, e.g. 1..12 gives 12.
        If Not mExportClass.xExportDefineFile(MyBase.m_ClsMenu, MyBase.sExportPath, mFormInfo.eDataBaseType, iExportInfo,
                                    EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            ' Account export must come before balances, because it sets colParent, strCATEGORY and
            ' dictData.
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        Return True
        Exit Function
ErrFor:
        Call clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description)
    End Function
    ''' <summary>
    ''' Tells whether the given file type is among the selected export file types, comparing its
    ''' numeric value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Appends the ledger code to the table name and brackets it, doubling any ']' inside; e.g.
    ''' SALFLDG with ledger 'AB1' gives [SALFLDGAB1], and an alias is added after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        sTableName = RTrim(sTableName)
        fn_TBName = "[" & Replace(sTableName & mAcct, "]", "]]") & "]"
        If sAliasName <> "" Then fn_TBName &= " " & sAliasName
    End Function

    ''' <summary>
    ''' Quotes a value as a SQL string literal, doubling apostrophes: O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function fn_SQLStr(ByVal sValue As String) As String
        Return "'" & Replace(sValue, "'", "''") & "'"
    End Function


    ''' <summary>
    ''' Returns the name of the user owning the ZAA010T table in the current database, or "" on
    ''' error.
    ''' </summary>
    Public Function sGetOwner() As String
        On Error GoTo ErrFor
        sGetOwner = ""
        Dim sSQL As String = "select sysusers.name from sysobjects ,sysusers Where sysobjects.uid = sysusers.uid and sysobjects.name ='ZAA010T'"
        Return xGetSQLValues(sSQL)
        Exit Function
ErrFor:
    End Function
    ''' <summary>
    ''' Runs the query on a separate client over m_sConn and returns its single value as a string;
    ''' empty results and errors both give "".
    ''' </summary>
    Private Function xGetSQLValues(ByVal sSQL As String) As String
        On Error GoTo ErrFor
        Dim rs As P8Client = New P8Client(m_DataBaseType)
        Dim str As String
        Dim sResult As String = ""
        rs.ConnectionString = m_sConn
        rs.CommandText = sSQL
        str = clsComm.xFormat(rs.GetValue, clsComm.iDataFormat.iString)

        If str <> "" Then Return str

        Return sResult
ErrFor:
        Return sResult
    End Function
End Class
