' Lists the account sets found in SQL Server financial databases in a tree, then exports periods,
' projects, accounts, balances and vouchers for each checked set through the shared export
' helpers. The tree is filled either from one database file or by scanning the server for every
' database that holds a TZW_DWBHK table. Selecting a node stores its row in vAcct and reloads the
' year range and periods. OnTranProc walks the checked nodes and points the shared client at each
' set before calling the base batch. OnMyTranProc writes the define file and then runs each export
' step in a fixed order, stopping at the first failure.
Imports System.IO
Imports CommLib.clsFormExpand
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.ModPub

Public Class frmYRDCWSQL
    ''' <summary>
    ''' Form descriptor handed to the base class; its MyP8Client is the one client whose
    ''' ConnectionString and CommandText are overwritten by every loader and export in this form.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String
    ''' <summary>
    ''' Row of the current account set, read by position: 1 is the name, 3 the database, and on
    ''' server-scanned rows 4 is the connection string and 5 the HbDwbh number.
    ''' </summary>
    Dim vAcct As DataRow


    ''' <summary>
    ''' Progress object created in OnTranProc; every export step advances it and checks xStoped to
    ''' detect a cancel.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    ''''    '===============================================================================
    ''''    '*        创建其它的变量   *
    ''''    '===============================================================================
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Overwritten in OnLoadTree from mFormInfo, so this default only holds before the tree is
    ''' first loaded.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo

    Dim m_sConn As String
    ''' <summary>
    ''' Reset to 0 before the project exports and then passed to every xExport_ToFile call.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim dict As System.Collections.Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' HbDwbh of the set being exported, taken from vAcct column 5 and concatenated unquoted into
    ''' the HbDwbh filters of the account, balance and voucher queries.
    ''' </summary>
    Dim mZTNO As String

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' The base start runs twice, first with Nothing and then with mFormInfo after it is limited to
    ''' database collection, financial export info and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_SQLServer}

        Call MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' With an empty body it returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    ''' <summary>
    ''' An empty path returns Nothing without trying to load; any error raised while loading is
    ''' shown in a message box and the result stays Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(sFile As String) As DataTable
        On Error GoTo L0
        If sFile = "" Then Exit Function
        OnLoadAcctFile = OnLoadDataFile(sFile)
        Exit Function
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''''装载文件数据源
    Private Function OnLoadDataFile(sFile As String) As DataTable
        ' Nothing is the result when the file is missing or the unit table is empty; this function
        ' has no handler, so errors reach the caller's handler.
        OnLoadDataFile = Nothing
        '装载账套
        If Not System.IO.File.Exists(sFile) Then Exit Function

        ' The file path is passed as the database argument, and the result is kept in m_sConn.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)


        ' Only the first two columns, unit number and name, are used by this loader.
        Dim sSQL As String = "select [DWBH],[DW_Name],[HbDwbh] from TZW_DWBHK"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim mDataT As DataTable
        Dim mTb As DataTable
        mTb = New DataTable
        mTb = mFormInfo.MyP8Client.GetDataTable
        Dim dr As DataRow

        '填充数据表


        mDataT = New DataTable
        mDataT.TableName = "SQLData"

        mDataT.Columns.Add("ZtBh")
        mDataT.Columns.Add("ZtName")
        mDataT.Columns.Add("DispName")
        mDataT.Columns.Add("Database")

        ' A null or empty result shows a message and returns Nothing, discarding the table built
        ' above.
        If IsNothing(mTb) OrElse mTb.Rows.Count = 0 Then
            MsgBox("无易容达财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ''组合新的表
        For i As Integer = 0 To mTb.Rows.Count - 1
            ' Rows with a blank unit number are skipped; each kept row uses the unit name as both
            ' ZtName and DispName, and records the file as its database.
            If Not xFormat(mTb.Rows(i)(0)) = "" Then
                dr = mDataT.NewRow
                dr.Item("ZtBh") = xFormat(mTb.Rows(i)(0))
                dr.Item("ZtName") = xFormat(mTb.Rows(i)(1))
                dr.Item("DispName") = xFormat(mTb.Rows(i)(1))
                dr.Item("Database") = sFile
                mDataT.Rows.Add(dr)
            End If
        Next
        OnLoadDataFile = mDataT

    End Function
    ''' <summary>
    ''' Connects to master, lists the databases that contain TZW_DWBHK, and reads every unit from
    ''' each of them into one table.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable


        On Error GoTo L0
        Dim myDataSheet As DataTable = Nothing

        Dim alOKPeriod As ArrayList
        Dim mySql As String
        Dim dt As DataTable
        Dim sOpenConn As String


        '处理

        OnLoadAcctMore = Nothing
        myDataSheet = New DataTable
        alOKPeriod = New ArrayList
        Dim myDataSheetRow As DataRow
        dt = Nothing

        sOpenConn = xGetConntionString(ConfigData, m_DataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = sOpenConn
        ' Element 0 of the result is used; its first column is taken as the database name.
        dt = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "TZW_DWBHK", 0)(0)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MsgBox("无易容达财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        '
        myDataSheet.TableName = "AcctData"

        myDataSheet.Columns.Add("AcctNum")       '帐套编号
        myDataSheet.Columns.Add("AcctName")      '帐套名称
        myDataSheet.Columns.Add("DispName")
        myDataSheet.Columns.Add("DBName")
        myDataSheet.Columns.Add("sConn")
        myDataSheet.Columns.Add("ZTNO")

        Dim i As Integer
        Dim mTb As Object
        For i = 0 To dt.Rows.Count - 1
            Dim m As Integer
            ' Doubling any ] keeps the bracketed name valid, so a database named a]b becomes
            ' [a]]b].
            mySql = "select [DWBH],[DW_Name],[HbDwbh] from [" & Replace(dt.Rows(i)(0).ToString(), "]", "]]") & "].dbo.TZW_DWBHK  order by 1"
            mFormInfo.MyP8Client.CommandText = mySql
            mTb = xSQL_GetRows(mFormInfo.MyP8Client)
            ' The rows come back indexed as (column, row), so UBound over dimension 2 is the last
            ' row index.
            For m = 0 To UBound(mTb, 2)
                myDataSheetRow = myDataSheet.NewRow
                myDataSheetRow.Item("AcctNum") = Trim(mTb(0, m))
                myDataSheetRow.Item("AcctName") = Trim(mTb(1, m))
                myDataSheetRow.Item("DispName") = Trim(mTb(1, m))
                myDataSheetRow.Item("DBName") = dt.Rows(i)(0)
                ' Each row gets its own connection string to its database; OnTranProc later reads
                ' it back from column 4.
                myDataSheetRow.Item("sConn") = xGetConntionString(ConfigData, m_DataBaseType, dt.Rows(i)(0), MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
                ' HbDwbh is stored untrimmed in column 5 and becomes mZTNO during export.
                myDataSheetRow.Item("ZTNO") = mTb(2, m)
                myDataSheet.Rows.Add(myDataSheetRow)
            Next

        Next

        '查找是否有数据
        If myDataSheet Is Nothing Or myDataSheet.Rows.Count = 0 Then
            MsgBox("无易容达财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        OnLoadAcctMore = myDataSheet
        Exit Function
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The arguments are ignored; the base is cleared with 0, 0 and then given the year range found
    ''' in the table names of the selected database.
    ''' </summary>
    Public Overrides Function OnLoadYear(iStartYear As Integer, iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        ''加载年度

        On Error GoTo L0

        Dim vConnection As Object, vTables As Object
        Dim iRow As Integer, iStartYear2 As Integer, iEndYear2 As Integer
        Dim iCount As Integer, sTbName As String
        Dim dt As DataTable = Nothing


        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, vAcct(3).ToString(), MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)


        vConnection = CreateObject("ADODB.Connection")
        vConnection.ConnectionString = m_sConn
        ' A client-side cursor (3) is used so that RecordCount and AbsolutePosition work on the
        ' schema recordset; schema 20 lists tables.
        vConnection.CursorLocation = 3
        vConnection.Open()
        vTables = vConnection.OpenSchema(20)
        vTables.Filter = "TABLE_TYPE = 'TABLE'"
        iCount = 0
        For iRow = 1 To vTables.RecordCount
            vTables.AbsolutePosition = iRow
            ' Tables named TZW_KMK followed by digits count, and the first four digits are the
            ' year. For TZW_KMK2019 then TZW_KMK2020, the first match sets both ends to 2019 and
            ' the next sets the end to 2020, so the range is 2019 to 2020. The end year is the
            ' last match in recordset order.
            If UCase(vTables.Fields("Table_Name").Value) Like "TZW_KMK*" And vTables.Fields("Table_Name").Value.ToString.Length > 4 Then
                sTbName = Trim(Replace(UCase(vTables.Fields("Table_Name").Value), "TZW_KMK", ""))
                If IsNumeric(sTbName) Then
                    iCount = iCount + 1
                    If iCount = 1 Then
                        iStartYear2 = CInt(Mid(sTbName, 1, 4))
                        iEndYear2 = CInt(Mid(sTbName, 1, 4))
                    Else
                        iEndYear2 = CInt(Mid(sTbName, 1, 4))
                    End If
                End If
            End If
        Next
        vTables.Close()
        vConnection.Close()
        ' If no table matches, both years stay 0 and 0 is passed on.
        MyBase.OnLoadYear(iStartYear2, iEndYear2)
        Exit Function
L0:
        ' On error, the recordset and connection are closed only if their State is not 0 (closed)
        ' before the message is shown.
        If vTables IsNot Nothing AndAlso vTables.State <> 0 Then vTables.Close()
        If vConnection IsNot Nothing AndAlso vConnection.State <> 0 Then vConnection.Close()
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")


    End Function
    ''' <summary>
    ''' The argument is ignored: CurYear is taken from mFormInfo.iBegYear, and the shared iBegPeriod
    ''' and iEndPeriod are set to 1 and 12. The loop then runs 0 to 11 and offers periods 1 through
    ''' 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim iRow As Integer
        Dim mTable As DataTable = Nothing
        Dim mArrPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12


        For iRow = 0 To iEndPeriod - iBegPeriod

            mArrPeriod.Add(iBegPeriod + iRow)
        Next
        MyBase.OnLoadPeriod(mArrPeriod)
        Exit Function
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ' 联动
    Public Overrides Sub OnLoadTree(sFile As Object)
        ' Rebuilds the tree from scratch. The eAcct style loads a single file, SQL Server scans
        ' the whole server, and any other database type loads the file.
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim NewNode As TreeNode
        Dim mDataT As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            mDataT = OnLoadAcctFile(CStr(sFile))
        Else
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                mDataT = OnLoadAcctMore()
            Else
                mDataT = OnLoadDataFile(CStr(sFile))
            End If
        End If
        ' A loader that failed or found nothing returns Nothing, which leaves the tree empty.
        If mDataT Is Nothing Then Exit Sub
        For i As Integer = 0 To mDataT.Rows.Count - 1
            ' The node text is column 2 (DispName), and the whole row is kept in Tag for later
            ' selection and export.
            NewNode = Me.TVItems.Nodes.Add(mDataT.Rows(i)(2))
            NewNode.Tag = mDataT.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        Call OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow become the current set; the year and period lists are
        ' reloaded for it.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)
        End If
    End Sub
    ''''开始处理数据
    Public Overrides Function OnTranProc() As Boolean

        ' Returns False and does nothing if the base input check fails.
        If Not MyBase.OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim oSetps As p8Form.clsProStep
        oSetps = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(oSetps.OnGetSetp)

        For mIntAcct = 0 To Me.TVItems.Nodes.Count - 1
            ' For each checked node, the company name, HbDwbh and connection string of that set
            ' are set before the base batch runs, so each batch works on one set.
            If Me.TVItems.Nodes(mIntAcct).Checked Then

                vAcct = IIf(IsNothing(TVItems.Nodes(mIntAcct).Tag), "", TVItems.Nodes(mIntAcct).Tag)
                Me.sCompanyName = vAcct(1)
                mZTNO = vAcct(5)

                mFormInfo.MyP8Client.ConnectionString = vAcct(4).ToString()

                Call MyBase.OnTranBatch()

            End If
        Next

        ' Runs once after all checked sets have been processed.
        MyBase.OnTranBatchOK()
    End Function
    ''''分账套后开始导出文件
    Public Overrides Function OnMyTranProc() As Boolean
        ' Year, periods and export path are refreshed from the shared values on every run, so any
        ' change made after the form was built is picked up.
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        ''''需要导出的具体内容
        iExportInfo = mArrExportInfo
        ''''创建主文件
        pAvi.xSetTipText("正在创建主文件...")


        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12; if the define
        ' file fails, the function returns False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        ''''如果返回导出科目的随机码，再开始导出其它内容
        pAvi.xAddStep()

        ''''开始导出科目余额
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' The count is reset here, between the period and project-type exports.
            iMaxProjectCount = 0
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function        ''''凭证
        End If

        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    Public Function CheckExportFile(i As eExportFileType) As Boolean
        ' Tests whether the numeric value of the file type is in the selected export list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sCondition As String = ""
        ''''错误
        OnTranPeriod = False

        ' Exports 12 accounting periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        ' Each step returns False if the user stopped the progress; otherwise it advances the bar
        ' and returns True.
        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sCondition As String = ""

        OnTranProjectType = False
        ' No query text is passed for project types.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount) Then Exit Function

        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sCondition As String = ""

        OnTranProject = False
        ''''导出项目信息表
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount) Then Exit Function

        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sCondition As String = ""

        OnTranAccount = False
        ''''导出科目信息表

        sCondition = " SELECT KMBH,KM_NAME,LEFT(KMBH,1),KM_sx,0 FROM"
        sCondition += "  TZW_KMK" & CurYear
        sCondition += "  WHERE Km_jb>0"
        sCondition += " and HbDwbh=" & mZTNO

        sCondition += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount) Then Exit Function

        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sCondition As String = ""
        Dim I As Integer


        OnTranGLBal = False

        ' OnIsZZGLBal chooses the source: per-month totals from zw_mxhz, or opening balances from
        ' TZW_KMJZ.
        If OnIsZZGLBal(mFormInfo) Then
            sCondition = "SELECT kmbh"
            sCondition += ",right(t1.rq,2)"
            ' Opening, debit and credit keep their sign for codes starting with 1 or 4 and are
            ' negated for all others. The month is the last two characters of rq, and rows are
            ' limited to those whose first four characters equal CurYear.
            sCondition += ",t1.yc*(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end)"
            sCondition += ",0" & vbCr
            sCondition += ",t1.JH *(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end) " & vbCr
            sCondition += ",t1.DH *(case when left(t1.kmh,1)='1' or left(t1.kmh,1)='4' then 1 else -1 end) " & vbCr
            sCondition += ",0" & vbCr
            sCondition += ",0" & vbCr
            sCondition += " from zw_mxhz" & CurYear & " t1" & vbCr

            sCondition += " WHERE left(t1.rq,4)=" & CurYear

            sCondition += "  Order by 1,2"
        Else
            sCondition = " SELECT kmbh"
            sCondition += " ,(km_nc "
            ' Builds the balance at the start of BegPeriod by adding debits and subtracting
            ' credits for the earlier months. BegPeriod 3 gives km_nc + km_jf01 - km_df01 +
            ' km_jf02 - km_df02, while BegPeriod 1 leaves only km_nc. The sum is then multiplied
            ' by KM_SX.
            For I = 1 To BegPeriod - 1
                sCondition += " + km_jf" & I.ToString("00") & " - km_df" & I.ToString("00")
            Next
            sCondition += "  ) * KM_SX fAmt"
            sCondition += " ,0" & vbCr

            sCondition += " from TZW_KMJZ" & CurYear & vbCr
            sCondition += " WHERE HbDwbh=" & mZTNO
            sCondition += " Order by 1,2"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount) Then Exit Function

        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sCondition As String = ""

        OnTranGLVoucher = False

        ' Each line carries date, month, the fixed voucher word, voucher number, attachment count,
        ' account, summary, input person and two zero columns. The amount goes to debit when
        ' DeOrCr is 1 and to credit when it is -1.
        sCondition = "SELECT null"
        sCondition += ",pzml.theDate"
        sCondition += ",pzml.themonth"
        sCondition += ",'记'"
        sCondition += ",pzml.pzzh"
        sCondition += ",pzml.FJZS"
        sCondition += ",pzmx.kmbh"
        sCondition += ",pzmx.summary"
        sCondition += ",case when pzmx.DeOrCr=1 then pzmx.TheMoney else 0 end "
        sCondition += ",case when pzmx.DeOrCr=-1 then pzmx.TheMoney else 0 end"
        sCondition += ",0"
        sCondition += ",0"
        sCondition += ",pzml.inPutman" & vbCr

        sCondition += " FROM TZW_PZMX" & CurYear & " pzmx " & vbCr
        sCondition += " left join  TZW_PZML" & CurYear & " pzml " & vbCr
        ' Detail joins header on both FlowID and month; the filter keeps months BegPeriod to
        ' EndPeriod for the current HbDwbh, ordered by month, voucher word, number and date.
        sCondition += " ON pzmx.FlowID=pzml.FlowID  AND pzmx.theMonth=pzml.theMonth "
        sCondition += " WHERE pzml.themonth between " & BegPeriod & " and " & EndPeriod & " " & vbCr

        sCondition += " AND pzmx.HbDwbh =" & mZTNO

        sCondition += " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sCondition, pAvi, False, iMaxProjectCount) Then Exit Function

        If Me.pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        ''''成功
        OnTranGLVoucher = True
    End Function

End Class
