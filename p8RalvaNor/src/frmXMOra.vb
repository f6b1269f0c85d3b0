' Lists the account sets held in Oracle databases that contain a PARA_SYS table and exports one
' account set's financial data through the shared export class. OnLoadTree calls OnLoadDB to find
' the databases, then calls OnLoadAcct for each one to fill a two-level tree. Selecting an account
' node in OnLoadTreeItem builds m_sConn and reloads the year and period choices. OnTranProc walks
' the checked account nodes through GetNode and iniTranPar. OnMyTranProc runs the export steps in
' a fixed order. mCompanyCode, m_sConn and mDBName are shared by every query, and the item-type
' table filled by OnTranProjectType sets the item columns of the later steps.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm

Imports CommLib.clsFile

''' <summary>
''' Each loader points the one client, mFormInfo.MyP8Client, at the connection string it needs
''' before running its query.
''' </summary>
Public Class frmXMOra

    ''' <summary>
    ''' OnP8Start configures this descriptor, and its MyP8Client carries every query in the form.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow 'DataRow
    ''' <summary>
    ''' OnTranProc creates this for each run. Each export step checks xStoped and calls xAddStep
    ''' after it succeeds.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer '获取总期间数
    Private lDays As Integer '获取总天数
    ''' <summary>
    ''' These take the global year and period values when the form is built; OnMyTranProc copies
    ''' them again before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Chooses how fn_TBName qualifies table names; OnLoadTree overwrites it from mFormInfo.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Oracle
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType sets this to the number of item types; it fixes how many item columns the
    ''' account, balance and voucher queries emit.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' OnLoadTree sets this to each database name in turn before calling OnLoadAcct. After the loop
    ''' it holds the name from the last row, and the connection strings built later use that value.
    ''' </summary>
    Private mDBName As String = ""
    Private m_sConn As String
    ''' <summary>
    ''' T_CODE of the chosen account set; every query uses it as its T_ACCOUNT filter.
    ''' </summary>
    Private mCompanyCode As String

    ''' <summary>
    ''' Item-type codes in code order; row i supplies the filter value for item column i in the
    ''' account, balance and voucher queries.
    ''' </summary>
    Private TmpTable_P As New DataTable


    ''' <summary>
    ''' The base is called once with Nothing, then with the descriptor set for database collection,
    ''' financial export only, and Oracle as the only database type.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list, so this form offers no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim a As New System.Collections.ArrayList

        Return a
    End Function

    ''' <summary>
    ''' Both the normal path and the error label end with the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_

        Return False
err_:

    End Function

    ''' <summary>
    ''' Builds the AcctData table that OnLoadTree turns into account nodes, with one row for each
    ''' PARA_SYS entry whose code is not blank.
    ''' </summary>
    Overloads Function OnLoadAcct() As DataTable
        On Error GoTo err_
        Dim sSQL, sTmpConn As String

        Dim TmpAlDt As New DataTable
        Dim TmpDt As New DataTable

        ' The return value is bound to the empty table at this point, so each Exit Function before
        ' the final Return yields an empty table rather than Nothing.
        OnLoadAcct = TmpAlDt

        ' bolConWithServer picks the server-name form of the connection string; otherwise the IP,
        ' instance and port fields are used.
        If bolConWithServer = True Then
            sTmpConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sTmpConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' Result columns are 0 code, 1 display text and 2 company name. For example, code 001 with
        ' name Main gives the display text "001|Main".
        sSQL = "SELECT T_CODE" '账套编号
        sSQL += ",T_CODE || '|' || T_NAME" '账套名称
        sSQL += ",T_COMP_NAME" '公司名称
        sSQL += " from " & fn_TBName("PARA_SYS", "")
        sSQL += " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSQL
        TmpAlDt = mFormInfo.MyP8Client.GetDataTable

        TmpDt = New DataTable
        TmpDt.TableName = "AcctData"
        TmpDt.Columns.Add("ZtBh")
        TmpDt.Columns.Add("ZtName")
        TmpDt.Columns.Add("Database")
        TmpDt.Columns.Add("ServerName")
        TmpDt.Columns.Add("DBType")
        TmpDt.Columns("DBType").DataType = GetType(eDataBaseType)
        ' DispName is column 5; OnLoadTree reads it by that index for the node text.
        TmpDt.Columns.Add("DispName")
        ' When no rows come back, the caller receives the empty table from the start, which has no
        ' columns.
        If IsNothing(TmpAlDt) OrElse TmpAlDt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("希门财务软件系统帐套信息丢失!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "")
            Exit Function
        End If
        Dim i As Integer
        Dim ItmDr As DataRow
        For i = 0 To TmpAlDt.Rows.Count - 1
            ' Rows whose code is blank are skipped.
            If xFormat(TmpAlDt.Rows(i)(0), iDataFormat.iString, Nothing, 0) <> "" Then
                ItmDr = TmpDt.NewRow
                ItmDr("ZtBh") = xFormat(TmpAlDt.Rows(i)(0), iDataFormat.iString, Nothing, 0)
                ItmDr("ZtName") = xFormat(TmpAlDt.Rows(i)(2), iDataFormat.iString, Nothing, 0)

                ItmDr("Database") = mDBName

                ItmDr("ServerName") = cobServer.Text
                ItmDr("DBType") = m_DataBaseType
                ItmDr("DispName") = xFormat(TmpAlDt.Rows(i)(1), iDataFormat.iString, Nothing, 0)
                TmpDt.Rows.Add(ItmDr)
            End If
        Next
        Return TmpDt
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the list from xSQL_FindDB, which searches for databases holding PARA_SYS. OnLoadTree
    ''' treats element 0 as a DataTable of database names.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo err_
        Dim retArrList As New ArrayList
        Dim sSQL, sTmpConn As String
        Dim iDbType As eDataBaseType

        OnLoadDB = retArrList

        If cobServer.Text = "" Then
            Exit Function
        End If

        If bolConWithServer = True Then
            ' The server text is passed in the database-name position, so the search connects at
            ' server level rather than to a particular database.
            sTmpConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, cobServer.Text, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sTmpConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, cobServer.Text, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sTmpConn

        retArrList = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "PARA_SYS", 0)
        ' An empty result shows a message but still returns the empty list.
        If retArrList.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        End If

        Return retArrList
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Finds the range of years for the current account set and hands it to the base class. The
    ''' base is called with 0, 0 before the query runs and again with the range that was found.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iMinYear As Integer
        Dim iMaxYear As Integer

        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_
        Dim sSQL As String = ""

        ' Term names begin with a four-digit year, and characters 6–7 hold the period number; this
        ' query keeps the distinct year prefixes.
        sSQL = "SELECT distinct substr(T_NAME,1,4)"
        sSQL += " From " & fn_TBName("TERM", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        ' Only terms flagged as carried forward or current count.
        sSQL += " and (T_CARRY = '1' or T_CURRENT ='1')"
        sSQL += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim TmpDtb As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpDtb) OrElse TmpDtb.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Else
            ' The rows are sorted, so the first row is the lowest year and the last is the
            ' highest. When no rows come back, both stay 0.
            iMinYear = TmpDtb.Rows(0)(0)
            iMaxYear = TmpDtb.Rows(TmpDtb.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Loads the periods of the year in mFormInfo.iBegYear and exits early when no year is chosen
    ''' (0).
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo err_

        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer = mFormInfo.iBegYear
        If iYear = 0 Then Exit Function

        Dim i As Integer
        Dim sSQL As String = ""

        Dim TmpAlt As New ArrayList
        ' Period numbers stay as two-character strings such as "05", taken from characters 6–7 of
        ' the term name.
        sSQL = "SELECT substr(T_NAME,6,2)"
        sSQL += " From " & fn_TBName("TERM", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " and (T_CARRY = '1' or T_CURRENT ='1')"
        ' The LIKE prefix limits the rows to term names that start with the chosen year.
        sSQL += " and T_NAME like '" & iYear & "%'"
        sSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim TmpDtb = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpDtb) OrElse TmpDtb.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Else
            For i = 0 To TmpDtb.Rows.Count - 1
                TmpAlt.Add(TmpDtb.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(TmpAlt)
        Exit Function
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the tree with database nodes at the top level and account-set nodes beneath them.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim DbTmpNode, TmpNode As TreeNode
        Dim TmpAcct As DataTable
        Dim TmpAlt As ArrayList = OnLoadDB()
        ' OnLoadDB returns an empty list when the server field is blank or on error, and the
        ' tree then stays empty.
        If TmpAlt.Count = 0 Then Exit Sub
        Dim dtTmp As DataTable = TmpAlt(0)
        Dim i, j As Integer
        For i = 0 To dtTmp.Rows.Count - 1
            ' Database nodes carry a String tag, and account nodes carry a DataRow tag.
            ' OnLoadTreeItem and GetNode tell the two apart by the tag type.
            DbTmpNode = TVItems.Nodes.Add(dtTmp.Rows(i)(0))
            DbTmpNode.Tag = dtTmp.Rows(i)(0)
            ' This must be set before OnLoadAcct runs, because OnLoadAcct uses it both in its
            ' connection string and in its Database column.
            mDBName = dtTmp.Rows(i)(0)
            TmpAcct = OnLoadAcct()

            If IsNothing(TmpAcct) OrElse TmpAcct.Rows.Count = 0 Then Continue For

            TmpAcct.TableName = "AcctData"
            For j = 0 To TmpAcct.Rows.Count - 1
                ' Index 5 is DispName. The whole row goes into the tag, so vAcct(0) later reads
                ' the account code.
                TmpNode = DbTmpNode.Nodes.Add(TmpAcct.Rows(j)(5))
                TmpNode.Tag = TmpAcct.Rows(j)
            Next
            DbTmpNode.Expand()
        Next

        OnSelectFristAcct(TVItems)

        Exit Sub
err_:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "")
        Exit Sub

    End Sub
    ''' <summary>
    ''' Acts only on account nodes. It stores the row, sets the account code, rebuilds the
    ''' connection string and then reloads years and periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim strTmp As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mCompanyCode = vAcct(0)
            txtCustName.Text = e.Text  '帐套名称

            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn


            ' Years load before periods, because OnLoadPeriod reads mFormInfo.iBegYear rather than
            ' taking a year as a parameter.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk of the tree. Each checked leaf tagged with a DataRow starts one batch through
    ''' iniTranPar. Every other node is searched downward whether or not it is checked.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim ee As TreeNode
        For Each ee In e.Nodes
            If ee.Checked = True AndAlso ee.Nodes.Count = 0 AndAlso ee.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(ee)
            Else
                GetNode(ee)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares the shared state for one account set and then starts the base batch transfer.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag   '取账套信息

        mCompanyCode = vAcct(0)

        ' The company name is the text after the bar. For example, "001|Main" gives "Main"; text
        ' without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()


    End Function

#Region "数据转移处理模块"
    ''' <summary>
    ''' Validates the input, sets up a progress display with no bar, runs one batch per checked
    ''' account set, and then reports batch completion.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iNoBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        GetNode(TVItems)


        OnTranBatchOK()

        Exit Function
    End Function

    ''' <summary>
    ''' Exports one account set. It first writes the definition file, then runs each selected data
    ''' step in order and stops with False as soon as one step fails.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolIsOK As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolIsOK = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            ' Item types must be exported before accounts, balances and vouchers, because this
            ' step fills TmpTable_P and iMaxProjectCount, which those queries use.
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function


            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        mExportClass.OnExportOK()
        bolIsOK = True
        Return bolIsOK

    End Function

    ''' <summary>
    ''' Exports the period number and the start and end of each carried or current term of CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bolIsOK As Boolean

        bolIsOK = False
        sSQL = "SELECT substr(T_NAME,6,2)"
        sSQL += ",T_Start"
        sSQL += ",T_End"
        sSQL += " From " & fn_TBName("TERM", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " and (T_CARRY = '1' or T_CURRENT ='1')"
        sSQL += " and T_NAME like '" & CurYear & "%'"
        sSQL += " order by 1"

        ' When the export fails, bolIsOK stays False. A stop request also returns False, and no
        ' step is added.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L, "") = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            bolIsOK = True
        End If

        Return bolIsOK
    End Function

    ''' <summary>
    ''' Runs two queries. The first loads only the item-type codes so that TmpTable_P and the column
    ''' count are set. The second exports each code with its type.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bolIsOK As Boolean

        bolIsOK = False

        iMaxProjectCount = 1

        sSQL = "SELECT T_CODE" '核算项目编码
        sSQL += " from " & fn_TBName("ITEM_TYPE", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        TmpTable_P = mFormInfo.MyP8Client.GetDataTable
        ' For example, three item types give three item columns in each later query.
        iMaxProjectCount = TmpTable_P.Rows.Count


        sSQL = "SELECT T_CODE" '核算项目编码
        sSQL += ",T_TYPE" '核算项目名称
        sSQL += " from " & fn_TBName("ITEM_TYPE", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " order by 1"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L, "") = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            bolIsOK = True
        End If

        Return bolIsOK
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bolIsOK As Boolean

        bolIsOK = False

        ' The empty string and the two constant 1 columns fill the remaining fields of the item
        ' file layout.
        sSQL = "select T_TYPE"
        sSQL += ",T_CODE" '项目编码
        sSQL += ",T_NAME" '项目名称
        sSQL += ",''"
        sSQL += ",1,1"
        sSQL += " from " & fn_TBName("ITEM_CODE", "")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1L, "") = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            bolIsOK = True
        End If

        Return bolIsOK
    End Function

    ''' <summary>
    ''' Exports subjects with a type, a balance direction, a count of linked item types and one
    ''' column for each item type.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bolIsOK As Boolean
        Dim i As Integer

        bolIsOK = False
        sSQL = "SELECT T_SUBJECT_CODE"  '科目编号
        sSQL += ",T_NAME" '科目名称
        sSQL += ",substr(T_SUBJECT_CODE,1,1)" '科目类型
        ' The direction is 1 when the code starts with 1 or 4 and -1 otherwise. For example, 1001
        ' gives 1 and 2201 gives -1.
        sSQL += ",decode(substr(T_SUBJECT_CODE,1,1),'1',1,'4',1,-1)" '科目方向

        sSQL += ",(select count(*) from " & fn_TBName("SUBJECT_ITEM") & " where T_ACCOUNT= s.T_ACCOUNT and T_SUBJECT= s.T_SUBJECT_CODE)"
        ' Each scalar subquery returns the item code when the subject is linked to item type i and
        ' NULL otherwise, so every item type has its own column.
        For i = 0 To iMaxProjectCount - 1
            sSQL += ",("
            sSQL += " select T_ITEM "
            sSQL += " from " & fn_TBName("SUBJECT_ITEM") & " "
            sSQL += " where T_ACCOUNT= s.T_ACCOUNT "
            sSQL += " and T_SUBJECT= s.T_SUBJECT_CODE"
            sSQL += " and T_ITEM= '" & TmpTable_P.Rows(i).Item(0) & "'"
            sSQL += " )"
        Next

        ' The alias travels inside the name string. For Sybase this gives the database prefix
        ' followed by "SUBJECT s".
        sSQL += " from " & fn_TBName("SUBJECT s")
        sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
        sSQL += " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            bolIsOK = True
        End If

        Return bolIsOK
    End Function

    ''' <summary>
    ''' Exports opening balances. When OnIsZZGLBal is true, the export runs once per period with an
    ''' empty query, and every run after the first appends to the file. Otherwise it exports a UNION
    ''' of subject totals and item-level balances for BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSQL As String = ""
        Dim bolIsOK As Boolean
        Dim i As Integer

        bolIsOK = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                ' The argument i > BegPeriod is False only on the first period, so the first write
                ' starts the file and later writes add to it.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1L, "") = False Then
                    Exit Function
                Else
                    If pAvi.xStoped = True Then Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            sSQL = "select s.T_SUBJECT_CODE"
            ' Subject-level rows fill every item column with NULL so that their column count
            ' matches the item-level half of the UNION.
            For i = 1 To iMaxProjectCount
                sSQL += ",NULL"
            Next

            sSQL += ",sum(b.T_START_MONEY) * decode(substr(s.T_SUBJECT_CODE,1,1),'1',1,'4',1,-1)"
            sSQL += ",sum(b.T_START_QURTY) * decode(substr(s.T_SUBJECT_CODE,1,1),'1',1,'4',1,-1)"
            sSQL += " from " & fn_TBName("BALANCE_SUBJECT b")
            sSQL += " ," & fn_TBName("SUBJECT s")

            ' Prefix matching rolls child balances into each parent subject. For example, subject
            ' 1001 sums the rows for 100101 and 100102.
            sSQL += " Where b.T_SUBJECT like s.T_SUBJECT_CODE || '%' "
            sSQL += " and b.T_ACCOUNT= '" & mCompanyCode & "'"
            sSQL += " and s.T_ACCOUNT= '" & mCompanyCode & "'"
            ' The month key is the year, a dash and the two-digit begin period; for example,
            ' period 3 gives the suffix "-03".
            sSQL += " and b.T_MONTH = '" & CurYear & "-" & Format(BegPeriod, "00") & "'"
            sSQL += " group by s.T_SUBJECT_CODE"

            sSQL += vbCrLf & " Union All " & vbCrLf

            sSQL += " select b.T_SUBJECT"
            For i = 0 To iMaxProjectCount - 1
                ' Each item column holds T_CODE only when the row's type equals that column's item
                ' type, and '' otherwise.
                sSQL += ",decode(b.T_TYPE ,'" & TmpTable_P.Rows(i).Item(0) & "',T_CODE,'')"
            Next

            sSQL += ",b.T_START_MONEY * decode(substr(b.T_SUBJECT,1,1),'1',1,'4',1,-1)"
            sSQL += ",b.T_START_QUANTITY * decode(substr(b.T_SUBJECT,1,1),'1',1,'4',1,-1)"
            sSQL += " from " & fn_TBName("BALANCE_ITEM b")
            sSQL += " Where b.T_ACCOUNT= '" & mCompanyCode & "'"
            sSQL += " and b.T_TERM = '" & CurYear & "-" & Format(BegPeriod, "00") & "'"
            ' The ORDER BY applies to the whole UNION. With three item types it becomes ORDER BY
            ' 1,2,3,4.
            sSQL += " ORDER BY 1"
            For i = 1 To iMaxProjectCount
                sSQL += "," & i + 1
            Next
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            Else
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
            End If
        End If

        bolIsOK = True

        Return bolIsOK
    End Function

    ''' <summary>
    ''' Exports voucher lines dated between the start of BegPeriod and the end of EndPeriod in
    ''' CurYear, ordered by date, voucher type, voucher number and line order.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim bolIsOK As Boolean
        Dim i As Integer

        bolIsOK = False
        sSQL = " SELECT null"
        sSQL += " ,m.T_DATE"
        sSQL += " ,TO_CHAR(m.T_DATE,'MM')"
        sSQL += " ,(select T_NAME from " & fn_TBName("VOUCHER_TYPE") & " where t_CODE = m.T_TYPE and T_ACCOUNT = m.T_ACCOUNT)"
        sSQL += " ,m.T_VOUCHER_CODE"
        sSQL += " ,m.T_ATTACH"
        sSQL += " ,b.T_SUBJECT"

        ' Each subquery fetches the item code of one item type for the voucher line, matched on
        ' voucher id and line order.
        For i = 0 To iMaxProjectCount - 1
            sSQL += ",("
            sSQL += " select T_CODE"
            sSQL += " from " & fn_TBName("ITEM_DETAIL")
            sSQL += " where T_ACCOUNT = '" & mCompanyCode & "'"
            sSQL += " and T_VOUCHER_ID = b.T_ID"
            sSQL += " and T_ORDER = b.T_ORDER"
            sSQL += " and T_TYPE = '" & TmpTable_P.Rows(i).Item(0) & "'"
            sSQL += " )"
        Next

        sSQL += " ,b.T_DIGEST"
        ' T_DIRECTION 1 goes to the debit columns and -1 to the credit columns. For example, a
        ' line with direction -1 and money 50 yields 0 and 50.
        sSQL += " ,decode(b.T_DIRECTION, 1,b.T_MONEY,0)"
        sSQL += " ,decode(b.T_DIRECTION,-1,b.T_MONEY,0)"
        sSQL += " ,decode(b.T_DIRECTION, 1,b.T_QURTY,0)"
        sSQL += " ,decode(b.T_DIRECTION,-1,b.T_QURTY,0)"
        sSQL += " ,m.T_MAKER"
        sSQL += " from " & fn_TBName("VOUCHER_HEAD m")
        sSQL += " ," & fn_TBName("VOUCHER_DETAIL b")
        sSQL += " Where m.T_ACCOUNT='" & mCompanyCode & "'"
        sSQL += " and b.T_ACCOUNT='" & mCompanyCode & "'"
        sSQL += " and m.T_ID = b.T_ID"
        sSQL += " and m.T_DATE between TO_DATE('" & xOnGetBegDate(CurYear, BegPeriod, 0) & "','yyyy-mm-dd') and TO_DATE('" & xOnGetEndDate(CurYear, EndPeriod, 0) & "','yyyy-mm-dd') "
        sSQL += " order by m.T_DATE,m.T_TYPE,m.T_VOUCHER_CODE,b.T_ORDER"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            bolIsOK = True
        End If
        Return bolIsOK
    End Function

#End Region


    ''' <summary>
    ''' True when the selected export file types contain the numeric value of the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Oracle, SQL Server and Informix names stay bare, while Sybase names get the database prefix.
    ''' Any other database type yields an empty name, and a non-empty alias is appended after a
    ''' space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_Sybase Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = eDataBaseType.eDB_Informix Then
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function


End Class
