' Finds the databases that xSQL_FindDB reports for the GP_CORPORATION table on one server, shows
' them as a two-level tree of databases and their corporations, and exports the financial data of
' each checked corporation to files. Loading the tree sets mDBName before each corporation query.
' Picking an account node sets ID, mDBName and m_sConn, then loads that account's years and
' periods from CP_PERIOD. A transfer walks the tree and, for each checked account, rewrites those
' same shared fields and runs the base batch routine. OnMyTranProc then writes the define file
' and, in a fixed order, the period, dimension-type, dimension, account, balance and voucher
' files, with m_DataBaseType choosing the SQL dialect and fn_TBName the table prefix.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports p8Form.clsFormExpand

Public Class frmBKERP
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one database client
    ''' every query here runs through, which is why each method sets its ConnectionString before
    ''' querying.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Tag of the account being loaded or exported: a row of the AcctData table built by
    ''' OnLoadAcct, whose first column is the corporation ID.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Every export step calls xAddStep on it or stops when
    ''' xStoped is set, so OnMyTranProc needs OnTranProc to have created it first.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range, copied from the module-level values when the class is created and
    ''' again at the start of each export. Period IDs are built from them as the year followed by a
    ''' two-digit period, e.g. 2023 and 3 give 202303.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Dialect switch read by every query builder and by fn_TBName. It starts as SQL Server and is
    ''' replaced by mFormInfo.eDataBaseType each time OnLoadTree runs.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Set to 6 in OnMyTranProc and OnTranProjectType. It decides how many assist_hs characters
    ''' OnTranAccount tests, and it is passed to the project, account and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer '辅助核算最大数量

    ''' <summary>
    ''' Database the next query targets. It is set per database node in OnLoadTree, and from an
    ''' account node's parent tag when an account is picked or exported. It enters the connection
    ''' string and, on Oracle, the table prefix.
    ''' </summary>
    Private mDBName As String = ""

    ''' <summary>
    ''' Connection string for the picked or exported account's database. It is built in
    ''' OnLoadTreeItem and iniTranPar and reused by OnLoadYear, OnLoadPeriod and the exports through
    ''' MyP8Client.
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' Corporation ID taken from the account row and pasted unquoted into every CorpID filter, so
    ''' it must be set before any year, period or export query is built.
    ''' </summary>
    Private ID As String

    ''' <summary>
    ''' Calls the base start twice: first with Nothing, then with mFormInfo after setting the
    ''' collection type, the single financial export kind, the offered database types and SQL Server
    ''' as the default.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Oracle, eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_DB2}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim b As New Hashtable
        Dim myArrayList As New ArrayList
        Dim sqlca As String = ""

        Return myArrayList

    End Function

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo p_Err
        Return False

p_Err:
    End Function

    ''' <summary>
    ''' Reads the corporations of database mDBName from GP_CORPORATION and reshapes them into an
    ''' AcctData table. Its fifth column, DispName, becomes the account node text in OnLoadTree.
    ''' mDBName must be set before the call.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo p_Err
        Dim myDataTable As New DataTable
        ' The return value points at this first, columnless table. Because myDataTable is
        ' reassigned later, the early return on no rows and the error path both hand back an empty
        ' table, and OnLoadTree then skips that database.
        OnLoadAcct = myDataTable
        Dim stmp1 As String
        ' bolConWithServer picks between the server name from the combo box and an explicit IP,
        ' instance and port. The same choice is repeated wherever a connection string is built.
        If bolConWithServer = True Then
            stmp1 = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
        Else
            stmp1 = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
        End If


        Dim strSQL As String
        strSQL = "SELECT ID,Name"
        strSQL = strSQL & " from " & fn_TBName("GP_CORPORATION")
        ' Ordering by the first column sorts by corporation ID, which fixes the order of the
        ' account nodes.
        strSQL = strSQL & " ORDER BY 1"


        mFormInfo.MyP8Client.ConnectionString = stmp1
        mFormInfo.MyP8Client.CommandText = strSQL
        myDataTable = mFormInfo.MyP8Client.GetDataTable()

        Dim NewTable As DataTable = New DataTable
        Dim newRow As DataRow

        NewTable.TableName = "AcctData"
        NewTable.Columns.Add("ZtBh")
        NewTable.Columns.Add("ZtName")
        NewTable.Columns.Add("Database")
        NewTable.Columns.Add("DBType")
        ' Typing the column as the enum lets the row hold m_DataBaseType as an eDataBaseType
        ' value.
        NewTable.Columns("DBType").DataType = GetType(eDataBaseType)
        NewTable.Columns.Add("DispName")

        If IsNothing(myDataTable) OrElse myDataTable.Rows.Count = 0 Then
            MsgBox("博科ERP财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return OnLoadAcct
        End If
        Dim i As Integer
        For i = 0 To myDataTable.Rows.Count - 1
            ' Rows whose ID formats to an empty string are skipped.
            If xFormat(myDataTable.Rows(i).Item(0)) <> "" Then
                newRow = NewTable.NewRow()
                newRow("ZtBh") = xFormat(myDataTable.Rows(i).Item(0))
                newRow("ZtName") = xFormat(myDataTable.Rows(i).Item(1))
                newRow("Database") = MyBase.cobServer.Text
                newRow("DBType") = m_DataBaseType

                ' DispName joins ID and name with a bar, e.g. ID 101 and name Head Office give
                ' "101|Head Office". iniTranPar later splits on that bar to recover the name.
                newRow("DispName") = xFormat(myDataTable.Rows(i).Item(0)) & "|" & xFormat(myDataTable.Rows(i).Item(1))
                NewTable.Rows.Add(newRow)
            End If
        Next i

        Return NewTable

p_Err:
        ' Any runtime error shows its text and returns the empty table.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadAcct
    End Function

    ''' <summary>
    ''' Connects to the master database of the chosen server and asks xSQL_FindDB for the databases
    ''' related to GP_CORPORATION. OnLoadTree reads the first list element as a DataTable of
    ''' database names. A blank server returns an empty list at once.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo p_Err
        Dim myArrayList As New ArrayList
        OnLoadDB = myArrayList
        If MyBase.cobServer.Text = "" Then Exit Function

        Dim stmp1 As String
        If bolConWithServer = True Then
            stmp1 = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
        Else
            stmp1 = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = stmp1
        myArrayList = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GP_CORPORATION")
        ' An empty result only shows a warning; the empty list is still returned.
        If myArrayList.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If


        Return myArrayList

p_Err:
        ' On an error the message is shown, and the list assigned at the start is returned.
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Clears the base year range with 0, 0, then fills it from the first and last years found in
    ''' CP_PERIOD for the current ID. The values passed in are only kept if no rows come back.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo p_Err
        Dim sqlCa As String = ""
        Dim myY As DataTable

        ' Period IDs are the year times 100 plus the period, so rounding to hundreds and dividing
        ' gives the year: 202307 rounds to 202300 and becomes 2023. Only Status=1 periods count,
        ' and the ordering puts the earliest year first.
        sqlCa = "select distinct round(ID ,-2)/100 "
        sqlCa = sqlCa & " from " & fn_TBName("CP_PERIOD")
        sqlCa = sqlCa & " where CorpID=" & ID
        sqlCa = sqlCa & " and Status=1"
        sqlCa = sqlCa & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sqlCa
        myY = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(myY) OrElse myY.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iStartYear = myY.Rows(0).Item(0)
            iEndYear = myY.Rows(myY.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function

p_Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the period numbers of the base form's starting year for the current ID, after clearing
    ''' the base list with Nothing. A starting year of 0 exits before any query and leaves the list
    ''' cleared.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo p_Err
        MyBase.OnLoadPeriod(Nothing)
        Dim lStartYear As Integer
        lStartYear = mFormInfo.iBegYear
        If lStartYear = 0 Then Exit Function
        Dim sqlCa As String = ""
        Dim myY
        Dim arrData As New ArrayList
        Dim i As Integer

        ' DB2 and Oracle need mod(), while SQL Server uses the % operator. Both keep the last two
        ' digits, e.g. 202307 gives 7.
        If m_DataBaseType = eDataBaseType.eDB_DB2 Or m_DataBaseType = eDataBaseType.eDB_Oracle Then
            sqlCa = "select mod(id,100)"
        Else
            sqlCa = "select id%100"
        End If

        sqlCa = sqlCa & ",startdate,enddate "
        sqlCa = sqlCa & " from " & fn_TBName("CP_PERIOD")
        ' For year 2023 the filter becomes between 202300 and 202399, which covers every two-digit
        ' period of that year.
        sqlCa = sqlCa & " where id between " & lStartYear & "00 and " & lStartYear & "99"
        sqlCa = sqlCa & " and CorpID=" & ID
        sqlCa = sqlCa & " and Status=1"
        sqlCa = sqlCa & " Order by 1"
        mFormInfo.MyP8Client.CommandText = sqlCa
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        myY = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(myY) OrElse myY.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To myY.Rows.Count - 1
                arrData.Add(myY.Rows(i).Item(0))
            Next i
        End If

        MyBase.OnLoadPeriod(arrData)
        Exit Function

p_Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one root node per database name, tagged with that name, and under it
    ''' one node per corporation, tagged with its AcctData row. The String tag versus the DataRow
    ''' tag is how OnLoadTreeItem and GetNode tell database nodes from account nodes.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo p_Err

        ' Refreshed here, so later SQL and table prefixes follow the database type chosen in the
        ' form.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim myNode As TreeNode
        Dim myTable As DataTable

        Dim myArrayList As ArrayList
        myArrayList = OnLoadDB()
        Dim myName As DataTable
        ' Element 0 is read as the table of database names. If the list is empty, this raises an
        ' error, which lands in the handler and shows its message.
        myName = myArrayList(0)
        Dim i As Integer
        For i = 0 To myName.Rows.Count - 1
            myNode = TVItems.Nodes.Add(myName.Rows(i).Item(0))
            myNode.Tag = myName.Rows(i).Item(0)


            ' OnLoadAcct connects to mDBName, so it has to point at this database before the call.
            mDBName = myName.Rows(i).Item(0)

            myTable = OnLoadAcct()
            ' A database without corporations keeps its node but gets no children.
            If IsNothing(myTable) OrElse myTable.Rows.Count = 0 Then Continue For
            myTable.TableName = "AcctData"
            Dim j As Integer
            Dim myAcctNode As TreeNode
            For j = 0 To myTable.Rows.Count - 1
                ' Column 4 is DispName, the ID|Name text.
                myAcctNode = myNode.Nodes.Add(myTable.Rows(j).Item(4))
                myAcctNode.Tag = myTable.Rows(j)
            Next j
            myNode.Expand()
        Next i
        OnSelectFristAcct(TVItems)
        Exit Sub

p_Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only account nodes, whose tag is a DataRow, do anything here. The picked account becomes
    ''' current through vAcct, ID, mDBName (from the parent database node) and m_sConn. Years are
    ''' loaded before periods, because OnLoadPeriod reads mFormInfo.iBegYear and exits when it is 0.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sqlca As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ID = vAcct.Item(0)
            mDBName = CStr(e.Parent.Tag)


            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(Nothing, Nothing)
            OnLoadPeriod(Nothing)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk starting at the TreeView and then going through each node. Every checked
    ''' node without children whose tag is a DataRow is exported through iniTranPar, and every other
    ''' node is descended into. Accounts are therefore exported one at a time in tree order, each
    ''' reusing the shared ID, mDBName and m_sConn fields. OnTranProc ignores the return value.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim c As TreeNode
        For Each c In e.Nodes
            If c.Checked AndAlso c.Nodes.Count = 0 AndAlso c.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(c)
            Else
                GetNode(c)
            End If
        Next

    End Function

    ''' <summary>
    ''' Makes one checked account current for export the same way OnLoadTreeItem does, also sets
    ''' sCompanyName, then runs the base batch routine for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ID = vAcct.Item(0)
        mDBName = CStr(e.Parent.Tag)


        ' Takes the second bar-separated part, e.g. "101|Head Office" gives "Head Office"; text
        ' without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, MyBase.txtIP.Text, MyBase.txtInstance.Text, MyBase.txtPort.Text, MyBase.txtUID.Text, MyBase.txtPWD.Text)
        End If


        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' ID, mDBName and m_sConn must already be set for this account when the batch starts.
        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' If the base input check passes, creates a one-bar progress, hands it to mFormInfo.TranPgr
    ''' and sets its step count from clsProStep. It then exports each checked account via GetNode
    ''' and finishes with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()

        Exit Function

    End Function


#Region "导出逻辑"
    ''' <summary>
    ''' Exports the current account. It copies the year, period range, export path and export kinds
    ''' from the module-level values, writes the define file, then writes each selected data file in
    ''' a fixed order. The first failing or cancelled step returns False and skips the rest,
    ''' including OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim iTablesUId As String

        Dim bolFail As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6


        bolFail = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The define file is given the period count EndPeriod - BegPeriod + 1, e.g. periods 1 to
        ' 12 give 12.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        Else
            pAvi.xAddStep()
        End If

        ' OnTranProjectType sets iMaxProjectCount, and the account and voucher exports size their
        ' auxiliary columns from it. It is also set to 6 above, for when that step is not run.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Each file is written only when CheckExportFile finds its type in the selected list.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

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

        OnMyTranProc = True
p_Err:
        Exit Function
    End Function


    ''' <summary>
    ''' Exports every CP_PERIOD row of CurYear for the current ID as period number, start date and
    ''' end date. Unlike OnLoadPeriod, it does not filter on Status.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim strSQLTmp As String = ""
        OnTranPeriod = False


        If m_DataBaseType = eDataBaseType.eDB_DB2 Or m_DataBaseType = eDataBaseType.eDB_Oracle Then
            strSQLTmp = "select mod(id,100)"
        Else
            strSQLTmp = "select id%100"
        End If


        strSQLTmp = strSQLTmp & ",startdate"
        strSQLTmp = strSQLTmp & ",enddate "
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_PERIOD")
        strSQLTmp = strSQLTmp & " where id between " & CurYear & "00 and " & CurYear & "99"
        strSQLTmp = strSQLTmp & " and CorpID=" & ID
        strSQLTmp = strSQLTmp & " Order by 1"


        ' As in every export here, a False from xExport_ToFile or a stopped progress ends the step
        ' with False; only success adds a progress step.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, strSQLTmp, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        OnTranPeriod = True
p_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Exports the dimension types this corporation uses, as number and name pairs. The numbers 1
    ''' to 6 match the assist_hs positions read by OnTranAccount and OnTranGLBal, and the order of
    ''' the six dimension code columns in the balance and voucher queries.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSQLTmp As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 6

        ' Each branch selects a distinct constant row, so a type appears once when its table has
        ' at least one row for this CorpID, and not at all otherwise.
        strSQLTmp = " SELECT distinct '1','部门核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_DEPARTMENT")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " SELECT distinct '2','往来核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_DEALER")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " SELECT distinct '3','项目核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_ITEM")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " SELECT distinct '4','人员核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_EMPLOYEE")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " SELECT distinct '5','物料核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_MATERIAL")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " SELECT distinct '6','仓库核算'"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_WAREHOUSE")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQLTmp, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranProjectType = True
p_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Exports the members of all six dimensions as type number, code, name, an empty string and
    ''' two constant 1 columns. It takes only rows with nodetype = 0 and sorts by type, then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim strSQLTmp As String = ""
        OnTranProject = False

        strSQLTmp = " select '1'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_DEPARTMENT")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " select '2'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_DEALER")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " select '3'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_ITEM")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " select '4'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_EMPLOYEE")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " select '5'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_MATERIAL")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & vbCrLf & " union all " & vbCrLf
        strSQLTmp = strSQLTmp & " select '6'"
        strSQLTmp = strSQLTmp & ",code"
        strSQLTmp = strSQLTmp & ",name"
        strSQLTmp = strSQLTmp & ",''"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & ",1"
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_WAREHOUSE")
        strSQLTmp = strSQLTmp & " where CorpID=" & ID
        strSQLTmp = strSQLTmp & " and nodetype = 0 "
        strSQLTmp = strSQLTmp & " Order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQLTmp, pAvi, False, iMaxProjectCount) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranProject = True
p_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Exports the chart of accounts of the current ID. Besides code and name it derives the first
    ''' code character, a direction sign, the number of dimensions, one column per dimension, the
    ''' parent code, the level and a leaf flag.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim i As Integer
        Dim strSQLTmp As String = ""

        OnTranAccount = False

        strSQLTmp = "SELECT b.code"
        strSQLTmp = strSQLTmp & ",b.name"
        strSQLTmp = strSQLTmp & "," & xSQL_SubString(m_DataBaseType, "b.code", 1, 1)
        ' Direction 'D' gives 1; any other value gives -1.
        strSQLTmp = strSQLTmp & ",Case when b.DIRECTION = 'D' then 1 else -1 end"
        ' The first term is preceded by a comma and the rest by a plus, making one column that
        ' counts the '1' characters among the first iMaxProjectCount of assist_hs, e.g. "101000"
        ' gives 2.
        For i = 1 To iMaxProjectCount
            strSQLTmp = strSQLTmp & IIf(i = 1, ",", "+") & "(case when " & xSQL_SubString(m_DataBaseType, "b.assist_hs ", i, 1) & " = '1' then 1 else 0 end)"
        Next i
        ' Then one column per position, holding its number as text or NULL, so "101000" yields
        ' '1', NULL, '3', NULL, NULL, NULL.
        For i = 1 To iMaxProjectCount
            strSQLTmp = strSQLTmp & ",case when " & xSQL_SubString(m_DataBaseType, "b.assist_hs ", i, 1) & "='1' then '" & i & "' else NULL end"
        Next i


        ' These three subqueries read the same corporation's accounts. The parent is the greatest
        ' code that is a proper prefix of b.code, the level is the count of such prefixes plus
        ' one, and the leaf flag is 1 when no other code starts with b.code. With 1001, 100101 and
        ' 10010101, the last gets parent 100101, level 3 and flag 1, while 1001 gets a NULL
        ' parent, level 1 and flag 0. Oracle concatenates with || and DB2 compares a substr.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            strSQLTmp = strSQLTmp & " ,(SELECT max(code) FROM " & fn_TBName("CP_ACCOUNT") & " where  b.code like code||'%' and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else count(*)+1 end   FROM " & fn_TBName("CP_ACCOUNT") & " where  b.code like code||'%' and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("CP_ACCOUNT") & " where  code like b.code||'%' and code>b.code and CorpID=b.CorpID)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
            strSQLTmp = strSQLTmp & " ,(SELECT max(code) FROM " & fn_TBName("CP_ACCOUNT") & " where  substr(b.code,1,length(code))=code and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else count(*)+1 end   FROM " & fn_TBName("CP_ACCOUNT") & " where  substr(b.code,1,length(code))=code and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("CP_ACCOUNT") & " where  substr(code,1,length(b.code))=b.code and code>b.code and CorpID=b.CorpID)"
        Else
            ' Only reached for SQL Server, where fn_TBName would return the bare CP_ACCOUNT name
            ' anyway. Prefixes are matched with + concatenation.
            strSQLTmp = strSQLTmp & " ,(SELECT max(code) FROM CP_ACCOUNT where  b.code like code+'%' and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else count(*)+1 end   FROM CP_ACCOUNT where  b.code like code+'%' and b.code>code and CorpID=b.CorpID)"
            strSQLTmp = strSQLTmp & " ,(SELECT case when count(*)=0 then 1 else 0 end FROM CP_ACCOUNT where  code like b.code+'%' and code>b.code and CorpID=b.CorpID)"

        End If


        ' The alias travels inside the table name, so on Oracle this becomes the
        ' database-qualified name followed by b. The a and m aliases elsewhere are passed the same
        ' way.
        strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_ACCOUNT b")

        strSQLTmp = strSQLTmp & " where b.CorpID=" & ID
        strSQLTmp = strSQLTmp & " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQLTmp, pAvi, False, iMaxProjectCount) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranAccount = True
p_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Exports account balances for the current ID in one of two layouts, chosen by
    ''' OnIsZZGLBal(mFormInfo). One layout runs a query per period from BegPeriod to EndPeriod with
    ''' account totals only. The other runs a single query for BegPeriod with account totals
    ''' followed by per-dimension detail rows.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim strSQLTmp As String = ""

        OnTranGLBal = False

        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                strSQLTmp = "select a.code , "
                strSQLTmp = strSQLTmp & CStr(i)
                ' Summed amounts follow the account's direction: kept for 'D' and negated
                ' otherwise, so a credit account with a net of -300 exports 300. The four zeros
                ' fill the remaining columns of this layout.
                strSQLTmp = strSQLTmp & " ,sum(b.fBal * Case when a.DIRECTION = 'D' then 1 else -1 end)"
                strSQLTmp = strSQLTmp & " ,sum(b.fQty * Case when a.DIRECTION = 'D' then 1 else -1 end)"
                strSQLTmp = strSQLTmp & " ,0,0,0,0 "

                strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_ACCOUNT a")
                strSQLTmp = strSQLTmp & ",("

                strSQLTmp = strSQLTmp & " select"
                strSQLTmp = strSQLTmp & "  (select code from " & fn_TBName("CP_ACCOUNT") & " where ID = b.ACCOUNTID) code"
                ' Per detail account, the net debit-minus-credit balance with this period's own
                ' debit and credit taken back out: a 500 debit balance, 200 credit balance, 100
                ' debit and 50 credit give 500 - 200 - 100 + 50 = 250.
                strSQLTmp = strSQLTmp & " ,sum(b.debitmoneybal - b.creditmoneybal - b.debitmoney + b.creditmoney) fBal"
                strSQLTmp = strSQLTmp & " ,sum(b.quantitydebitbal - b.quantitycreditbal - b.quantitydebit + b.quantitycredit) fQty"

                strSQLTmp = strSQLTmp & " from " & fn_TBName("GL_BALANCE b")
                strSQLTmp = strSQLTmp & " Where b.CorpID = " & ID
                strSQLTmp = strSQLTmp & " and b.PERIODID = " & CurYear & Format$(i, "00")
                strSQLTmp = strSQLTmp & " group by b.ACCOUNTID"

                strSQLTmp = strSQLTmp & " ) b "

                strSQLTmp = strSQLTmp & " Where a.CorpID = " & ID
                ' Each account a is matched with every detail account whose code starts with
                ' a.Code, so a parent collects its children's totals: a.Code 1001 matches b.code
                ' 100101 because its first four characters are 1001.
                strSQLTmp = strSQLTmp & " and a.Code = " & xSQL_SubString(m_DataBaseType, "b.code", 1, xSQL_Len(m_DataBaseType, "a.Code"))
                strSQLTmp = strSQLTmp & " group by a.Code"
                strSQLTmp = strSQLTmp & " order by 1,2"

                ' The sixth argument is False for the first period and True for each later one,
                ' which lets xExport_ToFile tell the first period from the rest.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQLTmp, pAvi, i > BegPeriod) Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next i
            ' One progress step for the whole loop, added after the last period.
            pAvi.xAddStep()
        Else
            ' Account-level rows carry six empty dimension codes before the two signed amounts, so
            ' they have the same column layout as the detail rows below.
            strSQLTmp = "select a.code"
            For i = 1 To 6
                strSQLTmp = strSQLTmp & ",''"
            Next i
            strSQLTmp = strSQLTmp & " ,sum(b.fBal * Case when a.DIRECTION = 'D' then 1 else -1 end)"
            strSQLTmp = strSQLTmp & " ,sum(b.fQty * Case when a.DIRECTION = 'D' then 1 else -1 end)"
            strSQLTmp = strSQLTmp & " from " & fn_TBName("CP_ACCOUNT a")
            strSQLTmp = strSQLTmp & ",("

            strSQLTmp = strSQLTmp & " select"
            strSQLTmp = strSQLTmp & "  (select code from " & fn_TBName("CP_ACCOUNT") & " where ID = b.ACCOUNTID) code"
            strSQLTmp = strSQLTmp & " ,sum(b.debitmoneybal - b.creditmoneybal - b.debitmoney + b.creditmoney) fBal"
            strSQLTmp = strSQLTmp & " ,sum(b.quantitydebitbal - b.quantitycreditbal - b.quantitydebit + b.quantitycredit) fQty"

            strSQLTmp = strSQLTmp & " from " & fn_TBName("GL_BALANCE b")
            strSQLTmp = strSQLTmp & " Where b.CorpID = " & ID
            strSQLTmp = strSQLTmp & " and b.PERIODID = " & CurYear & Format$(BegPeriod, "00")
            strSQLTmp = strSQLTmp & " group by b.ACCOUNTID"

            strSQLTmp = strSQLTmp & " ) b "

            strSQLTmp = strSQLTmp & " Where a.CorpID = " & ID
            strSQLTmp = strSQLTmp & " and a.Code = " & xSQL_SubString(m_DataBaseType, "b.code", 1, xSQL_Len(m_DataBaseType, "a.Code"))
            strSQLTmp = strSQLTmp & " group by a.Code"

            ' Detail rows: one per GL_BALANCE row, not summed, with its six dimension codes looked
            ' up by ID within the corporation and its amounts signed as above.
            strSQLTmp = strSQLTmp & vbCrLf & " Union All " & vbCrLf
            strSQLTmp = strSQLTmp & " select a.code "

            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_DEPARTMENT") & " where ID = b.DEPARTMENTID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_DEALER") & " where ID = b.DEALERID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_ITEM") & " where ID = b.ITEMID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_EMPLOYEE") & " where ID = b.EMPLOYEEID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_MATERIAL") & " where ID = b.MATERIALID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_WAREHOUSE") & " where ID = b.WAREHOUSEID and CORPID=b.CorpID) "
            strSQLTmp = strSQLTmp & " ,((b.debitmoneybal - b.creditmoneybal - b.debitmoney + b.creditmoney)  * (Case when a.DIRECTION = 'D' then 1 else -1 end))"
            strSQLTmp = strSQLTmp & " ,((b.quantitydebitbal - b.quantitycreditbal - b.quantitydebit + b.quantitycredit) * (Case when a.DIRECTION = 'D' then 1 else -1 end))"

            strSQLTmp = strSQLTmp & " from " & fn_TBName("GL_BALANCE b")
            strSQLTmp = strSQLTmp & "," & fn_TBName("CP_ACCOUNT a")
            strSQLTmp = strSQLTmp & " Where b.CorpID = " & ID
            strSQLTmp = strSQLTmp & " and b.PERIODID = " & CurYear & Format$(BegPeriod, "00")
            strSQLTmp = strSQLTmp & " and b.ACCOUNTID=a.id"
            strSQLTmp = strSQLTmp & " and "
            ' A row is kept only when some assist_hs position is '1' and the matching dimension ID
            ' is above 0. Each underscore matches one character, so every pattern tests one
            ' position of a six-character assist_hs, e.g. '__1___' is the third, the item
            ' dimension.
            strSQLTmp = strSQLTmp & " (  (a.assist_hs like '1_____' and b.DEPARTMENTID >0)"
            strSQLTmp = strSQLTmp & " or (a.assist_hs like '_1____' and b.DEALERID >0)"
            strSQLTmp = strSQLTmp & " or (a.assist_hs like '__1___' and b.ITEMID >0)"
            strSQLTmp = strSQLTmp & " or (a.assist_hs like '___1__' and b.EMPLOYEEID >0)"
            strSQLTmp = strSQLTmp & " or (a.assist_hs like '____1_' and b.MATERIALID >0)"
            strSQLTmp = strSQLTmp & " or (a.assist_hs like '_____1' and b.WAREHOUSEID >0)"
            strSQLTmp = strSQLTmp & " )"

            strSQLTmp = strSQLTmp & vbCrLf & " order by 1"


            ' Appends ,2,3,4,5,6,7 to the order by, so rows sort by account code and then by the
            ' six dimension columns.
            For i = 1 To 6
                strSQLTmp = strSQLTmp & "," & i + 1
            Next i

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQLTmp, pAvi, False, 6) Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            End If
        End If
        OnTranGLBal = True
p_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Exports voucher lines for the current ID and period range, one row per detail line joined to
    ''' its head. Each row has the head's ID, date, period number, voucher type name, VTNUMBER and
    ''' ATTPCOUNT. It follows with the line's account and six dimension codes, RESUME, split debit
    ''' and credit amounts and quantities, and the creator's name.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQLTmp As String = ""
        OnTranGLVoucher = False


        strSQLTmp = "SELECT m.ID"
        strSQLTmp = strSQLTmp & ",m.VOUCHERDATE"
        If m_DataBaseType = eDataBaseType.eDB_DB2 Or m_DataBaseType = eDataBaseType.eDB_Oracle Then
            strSQLTmp = strSQLTmp & ",mod(m.PERIODID,100)"
        Else
            strSQLTmp = strSQLTmp & ",m.PERIODID%100"
        End If


        strSQLTmp = strSQLTmp & ",(select name from " & fn_TBName("CP_VOUCHERTYPE") & " where ID = m.VOUCHERTYPEID)"
        strSQLTmp = strSQLTmp & ",m.VTNUMBER"
        strSQLTmp = strSQLTmp & ",m.ATTPCOUNT"

        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_ACCOUNT") & " where ID = b.ACCOUNTID and CORPID=m.CorpID)"

        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_DEPARTMENT") & " where ID = b.DEPARTMENTID and CORPID=m.CorpID) "
        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_DEALER") & " where ID = b.DEALERID and CORPID=m.CorpID) "
        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_ITEM") & " where ID = b.ITEMID and CORPID=m.CorpID) "
        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_EMPLOYEE") & " where ID = b.EMPLOYEEID and CORPID=m.CorpID) "
        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_MATERIAL") & " where ID = b.MATERIALID and CORPID=m.CorpID) "
        strSQLTmp = strSQLTmp & " ,(select code from " & fn_TBName("CP_WAREHOUSE") & " where ID = b.WAREHOUSEID and CORPID=m.CorpID) "

        strSQLTmp = strSQLTmp & ",b.RESUME"
        ' A line with direction 'D' fills the debit columns and 'C' the credit columns; any other
        ' direction leaves both at 0.
        strSQLTmp = strSQLTmp & ",case when b.DIRECTION='D' then b.MONEY else 0 end"
        strSQLTmp = strSQLTmp & ",case when b.DIRECTION='C' then b.MONEY else 0 end"
        strSQLTmp = strSQLTmp & ",case when b.DIRECTION='D' then b.QUANTITY else 0 end"
        strSQLTmp = strSQLTmp & ",case when b.DIRECTION='C' then b.QUANTITY else 0 end"


        strSQLTmp = strSQLTmp & ",(select name from " & fn_TBName("GP_OPERATOR") & " where id = m.CREATEBYID)"

        strSQLTmp = strSQLTmp & " From " & fn_TBName("GL_VOUCHERHEAD m")
        strSQLTmp = strSQLTmp & " ," & fn_TBName("GL_VOUCHERDTL b")

        strSQLTmp = strSQLTmp & " where m.CorpID=" & ID

        ' For 2023 and periods 1 to 3 this reads between 202301 and 202303; Format$ pads the year
        ' to four digits and the periods to two.
        strSQLTmp = strSQLTmp & " and (m.PERIODID between " & Format$(CurYear, "0000") & Format$(BegPeriod, "00") & " and " & Format$(CurYear, "0000") & Format$(EndPeriod, "00") & ") "

        strSQLTmp = strSQLTmp & " and m.ID = b.HEADID"

        ' Sorting by period, voucher and line number keeps each voucher's lines together and in
        ' line order.
        strSQLTmp = strSQLTmp & " order by m.PERIODID,m.ID,b.NUMBER"

        ' The sixth argument is left at its default; iMaxProjectCount is passed as in the project
        ' and account exports.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQLTmp, pAvi, , iMaxProjectCount) Then
            Exit Function
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLVoucher = True
p_Err:
        Exit Function
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number before the lookup, so the selected list is matched by
        ' numeric value.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the table name the current dialect needs: prefixed with mDBName and a dot on Oracle,
    ''' bare on SQL Server and DB2, and an empty string for any other type. It reads m_DataBaseType
    ''' and mDBName at call time, so both must be set before a query is built. A second-argument
    ''' alias is appended after a space, though callers here put it inside the name, e.g.
    ''' "GL_BALANCE b".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_DB2 Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

#End Region

End Class
