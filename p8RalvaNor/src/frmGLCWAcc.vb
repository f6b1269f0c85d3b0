' Lists one local Access .mdb file as an account set, then exports its accounting tables through
' the shared export class into period, project type, project, account, balance and voucher files.
' OnP8Start sets up the base form. OnLoadTree builds a tree node from the chosen file. Selecting
' that node builds the connection string and reloads the year and period lists. OnTranProc walks
' the checked leaf nodes, and iniTranPar points the shared client at each file and calls
' OnTranBatch. OnMyTranProc runs the enabled export steps in a fixed order, sharing CurYear,
' BegPeriod, EndPeriod and iMaxProjectCount through module fields.
Imports CommLib
Imports p8Form
Partial Public Class frmGLCWAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Passed to the base form in OnP8Start; its MyP8Client runs every query in this class, and its
    ''' eDataBaseType feeds every connection string.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim pAvi As clsProgress
    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate, sEndDate, strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer, EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last argument to the account, voucher and
    ''' single-query balance exports; nothing here gives it another value.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing before mFormInfo is filled, and again at the end
        ' with the filled object.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        ' Access is the only source database type offered, and the financial export is the only
        ' export kind.
        mFormInfo.IntArrDataBaseType = New Integer() {CType(DBExpand.eDataBaseType.eDB_Access, Integer)}
        mFormInfo.IntArrExportInfo = New Integer() {CType(clsComm.eExportInfo.iExportInfo_Fin, Integer)}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.DataUsePath = False
        ' Restricts file selection to .mdb files; DataUsePath is turned off just above.
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list. If an error reaches the handler, the message is shown and the
    ''' function returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrLine
        Dim arr As New ArrayList
        Return arr
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Returns False on both the normal path and the error path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrLine
        Return False
ErrLine:
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is missing; otherwise returns a one-row table describing the
    ''' file. OnLoadTree reads DispName at index 5, and OnLoadTreeItem and iniTranPar read Database
    ''' at index 2, so the column order must not change.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tb As DataTable = Nothing
        If Not IO.File.Exists(sFile) Then
            Exit Function
        End If
        Dim row As DataRow
        Dim rtn As Boolean
        tb = New DataTable
        tb.TableName = "AcctData"
        tb.Columns.Add("ZtBh")
        tb.Columns.Add("ZtName")
        tb.Columns.Add("Database")
        tb.Columns.Add("ServerName")
        tb.Columns.Add("DBType")
        tb.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tb.Columns.Add("DispName")
        rtn = IO.File.Exists(sFile)
        If rtn Then
            row = tb.NewRow
            ' The account-set number is fixed because a file always yields exactly one set; the
            ' name and display name are the file name without its extension.
            row("ZtBh") = "001"
            row("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            row("Database") = sFile
            row("ServerName") = cobServer.Text
            row("DBType") = m_DataBaseType
            row("DispName") = clsComm.xGetFileNameWOExt(sFile)
            tb.Rows.Add(row)
        Else
        End If
        Return tb
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base gets 0,0 before the query and the found years after it. If kjzq returns no
        ' rows, the message is shown and the base gets the incoming arguments unchanged, which are
        ' 0,0 when called from OnLoadTreeItem.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrLine
        Dim sql As String = "select distinct kjyear from kjzq order by kjyear"
        mFormInfo.MyP8Client.CommandText = sql
        Dim tb As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' Start and end years are taken from the first and last rows, sorted by year.
            iStartYear = tb.Rows(0).Item(0)
            iEndYear = tb.Rows(tb.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Lists the yf values of kjzq for the year in mFormInfo.iBegYear, in ascending order, and
    ''' hands them to the base. If no rows come back, the message is shown and the base gets an
    ''' empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        Dim sql As String = ""
        Dim big_sn As Long = 0
        Dim pzbh_sn As Long = 0
        CurYear = mFormInfo.iBegYear
        sql = "select yf"
        sql &= " From kjzq "
        sql &= " where "
        sql &= " kjyear=" & CurYear
        sql &= " order by 1 "
        ' Assigning m_sConn here makes the period query read the file most recently selected in
        ' the tree.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim tb As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim j As Integer
            For j = 0 To tb.Rows.Count - 1
                arr.Add(tb.Rows(j).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arr)
    End Function
    ''' <summary>
    ''' A missing file makes OnLoadDataFile return Nothing, so tb.Rows raises an error. The handler
    ''' catches it and shows it as a message, leaving the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrLine
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tb As DataTable = Nothing
        tb = OnLoadDataFile(sFile)
        Dim i As Integer
        For i = 0 To tb.Rows.Count - 1
            Dim node As TreeNode = TVItems.Nodes.Add(tb.Rows(i).Item(5))
            ' The DataRow stored in Tag is what OnLoadTreeItem and iniTranPar later read back.
            node.Tag = tb.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Only nodes tagged with a DataRow change the selection. The connection string combines
        ' the file path with the server, user and password boxes, and then years and periods are
        ' reloaded in that order.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Takes the TreeView or a TreeNode as Object and reads Nodes late-bound. Each checked leaf
    ''' node tagged with a DataRow is transferred at once through iniTranPar, and every other node
    ''' is searched recursively. Results of the recursive calls are ignored, so True only reports a
    ''' hit at the top level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each p As TreeNode In e.Nodes
            If p.Checked AndAlso p.Nodes.Count = 0 AndAlso p.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(p)
            Else
                GetNode(p)
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets the shared account fields for one node, points MyP8Client at its file and starts the
    ''' batch. The company name is the trimmed text after the first "|": "001 | Demo" gives "Demo",
    ''' and "a|b|c" gives "b".
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops at once if input checks fail. The progress bar is created and registered on mFormInfo
    ''' before GetNode, because every export step reads pAvi for step counts and the stop flag.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim rtn As Boolean
        rtn = OnCheckInput()
        If Not rtn Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp, 0)
        Call GetNode(TVItems)
        Call OnTranBatchOK()
    End Function
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of i is in mclsExportFileType.mArrExportFileType, which is
        ' the list of export file types chosen for this run.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim rtn As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = Me.mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is told the number of periods as EndPeriod - BegPeriod + 1; for periods
        ' 3 to 5 that is 3. Its result is negated, so a failure returns False here.
        rtn = Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")
        If rtn Then Exit Function
        pAvi.xAddStep()
        rtn = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
        ' The steps run only when financial info is selected, in the order period, project type,
        ' project, account, balance, voucher. An unselected step is skipped, and the first failing
        ' step returns False before OnExportOK is reached.
        If rtn Then
            '期间信息 
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If rtn AndAlso Not OnTranPeriod() Then Exit Function
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If rtn AndAlso Not OnTranProjectType() Then Exit Function
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If rtn AndAlso Not OnTranProject() Then Exit Function
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If rtn AndAlso Not OnTranAccount() Then Exit Function
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If rtn AndAlso Not OnTranGLBal() Then Exit Function
            rtn = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If rtn AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Exports yf, Qsrq and czrq of the current year, ordered by period. It fails if the export
    ''' fails or the user has stopped the progress bar, and it adds one progress step on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        sql = "select yf"
        sql &= ",Qsrq"
        sql &= ",czrq"
        sql &= " From kjzq "
        sql &= " where "
        sql &= " kjyear=" & CurYear
        sql &= " order by yf"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Passes an empty query to the export class for this category. The only other effect is
    ''' clearing iMaxProjectCount before the later steps use it.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Also passes an empty query and follows the same failure, stop and step pattern as the other
    ''' exports.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        '科目信息
        OnTranAccount = False
        '查出科目信息，包括科目编码，名称，类型，方向，层级，上级科目编码，是否末级
        sql = "select bh,kmmc,lx,iif(fx='Y',1,-1),0,"
        ' The parent code depends on level jc: level 1 gets an empty string, level 2 the first 4
        ' characters (for example "100201" gives "1002"), and level 3 or deeper the first 8
        ' characters.
        sql &= " iif(jc=1,'',iif(jc=2,left(bh,4),left(bh,8))),jc,iif(mj='Y',1,0) "
        sql &= " from Kmsz where kjYear=" & CurYear
        sql &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False
        ' When true, one query runs per period, and every query after the first appends to the
        ' same file. Each row carries that period's opening balance together with its own debit
        ' and credit.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '账证不平
            Dim i As Integer, m As Integer
            For i = BegPeriod To EndPeriod
                sql = "select bh"
                sql &= "," & i
                If i = 1 Then
                    ' Period 1 opens at the year-start balance; fx='Y' accounts take debit minus
                    ' credit, and the rest take credit minus debit.
                    sql &= ",iif(fx='Y',ncjf-ncdf,ncdf-ncjf)"
                Else
                    Dim strJFExp As String = ""
                    Dim strDFExp As String = ""
                    ' Format(m, "00") builds the two-digit column suffix. For i = 3 the sums are
                    ' jf01+jf02 and df01+df02, and each column is wrapped so a null counts as 0.
                    For m = 1 To i - 1
                        If m = 1 Then
                            strJFExp &= "iif(isnull(jf" & Format(m, "00") & "),0,jf" & Format(m, "00") & ")"
                            strDFExp &= "iif(isnull(df" & Format(m, "00") & "),0,df" & Format(m, "00") & ")"
                        Else
                            strJFExp &= "+iif(isnull(jf" & Format(m, "00") & "),0,jf" & Format(m, "00") & ")"
                            strDFExp &= "+iif(isnull(df" & Format(m, "00") & "),0,df" & Format(m, "00") & ")"
                        End If
                    Next
                    sql &= ",iif(fx='Y',ncjf +" & strJFExp & "-ncdf-(" & strDFExp & "),ncdf +" & strDFExp & "-ncjf-(" & strJFExp & "))"
                End If
                sql &= ",0"
                sql &= ",iif(isnull(jf" & Format(i, "00") & "),0,jf" & Format(i, "00") & ")"
                sql &= ",iif(isnull(df" & Format(i, "00") & "),0,df" & Format(i, "00") & ")"
                sql &= ",0,0 from Kmsz "
                sql &= " where kjYear=" & CurYear
                ' Rows are ordered by account code, then by period.
                sql &= " order by 1,2"
                ' The append flag is False for the first period and True for later ones, so the
                ' first query starts the file and the rest add to it.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod) Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Exports only the opening balance at BegPeriod. For BegPeriod = 4, the year-start
            ' balance is adjusted by periods 1 to 3, using the same direction rule as above.
            Dim m As Integer
            sql = " select bh "
            If BegPeriod = 1 Then
                sql &= ",iif(fx='Y',ncjf-ncdf,ncdf-ncjf)"
            Else
                Dim strJFExp As String = ""
                Dim strDFExp As String = ""
                For m = 1 To BegPeriod - 1
                    If m = 1 Then
                        strJFExp &= "iif(isnull(jf" & Format(m, "00") & "),0,jf" & Format(m, "00") & ")"
                        strDFExp &= "iif(isnull(df" & Format(m, "00") & "),0,df" & Format(m, "00") & ")"
                    Else
                        strJFExp &= "+iif(isnull(jf" & Format(m, "00") & "),0,jf" & Format(m, "00") & ")"
                        strDFExp &= "+iif(isnull(df" & Format(m, "00") & "),0,df" & Format(m, "00") & ")"
                    End If
                Next

                sql &= ",iif(fx='Y',ncjf +" & strJFExp & "-ncdf-(" & strDFExp & "),ncdf +" & strDFExp & "-ncjf-(" & strJFExp & "))"
            End If
            sql &= ",0 from Kmsz "
            sql &= " where kjYear=" & CurYear
            sql &= " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
        End If

        ' One progress step is added for the whole balance export, however many periods were
        ' queried.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim strSql As String = ""
        OnTranGLVoucher = False
        strSql = ""
        ' The leading empty string and the two zero columns are fixed values. The remaining
        ' columns come straight from pz in the order the voucher export receives them.
        strSql = " select '',rq,yf,pzlbh,pzbh,fj,bh,zy,jfje,dfje,0,0,zdr from "
        ' BETWEEN includes both BegPeriod and EndPeriod. Rows are ordered by rq, yf, pzlbh and
        ' pzbh.
        strSql &= " pz where kjyear=" & CurYear & " and YF between " & BegPeriod & " and " & EndPeriod
        strSql &= " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' On SQL Server the table name is prefixed with mDBName, and the alias follows after a space;
    ''' for ("pz", "a") with mDBName "X" the result is "X.pz a". Other database types get the bare
    ''' table name.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
End Class
