''' <summary>
''' Lists Oracle accounting sets in a tree, then exports the financial data of each checked set
''' (periods, project types, projects, accounts, opening balances and vouchers) through mExportClass
''' into files under sExportPath. OnLoadTree fills the tree from OnLoadAcct. Selecting a node
''' (OnLoadTreeItem) or running a transfer (OnTranProc, GetNode, iniTranPar) sets m_Curdbname and
''' the connection string, and the base class is then asked to run a batch per checked set.
''' OnMyTranProc drives the export steps in a fixed order, each gated by CheckExportFile and
''' advancing the shared pAvi progress bar. Every table name passes through fn_TBName, so
''' m_Curdbname must already name the right schema before any query is built. yeSQL is filled only
''' by OnTranAccount and reused by OnTranGLBal, so the account step has to run before the balance
''' step.
''' </summary>
Public Class frmYGGRISOra
    ''' <summary>
    ''' Form settings handed to the base class; it carries the database type and the MyP8Client used
    ''' by every export query.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Stays empty in the code shown here; OnTranTableProc passes it to the base as the single list
    ''' entry.
    ''' </summary>
    Dim m_sFile As String = ""
    ''---------------------------------------------
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These three take the module values once at construction and are refreshed at the start of
    ''' OnMyTranProc, so exports use the year and period chosen at run time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType '数据库类型    
    ''' <summary>
    ''' Replaced with mArrExportInfo again in OnMyTranProc before it is checked for the finance
    ''' flag.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Row count of the XTGLDXLX query in OnMyTranProc, passed to the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vProj As DataTable
    Dim m_sConn As String
    Dim m_DataConn As String
    ''' <summary>
    ''' Schema prefix that fn_TBName puts before every table. OnLoadTree sets it from column 0 of
    ''' each row, and OnLoadTreeItem and iniTranPar set it from column 3, which holds ZT_YHM or the
    ''' owner.
    ''' </summary>
    Dim m_Curdbname As String

    ''' <summary>
    ''' Opening-balance query text built by OnTranAccount and embedded again by OnTranGLBal; it is
    ''' empty until OnTranAccount runs.
    ''' </summary>
    Dim yeSQL As String = ""
    Public Overrides Sub OnP8Start(vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again below with the filled settings, so it
        ' sees Oracle as the only database type and finance as the only export kind.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle

        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' No search rows are offered; on error the handler returns the function's unset value.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo L0
        Dim pArr As New ArrayList
        Return pArr
L0:
        Return OnP8Search
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
        Return OnAutoSearch
    End Function


    ''' <summary>
    ''' The dbname list from the caller is ignored; the base receives a one-item list holding
    ''' m_sFile instead.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, v As Object)
        Dim vData As New ArrayList
        vData.Add(m_sFile)
        MyBase.OnTranTableProc(vData, v)
    End Sub


    ''' <summary>
    ''' Stops before any progress UI exists if the base input check fails. Otherwise it creates
    ''' pAvi, sets its step count from clsProStep, and walks the tree so that each checked set
    ''' starts a batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim proStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(proStep.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()

    End Function


    ''' <summary>
    ''' Clears the tree and adds one top-level node per account row. Column 1 becomes the node text
    ''' and the whole DataRow becomes the node Tag, which OnLoadTreeItem and GetNode later test for.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Me.TVItems.Nodes.Clear()
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim vTable As DataTable = Me.OnLoadAcct()
        ' An empty table means there was no connection input or no set was found; OnLoadAcct has
        ' already shown a message in the second case.
        If vTable.Rows.Count = 0 Then
            Exit Sub
        End If
        vTable.TableName = "AcctData"
        Dim NewVal As TreeNode
        For i As Integer = 0 To vTable.Rows.Count - 1
            NewVal = Me.TVItems.Nodes.Add(vTable.Rows(i).Item(1))
            NewVal.Tag = vTable.Rows(i) 'vTable帐套列表
            ' After the loop this holds column 0 of the last row, until a node is selected.
            m_Curdbname = vTable.Rows(i)(0)
            NewVal.ExpandAll()
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(e As TreeNode)
        On Error GoTo L0
        ' Only nodes tagged with a DataRow are account sets; any other node is ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            m_Curdbname = CType(vAcct(3), String)
            ' The node text has the form "code | name", so "0101 | Head Office" gives the company
            ' name "Head Office"; text without a bar is used whole.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            ' Years are loaded first because OnLoadYear reads options through fn_TBName, which
            ' needs the m_Curdbname set just above.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Builds the connection from the form fields and returns one row per account set with columns
    ''' code, display text, name and schema user. The rows come either from SYSCW.ST_YHZT or, in the
    ''' other collect style, from every schema owning a ZWITEMSYW table.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim pArr As New ArrayList

        Dim vProj As New DataTable, cSQL As String
        Dim vCas, vRet As New ArrayList
        ' Presets the return value to an empty table so the error handler at L0 also returns an
        ' empty table rather than Nothing.
        OnLoadAcct = vProj

        ' With neither a server name nor an IP typed in, no connection is tried and the empty
        ' table is returned.
        If Me.cobServer.Text = "" And Me.txtIP.Text = "" Then Return vProj

        ' Server mode passes only the server name; otherwise IP, instance and port are passed
        ' separately to build the Oracle connection string.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        If (mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct) Then
            cSQL = " select distinct DWDM"
            cSQL = cSQL & ",DWDM || '|' || DWMC "
            cSQL = cSQL & ",DWMC"
            cSQL = cSQL & ",ZT_YHM"
            cSQL = cSQL & " from SYSCW.ST_YHZT"
            cSQL = cSQL & " ORDER BY ZT_YHM"

            Me.mFormInfo.MyP8Client.CommandText = cSQL
            vProj = Me.mFormInfo.MyP8Client.GetDataTable()
        Else

            ' Each owner of a table named ZWITEMSYW is treated as one account set, so a schema
            ' without that table never appears.
            cSQL = " select OWNER "
            cSQL = cSQL & " from ALL_TABLES"
            cSQL = cSQL & " where upper(TABLE_NAME) ='ZWITEMSYW'"
            cSQL = cSQL & " order by OWNER "
            Me.mFormInfo.MyP8Client.CommandText = cSQL
            vProj = Me.mFormInfo.MyP8Client.GetDataTable()
            Dim vProj1 As New DataTable
            vProj1.Columns.Add("sDWDM")
            vProj1.Columns.Add("sShow")
            vProj1.Columns.Add("sDWMC")
            vProj1.Columns.Add("ZT_YHM")
            For i = 0 To vProj.Rows.Count - 1
                ' Runs one extra query per owner, reading the HSDWMC parameter from that owner's
                ' XTCS table; GetSQLValues returns an empty string when the query fails or finds
                ' nothing.
                cSQL = "select CSZ from " & vProj.Rows(i).Item(0) & ".XTCS where CSMC='HSDWMC'"
                Dim sName As String = GetSQLValues(m_sConn, cSQL)

                Dim sID As String = vProj.Rows(i).Item(0)
                Dim sDBMC As String
                Dim sDBDM As String
                ' The owner is used as the name when no value is found: owner "ABC" with name "X"
                ' shows "ABC | X", and with no name it shows "ABC | ABC".
                sDBMC = sID & " | " & IIf(Not sName = "", sName, sID)
                sDBDM = IIf(Not sName = "", sName, sID)

                Dim sUserName As String
                sUserName = vProj.Rows(i).Item(0)
                vProj1.Rows.Add(sID, sDBMC, sDBDM, sUserName)
            Next
            vProj = vProj1
        End If

        If IsNothing(vProj) OrElse vProj.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
            Return vProj
        End If

        Return vProj
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcct
    End Function
    ''' <summary>
    ''' Recursively visits the tree. A checked node with no children and a DataRow tag starts
    ''' iniTranPar; every other node is searched for children. The result is True only when a match
    ''' is found at this level, since the recursive results are discarded.
    ''' </summary>
    Private Function GetNode(e) As Boolean
        For Each n As TreeNode In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the form at one checked account set by setting the schema, the company name and a
    ''' freshly built connection string, then asks the base to run a batch for it.
    ''' </summary>
    Private Function iniTranPar(e As TreeNode) As Boolean
        vAcct = e.Tag
        m_Curdbname = vAcct(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' The year range comes from the XT_StartYear and XT_MaxYear options of the current schema. A
    ''' missing or non-positive value falls back to twenty years before or five years after the
    ''' current year.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Dim iCurStartYear, iCurEndYear As Integer
        MyBase.OnLoadYear(0, 0)

        iCurStartYear = CommLib.clsComm.xFormat(fn_Option("XT_StartYear"), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        iCurEndYear = CommLib.clsComm.xFormat(fn_Option("XT_MaxYear"), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)

        If iCurStartYear <= 0 Then iCurStartYear = Year(Today()) - 20
        If iCurEndYear <= 0 Then iCurEndYear = Year(Today()) + 5

        MyBase.OnLoadYear(iCurStartYear, iCurEndYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Periods are always the twelve months; the values are assigned to the module-level iBegPeriod
    ''' and iEndPeriod, not to the BegPeriod and EndPeriod fields.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        Dim iBegYear, iEndYear As Integer
        Dim arr As New ArrayList()
        MyBase.OnLoadPeriod(Nothing)

        iBegYear = Me.mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        ' Runs for i from 0 to 11, adding "01" through "12" with zero padding.
        For i As Integer = 0 To iEndPeriod - iBegPeriod
            arr.Add(Format(iBegPeriod + i, "00"))
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim cSQL As String = ""
        Dim bl As Boolean = False
        ' Exports twelve monthly periods for CurYear; a failed export leaves the result False, so
        ' OnMyTranProc stops.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' Each export step follows the same pattern: stop if the user cancelled, otherwise advance
        ' the progress bar once and report success.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bl = True
        OnTranPeriod = bl
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim cSQL As String = ""
        Dim bl As Boolean = False

        cSQL = ""
        ' The query is left empty here, so the export class decides what the project-type file
        ' contains.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, cSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bl = True
        OnTranProjectType = bl
    End Function

    Private Function OnTranProject() As Boolean
        Dim cSQL As String = ""
        Dim bl As Boolean = False

        cSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, cSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bl = True
        OnTranProject = bl
    End Function

    ''科目

    Private Function OnTranAccount() As Boolean
        Dim cSQL As String = ""
        Dim bl As Boolean = False
        Dim lCount As Long

        cSQL = ""
        '期初余额(sum) 
        yeSQL = "SELECT KM.CODE ,SUM(YE.QCYE) AS QCYE ,0 AS QCSL"
        yeSQL = yeSQL & " FROM ("
        yeSQL = yeSQL & " SELECT B.CODE ,SUM(A.TMONTHJ0-A.TMONTHD0) as QCYE"
        yeSQL = yeSQL & " FROM " & fn_TBName("ZWKMHZB" & CurYear, "") & " A,"
        yeSQL = yeSQL & fn_TBName("ZWITEMSYW", "") & " B"
        yeSQL = yeSQL & " WHERE A.KMID=B.IID"
        yeSQL = yeSQL & " AND A.YWLXID='0001'"
        yeSQL = yeSQL & " AND A.DXID IS NULL"
        yeSQL = yeSQL & " AND NVL(RANGED,0)=0"
        ' An item counts only if it is valid on 1 January of CurYear, with ETIME treated as
        ' exclusive by the minus one day.
        yeSQL = yeSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN B.STIME AND B.ETIME - 1 "
        yeSQL = yeSQL & " AND B.LEAF=1"
        yeSQL = yeSQL & " AND A.BZXZ=2"
        yeSQL = yeSQL & " GROUP BY B.CODE ) YE ," & fn_TBName("ZWITEMSYW", "") & " KM"
        yeSQL = yeSQL & " WHERE KM.LEAF=0"
        yeSQL = yeSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN KM.STIME AND KM.ETIME - 1 "
        ' Rolls leaf balances up by code prefix, so leaf "100101" adds into parent "1001" because
        ' it matches "1001%".
        yeSQL = yeSQL & " AND YE.CODE LIKE KM.CODE || '%'"
        yeSQL = yeSQL & " GROUP BY KM.CODE"
        yeSQL = yeSQL & " UNION "
        yeSQL = yeSQL & " SELECT B.CODE ,SUM(A.TMONTHJ0-A.TMONTHD0) as QCYE ,0 AS QCSL"
        yeSQL = yeSQL & " FROM " & fn_TBName("ZWKMHZB" & CurYear, "") & " A,"
        yeSQL = yeSQL & fn_TBName("ZWITEMSYW", "") & " B"
        yeSQL = yeSQL & " WHERE A.KMID=B.IID "
        yeSQL = yeSQL & " AND A.YWLXID='0001'"
        yeSQL = yeSQL & " AND A.DXID IS NULL "
        yeSQL = yeSQL & " AND NVL(RANGED,0)=0 "
        yeSQL = yeSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN B.STIME AND B.ETIME - 1 "
        yeSQL = yeSQL & " AND B.LEAF=1"
        yeSQL = yeSQL & " AND A.BZXZ=2"
        yeSQL = yeSQL & " GROUP BY B.CODE"
        yeSQL = yeSQL & " UNION "
        yeSQL = yeSQL & " SELECT B.CODE||C.ZDDM ,A.TMONTHJ0-A.TMONTHD0 ,0 AS QCSL"
        yeSQL = yeSQL & " FROM " & fn_TBName("ZWKMHZB" & CurYear, "A")
        yeSQL = yeSQL & " , " & fn_TBName("ZWITEMSYW", "B")
        yeSQL = yeSQL & " , " & fn_TBName("XTGLYWZD", "C")
        yeSQL = yeSQL & " WHERE A.KMID=B.IID "
        yeSQL = yeSQL & " AND A.YWLXID<>'0001'"
        yeSQL = yeSQL & " AND A.DXID IS NULL "
        yeSQL = yeSQL & " AND NVL(RANGED,0)=0 "
        yeSQL = yeSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN B.STIME AND B.ETIME - 1 "
        yeSQL = yeSQL & " AND B.LEAF=1 "
        yeSQL = yeSQL & " AND A.YWLXID=C.YWLXID "
        yeSQL = yeSQL & " AND A.ZDBH=C.ZDBH"
        yeSQL = yeSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN C.STIME AND NVL(C.ETIME,TO_DATE('3000-01-01','YYYY-MM-DD')) - 1"
        yeSQL = yeSQL & " AND A.BZXZ = 2"
        yeSQL = yeSQL & " AND (C.YWTX1=50 OR C.YWTX2=50)"


        ' Set of all codes valid at the start of the year, both the leaf code plus ZDDM detail
        ' codes and the plain item codes. It is inlined three times below to find parents, levels
        ' and children by prefix.
        Dim strCodeTemp As String
        strCodeTemp = "SELECT Z.CODE || YWZD.ZDDM AS CODE"
        strCodeTemp = strCodeTemp & " FROM " & fn_TBName("XTGLYWZD") & " YWZD ,"
        strCodeTemp = strCodeTemp & fn_TBName("XTCAC") & " S ,"
        strCodeTemp = strCodeTemp & fn_TBName("ZWITEMSYW") & " Z"
        strCodeTemp = strCodeTemp & " WHERE Z.LEAF = 1 AND S.KMID = Z.IID AND S.YWLX = YWZD.YWLXID "
        ' Wrapping both sides in commas makes RZDBH "3,12" match ZDBH 12 through ",12," while
        ' never matching ZDBH 1 by accident.
        strCodeTemp = strCodeTemp & " AND INSTR(',' || RTRIM(S.RZDBH) || ',', ',' || TRIM(CAST(YWZD.ZDBH AS VARCHAR2(10))) || ',') > 0 "
        strCodeTemp = strCodeTemp & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN Z.STIME(+) AND Z.ETIME(+) - 1 "
        strCodeTemp = strCodeTemp & " UNION "
        strCodeTemp = strCodeTemp & " SELECT CODE FROM " & Me.fn_TBName("ZWITEMSYW")
        strCodeTemp = strCodeTemp & " WHERE TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN STIME(+) AND ETIME(+) - 1"

        ' Direction is -1 only for a negative opening balance; a positive balance and a missing
        ' one (null from the left join) both give 1.
        cSQL = "SELECT KM.CODE,KM.NAME,KM.KMXZ,CASE WHEN YE.QCYE < 0 THEN -1 ELSE 1 END AS KMFX"
        cSQL = cSQL & " ,KM.KMHS"
        ' Parent code is the greatest proper prefix found. For "100101" with prefixes "1" and
        ' "1001" that is "1001", because a longer prefix of the same code sorts higher.
        cSQL = cSQL & " ,(SELECT MAX(CODE) FROM ("
        cSQL = cSQL & strCodeTemp
        cSQL = cSQL & " ) V WHERE KM.CODE LIKE CODE || '%' AND CODE <> KM.CODE) AS SJKM "
        ' Level is the number of proper prefixes plus one, so "100101" under "1" and "1001" gets
        ' level 3.
        cSQL = cSQL & " ,(SELECT COUNT(CODE)+1 FROM ("
        cSQL = cSQL & strCodeTemp
        cSQL = cSQL & " ) V WHERE KM.CODE LIKE CODE || '%' AND CODE <> KM.CODE) AS KMJC "
        ' Marks a code as detail (1) when no other code starts with it, and as 0 otherwise.
        cSQL = cSQL & " ,DECODE((SELECT COUNT(CODE) FROM ("
        cSQL = cSQL & strCodeTemp
        cSQL = cSQL & " ) V WHERE CODE LIKE KM.CODE || '%' AND CODE <> KM.CODE),0,1,0) AS SFMX "
        cSQL = cSQL & " FROM ("
        cSQL = cSQL & " SELECT Z.CODE || YWZD.ZDDM AS CODE"
        ' In Oracle an empty string is NULL and DECODE treats NULLs as equal, so a blank ZDDM
        ' takes the item caption; otherwise the name follows ZDFX.
        cSQL = cSQL & " ,DECODE(TRIM(YWZD.ZDDM),'',Z.CAPTION"
        cSQL = cSQL & " ,DECODE(YWZD.ZDFX,1,YWZD.ZDNAMEJ,3,YWZD.TITLE,4,YWZD.TITLE,YWZD.ZDNAMED)) NAME"
        cSQL = cSQL & " ,SUBSTR(Z.CODE,1,1) AS KMXZ"
        cSQL = cSQL & " ,1 AS KMFX"
        cSQL = cSQL & " ,0 AS KMHS"
        cSQL = cSQL & " FROM " & fn_TBName("XTGLYWZD") & " YWZD"
        cSQL = cSQL & " ," & fn_TBName("XTCAC") & " S"
        cSQL = cSQL & " ," & fn_TBName("ZWITEMSYW") & " Z"
        cSQL = cSQL & " WHERE Z.LEAF = 1 "
        cSQL = cSQL & " AND S.KMID = Z.IID"
        cSQL = cSQL & " AND S.YWLX = YWZD.YWLXID "
        cSQL = cSQL & " AND INSTR(',' || RTRIM(S.RZDBH) || ',', ',' || TRIM(CAST(YWZD.ZDBH AS VARCHAR2(10))) || ',') > 0 "
        cSQL = cSQL & " AND TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN Z.STIME(+) AND Z.ETIME(+) - 1 "
        cSQL = cSQL & " UNION "
        cSQL = cSQL & " SELECT CODE"
        ' Name is the caption column matching ITEMLEVEL 1 to 10, falling back to CAPTION for any
        ' other level.
        cSQL = cSQL & " ,DECODE(ITEMLEVEL,1,CAP1,2,CAP2,3,CAP3,4,CAP4,5,CAP5,6,CAP6,7,CAP7,8,CAP8,9,CAP9,10,CAP10,CAPTION) "
        cSQL = cSQL & " ,SUBSTR(CODE,1,1)"
        cSQL = cSQL & " ,1"
        cSQL = cSQL & " ,0"
        cSQL = cSQL & " FROM " & fn_TBName("ZWITEMSYW")
        cSQL = cSQL & " WHERE TO_DATE('" & CurYear & "-01-01', 'YYYY-MM-DD') BETWEEN STIME(+) AND ETIME(+) - 1"
        cSQL = cSQL & " ) KM"
        ' Left join, so accounts without an opening balance are still exported.
        cSQL = cSQL & " LEFT JOIN ( "
        cSQL = cSQL & yeSQL
        cSQL = cSQL & " ) YE "
        cSQL = cSQL & " ON KM.CODE = YE.CODE"
        cSQL = cSQL & " ORDER BY 1"

        ' Written as the iExportAccount2 file type, while OnMyTranProc gates this step on
        ' iExportAccount.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, cSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bl = True
        OnTranAccount = bl
    End Function

    ''' <summary>
    ''' Skips the export but still returns True when the base reports balances are handled
    ''' elsewhere; otherwise it exports yeSQL rows.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim cSQL As String = ""
        Dim bl As Boolean = False

        cSQL = ""
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            cSQL = ""
        Else
            ' Balances are written as absolute values; the sign is carried separately by KMFX in
            ' the account export.
            cSQL = "SELECT YE.CODE,ABS(YE.QCYE),ABS(YE.QCSL) "
            cSQL = cSQL & " FROM ("
            cSQL = cSQL & yeSQL
            cSQL = cSQL & " ) YE "
            cSQL = cSQL & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, cSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        bl = True
        OnTranGLBal = bl
    End Function


    Private Function OnTranGLVoucher() As Boolean
        Dim bl As Boolean = False
        Dim cSQL As String = ""
        cSQL = ""
        cSQL = "SELECT ' ' AS ID"
        cSQL = cSQL & " ,B.TTIME"
        ' The accounting period is the two-digit month of the voucher time.
        cSQL = cSQL & " ,TO_CHAR(B.TTIME,'MM') AS KJQJ"
        cSQL = cSQL & " ,C.CODENAME PZLB"
        cSQL = cSQL & " ,B.CODE2 PZH"
        cSQL = cSQL & " ,0 AS FJS"
        cSQL = cSQL & " ,D.CODE || G.ZDDM KMDM"
        cSQL = cSQL & " ,A.SUMMARY ZY"
        ' TMONEYF goes into the JFJE column when BZJD is 0 and into the dFJE column when it is 1;
        ' the other column gets 0.
        cSQL = cSQL & " ,DECODE(A.BZJD,0,A.TMONEYF,0) JFJE"
        cSQL = cSQL & " ,DECODE(A.BZJD,1,A.TMONEYF,0) dFJE"
        cSQL = cSQL & " ,0 AS JFSL"
        cSQL = cSQL & " ,0 AS DFSL"
        cSQL = cSQL & " ,' ' AS ZDR"

        cSQL = cSQL & " FROM " & fn_TBName("XTBILLMX" & CurYear) & " A"
        cSQL = cSQL & " , " & fn_TBName("XTBILL" & CurYear) & " B"
        cSQL = cSQL & " , " & fn_TBName("XTCODENAME") & " C"
        cSQL = cSQL & " , " & fn_TBName("ZWITEMSYW") & " D"
        cSQL = cSQL & " , " & fn_TBName("XTSEARCHGLYWZD") & " E"
        cSQL = cSQL & " , " & fn_TBName("XTYHXX") & " F"
        cSQL = cSQL & " , " & fn_TBName("ZWGLYWZD") & " G "

        cSQL = cSQL & " WHERE A.BILLID = B.BILLID "
        cSQL = cSQL & " AND B.CODEID = C.CODEID"
        cSQL = cSQL & " AND B.TYPEID = C.TYPEID"
        cSQL = cSQL & " AND A.KMID = D.IID "
        cSQL = cSQL & " AND D.LEAF = 1 "
        cSQL = cSQL & " AND NVL(B.RANGED, 0) = 0 "
        cSQL = cSQL & " AND B.TTIME BETWEEN D.STIME AND D.ETIME - 1 "

        cSQL = cSQL & " AND A.YHDMF = F.YHDM"
        cSQL = cSQL & " AND E.MKJC = 'XT'"
        cSQL = cSQL & " AND A.YWLXID = E.YWLXID"
        cSQL = cSQL & " AND A.MONEYTYPE = E.ZDNAME"

        cSQL = cSQL & " AND E.YWLXID=G.YWLXID"
        cSQL = cSQL & " AND E.ZDBH = G.ZDBH"
        cSQL = cSQL & " AND A.BZTOTAL=2"
        ' The month is filtered as a two-digit string; padding keeps the text comparison correct,
        ' since "2" would sort above "12" but "02" does not.
        cSQL = cSQL & " AND TO_CHAR(B.TTIME,'yyyy')='" & CurYear & "'"
        cSQL = cSQL & " AND TO_CHAR(B.TTIME,'mm') between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        cSQL = cSQL & " ORDER BY 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, cSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bl = True
        OnTranGLVoucher = bl

    End Function


    ''' <summary>
    ''' Main export run. It refreshes year, period and path, counts the project types valid across
    ''' the whole range, writes the definition file, then runs each requested finance export. On any
    ''' error it logs and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        Dim bl As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ''项目信息表
        Dim pSysClient As New CommLib.P8Client(m_DataBaseType)
        Dim cSQL As String = "select DXLXID "
        cSQL = cSQL & ",DXLXNAME "
        cSQL = cSQL & " from " & fn_TBName("XTGLDXLX ", "")
        ' A project type is kept only if it starts on or before the first day of BegPeriod and
        ' ends on or after the last day of EndPeriod, or has no end.
        cSQL = cSQL & " where stime <= TO_DATE('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "','YYYY-MM-DD')"
        cSQL = cSQL & " and  (etime >= TO_DATE('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "','YYYY-MM-DD') or etime is null)"
        cSQL = cSQL & " order by 1"

        pSysClient.ConnectionString = m_sConn
        pSysClient.CommandText = cSQL
        vProj = pSysClient.GetDataTable
        iMaxProjectCount = vProj.Rows.Count
        pAvi.xSetTipText("正在创建主文件...")
        ' Period count is EndPeriod - BegPeriod + 1, for example 12 for periods 1 to 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ''在这儿造表
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        Return True
L0:
        ' Reached on any runtime error; the reason is written to the log in the export folder and
        ' the function returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Tells whether the user asked for the given export file type, by looking it up in the shared
    ''' mArrExportFileType list.
    ''' </summary>
    Public Function CheckExportFile(i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs a single-value query on a new client for the given connection. DBNull, an empty value
    ''' and any error all come back as an empty string.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0
        Dim pCmd As New CommLib.P8Client(m_DataBaseType), sValue As String = ""
        GetSQLValues = ""

        pCmd.ConnectionString = sConn
        pCmd.CommandText = sSQL
        sValue = IIf(pCmd.GetValue Is DBNull.Value, "", pCmd.GetValue)
        If Not sValue = "" Then
            Return sValue
        End If

        Return GetSQLValues
L0:
        Return GetSQLValues
    End Function

    ''' <summary>
    ''' On Oracle, prefixes the current schema and appends the alias after a space: "XTCS" with
    ''' schema "ABC" gives "ABC.XTCS", and alias "A" gives "ABC.XTCS A".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = IIf(mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle, m_Curdbname & "." & sTableName, sTableName)
        If Not sAliasName = "" Then fn_TBName = fn_TBName & " " & sAliasName
        Return fn_TBName
    End Function

    ''' <summary>
    ''' Reads one CSZ value for the given CSMC key from the current schema's XTCS; an empty result
    ''' means the option is missing.
    ''' </summary>
    Private Function fn_Option(ByVal sKey As String) As String
        Dim sSQL As String = "select CSZ from " & fn_TBName("XTCS") & " where CSMC = '" & sKey & "'"
        Return GetSQLValues(m_sConn, sSQL)
    End Function


End Class
