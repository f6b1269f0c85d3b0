' Lists account sets found in SQL Server databases or in a data file as checkable tree nodes, then
' exports the financial data of each checked set to export files through mExportClass. OnLoadTree
' picks one of three loaders; each returns a table whose column 2 becomes the node text and whose
' row becomes the node's Tag. Selecting a node stores that row in vAcct, then fills the year and
' period choices. OnTranProc points the shared client at each checked set and calls OnTranBatch.
' OnMyTranProc writes the define file and runs the export steps in a fixed order. Every export
' query reads tables whose names start with CurYear, so all steps read one year's data.
Option Strict Off
Option Explicit On
Public Class LedgerExportForm3
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the shared client MyP8Client. Its ConnectionString and CommandText are overwritten by
    ''' nearly every method here, so each query sets CommandText just before it reads.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    Private m_sFile As String
    ''' <summary>
    ''' The row of the set being shown or exported. Column 0 is the number, column 1 the name, and
    ''' column 3 the database or file that connection strings are built from. This holds for both
    ''' table shapes the loaders build.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' These three start from module-level values. OnMyTranProc copies those values in again before
    ''' each export, so later changes to the module values are picked up.
    ''' </summary>
    Dim CurYear As Int32 = iCurYear
    Dim BegPeriod As Int32 = iBegPeriod
    Dim EndPeriod As Int32 = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server. OnLoadTree replaces it with mFormInfo's type before any loader runs.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo

    Dim m_sConn As String
    ''' <summary>
    ''' Set to 3 in OnMyTranProc before the project-type step and passed to every file export. The
    ''' project queries union exactly three kinds: BM, ZY and KH.
    ''' </summary>
    Dim iMaxProjectCount As Int32
    Dim dict As Dictionary(Of String, Object)
    Dim mZTNO As String

    ''' <summary>
    ''' Filled by OnLoadAcct. Item 0 is read as the table of database names.
    ''' </summary>
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' The base is called first with Nothing. It is called again once mFormInfo limits the export
    ''' to financial data and the database type to SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Int32() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Int32() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Search is not used by this form. It returns an empty list, and auto-search reports False.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' An empty path returns Nothing with no message. Any error is shown in a message box and also
    ''' returns Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        If sFile = "" Then Return Nothing
        Return OnLoadDataFile(sFile)
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
        Return Nothing

    End Function

    ''' <summary>
    ''' A missing file returns Nothing without a message. The server, user and password come from
    ''' the form's controls. m_sConn is left pointing at this file until OnLoadYear or OnTranProc
    ''' overwrite it.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tDT As DataTable = Nothing
        If Not System.IO.File.Exists(sFile) Then Return Nothing
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSQL As String = "select name from SYS000"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim DTTmp As New DataTable
        DTTmp = mFormInfo.MyP8Client.GetDataTable
        Dim dtTmp1 As New DataTable
        dtTmp1.TableName = "SQLData"
        dtTmp1.Columns.Add("ZtBh")
        dtTmp1.Columns.Add("ZtName")
        dtTmp1.Columns.Add("DispName")
        dtTmp1.Columns.Add("Database")

        Dim i As Int32
        Dim m_xRow As DataRow
        ' On an empty result tDT stays Nothing, so OnLoadTree adds no nodes.
        If IsNothing(DTTmp) OrElse DTTmp.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无小蜜蜂财务软件帐套信息!", MsgBoxStyle.Information, "")
        Else
            For i = 0 To DTTmp.Rows.Count - 1
                If CommLib.clsComm.xFormat(DTTmp.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    m_xRow = dtTmp1.NewRow
                    ' The number comes from the source row index, not from the count of rows
                    ' added, so skipped blank names leave gaps. Names "A", "", "B" are numbered
                    ' 001 and 003.
                    m_xRow.Item("ZtBh") = Format(i + 1, "000")
                    m_xRow.Item("ZtName") = CommLib.clsComm.xFormat(DTTmp.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

                    m_xRow.Item("DispName") = CommLib.clsComm.xFormat(DTTmp.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    m_xRow.Item("Database") = sFile
                    dtTmp1.Rows.Add(m_xRow)
                End If
            Next
            tDT = dtTmp1
        End If
        Return tDT
    End Function

    ''' <summary>
    ''' Connects to master and searches for databases with xSQL_FindDB. Each database name becomes
    ''' one row carrying its own connection string. Setting the function value to Nothing first
    ''' means the empty case and the error path both return Nothing.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim tDT As DataTable = Nothing
        OnLoadAcct = tDT
        Dim sAcct As String
        sAcct = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = sAcct
        '- 查找蜜蜂源财务软件目录
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "001DOC", 0)
        tDT = SvAcct(0)
        Dim dtTmp As New DataTable
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("AcctNum")
        dtTmp.Columns.Add("AcctName")
        dtTmp.Columns.Add("DispName")
        dtTmp.Columns.Add("DBName")
        dtTmp.Columns.Add("sConn")
        If tDT.Rows.Count > 0 Then
            Dim i As Int32
            For i = 0 To tDT.Rows.Count - 1
                Dim tRow As DataRow = dtTmp.NewRow
                tRow.Item("AcctNum") = i + 1
                tRow.Item("AcctName") = CommLib.clsComm.xFormat(tDT.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                tRow.Item("DispName") = CommLib.clsComm.xFormat(tDT.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                tRow.Item("DBName") = tDT.Rows(i).Item(0)
                ' The per-row connection uses m_DataBaseType, while the master connection above
                ' uses mFormInfo.eDataBaseType.
                tRow.Item("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, tDT.Rows(i).Item(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                dtTmp.Rows.Add(tRow)
            Next
            Return dtTmp
        Else
            CommLib.ModPub.MsgBox("无蜜蜂源财务软件!", vbCritical, "")
            Return OnLoadAcct
        End If 'If tDT.Rows.Count > 0 Then

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")

    End Function


    ''' <summary>
    ''' Builds one row per name listed in each found database's SYS000 table. A database whose query
    ''' gives no rows still gets one row under its own name. Every row stores that database's name
    ''' and connection string, so export later connects to the database, not to a single name inside
    ''' it.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim tDT As DataTable = Nothing
        Dim ztTable As New DataTable, ztList As New ArrayList
        Dim And0 As Int32, Check As Int32
        Dim xRow As DataRow
        OnLoadAcctMore = tDT
        Dim sAcct As String = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        ' Only item 0 of the returned list is used, as a table whose column 0 holds database
        ' names.
        tDT = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "001DOC", 0)(0)
        If tDT Is Nothing OrElse tDT.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无财务帐套！", vbInformation, "")
            Return OnLoadAcctMore
        End If
        ztTable.TableName = "AcctData"
        ztTable.Columns.Add("AcctNum")
        ztTable.Columns.Add("AcctName")
        ztTable.Columns.Add("DispName")
        ztTable.Columns.Add("DBName")
        ztTable.Columns.Add("sConn")

        For And0 = 0 To tDT.Rows.Count - 1
            ' Doubling any "]" keeps a database name that contains a bracket inside the bracketed
            ' identifier.
            Dim SelectSQL As String = "select name from [" & tDT.Rows(And0).Item(0).ToString().Replace("]", "]]") & "].dbo.SYS000 order by 1"
            mFormInfo.MyP8Client.CommandText = SelectSQL
            Dim ZT As Object = CommLib.DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
            If IsNothing(ZT) Then
                xRow = ztTable.NewRow
                ' Check keeps its value from the last inner loop, which is one past that loop's
                ' last index. If the previous database listed two names, this row is numbered 3;
                ' for the first database it is 1.
                xRow.Item("AcctNum") = Check + 1
                xRow.Item("AcctName") = CommLib.clsComm.xFormat(tDT.Rows(And0).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                xRow.Item("DispName") = CommLib.clsComm.xFormat(tDT.Rows(And0).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                xRow.Item("DBName") = tDT.Rows(And0).Item(0)
                xRow.Item("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, tDT.Rows(And0).Item(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                ztTable.Rows.Add(xRow)
            Else
                ' ZT is indexed field first and row second, as ZT(0, Check) reads it. So
                ' UBound(ZT, 2) is the last row index, and numbering restarts at 1 for each
                ' database.
                For Check = 0 To UBound(ZT, 2)
                    xRow = ztTable.NewRow
                    xRow.Item("AcctNum") = Check + 1
                    xRow.Item("AcctName") = ZT((0), Check)
                    xRow.Item("DispName") = ZT((0), Check)
                    xRow.Item("DBName") = tDT.Rows(And0).Item(0)
                    xRow.Item("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, tDT.Rows(And0).Item(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    ztTable.Rows.Add(xRow)
                Next
            End If
        Next

        If ztTable Is Nothing Or ztTable.Rows.Count = 0 Then

            CommLib.ModPub.MsgBox("无财务帐套！", vbInformation, "")
            Return OnLoadAcctMore
        End If

        Return ztTable
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Ignores its parameters and derives the year range from the selected set's table names. It
    ''' lists user tables ending in P1 that do not start with 99, keeping the first four characters.
    ''' Because the list is sorted, the first row is the earliest year and the last row the latest.
    ''' Tables 2019001P1 and 2021001P1 give a range of 2019 to 2021.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, _
                                         ByVal iEndYear As Integer) As Boolean
        Dim iFirstYear As Int32, iLastYear As Int32
        On Error GoTo L0

        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String = ""
        ' Needs vAcct to be set. OnLoadTreeItem assigns it before calling this.
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        sSQL = "select left(name,4) from sysobjects " & _
                          " where xtype='U' " & _
                          " and name like '%P1' " & _
                          "AND  left(name,2)<>'99'" & _
                          "order by 1   "
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim DTTmp As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(DTTmp) OrElse DTTmp.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' A prefix that is not numeric makes CInt fail. The handler then shows the error, and
            ' the second base call is skipped.
            iFirstYear = CInt(DTTmp.Rows(0).Item(0))
            iLastYear = CInt(DTTmp.Rows(DTTmp.Rows.Count - 1).Item(0))
        End If
        ' On an empty result both years are still 0, so the base receives 0, 0.
        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Always offers periods 1 to 12. It also resets the module-level iBegPeriod and iEndPeriod to
    ''' 1 and 12 and takes CurYear from mFormInfo's start year. The loop adds 1 + 0 through 1 + 11.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)
        Dim M_YEAR As Integer
        Dim DTTmp As DataTable = Nothing
        Dim TmpArr As New ArrayList
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12
        For M_YEAR = 0 To iEndPeriod - iBegPeriod
            TmpArr.Add(iBegPeriod + M_YEAR)
        Next
        MyBase.OnLoadPeriod(TmpArr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function
    ''' <summary>
    ''' The source is chosen in this order. The eAcct style reads the given file; otherwise SQL
    ''' Server scans the server's databases; any other type reads the file as a data file.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        Dim DTTMP As DataTable
        Dim tNode As TreeNode
        Dim DTNull As DataTable = Nothing
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        DTTMP = Nothing
        m_sFile = CType(sFile, String)
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            DTTMP = OnLoadAcctFile(CType(sFile, String))
        Else
            If (m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer) Then
                DTTMP = OnLoadAcctMore()
            Else
                DTTMP = OnLoadDataFile(CType(sFile, String))
            End If
        End If

        If DTTMP Is Nothing Then Exit Sub
        Dim I As Integer
        For I = 0 To DTTMP.Rows.Count - 1
            ' Column 2 is DispName in both table shapes, and the whole row is kept as the Tag for
            ' later selection and export.
            tNode = TVItems.Nodes.Add(CType(DTTMP.Rows(I).Item(2), String))
            tNode.Tag = DTTMP.Rows(I)
        Next
        TVItems.ExpandAll()
        ' Selecting the first set triggers the same year and period loading as a manual click.
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Only DataRow tags are handled. OnLoadYear must run after vAcct is set because it connects
    ''' through vAcct column 3.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = (CType(e.Tag, DataRow))
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = _
                CType(vAcct.Item(1), String)
        End If
    End Sub
    ''' <summary>
    ''' Returns False when input checks fail. One progress bar is created and shared through
    ''' mFormInfo.TranPgr and pAvi, and every export step advances and checks it. Only top-level
    ''' nodes are visited, and each checked one runs a full batch with its own connection before
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Return False
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Dim iI As Int32
        For iI = 0 To TVItems.Nodes.Count() - 1
            If TVItems.Nodes(iI).Checked() Then
                vAcct = IIf(IsNothing(TVItems.Nodes(iI).Tag), "", TVItems.Nodes(iI).Tag)
                sCompanyName = vAcct(1)
                ' mZTNO takes column 0, the set number.
                mZTNO = vAcct.Item(0)
                ' The connection is built from this set's database or file, as OnLoadYear does.
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Copies the current year, period range, export path and export selection into the form's
    ''' fields so every step sees the same values. A selected step that fails or is stopped exits
    ''' with False, so the later steps and OnExportOK do not run. AndAlso makes sure an unselected
    ''' step is never called.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        ''===创建主文件======================
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 1 to 12 pass 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
                                            sExportPath, _
                                            mFormInfo.eDataBaseType, _
                                            iExportInfo, _
                                            EndPeriod - BegPeriod + 1, _
                                            CurYear, _
                                            BegPeriod, _
                                            EndPeriod, _
                                            "", 0L, 0L, "", "") Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ''====财务资料项目信息======================
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            iMaxProjectCount = 3
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' True when the given file type is among the export file types selected in mclsExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    ''' <summary>
    ''' Writes 12 monthly periods for CurYear. As in each step below, the progress step is added
    ''' only after a successful write that the user has not stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, _
        pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim sSQL As String = ""

        ' Each DISTINCT constant pair yields one row when its table has any rows and none when it
        ' is empty. With all three tables filled, the sorted result is BM, KH, ZY.
        sSQL = " SELECT distinct 'BM','部门核算' from [" & CurYear & "001K1] K1"
        sSQL += "  Union  SELECT distinct 'ZY','职员核算' from [" & CurYear & "001K2] K2 "
        sSQL += "  Union SELECT distinct 'KH','往来核算' from [" & CurYear & "001K4] K4"
        sSQL += "  order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False

        Dim sSQL As String = ""

        ' UNION ALL keeps every member of each kind. Each row gives kind, code, name, an empty
        ' field and two 1s, sorted by kind and then code.
        sSQL = "SELECT  'BM',bm,mc,'',1,1  from [" & CurYear & "001K1] K1"
        sSQL += "  Union ALL  SELECT 'ZY',bm,mc,'',1,1  from [" & CurYear & "001K2] K2 "
        sSQL += "  Union ALL SELECT 'KH',KHBH,KHName,'',1,1 from [" & CurYear & "001K4] K4"
        sSQL += "  order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        Dim sSQL As String = ""

        ' The sign is 1 for a J direction and -1 otherwise. The fifth column counts the kinds in
        ' use, 0 to 3. USE_KH and USE_ZY both 'Y' give 2, 'KH', '', 'ZY'.
        sSQL = "SELECT KMBM,KMMC,K0.ID,case when YEFX='J' then 1 else -1 end,"
        sSQL += "(case when USE_KH='Y' then 1 else 0 end)+(case when USE_BM='Y' then 1 else 0 end)+(case when USE_ZY='Y' then 1 else 0 end),"
        sSQL += "case when USE_KH='Y' then 'KH' else '' end,"
        sSQL += "case when USE_BM='Y' then 'BM' else '' end, "
        sSQL += "case when USE_ZY='Y' then 'ZY' else '' end"
        ' The left join keeps accounts that have no K0 match, whose ID then comes out null.
        sSQL += " FROM [" & CurYear & "001K8] a left join [" & CurYear & "001K0] K0 on K0.DM = a.KMLB"
        sSQL += " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Has two modes, chosen by OnIsZZGLBal. One exports a row set per period from BegPeriod to
    ''' EndPeriod; the other exports a single opening balance at BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False

        Dim sSql As String = ""
        Dim YearDT As New DataTable, j As Int32
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For j = BegPeriod To EndPeriod
                ' Column names are built from the period number: the balance before period j, then
                ' j's debit and credit. For j = 3 it reads ZYE2, ZYJ3 and ZYD3. Output per account
                ' is code, j, summed signed balance, 0, summed debit, summed credit, 0, 0.
                sSql = " SELECT s.KMBM," & j & ",SUM(s.Bal),0,SUM(s.BalJ),SUM(s.BalD),0,0 FROM "
                sSql += "(SELECT y.KMBM ,(case when b.YEFX='J' then 1 else -1 end) * y.ZYE" & (j - 1) & " as Bal "
                sSql += ",y.ZYJ" & (j) & " as BalJ"
                sSql += ",y.ZYD" & (j) & " as BalD"

                sSql += " FROM ([" & CurYear & "001KB] y"
                sSql += " LEFT JOIN [" & CurYear & "001K8] b on y.KMBM=b.KMBM ) "
                sSql += "  WHERE y.ZWBZL = '$$$' "

                sSql += " Union All SELECT y.KMBM ,(case when b.YEFX='J' then 1 else -1 end) * y.KZYE" & (j - 1) & " as Bal "
                sSql += ",y.KZYJ" & (j) & " as BalJ"
                sSql += ", y.KZYD" & (j) & " as BalD"
                sSql += "  FROM ([" & CurYear & "001KE] y"
                sSql += "  left join [" & CurYear & "001K8] b on y.KMBM=b.KMBM ) "
                ' The three detail sources drop rows whose column numbered 0 is zero, whatever j
                ' is.
                sSql += "   where y.KZWBZL = '$$$' and not (y.KZYE0=0 ) "

                sSql += "Union All SELECT y.KMBM ,(case when b.YEFX='J' then 1 else -1 end) * y.BZYE" & (j - 1) & " as Bal "
                sSql += ", y.BZYJ" & (j) & " as BalJ"
                sSql += ", y.BZYD" & (j) & " as BalD"
                sSql += "  FROM ([" & CurYear & "001KH] y"
                sSql += "  left join [" & CurYear & "001K8] b on y.KMBM=b.kmbm ) "
                sSql += "  where y.BZWBZL = '$$$' and not (y.BZYE0=0 )"

                sSql += " Union All SELECT y.KMBM ,(case when b.YEFX='J' then 1 else -1 end) * y.ZZYE" & (j - 1) & " as Bal "
                sSql += ", y.ZZYJ" & (j) & " as BalJ"
                sSql += ",  y.ZZYD" & (j) & " as BalD"

                sSql += "   FROM ([" & CurYear & "001KK] y"
                sSql += "   left join [" & CurYear & "001K8] b on y.KMBM=b.kmbm ) "
                sSql += "   where y.ZZWBZL = '$$$' and not (y.ZZYE0=0)) s"

                sSql += "  group  by s.KMBM"
                sSql += "  order by 1,2"

                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function

                ' The progress bar advances once per exported period.
                pAvi.xAddStep()
            Next
        Else
            ' These are the amounts after period BegPeriod-1 (period 0 is the year's opening) and
            ' the year's opening quantities, signed by direction. Each row carries at most one of
            ' customer, department or staff code.
            sSql = "SELECT y.KMBM ,'' as fCustID,'' as fBMID,'' as fZYID,(case when b.YEFX='J' then 1 else -1 end) * y.ZYE" & (BegPeriod - 1) & " as Bal,(case when b.YEFX='J' then 1 else -1 end) * s.SYE0 as Qty"
            sSql += " FROM ([" & CurYear & "001KB] y"
            sSql += " LEFT JOIN [" & CurYear & "001K8] b on y.KMBM=b.KMBM ) "
            sSql += "  LEFT JOIN [" & CurYear & "001KA] s on s.KMBM=y.KMBM "
            sSql += "  WHERE y.ZWBZL = '$$$' "
            sSql += " Union All SELECT y.KMBM ,y.KHBM as fCustID,'' as fBMID,'' as fZYID,(case when b.YEFX='J' then 1 else -1 end) * y.KZYE" & (BegPeriod - 1) & " as Bal,(case when b.YEFX='J' then 1 else -1 end) * s.KSYE0 as Qty"
            sSql += "  FROM ([" & CurYear & "001KE] y"
            sSql += "  left join [" & CurYear & "001K8] b on y.KMBM=b.KMBM ) "
            sSql += "   LEFT JOIN [" & CurYear & "001KD] s on y.KMBM=s.KMBM and y.KHBM=s.KHBM "
            ' With the left join, a missing s row makes s.KSYE0 null. When the amount is 0,
            ' NOT(TRUE AND UNKNOWN) is unknown and the row is dropped; a nonzero amount makes the
            ' test true and keeps the row. The KH and KJ filters below work the same way.
            sSql += "   where y.KZWBZL = '$$$' and not (y.KZYE" & (BegPeriod - 1) & "=0 and s.KSYE0=0) "
            sSql += "Union All SELECT y.KMBM ,'' as fCustID,y.BMBM as fBMID,'' as fZYID,(case when b.YEFX='J' then 1 else -1 end) * y.BZYE" & (BegPeriod - 1) & " as Bal,(case when b.YEFX='J' then 1 else -1 end) * s.BSYE0 as Qty"
            sSql += "  FROM ([" & CurYear & "001KH] y"
            sSql += "  left join [" & CurYear & "001K8] b on y.KMBM=b.kmbm ) "
            sSql += "   LEFT JOIN [" & CurYear & "001KG] s on y.KMBM=s.KMBM and y.BMBM=s.BMBM "
            sSql += "  where y.BZWBZL = '$$$' and not (y.BZYE" & (BegPeriod - 1) & "=0 and s.BSYE0=0)"
            sSql += " Union All SELECT y.KMBM ,'' as fCustID,'' as fBMID,y.ZYBM as fZYID,(case when b.YEFX='J' then 1 else -1 end) * y.ZZYE" & (BegPeriod - 1) & " as Bal,(case when b.YEFX='J' then 1 else -1 end) * s.ZSYE0 as Qty"
            sSql += "   FROM ([" & CurYear & "001KK] y"
            sSql += "   left join [" & CurYear & "001K8] b on y.KMBM=b.kmbm ) "
            sSql += "    left join [" & CurYear & "001KJ] s on y.KMBM=s.KMBM and y.ZYBM=s.ZYBM"
            sSql += "   where y.ZZWBZL = '$$$' and not (y.ZZYE" & (BegPeriod - 1) & "=0 and s.ZSYE0=0)"

            sSql += "  order by 1,2"
            ' This read only tests whether the main query has rows.
            mFormInfo.MyP8Client.CommandText = sSql
            YearDT = mFormInfo.MyP8Client.GetDataTable

            ' When the query above returns no rows, sSql is replaced by a GL_Bal query at Term
            ' BegPeriod-1 (BegPeriod 1 reads Term 0). Otherwise xExport_ToFile runs the same query
            ' again.
            If IsNothing(YearDT) OrElse YearDT.Rows.Count = 0 Then
                ' The fallback keeps the main query's six-column shape, with empty codes and
                ' quantity 0. It reads only RMB rows with AssID 0 for CurYear.
                sSql = "SELECT y.SubjectID ,'' as fCustID,'' as fBMID,'' as fZYID,(case when b.YEFX='J' then 1 else -1 end) * y.BaseBal as Bal,0"
                sSql += " FROM GL_Bal y"
                sSql += " LEFT JOIN [" & CurYear & "001K8] b on y.SubjectID=b.KMBM  "
                sSql += "  WHERE y.CyID = 'RMB' "
                sSql += "  AND  y.AssID=0  "
                sSql += "  AND  y.FYEAR = " & CurYear
                sSql += " AND y.Term=" & BegPeriod - 1
            End If

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines for months BegPeriod to EndPeriod. The date text is CurYear-month-day,
    ''' with day 0 taken as 1, so month 3 and day 0 give CurYear-3-1. A J line puts amount and
    ''' quantity in the debit columns; any other value puts them in credit.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim sSql As String = ""
        sSql = "SELECT null"
        sSql += ",'" & CurYear & "'+'-'+convert(varchar(2),m.yue)+'-'+convert(varchar(2),(case when m.ri=0 then 1 else m.ri end))"
        sSql += ",m.Yue,p0.mc,m.pdh,b.fjzs,m.kmh,m.khbm,m.bmbm,m.zybm,m.zy,"
        sSql += " case when m.jd = 'J' then m.je else 0 end,"
        sSql += " case when m.jd = 'J' then 0 else m.je end,"
        sSql += " case when m.jd = 'J' then m.sl else 0 end,"
        sSql += " case when m.jd = 'J' then 0 else m.sl end,"
        sSql += " b.jzr"
        ' The WHERE on m.yue discards P2 rows with no P1 match, since a null month fails BETWEEN.
        ' Rows are ordered by month, voucher type name, voucher number and date text.
        sSql += " from [" & CurYear & "001P2] b left join [" & CurYear & "001P1] m ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue"
        sSql += " left join [" & CurYear & "001P0] p0 on p0.dm = m.lb"
        sSql += " where m.yue between " & BegPeriod & " and " & EndPeriod & ""
        sSql += " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Runs select field from table on a separate client using m_sConn. It returns True when Exec
    ''' returns an empty string; an error jumps to L0 and returns False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo L0
        Dim Mysql As New CommLib.P8Client(mFormInfo.eDataBaseType)
        fn_Check = False
        Dim sSQL As String = " select " & sField & " from " & sTable
        Mysql.ConnectionString = m_sConn
        Mysql.CommandText = sSQL

        Return Mysql.Exec = ""

L0:
    End Function

End Class
