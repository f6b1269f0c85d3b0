' Exports financial data from the Oracle schemas of a legacy accounting system into transfer
' files, one pass per account set the user checks in the tree. OnLoadTree fills the tree from
' OnLoadAcct, and selecting a node sets the schema owner and reloads the year and period lists.
' OnTranProc walks the checked nodes, and iniTranPar points m_Curdbname and the connection at each
' set before handing off to the base OnTranBatch. OnMyTranProc then loads the project types once
' into vProj and iMaxProjectCount, which fix the column count of the project, account and balance
' queries. Each step stops the run on failure or when the progress dialog is stopped.
Option Explicit On
Public Class frmYGFMIS
#Region "全局变量定义"
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
#End Region
    ''' <summary>
    ''' Row of the account set being handled, taken from a tree node's Tag; column 3 gives the
    ''' schema owner.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress dialog created in OnTranProc and shared by every export step, so OnMyTranProc
    ''' depends on it existing.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of project types active over the whole period; it fixes how many project columns the
    ''' account and balance queries emit.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vProj As DataTable
    ''' <summary>
    ''' Connection string rebuilt from the login fields in OnLoadAcct and iniTranPar; GetSQLValues
    ''' and OnMyTranProc open their own clients on it.
    ''' </summary>
    Private m_sConn As String
    Private m_DataConn As String
    ''' <summary>
    ''' Schema owner that fn_TBName prefixes to every table name.
    ''' </summary>
    Private m_Curdbname As String

    ''' <summary>
    ''' Copies the shared year, period and export-selection values at construction; OnMyTranProc
    ''' copies them again so later changes are used.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        '此调用是设计器所必需的。
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' The base is started once with Nothing and again after mFormInfo is set to database
    ''' collection, Oracle only and financial export only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo Err_Handle
        OnP8Search = New ArrayList
        Exit Function
Err_Handle:
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle
        OnAutoSearch = False
        Exit Function
Err_Handle:
    End Function
    ''' <summary>
    ''' The dbname list passed in is ignored; the base gets a one-element list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arr As New ArrayList
        arr.Add(m_sFile)
        MyBase.OnTranTableProc(arr, v)
    End Sub
    ''' <summary>
    ''' Runs only when OnCheckInput passes; the step count for the single progress bar comes from
    ''' clsProStep.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        ' Exports each checked account set in turn, then lets the base finish the batch.
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Builds one flat top-level node per account set, with the row as its Tag; an empty account
    ''' list leaves the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Handle
        TVItems.Nodes.Clear()

        m_DataBaseType = mFormInfo.eDataBaseType  '数据库类型

        Dim tb As DataTable = OnLoadAcct()
        If tb.Rows.Count = 0 Then
            Exit Sub
        End If
        tb.TableName = "AcctData"
        Dim i As Integer
        For i = 0 To tb.Rows.Count - 1
            ' Column 1 is the display text "code|name", which OnLoadTreeItem and iniTranPar split
            ' on "|".
            Dim oNode As TreeNode = TVItems.Nodes.Add(tb.Rows(i)(1))
            oNode.Tag = tb.Rows(i)
            m_Curdbname = tb.Rows(i)(0)
            oNode.ExpandAll()
        Next
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow change the current set; the company name is the trimmed
    ''' text after the first "|", or the whole text when there is none.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err_Handle
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag   '数据库信息
            m_Curdbname = vAcct(3)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            ' Year and period lists are reloaded because their limits come from the XTCS table of
            ' the newly chosen owner.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        Exit Sub
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Returns an empty table when both the server and the IP box are blank. On an error the
    ''' message is shown and the empty table assigned at the start is returned.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo Err_Handle
        Dim i As Integer
        Dim v As New ArrayList

        Dim tb As New DataTable
        Dim vData As New ArrayList

        OnLoadAcct = tb
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function
        ' bolConWithServer picks a connection by server name alone; otherwise IP, instance and
        ' port are used.
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim sSql As String
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            ' Account-set mode lists the sets from SYSCW.ST_YHZT, where ZT_YHM is the schema owner
            ' read later as column 3.
            sSql = " select distinct DWDM"
            sSql = sSql & ",DWDM || '|' || DWMC "
            sSql = sSql & ",DWMC"
            sSql = sSql & ",ZT_YHM"
            sSql = sSql & " from SYSCW.ST_YHZT"
            sSql = sSql & " ORDER BY ZT_YHM"
            mFormInfo.MyP8Client.CommandText = sSql
            tb = mFormInfo.MyP8Client.GetDataTable
        Else
            ' Otherwise every owner that has an XTCS table counts as an account set.
            sSql = " select OWNER "
            sSql = sSql & " from ALL_TABLES"
            sSql = sSql & " where upper(TABLE_NAME) ='XTCS'"
            sSql = sSql & " order by OWNER "
            mFormInfo.MyP8Client.CommandText = sSql
            tb = mFormInfo.MyP8Client.GetDataTable
            Dim tb_New As New DataTable
            tb_New.Columns.Add("sDWDM")
            tb_New.Columns.Add("sShow")
            tb_New.Columns.Add("sDWMC")
            tb_New.Columns.Add("ZT_YHM")
            For i = 0 To tb.Rows.Count - 1
                ' The name comes from the owner's own XTCS row HSDWMC; GetSQLValues gives "" when
                ' the row or table is missing, and the owner is then shown twice, e.g. owner X
                ' with no name gives "X | X".
                sSql = "select CSZ from " & tb.Rows(i)(0) & ".XTCS where CSMC='HSDWMC'"
                Dim sName As String = GetSQLValues(m_sConn, sSql)
                Dim sOwer As String = tb.Rows(i)(0)
                Dim sdispName As String = sOwer & " | " & IIf(sName <> "", sName, sOwer)
                Dim sDisp As String = IIf(sName <> "", sName, sOwer)
                Dim sTablename As String = tb.Rows(i)(0)
                ' Same four-column layout as the account-set query, so column 3 is again the
                ' schema owner.
                tb_New.Rows.Add(New Object() {sOwer, sdispName, sDisp, sTablename})
            Next
            tb = tb_New
        End If

        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
        End If

        OnLoadAcct = tb
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Recursive walk over a TreeView or TreeNode, both of which expose Nodes. Only checked leaf
    ''' nodes tagged with a DataRow are exported; every other node is searched through its children,
    ''' so an unchecked leaf does nothing.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim v As TreeNode
        For Each v In e.Nodes
            If v.Checked AndAlso v.Nodes.Count = 0 AndAlso v.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(v)
            Else
                GetNode(v)
            End If
        Next
    End Function
    ''' <summary>
    ''' Repeats OnLoadTreeItem's owner and company-name setup for the node, then rebuilds the
    ''' connection from the current login fields so that each set in a batch uses the same
    ''' credentials.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag   '数据库信息
        m_Curdbname = vAcct(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The base batch run works with the owner and connection just set.
        OnTranBatch()
    End Function
    ''' <summary>
    ''' The base is first called with 0,0 and then with the range from the XT_StartYear and
    ''' XT_MaxYear settings. A missing or non-positive setting falls back to 20 years before the
    ''' current year or 5 years after it.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo Err_Handle
        MyBase.OnLoadYear(0, 0)
        Dim iMinYear As Integer
        iMinYear = CommLib.clsComm.xFormat(fn_Option("XT_StartYear"), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        Dim MaxYear As Integer = CommLib.clsComm.xFormat(fn_Option("XT_MaxYear"), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        If iMinYear <= 0 Then iMinYear = Year(Today) - 20
        If MaxYear <= 0 Then MaxYear = Year(Today) + 5
        MyBase.OnLoadYear(iMinYear, MaxYear)
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Always offers the twelve periods "01" to "12", and also resets the shared iBegPeriod and
    ''' iEndPeriod to 1 and 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Handle
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        Dim iYear As Integer = mFormInfo.iBegYear

        iBegPeriod = 1
        iEndPeriod = 12
        Dim i As Integer
        For i = 0 To iEndPeriod - iBegPeriod
            arr.Add(Format(iBegPeriod + i, "00"))
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
Err_Handle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Writes the period file as 12 accounting periods of CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        If mExportClass.xExportPeriod( _
          sExportPath, _
          CommLib.clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, _
          pAvi, mFormInfo.MyP8Client) = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' A project type is exported only when it is valid over the whole range: started by the first
    ''' day of BegPeriod and not ended before the last day of EndPeriod. This is the same filter
    ''' OnMyTranProc uses for vProj, so the types exported match the project columns used later.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        sSql = "select DXLXID "
        sSql = sSql & ",DXLXNAME "
        sSql = sSql & " from " & fn_TBName("XTGLDXLX ", "")
        sSql = sSql & " where stime <= TO_DATE('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "','YYYY-MM-DD')"
        sSql = sSql & " and  (etime >= TO_DATE('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "','YYYY-MM-DD') or etime is null)"
        sSql = sSql & " order by 1"
        If mExportClass.xExport_ToFile( _
          sExportPath, _
          CommLib.clsExportTran.eExportFileType.iExportProjectType, _
            mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Builds one SELECT per project type over that type's own table XTGLDX&lt;id&gt;, joined with
    ''' UNION ALL. With types 01 and 02 it reads XTGLDX01 and XTGLDX02, ordered by type id and then
    ''' object id.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranProject = False
        sSql = ""
        For i = 0 To iMaxProjectCount - 1
            If i <> 0 Then
                sSql = sSql & vbCrLf & " union all " & vbCrLf
            End If
            ' A DBNull type id becomes "", which yields table XTGLDX.
            Dim sProj As String = IIf(vProj.Rows(i)(0) Is DBNull.Value, "", vProj.Rows(i)(0))
            sSql = sSql & " select '" & sProj & "'"
            sSql = sSql & ",DXID "
            ' Full name is the base name followed by its extension.
            sSql = sSql & ",nvl(DXMC,'') || nvl(DXMCEXT,'')"
            sSql = sSql & ",'',1,1 "
            sSql = sSql & " from " & fn_TBName("XTGLDX" & sProj, "")
        Next

        ' With no project type the query stays empty and the project file has no records.
        If iMaxProjectCount > 0 Then sSql = sSql & vbCrLf & " order by 1,2"
        If mExportClass.xExport_ToFile( _
          sExportPath, _
          CommLib.clsExportTran.eExportFileType.iExportProject, _
          mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    ''' <summary>
    ''' One row per account valid over the period. The caption is the column for the account's
    ''' level, CAP1 to CAP10, or CAPTION when the level is outside 1 to 10; the category is the
    ''' first character of CODE.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranAccount = False
        sSql = "SELECT CODE"

        sSql = sSql & ",case "
        sSql = sSql & " when itemlevel=1 then CAP1 "
        sSql = sSql & " when itemlevel=2 then CAP2 "
        sSql = sSql & " when itemlevel=3 then CAP3 "
        sSql = sSql & " when itemlevel=4 then CAP4 "
        sSql = sSql & " when itemlevel=5 then CAP5 "
        sSql = sSql & " when itemlevel=6 then CAP6 "
        sSql = sSql & " when itemlevel=7 then CAP7 "
        sSql = sSql & " when itemlevel=8 then CAP8 "
        sSql = sSql & " when itemlevel=9 then CAP9 "
        sSql = sSql & " when itemlevel=10 then CAP10 "
        sSql = sSql & " else CAPTION end "

        sSql = sSql & ",substr(CODE,1,1)"
        ' Direction is 1 only for KMFX 'j'; any other value, including NULL, gives -1.
        sSql = sSql & ",case when KMFX='j' then 1 else -1 end"
        sSql = sSql & ",2"
        For i = 0 To iMaxProjectCount - 1
            Dim sProj As String = IIf(vProj.Rows(i)(0) Is DBNull.Value, "", vProj.Rows(i)(0))
            ' One column per project type, in vProj order: the type id when ZW_FZHS_KM links this
            ' account to that type for the same year, else NULL.
            sSql = sSql & ",(select ID from " & fn_TBName("ZW_FZHS_KM", "") & " where NF=k.NF and KMNO=k.KMNO and ID ='" & sProj & "')"
        Next
        sSql = sSql & " from " & fn_TBName("zwitemsyw k", "")
        sSql = sSql & " where stime <= TO_DATE('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "','YYYY-MM-DD')"
        sSql = sSql & " and  (etime >= TO_DATE('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "','YYYY-MM-DD') or etime is null)"
        sSql = sSql & " order by 1"
        If mExportClass.xExport_ToFile( _
          sExportPath, _
          CommLib.clsExportTran.eExportFileType.iExportAccount, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Skips the export and reports success when OnIsZZGLBal says so. Otherwise it exports the
    ''' nonzero opening balances of period BegPeriod, plain account totals first, then the
    ''' project-level balances of each type.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim sDxid As String
        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            OnTranGLBal = True
            Exit Function
        End If

        ' The first branch gives KMID followed by one NULL per project type. Each later branch
        ' gives KMNO, then CODE in its own type's column and NULL in the others. With 2 types both shapes are 5 columns
        ' wide (id, two columns, QCYE, 0), which UNION ALL requires.
        sSql = "select KMID"
        Dim i, k As Integer
        For i = 0 To iMaxProjectCount - 1
            sSql = sSql & ",NULL"
        Next

        sSql = sSql & ",QCYE"
        sSql = sSql & ",0"

        sSql = sSql & " FROM " & fn_TBName("ZWKMHZB" & CurYear, "")
        ' Rows with no project type are the account-level totals; project splits come from
        ' ZW_FZHS_TZ below.
        sSql = sSql & " Where DXLXID is null"
        sSql = sSql & " and YF='" & Format(BegPeriod, "00") & "'"
        sSql = sSql & " and QCYE<>0"

        For i = 0 To iMaxProjectCount - 1
            sDxid = IIf(vProj.Rows(i)(0) Is DBNull.Value, "", vProj.Rows(i)(0))
            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " Select KMNO"
            For k = 0 To iMaxProjectCount - 1
                sSql = sSql & IIf(k = i, ",CODE ", ",NULL")
            Next
            sSql = sSql & ",QCYE"
            sSql = sSql & ",0"
            sSql = sSql & " FROM " & fn_TBName("ZW_FZHS_TZ", "")
            ' RQ is the four-digit year followed by the two-digit period, six characters in all.
            sSql = sSql & " Where RQ='" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
            sSql = sSql & " and ID='" & sDxid & "'"
            sSql = sSql & " and QCYE<>0"
        Next

        sSql = sSql & " ORDER BY 1"

        ' Adds one sort key per project column, so two types give ORDER BY 1,2,3.
        For i = 1 To iMaxProjectCount
            sSql = sSql & "," & i + 1
        Next

        If mExportClass.xExport_ToFile( _
          sExportPath, _
          CommLib.clsExportTran.eExportFileType.iExportGLBal, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports every voucher line dated between the first day of BegPeriod and the last day of
    ''' EndPeriod. Voucher type name and account code come from scalar lookups.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "SELECT NULL"
        sSql = sSql & ",v.Ttime"
        sSql = sSql & ",TO_CHAR(v.Ttime,'MM')"
        sSql = sSql & ",(select PZZLMC from " & fn_TBName("ZW_PZLB", "") & " where NF=v.NF and PZZLNO = v.PZZLNO)"
        sSql = sSql & ",v.PZNO"
        sSql = sSql & ",v.FJ"
        sSql = sSql & ",(select code from " & fn_TBName("zwitemsyw", "") & " where IID = v.KMID)"
        sSql = sSql & ",v.SUMMARY"
        ' TMONEYF goes to the first amount column when BZJD is 0 and to the second when it is 1;
        ' any other BZJD gives 0 in both.
        sSql = sSql & ",case when v.BZJD=0 then v.TMONEYF else 0 end"
        sSql = sSql & ",case when v.BZJD=1 then v.TMONEYF else 0 end"
        sSql = sSql & ",0"
        sSql = sSql & ",0"
        sSql = sSql & ",v.ZZR"
        sSql = sSql & " from " & fn_TBName("XTBill" & CurYear, "v")
        sSql = sSql & " Where v.Ttime between TO_DATE('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "','YYYY-MM-DD') and TO_DATE('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "','YYYY-MM-DD')"
        ' Sorting by the bill ids keeps the lines of one voucher together and in order.
        sSql = sSql & " order by v.BILLID,v.BILLID1,v.BILLID2"

        ' The voucher lines carry no project columns.
        If mExportClass.xExport_ToFile( _
          sExportPath, _
          CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
            mFormInfo.MyP8Client, sSql, pAvi, False, 0, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Export body run per account set after iniTranPar has set the owner and connection. On any
    ''' error it writes the message to the log under sExportPath and returns False; OnExportOK runs
    ''' only when every selected file succeeds.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err_Handle
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' A separate client is used so that the project types are read before any export step
        ' runs.
        Dim p8Cli As New CommLib.P8Client(m_DataBaseType)

        Dim ssql As String = "select DXLXID "
        ssql = ssql & ",DXLXNAME "
        ssql = ssql & " from " & fn_TBName("XTGLDXLX ", "")
        ssql = ssql & " where stime <= TO_DATE('" & CommLib.clsComm.xOnGetBegDate(CurYear, BegPeriod, 0) & "','YYYY-MM-DD')"
        ssql = ssql & " and  (etime >= TO_DATE('" & CommLib.clsComm.xOnGetEndDate(CurYear, EndPeriod, 0) & "','YYYY-MM-DD') or etime is null)"
        ssql = ssql & " order by 1"
        p8Cli.ConnectionString = m_sConn
        p8Cli.CommandText = ssql
        vProj = p8Cli.GetDataTable
        ' Every later project-column count comes from this row count; with no active types the
        ' project and balance queries get no project columns.
        iMaxProjectCount = vProj.Rows.Count

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the period count, e.g. periods 1 to 12 give 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
      iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' A failed or stopped file stops the later ones, and the function returns False.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
Err_Handle:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the user's selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Runs one scalar query on its own client; DBNull, an empty value or any error all give "".
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo l_err
        Dim p8Cli As New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""
        p8Cli.ConnectionString = sConn
        p8Cli.CommandText = sSQL
        Dim s As String = IIf(p8Cli.GetValue Is DBNull.Value, "", p8Cli.GetValue)
        If s <> "" Then
            GetSQLValues = s
        Else
            GetSQLValues = ""
        End If

        Exit Function
l_err:
        GetSQLValues = ""
        Exit Function
    End Function
    ''' <summary>
    ''' For example, with owner O, "XTBill" plus the year and alias "v" becomes
    ''' "O.XTBill&lt;year&gt; v".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' For Oracle every table is qualified with m_Curdbname. That owner must therefore be
        ' set for the set being exported before any SQL is built.
        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = m_Curdbname & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Reads a setting by name from the current owner's XTCS table; a missing setting or a failed
    ''' query gives "".
    ''' </summary>
    Private Function fn_Option(ByVal sKey As String) As String
        Dim sSql As String = "select CSZ from " & fn_TBName("XTCS", "") & " where CSMC = '" & sKey & "'"
        fn_Option = GetSQLValues(m_sConn, sSql)
    End Function

End Class
