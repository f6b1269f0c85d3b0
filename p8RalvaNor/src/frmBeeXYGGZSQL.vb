' Lists pay sets from SQL Server databases in a tree and exports their wage items to files.
' OnLoadTree connects to master, finds the databases that contain tPayFields, and adds each one as
' a node. Under each database node it adds one child per tPayList row, and each child is tagged
' with a DataRow. Selecting a child (OnLoadTreeItem) or exporting a checked child (GetNode to
' iniTranPar) stores that row in vAcct and builds m_sConn, and the year, period and export queries
' read that shared state. OnMyTranProc writes the define file and then, when wage export is
' chosen, OnTranWage unpivots the tpay table into one row per employee, month and wage item.
Option Strict Off
Option Explicit On

Imports CommLib
Imports CommLib.DBExpand
Imports p8Form
Imports SysProg

Public Class frmBeeXYGGZSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the form settings given to the base class. Its MyP8Client is one shared query client,
    ''' so every method sets its ConnectionString before querying.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The selected pay-set row: column 0 is fpayid, used to form the table name tpay&lt;id&gt;,
    ''' and column 2 is the database name. It must be set before OnLoadYear or OnTranWage runs.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' The database currently being walked by OnLoadTree. OnLoadAcct copies it into each returned
    ''' row as the third column.
    ''' </summary>
    Private sDBName As String

    Private pAvi As clsProgress
    '导出
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the global year and period values. OnLoadPeriod sets the periods to 1–12,
    ''' and OnMyTranProc reloads all three from the globals before exporting.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    '--
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' The connection string for the selected pay set's database, rebuilt in OnLoadTree,
    ''' OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String

    Private mDBName As String = ""

#Region "P8事件"
    ''' <summary>
    ''' The base is called once with Nothing and again after mFormInfo is filled: database
    ''' collection, wage export only, and SQL Server as the only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '初始化信息
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Wag}
        '数据库类型列表
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a new empty list; no filter is built.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim hasValue As New Hashtable

        OnP8Search = New ArrayList
        Dim sFilter As String = ""
        Dim sDispFilter As String = ""

    End Function

    ''' <summary>
    ''' A non-empty StartPara becomes the account server name and gives True; an empty one gives
    ''' False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Deal
        OnAutoSearch = False

        If StartPara <> "" Then
            mFormInfo.AcctServer = StartPara
            OnAutoSearch = True
        End If

        Exit Function
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Reads the Hospital parameter, then one row per tPayList entry: id, "id|hospital-name" and
    ''' sDBName. For example, fpayid 3, name Staff and hospital H give "3|H-Staff". Callers must set
    ''' m_sConn and sDBName first.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_Deal
        Dim sql As String
        Dim i As Integer
        Dim dtDatas As DataTable = New DataTable
        Dim rNewAcct As DataRow
        Dim sHospital As String = ""
        ' The return value keeps pointing at this empty table, so an empty or failed query returns
        ' a table with no columns.
        OnLoadAcct = dtDatas

        sql = "select fParaValue from tSysParameter where rtrim(fParaName)='Hospital'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        sHospital = mFormInfo.MyP8Client.GetValue()

        'erpInfo
        sql = "SELECT fpayid,ltrim(rtrim(str(fpayid)))+'|" & Replace(sHospital, "'", "''") & "-'+fpayname,'" & Replace(sDBName, "'", "''") & "'"
        sql &= " from tPayList "
        sql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        dtDatas = mFormInfo.MyP8Client.GetDataTable()

        Dim dtTmp = New DataTable
        dtTmp.TableName = "AcctData"
        dtTmp.Columns.Add("ZtBh")
        dtTmp.Columns.Add("ZtName")
        dtTmp.Columns.Add("Database")
        dtTmp.Columns.Add("ServerName")
        dtTmp.Columns.Add("DBType")
        dtTmp.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)

        dtTmp.Columns.Add("DispName")

        If IsNothing(dtDatas) OrElse dtDatas.Rows.Count = 0 Then
            ModPub.MsgBox("无小蜜蜂新医改薪资管理系统信息!", MsgBoxStyle.Information)
            Exit Function
        Else
            For i = 0 To dtDatas.Rows.Count - 1
                ' Rows with a blank id are skipped.
                If clsComm.xFormat(dtDatas.Rows(i)(0)) <> "" Then
                    rNewAcct = dtTmp.NewRow
                    rNewAcct("ZtBh") = clsComm.xFormat(dtDatas.Rows(i)(0))
                    rNewAcct("ZtName") = clsComm.xFormat(dtDatas.Rows(i)(1))
                    rNewAcct("Database") = clsComm.xFormat(dtDatas.Rows(i)(2))
                    ' AcctServer is the value OnAutoSearch may have stored.
                    rNewAcct("ServerName") = mFormInfo.AcctServer
                    rNewAcct("DBType") = m_DataBaseType
                    rNewAcct("DispName") = clsComm.xFormat(dtDatas.Rows(i)(1))
                    dtTmp.Rows.Add(rNewAcct)
                End If
            Next
        End If
        OnLoadAcct = dtTmp

        Exit Function
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, vbCritical, "错误")
    End Function


    ''' <summary>
    ''' The base is reset with 0,0 first. The year range is taken from the first four characters of
    ''' fdate in tpay&lt;id&gt;.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Deal
        Dim iBeg As Integer
        Dim iEnd As Integer

        Dim sql As String = ""
        sql = "Select min(left(fdate,4)),max(left(fdate,4))"
        sql &= " from tpay" & vAcct(0)

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim ds As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' A MIN/MAX query without GROUP BY returns one row even on an empty table. Its NULL values
        ' then fail the Integer assignment and go to the error handler.
        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            Call CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iBeg = ds.Rows(0)(0)
            iEnd = ds.Rows(0)(1)
        End If
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, vbCritical, "错误")
    End Function

    ''' <summary>
    ''' Periods are always 1 to 12, whatever the year.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Deal
        MyBase.OnLoadPeriod(Nothing)

        Dim arrTmp As ArrayList = New ArrayList
        Dim sql As String = ""
        Dim iYear As Integer = mFormInfo.iBegYear
        Dim i As Integer

        Me.BegPeriod = 1
        Me.EndPeriod = 12

        For i = BegPeriod To EndPeriod
            arrTmp.Add((i))
        Next
        MyBase.OnLoadPeriod(arrTmp)
        Exit Function
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, vbCritical, "错误")
    End Function

    ''' <summary>
    ''' Builds two levels: database nodes tagged with the name string, and pay-set nodes tagged with
    ''' DataRows.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Deal
        Dim iDB As Integer
        MyBase.OnLoadTree(Nothing)

        Me.m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        TVItems.Nodes.Clear()

        Dim arrDataBase As ArrayList = OnLoadDB()
        If arrDataBase.Count = 0 Then
            Exit Sub
        End If

        ' The first element is a table whose first column holds the database names.
        Dim dtDatas As DataTable = arrDataBase(0)

        Dim i As Integer
        Dim j As Integer

        Dim newNode As TreeNode
        Dim newNode1 As TreeNode

        If dtDatas.Rows.Count = 0 Then
            Exit Sub
        Else
            For i = 0 To dtDatas.Rows.Count - 1
                newNode1 = TVItems.Nodes.Add(dtDatas.Rows(i)(0))
                newNode1.Tag = dtDatas.Rows(i)(0)
                Me.sDBName = dtDatas.Rows(i)(0)

                ' bolConWithServer chooses a connection by server name, or else by IP, instance
                ' and port.
                If bolConWithServer = True Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, Me.sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If

                ' Depends on m_sConn and sDBName, which were set just above for this database.
                Dim dt As DataTable = OnLoadAcct()
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    ' Jumping to enditem still expands the database node even when it has no pay
                    ' sets.
                    GoTo enditem
                End If

                dt.TableName = "AcctData"
                For j = 0 To dt.Rows.Count - 1
                    newNode = newNode1.Nodes.Add(dt.Rows(j)(1))
                    newNode.Tag = dt.Rows(j)
                Next
enditem:
                newNode1.Expand()
            Next
            OnSelectFristAcct(TVItems)
        End If

        Exit Sub
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, vbCritical, "错误")
    End Sub


    ''' <summary>
    ''' Only pay-set nodes, which carry a DataRow tag, react; database nodes fall through. The
    ''' company name is the text after "|": "3|H-Staff" gives "H-Staff". The year range is loaded
    ''' before the periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sName As String = ""
        If TypeOf e.Tag Is DataRow Then
            Me.vAcct = e.Tag
            Me.mDBName = vAcct(2)
            If InStr(e.Text, "|") > 0 Then
                Me.sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                Me.sCompanyName = Trim(e.Text)
            End If

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Connects to master and passes the table name tPayFields to xSQL_FindDB. An empty result
    ''' shows a message and returns an empty list.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err_Deal
        OnLoadDB = New ArrayList
        Dim mStr As String

        If bolConWithServer = True Then
            mStr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            mStr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = mStr
        OnLoadDB = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "tPayFields", 0)
        If OnLoadDB.Count = 0 Then
            Call CommLib.ModPub.MsgBox("数据库不存在!", vbCritical)
        End If
        Exit Function
Err_Deal:
        Call CommLib.ModPub.MsgBox(Err.Description, vbCritical, "错误")
    End Function

    ''' <summary>
    ''' Walks the tree depth-first. Each checked leaf with a DataRow tag is exported through
    ''' iniTranPar, and every other node is searched. True is set only at the level where a leaf is
    ''' found; the results of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each Node As TreeNode In e.Nodes
            If Node.Checked = True AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats the state setup of OnLoadTreeItem for one pay set, then runs OnTranBatch. The setup
    ''' must come first because the export reads vAcct and m_sConn.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        Me.vAcct = e.Tag
        Me.mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops if the input check fails. Otherwise it sets up a progress bar with its steps, exports
    ''' every checked pay set, and then finishes the batch.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBarWithTime, Me)
        '--
        mFormInfo.TranPgr = pAvi

        Dim ProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)
        '--------------
        GetNode(TVItems)

        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bln As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        '导出文件信息

        '------
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 1 to 12 that gives 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        '------
        bln = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag)
        ' Wages are exported only when the export info includes wages and the wage file type is
        ' selected.
        If bln = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                OnTranWage()
            End If
        End If
        '完成
        mExportClass.OnExportOK()

        Return True
    End Function

    ''' <summary>
    ''' Loads the in-use, add-up fields of this pay set, ordered by forder, over a separate client.
    ''' Each field adds one SELECT to a UNION ALL. For example, fields A (column f1, order 1) and B
    ''' (column f2, order 2) turn each matching tpay row into two rows: month, employee id, name,
    ''' department, 1, the field name, its value and its order.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sql As String = ""
        Dim SqlTool As New P8Client(m_DataBaseType)
        Dim bln As Boolean = False

        sql = "select fColID,fcolname,forder"
        sql &= " from tPayFields"
        sql &= " where fpayid=" & vAcct(0) & ""
        sql &= " and finuse=1 and faddup=1 "
        sql &= " order by forder"
        SqlTool.ConnectionString = m_sConn
        SqlTool.CommandText = sql
        Dim FieldList As DataTable = SqlTool.GetDataTable
        ' If no fields are found, a message is shown and the method returns False.
        If FieldList.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("未找到工资项目", MsgBoxStyle.Information)
            Exit Function
        End If

        sql = ""
        Dim i As Integer
        For i = 0 To FieldList.Rows.Count - 1
            If i > 0 Then sql &= vbCr & " union all " & vbCr
            sql &= " select right(fdate,2)"
            sql &= ",femployeeid"
            sql &= ",femployeename"
            sql &= ",fdeptname"
            sql &= ",1"
            sql &= ",'" & Replace(FieldList.Rows(i).Item(1).ToString, "'", "''") & "'"
            ' fColID is placed unquoted, so it is read as a column of tpay<id>.
            sql &= "," & FieldList.Rows(i).Item(0).ToString & ""
            sql &= "," & FieldList.Rows(i).Item(2).ToString & " as forder"
            sql &= " from tpay" & vAcct(0)

            ' The year is matched as text on the first four characters of fdate, and the month by
            ' casting its last two characters to int.
            sql &= " where left(fdate,4)='" & CurYear & "'"
            sql &= " and cast(right(fdate,2) as int) between " & BegPeriod & " and " & EndPeriod & ""

        Next
        ' Sorts by month, employee id, name and department, then by field order.
        sql &= vbCr & " order by 1,2,3,4,forder"
        '-----
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then Exit Function
        ' Returns False if the progress bar reports that the export was stopped.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()


        Return True
    End Function

#End Region

    ''' <summary>
    ''' True when the numeric value of the given file type is among the selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps a field in the database's null-replacement expression, using "0" as the default.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)

    End Function

End Class
