' Exports financial data from SQL Server databases that contain a zw_jzpz table. OnLoadTree finds
' those databases through master and lists the units from each database's dwmc table under it.
' Selecting a unit builds a connection string for its database and loads the year range and
' periods from the names of the zw_jzpz tables. OnTranProc walks the checked unit nodes and points
' the shared fields at each unit before starting a batch. OnMyTranProc writes the define file and
' then the period, project type, project, account, balance and voucher files in a fixed order,
' advancing the shared progress bar pAvi after each.
Imports CommLib
Imports System.Data.SqlClient
Public Class frmJinYeSQL

    ''' <summary>
    ''' Form settings handed to the base class in OnP8Start; its MyP8Client runs every query here,
    ''' with its connection string switched per database.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Row of the selected unit from the AcctData table; item 0 is the unit id copied into mAcct.
    ''' </summary>
    Dim vAcct As DataRow
    Private m_sFile As String

    Dim pAvi As clsProgress

    ''' <summary>
    ''' Export parameters copied from the shared globals at construction and again at the start of
    ''' each OnMyTranProc run; OnLoadPeriod also overwrites CurYear with the chosen begin year.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo


    Private m_DataBaseType As DBExpand.eDataBaseType
    '连接字符串
    Private m_sConn As String

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, balance and voucher exports; if
    ''' the project type file is not selected it keeps its earlier value.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Name of the database being read; OnLoadAcct returns Nothing while it is empty.
    ''' </summary>
    Dim sDBName As String
    ''' <summary>
    ''' Unit id from column 0 of the selected AcctData row; fn_TBName appends it to table names.
    ''' </summary>
    Dim mAcct As String
    Dim colParent As String
    Dim strCATEGORY As String
    Dim dictData

    Sub New()

        ' 此调用是Windows窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' The base start runs once with Nothing and again after mFormInfo is filled in, limiting
    ''' collection to database mode, the financial export and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        With mFormInfo
            .eCollectType = clsComm.eCollectType.DataBase
            .IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
            .IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer}
            m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        End With

        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Returns Nothing on both paths.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo L
        Return Nothing
L:
        Return Nothing
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The incoming list is ignored; the base receives a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As System.Object)
        Dim list As ArrayList = New ArrayList()
        list.Add(m_sFile)
        MyBase.OnTranTableProc(list, v)
    End Sub
    ''' <summary>
    ''' Returns False on every path; GetNode starts one batch per checked unit, and OnTranBatchOK
    ''' follows after GetNode returns.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If MyBase.OnCheckInput() = False Then
            Exit Function
        End If
        '建立进度条
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '根据步长初始化进度条
        Dim p As p8Form.clsProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(p.OnGetSetp(), 0)
        '重新设置连接字符串
        GetNode(TVItems)

        OnTranBatchOK()

        Return False
    End Function

    ''' <summary>
    ''' Depth-first walk: a checked node with no children whose Tag is a DataRow gets iniTranPar,
    ''' and every other node is searched through its children. The results of the recursive calls
    ''' are discarded, so True only reports a match at the top level.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim myNode As TreeNode
        For Each myNode In e.Nodes
            If myNode.Checked AndAlso myNode.Nodes.Count = 0 AndAlso myNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(myNode)
            Else
                GetNode(myNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Points the shared fields at one unit before OnTranBatch: the database name from the parent
    ''' node's Tag, the unit id from row item 0, a connection string for that database, and the
    ''' company name.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        sDBName = e.Parent.Tag

        mAcct = vAcct.Item(0)

        ' bolConWithServer chooses between the server name in the combo box and the separate IP,
        ' instance and port boxes; the credentials come from the same text boxes either way.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Text containing a '|' keeps only the trimmed second piece, so '01 | Unit' gives 'Unit';
        ' otherwise the whole trimmed text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Builds two levels: one root per database, tagged with its name, and under it one node per
    ''' dwmc row, tagged with that DataRow. A database whose unit query returns nothing keeps an
    ''' empty root. Any error jumps to L1 and leaves the tree as far as it was built.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo L1
        TVItems.Nodes.Clear()


        Dim dt As DataTable
        Dim vObj As ArrayList
        vObj = OnLoadDB()
        If vObj.Count = 0 Then
            Exit Sub
        End If
        Dim dtDB As DataTable
        dtDB = vObj(0)
        If dtDB.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim nodDB As TreeNode
        Dim nodYear As TreeNode
        Dim i As Integer
        Dim ii As Integer
        For i = 0 To dtDB.Rows.Count - 1
            nodDB = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            nodDB.Tag = dtDB.Rows(i)(0)
            ' sDBName and m_sConn are set here because OnLoadAcct reads both.
            sDBName = dtDB.Rows(i)(0)
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            dt = OnLoadAcct()


            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Continue For
            End If
            ' The AcctData table name is what OnLoadTreeItem checks to recognise unit nodes.
            dt.TableName = "AcctData"
            For ii = 0 To dt.Rows.Count - 1
                ' Column 1 (dwmc) becomes the node text; the row itself is kept as the Tag for
                ' iniTranPar and OnLoadTreeItem.
                nodYear = nodDB.Nodes.Add(dt.Rows(ii)(1))
                nodYear.Tag = dt.Rows(ii)
            Next
            nodDB.Expand()
        Next
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
L0:
        Exit Sub
L1:
        GoTo L0
    End Sub
    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow from AcctData. It clears the node's children, sets
    ''' the same database, unit, company and connection fields as iniTranPar, and then reloads years
    ''' and periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L

        MyBase.OnLoadTreeItem(Nothing)


        If e.Tag.GetType() Is GetType(DataRow) Then        '如果是帐套
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                e.Nodes.Clear()

                sDBName = e.Parent.Tag
                mAcct = vAcct.Item(0)


                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Years load before periods because OnLoadPeriod reads the begin year from
                ' mFormInfo.
                OnLoadYear(0, 0) '加载年度
                OnLoadPeriod(Nothing) '加载期间
            End If

        End If

L:
        ' Reached on success as well; the message only appears when an error was raised.
        If Err.Number Then MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Connects to master and asks for databases containing table zw_jzpz. The function value
    ''' starts as an empty list, so after an error the result is empty and OnLoadTree exits.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L
        Dim arr As ArrayList = New ArrayList()
        OnLoadDB = arr
        Dim sSql As String
        If bolConWithServer Then
            sSql = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sSql = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sSql
        arr = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "zw_jzpz", 0)
        If arr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return arr
L:
        If Err.Number Then MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadDB
    End Function

    '加载年下面账套
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L
        Dim sSql As String = ""
        Dim theData As DataTable = Nothing
        OnLoadAcct = theData

        ' Returns Nothing when no database is chosen, when the query returns no rows, or when an
        ' error occurs.
        If sDBName = "" Then Return OnLoadAcct

        ' Returns id and then dwmc twice, ordered by id; OnLoadTree shows column 1 and iniTranPar
        ' reads column 0.
        sSql = "select id"
        sSql &= " ,dwmc"
        sSql &= " ,dwmc"
        sSql &= " from dwmc"
        sSql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        theData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(theData) OrElse theData.Rows.Count = 0 Then
            Return OnLoadAcct
        End If

        Return theData
L:
        If Err.Number Then MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcct
    End Function


    ''' <summary>
    ''' Finds user tables that have rows and whose names are zw_jzpz followed by a digit, counting
    ''' rows through sysindexes (indid 0 or 1). 'zw_jzpz' takes seven characters, so the four from
    ''' position 8 are the year: zw_jzpz202403 gives 2024. The minimum and maximum become the year
    ''' range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSql As String

        MyBase.OnLoadYear(Nothing, Nothing)

        sSql = "select distinct min(substring(a.name,8,4)),max(substring(a.name,8,4))"
        sSql &= " from sysobjects a"
        sSql &= " WITH(NOLOCK)   JOIN   sysindexes   b"
        sSql &= " WITH(NOLOCK)   ON   b.id   =   a.id"
        sSql &= " WHERE   a.xtype   =   'U '   AND   b.indid   IN   (0,   1) and b.rows>0"
        sSql &= " and a.name like 'zw_jzpz[0-9]%'"
        mFormInfo.MyP8Client.CommandText = sSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim tblDic As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tblDic) OrElse tblDic.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' A value that cannot be read as an integer becomes 0.
            iStartYear = clsComm.xFormat(tblDic.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndYear = clsComm.xFormat(tblDic.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
            MyBase.OnLoadYear(iStartYear, iEndYear) '加载年度
        End If
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim theData
        Dim arr As ArrayList = New ArrayList()

        ' Periods follow the chosen begin year, not the end year.
        CurYear = mFormInfo.iBegYear

        ' Lists the distinct two-digit period suffixes across the zw_jzpz tables of CurYear,
        ' with no row-count filter.
        Dim sSql As String = "select distinct(substring(a.name,12,2))"
        sSql &= " from   sysobjects a"
        sSql &= " where a.name like 'zw_jzpz" & CurYear & "[0-9]%'"
        sSql &= " order by 1"


        mFormInfo.MyP8Client.CommandText = sSql
        ' Runs on whatever connection string the caller last set; none is set here.
        theData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(theData) OrElse theData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To theData.Rows.Count - 1
                arr.Add(theData.Rows(i).Item(0))
            Next
            MyBase.OnLoadPeriod(arr)
        End If
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        sSql = ""
        ' Period file: monthly periods, 12 per year, for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function

        '设置进度条
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' Reset here, before the account, balance and voucher exports that take it as an argument.
        iMaxProjectCount = 0
        sSql = ""

        ' An empty SQL string is passed, so this form supplies no query for the file.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        '设置进度条
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = ""

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        '设置进度条
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        ' Columns are code, name, first character of the code, jdbs and a constant 0; code '1001'
        ' gives '1' in the third column.
        sSql = "select kmdm"
        sSql &= ",kmmc_1"
        sSql &= ",left(kmdm,1)"
        sSql &= ",jdbs"
        sSql &= ",0" & vbCr
        sSql &= " From zw_kmdm"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        '设置进度条
        pAvi.xAddStep()

        Return True
    End Function

    '余额表
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        ' One of two paths runs. The first calls the export once per period with an empty query,
        ' and the append flag is False only for BegPeriod, so the first call starts the file and
        ' later calls add to it. The second runs one query on the BegPeriod account table.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then

            Dim i As Integer

            For i = BegPeriod To EndPeriod '按期间导
                sSql = ""
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i <> BegPeriod, 1, "") Then
                    Exit Function
                End If
            Next i
            If pAvi.xStoped Then Exit Function
            '设置进度条
            pAvi.xAddStep()
        Else
            sSql = "select kmdm"

            ' Exported balance is the product of three columns: a row with 100, -1 and 1 exports
            ' -100.
            sSql &= ",qcye1*qcyebs*jdbs"
            sSql &= ",0" & vbCr
            ' Table name is zw_kmdm plus the year and a two-digit period: CurYear 2024 with
            ' BegPeriod 3 gives zw_kmdm202403.
            sSql &= " From zw_kmdm" & CurYear & Format(BegPeriod, "00")


            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            '设置进度条
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    '凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        Dim i As Integer
        ' One select per period, joined with union all: periods 1 to 3 of 2024 read zw_jzpz202401,
        ' zw_jzpz202402 and zw_jzpz202403.
        For i = BegPeriod To EndPeriod
            If sSql <> "" Then
                sSql &= vbCr & " union all " & vbCr
            End If
            sSql &= "select null"
            sSql &= ",yyyy+'-'+mm+'-'+dd"
            sSql &= ",mm"
            sSql &= ",pzlx"
            sSql &= ",pzh"
            sSql &= ",0"
            sSql &= ",kmdm"
            sSql &= ",zy"
            sSql &= ",jf1"
            sSql &= ",df1"
            sSql &= ",0"
            sSql &= ",0"
            sSql &= ",zdr"
            sSql &= " from zw_jzpz" & CurYear & Format(i, "00")

        Next
        ' Sorts the combined rows by date, month, voucher type and number across all periods.
        sSql &= vbCr & " order by 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        '设置进度条
        pAvi.xAddStep()

        Return True
    End Function


    ''' <summary>
    ''' Reloads the export globals and writes the define file with a period count of EndPeriod -
    ''' BegPeriod + 1 (3 to 5 gives 3). It then runs each selected export and returns True only
    ''' after OnExportOK. A raised error is logged to the export path and False is returned.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        '设置进度条
        pAvi.xAddStep()
        ' Every file is exported only when vouchers are selected. A failing export ends the run
        ' before the next.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            ' Project type stays ahead of account, balance and voucher because those use the
            ' iMaxProjectCount it resets.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        Return True
L:
        If Err.Number Then
            Call clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        End If
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the selected list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Trims trailing spaces, appends mAcct, then adds the alias after a space: 'zw_kmdm ' with
    ''' mAcct '5' and alias 'a' gives 'zw_kmdm5 a'.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

End Class
