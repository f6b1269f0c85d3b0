' Reads an accounting data set stored in an Access .mdb file (or, when a server connection is
' chosen, databases found on a server) and exports its periods, account chart, balances and posted
' voucher entries through the shared export class. Loading the tree builds one node per data set,
' each tagged with a DataRow whose third column is the file or database name used for the
' connection string. Selecting a node rebuilds m_sConn, derives the available years from the
' voucher table names, then lists that year's months. A transfer walks the checked leaf nodes,
' points the client at each one and hands it to the base batch, while OnMyTranProc runs the
' enabled exports in a fixed order and stops at the first failure.
Imports System.IO
Imports p8Form
Imports CommLib.ModPub
Imports CommLib

Public Class frmAnTeAcc
    Dim mFormInfo As New clsForm  '界面信息参数 
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the currently selected data set. Column 1 is the display name read by OnLoadYear and
    ''' column 2 is the file or database name, so it must be set before OnLoadYear runs.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer     '抽取期间数
    Dim lDays As Integer
    ''' <summary>
    ''' These start from the module-level year and period values when the form is built. They are
    ''' copied again at the start of every OnMyTranProc, so the exports use the values current at
    ''' transfer time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed as the project count to most exports. It is zero at start and is only ever reset to
    ''' zero, in OnTranProjectType.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string for the current data set. It is rebuilt whenever a tree node is loaded or
    ''' prepared for transfer, and it is read by OnLoadYear's ADO connection and by OnLoadPeriod.
    ''' </summary>
    Dim m_sConn As String
    Dim SvAcct As New ArrayList

    Dim mServer As String           'MSSQL服务器
    Dim mUID As String              'MSSQL登录帐号
    Dim mPWD As String              'MSSQL登录密码
    ''' <summary>
    ''' Holds per-year "_BegPeriod" and "_EndPeriod" two-character period strings, rebuilt from
    ''' scratch on every OnLoadYear scan.
    ''' </summary>
    Dim dict As Dictionary(Of String, Object)
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is started once with Nothing and again below with the filled-in settings:
        ' local-file collection of Access .mdb files, financial export only, and a file picker
        ' rather than a folder path.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Access}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "安特财务数据文件(*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim arrDBInfo As New ArrayList
        Return arrDBInfo
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Exit Function
L0:

    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim dtRet As DataTable = Nothing

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is absent. Otherwise it returns a one-row table in the same
    ''' three-column layout that OnLoadAcctMore produces, with the file name without extension as
    ''' the display name and the full path as ZtFile.
    ''' </summary>
    Private Function OnLoadDataFile(sFile As String) As DataTable
        If Not File.Exists(sFile) Then Exit Function
        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("ZtFile")
        '=========================================================
        Dim dr As DataRow
        If File.Exists(sFile) Then
            dr = dt.NewRow
            dr.Item("ZtBh") = 1
            dr.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            dr.Item("ZtFile") = sFile
            dt.Rows.Add(dr)
        End If
        '=========================================================
        Return dt
    End Function
    ''' <summary>
    ''' Connects to the server's master database, using the server combo box when bolConWithServer
    ''' is set and the IP, instance and port boxes otherwise, and lists databases through
    ''' xSQL_FindDB. The first table of the returned list is read, and each row with a non-empty
    ''' first column becomes one data set whose name and ZtFile both hold that value, with ZtBh
    ''' fixed at 1. Any error shows a message and the function then returns Nothing, which
    ''' OnLoadTree checks for.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim strSql As String
        Dim strConn As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim imax As Integer
        If bolConWithServer Then
            strConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master",
                                                  cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master",
                                                 txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = strConn
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZWZDMX", 0)
        imax = CType(SvAcct(0), DataTable).Rows.Count
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("ZtFile")
        If imax > 0 Then
            For i As Integer = 0 To imax - 1
                ' Rows whose first column is an empty string are left out of the tree.
                If CType(SvAcct(0), DataTable).Rows(i).Item(0) <> "" Then
                    dr = dt.NewRow
                    dr.Item("ZtBh") = 1
                    dr.Item("ZtName") = CType(SvAcct(0), DataTable).Rows(i).Item(0)
                    dr.Item("ZtFile") = CType(SvAcct(0), DataTable).Rows(i).Item(0)
                    dt.Rows.Add(dr)
                End If
            Next
        Else
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical)
        End If
        Return dt
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim i As Integer
        Dim imax As Integer
        Dim iMin As Integer
        Dim iMid As Integer
        Dim lAllCount As Integer
        Dim oObj As Object
        ' The base is first given 0, 0 and, after the scan, the year range found. vAcct must
        ' already be set because its display name becomes the company name.
        MyBase.OnLoadYear(0, 0)
        '=========================================================
        On Error GoTo L0
        Dim obj As Object
        Dim rs As Object
        Dim sSQL As String
        sSQL = ""
        sCompanyName = vAcct.Item(1)
        '=========================================================
        obj = CreateObject("ADODB.Connection")
        obj.ConnectionString = m_sConn
        ' Cursor location 3 is ADO's client-side cursor, which makes RecordCount and
        ' AbsolutePosition usable for the indexed loop below. Schema 20 is the table list, which
        ' is then filtered to user tables.
        obj.CursorLocation = 3
        obj.Open()
        '=========================================================
        rs = obj.OpenSchema(20)
        rs.Filter = "TABLE_TYPE = 'TABLE'"
        dict = New Dictionary(Of String, Object)
        imax = 0
        Dim imaxt As Integer = rs.RecordCount
        For i = 1 To imaxt
            rs.AbsolutePosition = i
            ' Only tables named 凭证分录 followed by a numeric suffix other than "0000" count. The
            ' first four characters are the year and characters five and six the period: for a
            ' suffix "201503" the year is 2015 and the period "03".
            If (rs.Fields("Table_Name").Value) Like "凭证分录*" Then
                sSQL = Trim(Replace(rs.Fields("Table_Name").Value, "凭证分录", ""))
                If (IsNumeric(sSQL) = True) And sSQL <> "0000" Then
                    imax = imax + 1
                    ' iMin is the year of the first matching table enumerated, and iMid is
                    ' overwritten by every later one. The pair passed to the base is therefore the
                    ' first and last years in schema order.
                    If imax = 1 Then
                        iMin = CInt(Mid(sSQL, 1, 4))
                        iMid = CInt(Mid(sSQL, 1, 4))
                    Else
                        iMid = CInt(Mid(sSQL, 1, 4))
                    End If
                    ' Each year's begin period is recorded only once: the year equal to iMin keeps
                    ' the period of its first table, and other years start at "01". The end period
                    ' is overwritten by every table, so it holds the last period seen for that
                    ' year.
                    If dict.ContainsKey(Mid(sSQL, 1, 4) & "_BegPeriod") = False Then
                        If Mid(sSQL, 1, 4) = iMin Then
                            dict(Mid(sSQL, 1, 4) & "_BegPeriod") = Mid(sSQL, 5, 2)
                        Else
                            dict(Mid(sSQL, 1, 4) & "_BegPeriod") = "01"
                        End If
                    End If
                    dict(Mid(sSQL, 1, 4) & "_EndPeriod") = Mid(sSQL, 5, 2)
                Else


                End If
            Else


            End If
        Next i
        MyBase.OnLoadYear(iMin, iMid)
' Both the success path and the error handler arrive here. Errors are ignored while the recordset
' and connection close.
L1:
        On Error Resume Next
        If Not rs Is Nothing Then rs.Close()
        If Not obj Is Nothing Then obj.Close()
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Resume L1
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim dt As DataTable = Nothing
        Dim arrPeriods As New ArrayList

        ' The year is read from mFormInfo.iBegYear. Each distinct 月 value in that year's voucher
        ' table becomes a period, in ascending order; for year 2015 the table is 凭证分录2015.
        CurYear = mFormInfo.iBegYear
        '=========================================================
        sSQL = "select distinct 月 from 凭证分录" & CurYear
        sSQL = sSQL & " order by 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        ' When no months are found an error message is shown, and the base still receives the
        ' empty list.
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To dt.Rows.Count - 1
                arrPeriods.Add(dt.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrPeriods)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        Dim dt As DataTable = Nothing
        Dim i As Integer
        ' For Access the node list comes from the selected file, which both collect styles read
        ' the same way. For other database types it comes from the server lookup, and a Nothing
        ' result leaves the tree empty.
        m_DataBaseType = mFormInfo.eDataBaseType '文件方式

        Me.TVItems.Nodes.Clear()
        m_sFile = sFile
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            If sFile = "" Then Exit Sub
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                dt = OnLoadDataFile(sFile)
            Else
                dt = OnLoadDataFile(sFile)
            End If
        Else
            dt = OnLoadAcctMore()
            If IsNothing(dt) Then Exit Sub
        End If
        ' Each data set gets one top-level node whose text is its display name and whose Tag is
        ' its DataRow, which OnLoadTreeItem and GetNode rely on. The connection string is rebuilt
        ' per row, so after the loop it points at the last row until a node is selected.
        For i = 0 To dt.Rows.Count - 1
            mDBName = dt.Rows(i).Item(2)
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName,
                                                   Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                   Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mUID, mPWD, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Dim tn As TreeNode = Me.TVItems.Nodes.Add(dt.Rows(i).Item(1))
            tn.Tag = dt.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        '调入第一个帐
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Nodes without a DataRow tag are ignored. For text of the form "code | name" the part
        ' after the bar becomes the company name; otherwise the whole trimmed text is used.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName,
                                                    Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                   Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mUID, mPWD, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' The year scan and the period list are refreshed against the new connection string,
            ' years first.
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Recursively visits the tree: every checked leaf with a DataRow tag is prepared and sent to
    ''' the base batch through iniTranPar, and any other node is descended into. It returns True
    ''' only when a match was found directly among e's own child nodes, and the results of the
    ''' recursive calls are not used.
    ''' </summary>
    Private Function GetNode(e As Object) As Boolean
        For Each tn As TreeNode In e.Nodes
            If tn.Checked AndAlso tn.Nodes.Count = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next tn
    End Function

    ''' <summary>
    ''' Repeats the connection setup of OnLoadTreeItem for the given node, without reloading years
    ''' or periods, then runs the base batch against that data set.
    ''' </summary>
    Private Function iniTranPar(e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName,
                                                cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, _
                               txtIP.Text, txtInstance.Text, txtPort.Text, mUID, mPWD, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Nothing is done if the base input check fails. The progress bar is created and given its
    ''' step count before the tree walk, because each batch's exports advance it and test it for a
    ''' stop request.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function
        '加载进度状态条
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim p As New clsProStep(Me)
        pAvi.xSetProgressStep(p.OnGetSetp, 0)
        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolSuccess As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '导出主文件
        bolSuccess = False
        ' The define file receives the period count EndPeriod - BegPeriod + 1, so periods 1 to 12
        ' give 12. If it fails, the function returns False before any data export.
        pAvi.xSetTipText("正在创建主文件...")
        '建立定义文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType,
                                              iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        ' Each export runs only when its type is enabled in CheckExportFile, in the order periods,
        ' project types, projects, accounts, balances, vouchers. The first export that returns
        ' False ends the function with False, and OnExportOK is not reached.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '期间数据
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '项目分类
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '账簿科目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '分类账
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        bolSuccess = True
        '===============================================================================================
        Return bolSuccess
    End Function
    '导期间
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bolRet As Boolean = False
        ' Exports twelve monthly periods for CurYear regardless of BegPeriod and EndPeriod.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        ' A stop request on the progress bar returns False without adding a step, which also ends
        ' the remaining exports in OnMyTranProc.
        If pAvi.xStoped = True Then GoTo L0
        pAvi.xAddStep()
        bolRet = True
L0:
        Return bolRet
    End Function
    '导期间会计分录凭证项目分类
    Private Function OnTranProjectType() As Boolean
        Dim bolRet As Boolean = False
        Dim sSQL As String = ""
        ' The project-type and project exports pass an empty query string. iMaxProjectCount is
        ' cleared here and then handed to the project export and to those after it.
        iMaxProjectCount = 0
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped = True Then GoTo L0
        pAvi.xAddStep()
        bolRet = True
L0:
        Return bolRet
    End Function
    '导出期间会计分录凭证项目
    Private Function OnTranProject() As Boolean
        Dim bolRet As Boolean = False
        Dim sSQL As String = ""
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped = True Then GoTo L0
        pAvi.xAddStep()
        bolRet = True
L0:
        Return bolRet
    End Function
    Private Function OnTranAccount() As Boolean
        Dim bolRet As Boolean = False
        Dim sSQL As String = ""
        Dim sSQL1 As String = ""

        bolRet = False
        ' Columns are code, name, the code's first character as the category, a direction of '1'
        ' for codes starting with 1 or 4 and '-1' otherwise, and a constant 0. For example, 1001
        ' gives '1' and 2202 gives '-1'. The table is the year's 科目库, such as 科目库2015.
        sSQL = " SELECT 科目号"
        sSQL = sSQL & ",科目名"
        sSQL = sSQL & ",LEFT(科目号, 1)"
        sSQL = sSQL & ",iif(LEFT(科目号, 1) = '1' OR LEFT(科目号, 1) = '4', '1', '-1')"
        sSQL = sSQL & ",0"
        sSQL = sSQL & " FROM 科目库" & CurYear
        sSQL = sSQL & " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                          mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped = True Then GoTo L0
        pAvi.xAddStep()
        bolRet = True
L0:
        Return bolRet
    End Function
    '导出会计分录余额表
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""
        Dim bolRet As Boolean = False
        ' When OnIsZZGLBal is true, the balance file is exported once per period from BegPeriod to
        ' EndPeriod with an empty query, passing True as the sixth argument for every period after
        ' the first; for periods 3 to 5 that is False, True, True. Only one progress step is added
        ' for the whole loop.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                                  mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped = True Then GoTo L0
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise opening balances (年初数) are read for detail accounts only. The left join
            ' keeps detail accounts that have no row in the year's 金额账 table, with a null amount.
            sSQL = " SELECT ta.科目号"
            sSQL = sSQL & ",tb.年初数"
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM 科目库" & CurYear & " ta"
            sSQL = sSQL & " LEFT JOIN 金额账" & CurYear & " tb ON ta.科目号 = tb.科目号"
            sSQL = sSQL & " WHERE ta.明细 = TRUE"
            sSQL = sSQL & " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal,
                                               mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped = True Then GoTo L0
            pAvi.xAddStep()
        End If
        bolRet = True
L0:
        Return bolRet
    End Function
    '导出会计分录凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim bolRet As Boolean = False
        Dim sSQL As String = ""
        bolRet = False
        ' Only posted entries are exported. When 方向 is true the amount and quantity go into the
        ' second of each pair of columns and the first gets 0, otherwise the reverse: an entry
        ' with 方向 true and 金额 500 yields 0 then 500.
        sSQL = " SELECT ''"                     '序号
        sSQL = sSQL & ",日期"                      '日期
        sSQL = sSQL & ",月"                       '期间
        sSQL = sSQL & ",''"                       '业务编号
        sSQL = sSQL & ",凭证号"                    '凭证编号
        sSQL = sSQL & ",0"                          '凭证内分录序号
        sSQL = sSQL & ",科目号"                      '科目代码
        sSQL = sSQL & ",摘要"                      '摘要
        sSQL = sSQL & ",iif(方向, 0, 金额)"        '方向 True 借表示方向   
        sSQL = sSQL & ",iif(方向, 金额, 0)"        '方向 True 借表示方向
        sSQL = sSQL & ",iif(方向, 0, 数量)"        '方向 True 借表示方向
        sSQL = sSQL & ",iif(方向, 数量, 0)"        '方向 True 借表示方向
        sSQL = sSQL & ",''"                   '项目号
        sSQL = sSQL & " FROM 凭证分录" & CurYear
        sSQL = sSQL & " WHERE 记账标志 = TRUE"
        ' Sorted by column positions 3, 4, 5, 2, that is month, the constant business number,
        ' voucher number, then date.
        sSQL = sSQL & " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped = True Then GoTo L0
        pAvi.xAddStep()
        bolRet = True
L0:
        Return bolRet
    End Function
    ''' <summary>
    ''' Val turns the enum into a number before it is looked up in the list of enabled export file
    ''' types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
