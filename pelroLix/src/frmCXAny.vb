' Lists the account sets held in a local database file and exports the checked ones' financial
' data through the shared export class. OnP8Search or OnAutoSearch supplies the file path.
' OnLoadTree turns the rows from OnLoadDataFile into tree nodes, each tagged with its DataRow.
' Selecting a node sets UID and the connection, then loads years and periods from cdjk. OnTranProc
' walks the checked nodes through GetNode and iniTranPar. OnMyTranProc writes the define file and
' runs the period, project type, project, account, balance and voucher exports in that order, all
' reading the shared fields UID, m_sConn, CurYear, BegPeriod, EndPeriod, sExportPath and pAvi.
Imports CommLib
Public Class frmCXAny

    ''' <summary>
    ''' Form settings passed to the base class in OnP8Start; its MyP8Client runs every query here,
    ''' and its ConnectionString is reassigned before each group of queries, so whichever method set
    ''' it last decides which file is read.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private vAcct As DataRow
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private pAvi As CommLib.clsProgress
    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter; OnTranGLBal uses this field, not a local, as its period loop variable.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Private m_sDriver As String
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    ''' <summary>
    ''' Account-set id taken from column 0 of the selected row; every query on cdjk, z001, z120 and
    ''' z100 filters by it, with single quotes doubled before it is spliced into the SQL.
    ''' </summary>
    Private UID As String

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled settings: AnyWhere database
    ''' type, *.db file filter, financial export only. m_DataBaseType is copied here because
    ''' OnLoadDataFile writes it into each row's DBType.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Reads the DatabaseFile value of the cwglsysdb ODBC entry under HKEY_CURRENT_USER; if that
    ''' file exists, returns one Hashtable with sName and sPara (the path), otherwise an empty list.
    ''' After an error it shows the message and returns Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo PrintError
        Dim arr As New Hashtable
        Dim pubArr As New ArrayList
        ' Local variable, so the class field mDBName is not touched here.
        Dim mDBName As String = ""
        Dim DBPath As String

        DBPath = CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\cwglsysdb", "DatabaseFile", "")

        If System.IO.File.Exists(DBPath) Then
            mDBName = "诚信财务管理系统"
            arr = New Hashtable
            arr.Add("sName", mDBName)
            arr.Add("sPara", DBPath)
            pubArr.Add(arr)

        End If
        Return pubArr

PrintError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' A non-empty start parameter is taken as the data file path and reported as found; an empty
    ''' one returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHandler
        Dim mSearch As Boolean = False

        Select Case StartPara
            Case ""
                mSearch = False
            Case Else
                mFormInfo.DataFile = StartPara
                mSearch = True
        End Select
        Return mSearch

ErrorHandler:
    End Function

    ''' <summary>
    ''' Returns a table of account sets, or Nothing when no file is known or userzc has no rows, in
    ''' which case a message is shown first.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dbFile As DataTable
        Dim sConn As String
        Dim bValid As Boolean
        Dim dt As New DataTable
        Dim dtAcct As DataTable = Nothing
        Dim drAcct As DataRow, mAcctCount As Integer, i As Integer
        Dim sql As String

        Dim sPWsd As String

        ' True only when sFile is empty and a DataFile is set, so an explicit argument always wins
        ' over the stored file.
        If Not (mFormInfo.DataFile = "" OrElse sFile <> "") Then
            sFile = mFormInfo.DataFile

        End If
        If sFile = "" Then
            Exit Function
        End If

        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", _
                                                "user", "<DB_PASSWORD>", "", _
                                 "", "")

        ' Result columns are 0 UID, 1 UID|C01 display text, 2 C01 name, 3 BZ; the loop below maps
        ' them by position, so reordering this list shifts every field.
        sql = "SELECT UID"
        sql = sql & ",UID + '|'+ C01"
        sql = sql & ",C01"
        sql = sql & ",BZ"
        sql = sql & " FROM userzc"
        sql = sql & " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sql
        dt = mFormInfo.MyP8Client.GetDataTable

        ' Column order matters: other methods read the rows by index, 0 ZtBh (the userzc UID), 2
        ' DBName (the file path) and 6 DispName (the node text).
        dbFile = New DataTable
        dbFile.TableName = "AcctData"
        dbFile.Columns.Add("ZtBh")
        dbFile.Columns.Add("ZtName")
        dbFile.Columns.Add("DBName")
        dbFile.Columns.Add("DBType")
        dbFile.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dbFile.Columns.Add("UID")
        dbFile.Columns.Add("PWD")
        dbFile.Columns.Add("DispName")
        dbFile.Columns.Add("BZ")
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                ' Rows with an empty UID are skipped, so the table can hold fewer rows than the
                ' query returned.
                If clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, , 0) <> "" Then
                    drAcct = dbFile.NewRow
                    drAcct("ZtBh") = clsComm.xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, , 0)
                    drAcct("ZtName") = clsComm.xFormat(dt.Rows(i)(2), clsComm.iDataFormat.iString, , 0)
                    drAcct("DBName") = sFile
                    drAcct("DBType") = m_DataBaseType
                    ' The UID and PWD columns hold the login text boxes, not the account-set id,
                    ' which lives in ZtBh.
                    drAcct("UID") = txtUID.Text
                    drAcct("PWD") = txtPWD.Text
                    drAcct("DispName") = clsComm.xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString, , 0)
                    drAcct("BZ") = clsComm.xFormat(dt.Rows(i)(3), clsComm.iDataFormat.iString, , 0)
                    dbFile.Rows.Add(drAcct)
                End If
            Next
            Return dbFile
        Else
            MsgBox("无诚信财务软件帐套信息!", MsgBoxStyle.Information)
        End If
    End Function


    ''' <summary>
    ''' Clears the base year range, then takes the first four characters of cdjk's ymd and y_m_d as
    ''' years. A 0 from ymd falls back to y_m_d's year. The result always returns False.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ErrorHandler

        Dim iEmptyYear As Integer, iEmptyEndYear As Integer

        ' OnGetOption runs against m_sConn and UID, so a node must have been selected first.
        iEmptyEndYear = Val(Strings.Left(OnGetOption("ymd"), 4))
        iEmptyYear = Val(Strings.Left(OnGetOption("y_m_d"), 4))
        If iEmptyEndYear = 0 Then iEmptyEndYear = iEmptyYear
        MyBase.OnLoadYear(iEmptyEndYear, iEmptyYear)
        Return False

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False
    End Function

    ''' <summary>
    ''' Builds the list of selectable months and hands it to the base; always returns False.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim sBegPeriod As String, sEndPeriod As String, i As Integer, iMaxLen As Integer
        Dim arr As New ArrayList

        CurYear = mFormInfo.iBegYear

        If CStr(CurYear) = "" Then
            If OnGetOption("ymd") = "" Then
                sBegPeriod = "1"
            Else
                sBegPeriod = DateAndTime.Month(OnGetOption("ymd"))
            End If
        Else
            sBegPeriod = 1
        End If
        sEndPeriod = OnGetOption("y_m_d")
        ' The end period is the month of y_m_d, or 12 when that option is empty.
        If sEndPeriod = "" Then sEndPeriod = "12" Else sEndPeriod = DateAndTime.Month(sEndPeriod)

        ' String operands are converted to numbers here, so a begin of "1" and an end of 6 add the
        ' months 1 through 6.
        For i = 0 To sEndPeriod - sBegPeriod
            arr.Add(sBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(arr)
        Return False

    End Function


    ''' <summary>
    ''' Rebuilds the tree from the file: one node per account row, its text from column 6 (e.g.
    ''' "001|name"), its Tag the DataRow itself. The first account is then selected, which leads
    ''' into OnLoadTreeItem.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrorHandler
        Dim sql As String
        Dim vAcct As DataRow
        Dim n As TreeNode
        Dim i As Integer
        Dim dbFile As DataTable
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        dbFile = Nothing

        dbFile = OnLoadDataFile(vData)
        If IsNothing(dbFile) Then Exit Sub

        With dbFile
            For i = 0 To .Rows.Count - 1
                n = Me.TVItems.Nodes.Add(.Rows(i)(6))
                n.Tag = dbFile.Rows(i)

            Next
        End With
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It sets mDBName and UID and builds m_sConn before
    ''' the year and period loads, because OnGetOption depends on both.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            UID = vAcct(0)
            txtCustName.Text = e.Text
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", "user", "<DB_PASSWORD>", "", "", "")
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk. Each checked leaf whose Tag is a DataRow is exported through iniTranPar;
    ''' every other node is searched recursively. The return value is True only when a match is
    ''' found at this level, and the recursive results are ignored.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim vNode As TreeNode
        For Each vNode In e.Nodes
            If vNode.Checked = True AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vNode)

            Else
                GetNode(vNode)
            End If

        Next
    End Function

    ''' <summary>
    ''' Loads the node's row into the shared fields, sets the client connection and starts one base
    ''' batch. sCompanyName is the trimmed text after "|", so "001| Demo" gives "Demo"; text without
    ''' "|" is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        UID = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", "user", "<DB_PASSWORD>", "", "", "")


        ' Set before OnTranBatch because the export steps run their queries on this client.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns without exporting when input checks fail. Otherwise it creates the progress bar
    ''' before walking the tree, since every export step reads pAvi, and calls OnTranBatchOK after
    ''' all checked accounts are processed.
    ''' </summary>
    Public Overloads Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then
            Exit Function
        End If

        Dim pStep As p8Form.clsProStep
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        pStep = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()

    End Function


    ''' <summary>
    ''' True when the given export file type's numeric value is in the selected list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the base's year, period range and path into the fields the OnTran steps read, writes
    ''' the define file, then runs the steps. It returns False at the first failing step, and True
    ''' only after OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False
        Dim ExportPath As String

        Dim iTmp As Integer

        Dim sSelAcct As String   '选中的科目
        Dim sNotSelAcct As String '未选中的科目
        Dim sExportAllAcct As String '按科目表转不按余额
        Dim sRet As String

        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        Dim sPathFileName As String

        Dim RowAcct As DataRow

        bRet = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        '================================================================================

        '开始导出信息...
        '================================================================================
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each step runs only when its file type is selected; the order is kept, and a failure
            ' or stop skips OnExportOK.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function


        End If
        mExportClass.OnExportOK()
        bRet = True
        Return bRet

    End Function
    ''' <summary>
    ''' Exports 12 monthly periods of CurYear. A failure or user stop returns False without adding a
    ''' progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = "", mRecordCount As Long, mRet As Boolean

        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

ErrorHandler:
    End Function
    ''' <summary>
    ''' Exports project types without a query and resets iMaxProjectCount to 0, the value the
    ''' account, balance and voucher exports then pass on; when this step is not selected the field
    ''' keeps its earlier value.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String, mRecordCount As Long, mRet As Boolean
        sql = ""
        iMaxProjectCount = 0

        OnTranProjectType = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, Me.pAvi, False, 1, "") = False Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
ErrorHandler:

    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String, mRecordCount As Long, mRet As Boolean
        sql = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, Me.pAvi, False, 1, "") = False Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
ErrorHandler:
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sql As String, mRecordCount As Long, mRet As Boolean
        sql = ""

        OnTranAccount = False
        ' Columns: code, name, the first character as the account class, and the direction 1 for
        ' codes starting with 1 or 4, otherwise -1, so "1002" gives 1 and "2202" gives -1. Only
        ' rows with c06 = '01' are taken.
        sql = "SELECT dm"
        sql = sql & ",mc"
        sql = sql & ",substring(dm,1,1)"
        sql = sql & ",case when dm like '1%' or dm like '4%' then 1 else -1 end"
        sql = sql & ",0"
        sql = sql & " FROM z001"
        sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
        sql = sql & " and c06 = '01'"
        sql = sql & " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, Me.pAvi, False, iMaxProjectCount, "") = False Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
ErrorHandler:
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sql As String, mRecordCount As Long, mRet As Boolean
        sql = ""

        OnTranGLBal = False

        ' One mode exports a balance file per period, appending after the first; the other exports
        ' only the opening balances once.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then

            For i = BegPeriod To EndPeriod

                sql = "SELECT acode,MAX(rmonth),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                ' Two subqueries are unioned and summed per account: this month's movements from
                ' rows whose djyy is CurYear plus the two-digit month, and the opening balance
                ' from the '本月累计' rows of the month before BegPeriod.
                sql = sql & "  FROM ( "
                sql = sql & "  SELECT c10 as acode,"
                sql = sql & i & " as rmonth "
                sql = sql & ", 0 as qcye"
                sql = sql & ", 0 as qcsl"
                ' Each amount goes by its entry side: c12 = '借' goes to the debit column and any
                ' other value to the credit column. For example, '借' on "1002" is a debit; a
                ' non-'借' entry on "2202" is a credit.
                sql = sql & ", case when c12='借' then n12  else 0 end as ljjfje"
                sql = sql & ", case when c12='借' then 0 else n12 end as ljdfje"
                sql = sql & ", 0 as ljjfsl"
                sql = sql & ", 0 as ljdfsl"
                sql = sql & " FROM z120"
                sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
                sql = sql & " and djyy = '" & CurYear & Format(i, "00") & "'"
                sql = sql & " UNION "

                sql = sql & "  SELECT c10 as acode,"
                sql = sql & i & " as rmonth "
                ' Opening sign is the entry side times the account direction: '借' on "1002" gives
                ' +n12, a non-'借' entry on "1002" gives -n12, and '借' on "2202" gives -n12.
                sql = sql & ", n12 * (case when c12='借' then 1 else -1 end) * (case when c10 like '1%' or c10 like '4%' then 1 else -1 end) as qcye"
                sql = sql & ", 0 as qcsl"
                sql = sql & ", 0 as ljjfje"
                sql = sql & ", 0 as ljdfje"
                sql = sql & ", 0 as ljjfsl"
                sql = sql & ", 0 as ljdfsl"
                sql = sql & " FROM z120"
                sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
                ' Zero-padded month key, so BegPeriod 3 reads djyy ending in "02" and BegPeriod 1
                ' reads "00".
                sql = sql & " and djyy = '" & CurYear & Format(BegPeriod - 1, "00") & "'"
                sql = sql & " and c07 ='本月累计') n  "
                sql = sql & vbCrLf & " group by acode order by 1,2"

                ' The append flag is False only for the first period, so the file is rebuilt on
                ' that pass and extended for each later month.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, Me.pAvi, i > BegPeriod, 1, "") = False Then
                    GoTo ErrorHandler
                End If
                ' A stop here also returns False without a progress step.
                If pAvi.xStoped Then GoTo ErrorHandler

            Next i
        Else
            ' Opening balances only: account code, signed amount (same sign rule as above) and a
            ' zero, one row per '本月累计' entry.
            sql = "select c10"
            sql = sql & " ,n12 * (case when c12='借' then 1 else -1 end) * (case when c10 like '1%' or c10 like '4%' then 1 else -1 end)"
            sql = sql & " ,0"
            sql = sql & " FROM z120"
            sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
            sql = sql & " and djyy = '" & CurYear & Format(BegPeriod - 1, "00") & "'"
            sql = sql & " and c07 ='本月累计'"
            sql = sql & " ORDER BY 1, 2"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, Me.pAvi, False, iMaxProjectCount, "") = False Then
                GoTo ErrorHandler
            End If
            If pAvi.xStoped Then Exit Function
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
ErrorHandler:
    End Function
    ''' <summary>
    ''' Exports voucher lines as 15 columns: 3 mmm, 4 c04, 5 c05, 7 account, 9 and 10 debit and
    ''' credit amount, 11 and 12 quantity, 14 id, 15 a 0/1 flag.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String, mRecordCount As Long, mRet As Boolean
        sql = ""

        OnTranGLVoucher = False
        sql = ""

        ' Rows with empty fbz use c10 as the account when it is not empty, else c11, and put the
        ' amount on whichever side is filled.
        sql = "SELECT NULL"
        sql = sql & ",c123"
        sql = sql & ",mmm"
        sql = sql & ",c04"
        sql = sql & ",c05"
        sql = sql & ",c06"
        sql = sql & ",case when c10 = '' then c11 else c10 end"
        sql = sql & ",c07"
        sql = sql & ",case when c10 <> '' then n12 else 0 end"
        sql = sql & ",case when c11 <> '' then n12 else 0 end"
        sql = sql & ",case when c10 <> '' then n08 else 0 end"
        sql = sql & ",case when c11 <> '' then n08 else 0 end"
        sql = sql & ",c15"
        sql = sql & ",id"
        sql = sql & ",0"
        sql = sql & " FROM z100 "
        sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
        sql = sql & " and (fbz='' or fbz is null)"
        sql = sql & " and yyy = '" & CurYear & "'"
        ' The months are compared as zero-padded strings, so periods 1 to 12 become '01' to '12'
        ' and order correctly.
        sql = sql & " and mmm between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Rows with fbz set are split into a c10 debit line with flag 0 and a c11 credit line with
        ' flag 1; sorting on id and then the flag keeps each debit half before its credit half.
        sql = sql & " union all"
        sql = sql & " SELECT NULL"
        sql = sql & ",c123"
        sql = sql & ",mmm"
        sql = sql & ",c04"
        sql = sql & ",c05"
        sql = sql & ",c06"
        sql = sql & ",c10"
        sql = sql & ",c07"
        sql = sql & ",n12"
        sql = sql & ",0"
        sql = sql & ",n08"
        sql = sql & ",0"
        sql = sql & ",c15"
        sql = sql & ",id"
        sql = sql & ",0"
        sql = sql & " FROM z100"
        sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
        sql = sql & " and fbz<>''"
        sql = sql & " and yyy = '" & CurYear & "'"
        sql = sql & " and mmm between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql = sql & " union all"
        sql = sql & " SELECT NULL"
        sql = sql & ",c123"
        sql = sql & ",mmm"
        sql = sql & ",c04"
        sql = sql & ",c05"
        sql = sql & ",c06"
        sql = sql & ",c11"
        sql = sql & ",c07"
        sql = sql & ",0"
        sql = sql & ",n12"
        sql = sql & ",0"
        sql = sql & ",n08"
        sql = sql & ",c15"
        sql = sql & ",id"
        sql = sql & ",1"
        sql = sql & " FROM z100"
        sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"
        sql = sql & " and fbz<>''"
        sql = sql & " and yyy = '" & CurYear & "'"
        sql = sql & " and mmm between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sql = sql & " order by 3,4,5,14,15"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, Me.pAvi, False, iMaxProjectCount, "") = False Then
            GoTo ErrorHandler
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
ErrorHandler:
    End Function

    ''' <summary>
    ''' On SQL Server prefixes the table with mDBName, e.g. "db.z001"; on other types the bare name
    ''' is used, and a given alias is appended, as in "z001 a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If

    End Function

    ''' <summary>
    ''' Reads one cdjk column for the current UID as a string, or "" when it is DBNull; the key is
    ''' placed directly in the select list. It switches the shared client to m_sConn as a side
    ''' effect.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim mRet As String = ""
        Dim i As String = ""
        Dim sql As String
        sql = "select " & sKey & " from cdjk"
        sql = sql & " where uid ='" & Replace(UID, "'", "''") & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        If IsDBNull(mFormInfo.MyP8Client.GetValue) = False Then
            i = clsComm.xFormat(mFormInfo.MyP8Client.GetValue, clsComm.iDataFormat.iString, , 0)
        Else
            i = ""
        End If

        Return i
    End Function
End Class
